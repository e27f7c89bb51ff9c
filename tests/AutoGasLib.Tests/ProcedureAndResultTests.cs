using AutoGasLib;
using Xunit;

namespace AutoGasLib.Tests
{
    public class ProcedureAndResultTests
    {
        private static GasTestType NewTest(GTMethod method, GTFuelType fuel)
        {
            GasTestType test = new GasTestType();
            test.Method = method;
            test.Procedure = GTProcedure.Unknown;
            test.Vehicle.fuel = fuel;
            return test;
        }

        [Fact]
        public void PetrolIdleTestChecksLeaksAndSamplesIdle_DieselSmokeTestCyclesAccelerations()
        {
            TestSettings.Install();
            GasSettings settings = new GasSettings(true);

            TestProcedure petrol = TestProcedure.GenerateProcedure(settings, NewTest(GTMethod.AustralianBasic, GTFuelType.PETROL));
            Assert.NotEqual(-1, petrol.FindStep(TestStepType.LeakCheck));
            Assert.True(petrol.FindStep(TestStepType.InitIdleTest) < petrol.FindStep(TestStepType.FastIdleTest));
            Assert.Equal(-1, petrol.FindStep(TestStepType.EuSmokeFasTest));
            Assert.Equal(TestStepType.Warmup, petrol.GetStep(0).Value);
            Assert.Equal(TestStepType.DisplayReport, petrol.GetStep(petrol.FindStep(TestStepType.DisplayReport)).Value);

            GasTestType smokeTest = NewTest(GTMethod.SmokeTest, GTFuelType.DIESEL);
            TestProcedure smoke = TestProcedure.GenerateProcedure(settings, smokeTest);
            Assert.Equal(-1, smoke.FindStep(TestStepType.LeakCheck));
            Assert.NotEqual(-1, smoke.FindStep(TestStepType.EuSmokeFasTest));
            Assert.True(smokeTest.Limits.Idle.SmokeOpacity.MaxLimit > 0);
        }

        [Fact]
        public void MovingToAStepRestartsIt()
        {
            TestProcedure proc = new TestProcedure();
            TestStep first = proc.AddStep(TestStepType.Warmup);
            proc.AddStep(TestStepType.Zeroing);
            first.State = TestStepState.FINISHED;
            first.RpmOutOfRangeSet();
            first.SecElapsed = 5;

            Assert.Same(first, proc.Jump(TestStepType.Warmup));
            Assert.Equal(TestStepState.IDLE, first.State);
            Assert.Equal(0, first.SecElapsed);
            Assert.Equal(0, first.RpmOutOfRangeSec);
            Assert.Null(proc.Jump(TestStepType.IdleTest));
            Assert.Equal("Zeroing", proc.AddStep(TestStepType.Zeroing).Title);
        }

        [Fact]
        public void PassFailAgainstLimits()
        {
            GTGasDataLimit limit = new GTGasDataLimit();
            limit.Co.MaxLimit = 1.0f;
            limit.Hc.MaxLimit = 200f;
            GTGasData data = new GTGasData();
            data.Co = 0.5f;
            data.Hc = 100f;
            GTResultItem result = new GTResultItem();

            Assert.Equal(GTResult.PASS, data.CalculatePassFail(result, limit, GTRpmType.Auto, GTTestStatus.COMPLETE));

            data.Hc = 250f;
            Assert.Equal(GTResult.FAIL, data.CalculatePassFail(result, limit, GTRpmType.Auto, GTTestStatus.COMPLETE));
            Assert.Equal(GTResult.FAIL, result.Hc);
            Assert.Equal(GTResult.PASS, result.Co);

            Assert.Equal(GTResult.ABORT, data.CalculatePassFail(result, limit, GTRpmType.Manual, GTTestStatus.ABORT));
            Assert.Equal(GTResult.UNKNOWN, result.Rpm);
        }

        [Fact]
        public void GasReportJudgesLambdaOnlyAgainstTheTestsOwnLimits()
        {
            TestSettings.Install();
            GasSettings settings = new GasSettings(true);
            settings.reportShowLambda = true;
            string gasReport = "", smokeReport = "";

            GasTestType rich = NewTest(GTMethod.AustralianBasic, GTFuelType.PETROL);
            rich.Procedure = GTProcedure.PCBased;
            rich.Limits.Idle = new GTGasDataLimit();
            rich.Limits.Idle.Lambda.MinLimit = 0.97f;
            rich.Limits.Idle.Lambda.MaxLimit = 1.03f;
            rich.Meas.InitData.Lambda = 1.2f;
            rich.Meas.IdleData.Lambda = 1.2f;
            rich.Results.Overall = GTResult.PASS;
            rich.GenerateHtmlReport(settings, ref gasReport, ref smokeReport);
            Assert.Equal(GTResult.FAIL, rich.Results.Overall);

            GasTestType next = NewTest(GTMethod.AustralianBasic, GTFuelType.PETROL);
            next.Procedure = GTProcedure.PCBased;
            next.Limits.Idle = new GTGasDataLimit();
            next.Limits.FastIdle = new GTGasDataLimit();
            next.Results.Overall = GTResult.PASS;
            next.GenerateHtmlReport(settings, ref gasReport, ref smokeReport);
            Assert.Equal(GTResult.PASS, next.Results.Overall);
        }

        [Fact]
        public void ResultItemAndTestStationSurviveWriteThenRead()
        {
            // A record is written into a buffer of its exact size.
            EndianStream stream = new EndianStream(new byte[8 + 30 + 50 + 12], EndianStream.ENDIANTYPE.LITTLE_ENDIAN, true);
            GTResultItem item = new GTResultItem();
            item.Overall = GTResult.FAIL;
            item.Hc = GTResult.FAIL;
            item.ATQ = GTResult.PASS;
            GTVehicleTestStation vts = new GTVehicleTestStation();
            vts.Name = "Station";
            vts.Address = "1 High Street";
            vts.Number = "V123";
            item.Write(stream);
            vts.Write(stream);

            stream.Position = 0;
            GTResultItem item2 = new GTResultItem();
            GTVehicleTestStation vts2 = new GTVehicleTestStation();
            item2.Read(stream);
            vts2.Read(stream);

            Assert.Equal(GTResult.FAIL, item2.Hc);
            Assert.Equal(GTResult.PASS, item2.ATQ);
            Assert.Equal(GTResult.UNKNOWN, item2.Co);
            Assert.Equal("1 High Street", vts2.Address);
            Assert.Equal("V123", vts2.Number);
        }

        [Fact]
        public void Crc16()
        {
            Assert.Equal(0, Config.CalcCrc16(""));
            Assert.Equal(192, Config.CalcCrc16("AB"));
            Assert.NotEqual(Config.CalcCrc16("21 Oct 2024"), Config.CalcSmokeCrc16("21 Oct 2024"));
        }
    }
}
