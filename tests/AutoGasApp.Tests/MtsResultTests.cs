/*
 * Checks the result JSON that frmMTS builds for a finished test. ResultFor builds the form without
 * running its constructor, then sets the fields the response needs: the test, the certificate
 * properties, the emissions database and one selected work order. It then calls
 * Create_WorkOrder_Response. PetrolTest supplies a fixed petrol test that each case changes before
 * the call.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows.Forms;
using AutoGasApp;
using AutoGasLib;
using EmissionsDb;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace AutoGasApp.Tests
{
    /// <summary>
    /// The result JSON frmMTS publishes to the MTS for a finished test. The form's constructor
    /// connects to the MTS at once, so the form is built here without it: the Form part and the
    /// designer's controls only, then the fields the constructor would set.
    /// </summary>
    public class MtsResultTests
    {
        /// <summary>
        /// The same seven values, in the same order, as the lines of the broker stub's
        /// mts.properties, so index 1 gives the site number "V123456".
        /// </summary>
        private static readonly List<string> Properties = new List<string> { "localhost", "V123456", "client.crt", "client.key", "TD0001", "mts", "examiner" };

        private static JObject ResultFor(GasTestType test, EmissionsDatabase emissionDb)
        {
            // GetUninitializedObject skips the frmMTS constructor and so its connection to the
            // MTS; the Form constructor and InitializeComponent are then run by hand, so the
            // controls the response reads exist.
            frmMTS form = (frmMTS)FormatterServices.GetUninitializedObject(typeof(frmMTS));
            typeof(Form).GetConstructor(Type.EmptyTypes).Invoke(form, null);
            Call(form, "InitializeComponent");
            Set(form, "test", test);
            Set(form, "certificateProperties", Properties);
            Set(form, "emissionDb", emissionDb);
            ComboBox workOrders = (ComboBox)typeof(frmMTS).GetField("cbWorkOrders", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
            // The selected work order becomes the result's testNumber, as the first test asserts.
            workOrders.Items.Add("TN1001");
            workOrders.SelectedIndex = 0;
            // The payload string is exactly the text the form would publish; the form is disposed
            // right after, since only this string is needed.
            string payload = (string)Call(form, "Create_WorkOrder_Response");
            form.Dispose();
            // Dates stay text, as they go to the MTS
            return JObject.Load(new JsonTextReader(new System.IO.StringReader(payload)) { DateParseHandling = DateParseHandling.None });
        }

        private static object Call(frmMTS form, string method)
        {
            return typeof(frmMTS).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(form, null);
        }

        private static void Set(frmMTS form, string field, object value)
        {
            typeof(frmMTS).GetField(field, BindingFlags.Instance | BindingFlags.NonPublic).SetValue(form, value);
        }

        /// <summary>
        /// Only the fields set here carry values: limits and readings left unset keep their
        /// defaults, for example the measured rpm and the idle HC.
        /// </summary>
        private static GasTestType PetrolTest(GTProcedure procedure)
        {
            GasTestType test = new GasTestType();
            test.Procedure = procedure;
            test.TestNumber = 7;
            test.TestDateTime = new DateTime(2026, 12, 15, 9, 30, 5);
            test.Vehicle = new GTVehicleType();
            test.Vehicle.rego = "AB12CDE";
            test.Vehicle.make = "FORD";
            test.Vehicle.model = "FOCUS";
            test.Vehicle.series = "1.6 ZETEC";
            test.Vehicle.fuel = GTFuelType.PETROL;
            test.Limits.FastIdle = new GTGasDataLimit();
            test.Limits.FastIdle.Rpm.MinLimit = 2500;
            test.Limits.FastIdle.Rpm.MaxLimit = 3000;
            test.Limits.FastIdle.Co.MaxLimit = 0.2f;
            test.Limits.FastIdle.Hc.MaxLimit = 200;
            test.Limits.FastIdle.Lambda.MinLimit = 0.97f;
            test.Limits.FastIdle.Lambda.MaxLimit = 1.03f;
            test.Limits.Idle = new GTGasDataLimit();
            test.Limits.Idle.Rpm.MinLimit = 450;
            test.Limits.Idle.Rpm.MaxLimit = 1500;
            test.Limits.Idle.Co.MaxLimit = 0.3f;
            test.Meas.FastIdle1Data.Co = 0.1f;
            test.Meas.FastIdle1Data.Hc = 50;
            test.Meas.FastIdle1Data.Lambda = 1.01f;
            test.Meas.IdleData.Co = 0.25f;
            test.Results.Overall = GTResult.PASS;
            test.Results.FastIdle.Co = GTResult.PASS;
            test.Results.FastIdle.Hc = GTResult.PASS;
            test.Results.FastIdle.Lambda = GTResult.PASS;
            test.Results.Idle.Co = GTResult.PASS;
            return test;
        }

        [Fact]
        public void BasicEmissionTestResultCarriesTheWorkOrderLimitsAndReadings()
        {
            // With no emissions database, no manufacturer limits can be found, so limitsApplied is
            // expected to be DEFAULT.
            JObject result = ResultFor(PetrolTest(GTProcedure.BasicEmissionTest), null);

            Assert.Equal("V123456", (string)result["siteNumber"]);
            Assert.Equal("TN1001", (string)result["testNumber"]);
            // Only the key with the plural "emissions" may appear; the singular spelling must be
            // absent.
            Assert.Null(result["emissionTestResult"]);
            JToken emissions = result["emissionsTestResult"];
            Assert.Equal("PETROL", (string)emissions["vehicleFuelType"]);
            // The local time 09:30:05 is expected back unchanged, with milliseconds and a Z
            // suffix, and not shifted by the time zone.
            Assert.Equal("2026-12-15T09:30:05.000Z", (string)emissions["startDateTime"]);
            Assert.Equal("DEFAULT", (string)emissions["limitsApplied"]);
            Assert.Equal("PASSED", (string)emissions["overallTestResult"]);
            JToken spark = emissions["sparkTestResult"];
            Assert.Equal("BET", (string)spark["testType"]);
            Assert.Equal(2500f, (float)spark["fastIdleMinRPMLimit"]);
            Assert.Equal(0.1f, (float)spark["fastIdleCOValue"]);
            Assert.Equal("PASS", (string)spark["fastIdleCOTestResult"]);
            Assert.Equal(1.03f, (float)spark["fastIdleMaxLambdaLimit"]);
            Assert.Equal(0.3f, (float)spark["naturalIdleMaxCOLimit"]);
            Assert.Equal(0.25f, (float)spark["naturalIdleCOValue"]);
        }

        [Fact]
        public void CatalystResultNamesManufacturerLimitsOnlyForAVehicleOfTheEmissionsDatabase()
        {
            EmissionsDatabase emissionDb = new EmissionsDatabase();
            // The database file is copied next to the test assembly; Load must succeed, or the
            // manufacturer case below cannot be reached.
            Assert.True(emissionDb.Load(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EmissionDb.dat")));
            GasTestType test = PetrolTest(GTProcedure.Catalyst);
            test.Results.Overall = GTResult.FAIL;
            // With the temperature check method UNDEF and an oil reading of 55, the engine
            // temperature result is expected to be FAIL.
            test.TempCheckMethod = GTTempCheckType.UNDEF;
            test.Meas.FastIdle1Data.Oil = 55;

            JToken emissions = ResultFor(test, emissionDb)["emissionsTestResult"];
            // The test expects FORD FOCUS 1.6 ZETEC to be in the database, which gives
            // MANUFACTURER; with series 2.0 ST it expects no match, and so DEFAULT.
            Assert.Equal("MANUFACTURER", (string)emissions["limitsApplied"]);
            Assert.Equal("FAILED", (string)emissions["overallTestResult"]);
            Assert.Equal("FAIL", (string)emissions["engineTempTestResult"]);
            Assert.Equal("CAT", (string)emissions["sparkTestResult"]["testType"]);

            test.Vehicle.series = "2.0 ST";
            test.TempCheckMethod = GTTempCheckType.SENSOR;
            emissions = ResultFor(test, emissionDb)["emissionsTestResult"];
            Assert.Equal("DEFAULT", (string)emissions["limitsApplied"]);
            // With a sensor as the temperature check method, the engine temperature result is
            // expected to be NOT_MEASURED.
            Assert.Equal("NOT_MEASURED", (string)emissions["engineTempTestResult"]);
        }

        [Fact]
        public void SmokeResultTellsTurboFromNonTurboAndThePlateLimitFromTheDefault()
        {
            GasTestType test = PetrolTest(GTProcedure.SmokeTurbo);
            test.Vehicle.fuel = GTFuelType.DIESEL;
            test.Limits.FastIdle.Absorption.MaxLimit = 1.5f;
            // The first six items are the six readings and the last one is the mean; 1.23449 shows
            // rounding to three decimals, giving "1.234" for both meanValue and correctedValue.
            test.Meas.SmokeAbsorption.SmokeItems = new float[] { 1.1f, 1.2f, 1.3f, 1.0f, 0.9f, 0.8f, 0, 0, 0, 0, 1.23449f };
            // A nonzero plate limit makes limitsApplied MANUFACTURER. The opacity limit is still
            // the absorption limit, so 1.5 gives "1.500" and not 1.8.
            test.Vehicle.mfgPlateSmokeLimit = 1.8f;

            JToken emissions = ResultFor(test, null)["emissionsTestResult"];
            JToken compression = emissions["compressionTestResult"];
            Assert.Equal("MANUFACTURER", (string)emissions["limitsApplied"]);
            Assert.Equal("TURBO", (string)compression["testType"]);
            Assert.Equal("1.500", (string)compression["opacityMaxLimit"]);
            Assert.Equal("1.100", (string)compression["fas1Value"]);
            Assert.Equal("0.800", (string)compression["fas6Value"]);
            Assert.Equal("1.234", (string)compression["meanValue"]);
            Assert.Equal("1.234", (string)compression["correctedValue"]);
            Assert.Equal("PASS", (string)compression["testResult"]);

            test.Procedure = GTProcedure.SmokeNonTurbo;
            // A plate limit of zero counts as no plate limit, so the default limits are named.
            test.Vehicle.mfgPlateSmokeLimit = 0;
            emissions = ResultFor(test, null)["emissionsTestResult"];
            Assert.Equal("DEFAULT", (string)emissions["limitsApplied"]);
            Assert.Equal("NON_TURBO", (string)emissions["compressionTestResult"]["testType"]);
        }
    }
}
