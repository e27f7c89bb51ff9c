/*
 * Runs the test-procedure page and the New Test wizard against the Simulator and checks what is
 * saved and reported. Run sets up a window with a simulator connection and short timings, seeds
 * the simulated readings and disconnects afterwards. PetrolIdleTest fills the shared global test
 * in place. RunPage then pumps the UI, sets the engine speed for each step and presses Next or
 * Cancel until the page leaves. Afterwards the tests read the newest database record and its HTML
 * report. The smoke test also links a pseudo-terminal pair so it can capture the frames sent to
 * the MOT side.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Windows.Forms;
using AutoGasApp;
using AutoGasLib;
using GasLibVb;
using Xunit;

// Main windows share the data folder's files (the test database is opened for writing by each
// frmMainNew), so the tests that build one run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AutoGasApp.Tests
{
    /// <summary>
    /// Runs a short idle test through the test-procedure page against the Simulator: prompts are
    /// answered with Next, the engine speed follows the step, and the saved record is read back.
    /// </summary>
    public class TestProcPageTests
    {
        private static GasTestType PetrolIdleTest(CGlobal global, string rego)
        {
            // Changes the global test object in place and returns it, so callers can set more
            // fields on the result, as the smoke test does with Method.
            GasTestType test = global.gGasTest;
            test.Method = GTMethod.Idle;
            test.Procedure = GTProcedure.MtecDieselSmoke; // as PageNewTest sets it in AU builds
            test.RpmSource = GTRpmType.InductivePickup;
            test.Vehicle = new GTVehicleType();
            test.Vehicle.rego = rego;
            test.Vehicle.make = "FORD";
            test.Vehicle.model = "FOCUS";
            test.Vehicle.fuel = GTFuelType.PETROL;
            test.Vehicle.year = 2000;
            test.Vehicle.month = 1;
            test.Limits.Idle = new GTGasDataLimit();
            test.Limits.Idle.Co.MaxLimit = 0.3f;
            test.Limits.Idle.Hc.MaxLimit = 100;
            // The idle speed band of 450 to 1500 holds the 900 rpm that RunPage feeds outside the
            // fast-idle steps.
            test.Limits.Idle.Rpm.MinLimit = 450;
            test.Limits.Idle.Rpm.MaxLimit = 1500;
            test.Limits.FastIdle = new GTGasDataLimit();
            test.Limits.FastIdle.Co.MaxLimit = 0.2f;
            test.Limits.FastIdle.Hc.MaxLimit = 200;
            // The fast-idle band of 2500 to 3000 holds the 2700 rpm that RunPage feeds during the
            // fast-idle steps.
            test.Limits.FastIdle.Rpm.MinLimit = 2500;
            test.Limits.FastIdle.Rpm.MaxLimit = 3000;
            return test;
        }

        /// <summary>
        /// Shows the page and drives it until it leaves (report or home), at most 60 s; the
        /// device's own zero and leak procedures and the thermal print-outs are left out and the
        /// countdowns cut to 1 s to keep it short.
        /// </summary>
        private static void RunPage(frmMainNew main, Simulator sim, Func<TestStep, bool> cancelAt)
        {
            TabControl tabs = (TabControl)main.pageTestProc.Parent;
            main.UIShowPage(main.pageTestProc);
            PageTestProc page = (PageTestProc)main.testProcPage;
            Assert.Same(main.pageTestProc, tabs.SelectedTab);
            // Steps are removed before the loop starts, so the procedure never waits on them.
            page.Procedure.RemoveStep(TestStepType.Zeroing);
            page.Procedure.RemoveStep(TestStepType.LeakCheck);
            page.Procedure.RemoveStep(TestStepType.PrintThermalOfficial);
            page.Procedure.RemoveStep(TestStepType.PrintThermalClient);
            foreach (TestStep s in page.Procedure.Steps)
                s.Countdown.maxValue = Math.Min(s.Countdown.maxValue, 1);

            Stopwatch sw = Stopwatch.StartNew();
            // The loop stops when another tab is selected or after 60 s; on timeout it returns
            // quietly and the caller's asserts on the saved record fail instead.
            while (tabs.SelectedTab == main.pageTestProc && sw.Elapsed.TotalSeconds < 60)
            {
                // The test runs on the UI thread, so DoEvents is what lets the page's timers and
                // step changes proceed.
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
                // Procedure or its current step can be null between steps; such passes only pump
                // events.
                TestStep step = page.Procedure != null ? page.Procedure.Current : null;
                if (step == null)
                    continue;
                // Example: in FastIdleTest the Simulator reports 2700 rpm, inside the 2500 to 3000
                // fast-idle band; in every other step it reports 900, inside the idle band.
                sim.Rpm = (step.Value == TestStepType.SecondPrelude || step.Value == TestStepType.FastIdleTest) ? 2700 : 900;
                // The cancel check comes first, so a step chosen for cancelling is never advanced
                // with Next.
                if (cancelAt(step))
                    page.onButtonCancel();
                else if (step.Value == TestStepType.RunEngine || step.Value == TestStepType.InsertGasProbe ||
                         step.Value == TestStepType.PrintThermalPromptMore || step.Value == TestStepType.EuInsertSmokeProbe ||
                         step.Value == TestStepType.EuSmokeFasTest || step.Value == TestStepType.EuSmokeZeroDrift)
                    page.onButtonNext();
            }
        }

        /// <summary>
        /// Builds a window without showing it, points it at the Simulator with shortened prelude
        /// and response times, runs the body, and then disconnects and closes the database even if
        /// an assert fails.
        /// </summary>
        private static void Run(Action<frmMainNew, CGlobal, Simulator> body)
        {
            AutoGasLib.Tests.TestSettings.Install();
            using (frmMainNew main = new frmMainNew())
            {
                CGlobal global = main.getGlobalModule();
                GasSettings settings = main.getSettings();
                settings.connectionType = Channels.SIMULATOR;
                settings.isGasAnalyser = true;
                settings.testParamSkipOilTempCheck = true;
                settings.testParamAverageOrPeak = 0;
                settings.testParamPreludeTimeInitIdle = 0;
                settings.testParamPreludeTimeFastIdle = 1;
                settings.testResponseTimeInitIdle = 2;
                settings.testResponseTimeFastIdle = 2;
                // The settings must be set before connecting, and the connection must succeed
                // before any body runs.
                Assert.True(global.EstablishConnection(settings, false, false));
                try
                {
                    Simulator sim = global.gCommPort.GetSimulator();
                    // Every test starts from CO 0.25 and HC 150; the idle test checks its verdicts
                    // against these readings.
                    sim.Co = 0.25f;
                    sim.Hc = 150;
                    body(main, global, sim);
                }
                finally
                {
                    global.Disconnect();
                    main.gasDb.Close();
                }
            }
        }

        [Fact]
        public void IdleTestIsJudgedFromTheReadingsSavedAndReported()
        {
            Run((main, global, sim) =>
            {
                // Counting first means the new record is the one at index TotalRecords after the
                // run.
                int before = main.gasDb.TotalRecords;
                PetrolIdleTest(global, "TST001");

                // The predicate never cancels, so the procedure runs to the report page.
                RunPage(main, sim, step => false);

                Assert.Same(main.pageReport, ((TabControl)main.pageReport.Parent).SelectedTab);
                Assert.Equal(before + 1, main.gasDb.TotalRecords);
                GasTestType rec = new GasTestType();
                Assert.True(main.gasDb.ReadRecord(ref rec, main.gasDb.TotalRecords, true) > 0);
                Assert.Equal("TST001", rec.Vehicle.rego);
                Assert.Equal(GTTestStatus.COMPLETE, rec.TestStatus);
                Assert.Equal(150.0, rec.Meas.InitData.Hc, 1);
                // The saved fast-idle speed is the 2700 rpm that RunPage fed during that step.
                Assert.Equal(2700.0, rec.Meas.FastIdle1Data.Rpm, 0);
                // Idle: CO 0.25 within 0.3, HC 150 over 100; fast idle: CO over 0.2, HC within 200
                Assert.Equal(GTResult.PASS, rec.Results.Idle.Co);
                Assert.Equal(GTResult.FAIL, rec.Results.Idle.Hc);
                Assert.Equal(GTResult.PASS, rec.Results.Idle.Rpm);
                Assert.Equal(GTResult.FAIL, rec.Results.FastIdle.Co);
                Assert.Equal(GTResult.PASS, rec.Results.FastIdle.Hc);
                Assert.Equal(GTResult.PASS, rec.Results.FastIdle.Rpm);
                Assert.Equal(GTResult.FAIL, rec.Results.Overall);
                string gasReport = "", smokeReport = "";
                // The CO reading appears as "0.250 %"; the gas section may be returned through
                // gasReport, so both strings are searched.
                Assert.Contains("0.250 %", rec.GenerateHtmlReport(main.getSettings(), ref gasReport, ref smokeReport) + gasReport);
            });
        }

        /// <summary>
        /// A smoke test's mean absorption against the procedure's 2.5 m-1 (41.6 % opacity).
        /// </summary>
        [Theory]
        [InlineData(5f, GTResult.PASS)]
        [InlineData(80f, GTResult.FAIL)]
        public void SmokeTestIsJudgedFromItsMeanAgainstTheProcedureLimit(float opacity, GTResult verdict)
        {
            Run((main, global, sim) =>
            {
                PetrolIdleTest(global, "TST003").Method = GTMethod.SmokeTest;
                global.gGasTest.Vehicle.fuel = GTFuelType.DIESEL;
                // A mean of 5 % is below the 41.6 % limit and passes; 80 % is above it and fails.
                sim.SmokeOpacity = opacity;

                // The VOSA smoke interface on a pseudo-terminal pair (socat; Mono's SerialPort
                // needs ptymodem.so preloaded, as .ci/run does); the MOT computer's end acks frames
                string ports = Path.Combine(Path.GetTempPath(), "vosa" + Guid.NewGuid().ToString("N"));
                // socat makes two linked pseudo-terminals with symlinks ending in -tester and
                // -mot; the program opens the tester end and this test reads the other.
                Process socat = Process.Start("socat", "pty,raw,echo=0,link=" + ports + "-tester pty,raw,echo=0,link=" + ports + "-mot");
                List<byte> received = new List<byte>();
                try
                {
                    // Waits for socat to create the link before the program or the reader opens
                    // it.
                    while (!File.Exists(ports + "-mot"))
                        System.Threading.Thread.Sleep(20);
                    main.getSettings().VosaSmokeEnabled = true;
                    main.getSettings().VosaSmokePort = ports + "-tester";
                    // The port settings must be in place before UpdateMotServer is called.
                    main.UpdateMotServer();
                    // A buffer size of 1 hands each byte to the reader as soon as it arrives.
                    FileStream mot = new FileStream(ports + "-mot", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
                    new System.Threading.Thread(() =>
                    {
                        try
                        {
                            // last holds the previous byte; the loop ends at end of stream, or on
                            // an IOException once socat is killed.
                            for (int b, last = 0; (b = mot.ReadByte()) >= 0; last = b)
                            {
                                // The list is locked because this thread fills it while the test
                                // thread reads it afterwards.
                                lock (received) received.Add((byte)b);
                                // A 0x10 followed by 0x03 ends a frame, and each frame gets the
                                // same fixed seven-byte reply.
                                if (last == 0x10 && b == 0x03)
                                    mot.Write(new byte[] { 0x10, 0x02, 0x01, 0x00, 0x01, 0x10, 0x03 }, 0, 7);
                            }
                        }
                        catch (IOException)
                        {
                        }
                    }) { IsBackground = true }.Start();

                    RunPage(main, sim, step => false);
                }
                finally
                {
                    // Turns the server off and updates it before killing socat, so the program
                    // releases the port first.
                    main.getSettings().VosaSmokeEnabled = false;
                    main.UpdateMotServer();
                    socat.Kill();
                }
                // The results frame: DLE STX 'W', its length, the equipment type, the registration
                lock (received)
                    Assert.Contains("\x10\x02W\x47\x03TST003", Encoding.GetEncoding(1252).GetString(received.ToArray()));

                GasTestType rec = new GasTestType();
                // Reads the newest record, which is the one this run saved.
                Assert.True(main.gasDb.ReadRecord(ref rec, main.gasDb.TotalRecords, true) > 0);
                Assert.Equal("TST003", rec.Vehicle.rego);
                Assert.Equal(verdict, rec.Results.Overall);
                string gasReport = "", smokeReport = "";
                string report = rec.GenerateHtmlReport(main.getSettings(), ref gasReport, ref smokeReport);
                // The report must show the mean in the same format PrintGas gives it.
                Assert.Contains(GasTestType.PrintGas(GasFields.OPACITY_MEAN, rec.Meas.SmokeOpacity.MeanSmoke, true), report);
                Assert.Contains("41.6 %", report);
            });
        }

        /// <summary>
        /// Gas + Smoke from a freshly shown New Test page goes straight to the fuel type; the test
        /// it begins names the examiner that the wizard's list preselects.
        /// </summary>
        [Fact]
        public void GasAndSmokeTestFromTheWizardCarriesTheExaminer()
        {
            Run((main, global, sim) =>
            {
                // Adds an examiner and marks it as the last one used, so the wizard preselects it.
                main.getExaminers().Add(new Examiner() { firstName = "Ann", lastName = "Lee", id = "E22" });
                main.getSettings().lastExaminerId = "E22";
                // PerformClick has no effect on a button that cannot be selected, so the window is
                // shown for the wizard's buttons.
                main.Show();
                try
                {
                    main.UIShowPage(main.pageTestNew);
                    // Presses, in order, gas and smoke, diesel, non-turbo and manual, then types
                    // the registration and begins.
                    main.btnNtTtCombo.PerformClick();
                    main.btnNtFtDiesel.PerformClick();
                    main.btnNtEtNonturbo.PerformClick();
                    main.btnNtRtManual.PerformClick();
                    main.txtNtVdRego.Text = "TST004";
                    main.btnNtVdBegin.PerformClick();

                    Assert.Same(main.pageTestProc, ((TabControl)main.pageTestProc.Parent).SelectedTab);
                    Assert.Equal("E22", global.gGasTest.Examiner.IdentificationNo);
                    Assert.Equal("TST004", global.gGasTest.Vehicle.rego);
                    // Cancel leaves the procedure page before Run disconnects.
                    main.testProcPage.onButtonCancel();
                }
                finally
                {
                    // Removes the last examiner in the list, which is the one added above.
                    main.getExaminers().RemoveAt(main.getExaminers().Count - 1);
                }
            });
        }

        [Fact]
        public void CancelRecordsTheTestAsAborted()
        {
            Run((main, global, sim) =>
            {
                int before = main.gasDb.TotalRecords;
                PetrolIdleTest(global, "TST002");

                // Cancels as soon as the initial idle step is current, so the record is saved as
                // aborted.
                RunPage(main, sim, step => step.Value == TestStepType.InitIdleTest);

                Assert.Equal(before + 1, main.gasDb.TotalRecords);
                GasTestType rec = new GasTestType();
                Assert.True(main.gasDb.ReadRecord(ref rec, main.gasDb.TotalRecords, true) > 0);
                Assert.Equal("TST002", rec.Vehicle.rego);
                Assert.Equal(GTTestStatus.ABORT, rec.TestStatus);
                Assert.Equal(GTResult.ABORT, rec.Results.Overall);
            });
        }
    }
}
