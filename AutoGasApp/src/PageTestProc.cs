using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using AutoGasLib;
using GasLibVb;
using Microsoft.VisualBasic;
using ZedGraph;

namespace AutoGasApp
{
    /// <summary>
    /// Runs the current test: builds its procedure, steps through it on a WinForms timer with the
    /// connected meter, then calculates, saves and shows the report. Prompt steps wait for Next;
    /// Cancel aborts the test and goes on to calculation, so the aborted test is recorded.
    /// </summary>
    public class PageTestProc : MainPage
    {
        private const int TICK_MS = 500;

        private TabPage tabPage;
        private frmMainNew mainForm;
        private string title;
        private CGlobal globalMod;
        private GasSettings settings;

        private GasTestType test;
        private CGasMeter meter;
        private TestProcedure procedure;
        private Timer tmrStep;
        private DateTime testStart;
        private int savedRecord;
        private bool nextPressed;

        // Sampling of the current step: the readings of the running window and, for peak
        // sampling, the number of windows taken
        private GTGasData window;
        private int peakWindows;
        // Freeze: the elapsed time held while the engine speed is out of range
        private long frozenElapsed;

        private List<GraphElement> graphs;

        public PageTestProc(string title, frmMainNew main, TabPage tabPage)
        {
            this.title = title;
            this.tabPage = tabPage;
            this.mainForm = main;
            this.graphs = new List<GraphElement>();
        }

        public virtual string getTitle()
        {
            return title;
        }

        public virtual TabPage getTabPage()
        {
            return tabPage;
        }

        /// <summary>
        /// The procedure built by onPageShow; null before.
        /// </summary>
        public TestProcedure Procedure
        {
            get { return procedure; }
        }

        public virtual void onPageInit()
        {
            mainForm.UISetupSideBar(false, false, false, false, false, true, false, false, false);
            globalMod = mainForm.getGlobalModule();
            settings = mainForm.getSettings();
        }

        /// <summary>
        /// Builds the procedure for the current test and starts it; without a connected meter the
        /// user is told and sent to the connection page.
        /// </summary>
        public virtual void onPageShow()
        {
            test = globalMod.gGasTest;
            meter = globalMod.gGasMeter;
            savedRecord = 0;

            if (test == null || meter == null || !meter.IsConnected())
            {
                procedure = null;
                Misc.DisplayErrorMsg("Please connect the gas analyser before starting the test.");
                mainForm.UIShowPage(mainForm.pageConnection);
                return;
            }

            test.Results = new GTResultType();
            test.Meas.Samples = new List<GTGasData>();
            test.Meas.SmokeData.Clear();
            test.TestStatus = GTTestStatus.RUNNING;
            testStart = DateTime.Now;

            procedure = TestProcedure.GenerateProcedure(settings, test);
            // A smoke test is judged, reported and sent to MTS against the Absorption and Opacity
            // limits: the manufacturer's plate value when entered, else the procedure's own limit
            if (test.Method == GTMethod.SmokeTest)
            {
                float absorption = (test.Vehicle.mfgPlateSmokeLimit > 0) ? test.Vehicle.mfgPlateSmokeLimit
                                 : (float)Units.GetAbsorption(test.Limits.FastIdle.SmokeOpacity.MaxLimit, Units.EOPL_215_UNFILTERED);
                test.Limits.FastIdle.Absorption.MaxLimit = absorption;
                test.Limits.FastIdle.Opacity.MaxLimit = (float)Units.GetOpacity(absorption, Units.EOPL_215_UNFILTERED);
            }
            test.procedureManager = procedure;
            procedure.OnStepChange += procedure_OnStepChange;
            procedure.OnTestCancel += procedure_OnTestCancel;
            procedure.OnTestFinish += procedure_OnTestFinish;

            mainForm.lbTestProcOverview.Items.Clear();
            foreach (TestStep step in procedure.Steps)
            {
                mainForm.lbTestProcOverview.Items.Add(step.Title);
            }
            mainForm.lbTestProcOverview.Visible = true;

            CreateGraphs();

            procedure.Start();

            tmrStep = new Timer();
            tmrStep.Interval = TICK_MS;
            tmrStep.Tick += tmrStep_Tick;
            tmrStep.Start();
        }

        /// <summary>
        /// A running test closes only when forced or when the user agrees to abort it; it is then
        /// not saved.
        /// </summary>
        public virtual bool onPageClose(bool forceClose)
        {
            if (procedure != null && procedure.Started && !forceClose)
            {
                if (Misc.MsgBox("A test is in progress. Do you want to abort it?",
                                MsgBoxStyle.YesNo | MsgBoxStyle.Question | MsgBoxStyle.DefaultButton2) != MsgBoxResult.Yes)
                {
                    return false;
                }
            }
            StopTimer();
            if (procedure != null && procedure.Started)
            {
                test.TestStatus = GTTestStatus.ABORT;
                meter.Pump = false;
            }
            procedure = null;
            return true;
        }

        public virtual void onPageResize()
        {
        }

        public virtual void onButtonNext()
        {
            nextPressed = true;
        }

        public virtual void onButtonPrev()
        {
        }

        public virtual void onButtonCancel()
        {
            if (procedure != null && procedure.Started && !procedure.Cancelled)
            {
                procedure.Cancel();
            }
        }

        public virtual void onButtonHome()
        {
        }

        public virtual void onButtonPrint()
        {
        }

        public virtual void onButtonPageSetup()
        {
        }

        public virtual void onButtonReports()
        {
        }

        public virtual void onButtonMTSSub()
        {
        }

        public virtual void onButtonMTSPub()
        {
        }

        public virtual void onButtonEngineSpeed()
        {
        }

        #region Procedure events

        private void procedure_OnStepChange(TestStep lastStep, TestStep newStep)
        {
            nextPressed = false;
            window = null;
            peakWindows = 0;
            if (newStep == null)
                return;

            mainForm.lbTestProcOverview.SelectedIndex = procedure.Index;
            mainForm.lTestProcInstruction.Text = newStep.Title + "\r\n" + StepText(newStep, newStep.Description);
            mainForm.lTestProcCountDown.Text = "";
            // Next is offered only where the step waits for the user
            mainForm.UISideBarVisible_Next(IsPrompt(newStep.Value));
            foreach (GraphElement g in graphs)
            {
                g.UpdateLimits(test, settings);
            }
        }

        /// <summary>
        /// Cancel marks the test aborted and goes straight on to calculation, saving and the
        /// report.
        /// </summary>
        private void procedure_OnTestCancel()
        {
            test.TestStatus = GTTestStatus.ABORT;
            meter.Pump = false;
            procedure.Jump(TestStepType.Calculate);
        }

        private void procedure_OnTestFinish()
        {
            StopTimer();
            mainForm.UISideBarVisible_Next(false);
            if (savedRecord > 0)
            {
                mainForm.ShowReport(savedRecord, true);
            }
            else
            {
                mainForm.UIShowHome();
            }
        }

        #endregion

        private void StopTimer()
        {
            if (tmrStep != null)
            {
                tmrStep.Stop();
                tmrStep.Dispose();
                tmrStep = null;
            }
        }

        private void tmrStep_Tick(object sender, EventArgs e)
        {
            if (procedure == null)
                return;

            // Paused while the step runs: device requests may take a while
            tmrStep.Stop();
            try
            {
                UpdateGraphs();
                ProcessStep(procedure.Current);
            }
            catch (Exception ex)
            {
                Misc.LogError("Test procedure", ex.Message);
            }
            if (tmrStep != null && procedure != null && procedure.Started)
                tmrStep.Start();
        }

        /// <summary>
        /// One pass of the current step. A step starts on its first pass (State IDLE): its clock
        /// starts and the device request it names is sent.
        /// </summary>
        private void ProcessStep(TestStep step)
        {
            if (step == null)
            {
                procedure.Finish();
                return;
            }

            if (step.State == TestStepState.IDLE)
            {
                step.SecElapsed = 0;
                frozenElapsed = -1;
                if (!StartStep(step))
                    return;
                step.State = TestStepState.STARTED;
            }

            GasBenchDataType data = meter.GasData;
            bool next = nextPressed;
            nextPressed = false;

            switch (step.Value)
            {
                case TestStepType.Warmup:
                    ShowDeviceInstruction(step, "Analyser warming up");
                    if (step.SecElapsed >= 1 && !meter.GasStatus.WarmingUp)
                        procedure.Increment();
                    break;

                case TestStepType.ConnectionCheck:
                    if (meter.IsConnected())
                        procedure.Increment();
                    break;

                case TestStepType.FaultCheck:
                    if (meter.GasErrors.GasBench_Err || meter.GasErrors.GasChannel_Err || meter.GasErrors.GasEeprom_Err)
                    {
                        StepFailed(string.Join("\r\n", meter.GasErrors.ToArray()));
                    }
                    else
                    {
                        procedure.Increment();
                    }
                    break;

                case TestStepType.Configuring:
                    procedure.Increment();
                    break;

                case TestStepType.Zeroing:
                    DeviceStep(step, meter.GasStatus.Zeroing, meter.GasErrors.ZeroTest_Err, "Zeroing failed.");
                    break;

                case TestStepType.Zeroing2:
                    DeviceStep(step, meter.GasStatus.ZeroSmoke, false, "");
                    break;

                case TestStepType.LeakCheck:
                    DeviceStep(step, meter.GasStatus.LeakTest, meter.GasErrors.LeakTest_Err, "Leak test failed.");
                    break;

                case TestStepType.HcCheck:
                case TestStepType.HcHangupCheck:
                    DeviceStep(step, meter.GasStatus.HCTest, meter.GasErrors.HCTest_Err, "HC residue check failed.");
                    break;

                case TestStepType.WeeklyCheck:
                    DeviceStep(step, meter.GasStatus.WeeklyCheck, meter.GasErrors.WeeklyCheck_Err, "Weekly check failed.");
                    break;

                case TestStepType.RpmCheck:
                case TestStepType.RpmWait:
                    // The engine must turn; a manual RPM source is confirmed with Next
                    if ((!test.IsRpmManual() && data.Rpm > 0) || next)
                        procedure.Increment();
                    else
                        TimedStep(step);
                    break;

                case TestStepType.OilTempCheck:
                case TestStepType.OilTempWait:
                    if (test.Meas.OilTempInitalValue == -100)
                        test.Meas.OilTempInitalValue = data.Oil;
                    if (OilTempReached(data) || next)
                    {
                        procedure.Increment();
                    }
                    else
                    {
                        mainForm.lTestProcInstruction.Text = step.Title + "\r\n" + StepText(step, step.Description2);
                        TimedStep(step);
                    }
                    break;

                case TestStepType.SmokeLevelCheck:
                case TestStepType.SmokeLevelCheck2:
                    // The examiner judges the exhaust smoke on Next
                    if (next)
                    {
                        GTSmokeType seen = (Misc.MsgBox("Is the exhaust smoke level normal?", MsgBoxStyle.YesNo | MsgBoxStyle.Question) == MsgBoxResult.Yes)
                                           ? GTSmokeType.NORMAL : GTSmokeType.NOT_NORMAL;
                        if (step.Value == TestStepType.SmokeLevelCheck)
                            test.SmokeCheck1 = seen;
                        else
                            test.SmokeCheck2 = seen;
                        procedure.Increment();
                    }
                    break;

                case TestStepType.RemoveOilTempProbeIfHigh:
                    if (!OilTempReached(data) || next)
                        procedure.Increment();
                    break;

                case TestStepType.Calculate:
                    if (test.TestStatus == GTTestStatus.RUNNING)
                        test.TestStatus = GTTestStatus.COMPLETE;
                    test.Duration = (UInt32)(DateTime.Now - testStart).TotalSeconds;
                    test.Meas.OilTempFinalValue = data.Oil;
                    test.Meas.FinalData = new GTGasData(data);
                    test.Meas.SmokeData.StopSampling();
                    // A smoke test is judged on its readings' means, copied into the fields Calculate reads
                    if (test.Method == GTMethod.SmokeTest)
                    {
                        test.Meas.SmokeData.Calculate();
                        test.MapSmokeDataToGasVars();
                    }
                    test.Calculate(settings);
                    procedure.Increment();
                    break;

                case TestStepType.SaveTest:
                    test.TestNumber = (UInt32)(mainForm.gasDb.TotalRecords + 1);
                    savedRecord = mainForm.gasDb.WriteRecord(test);
                    if (savedRecord <= 0)
                    {
                        savedRecord = 0;
                        Misc.DisplayErrorMsg("Failed to save the test record.");
                    }
                    // The VOSA gas interface offers the last gas test to the MOT computer
                    if (mainForm.getGasServer() != null && test.Method != GTMethod.Smoke)
                        mainForm.getGasServer().SetNewTest(test);
                    // and the VOSA smoke interface sends a finished smoke test's results to it
                    if (mainForm.getSmokeServer() != null && test.Method == GTMethod.Smoke)
                        mainForm.getSmokeServer().SendTestData(test);
                    procedure.Increment();
                    break;

                case TestStepType.PrintThermalOfficial:
                    PrintThermal(ThermalReportType.GASTEST_PRINTCOPY_STATION);
                    procedure.Increment();
                    break;

                case TestStepType.PrintThermalClient:
                    PrintThermal(ThermalReportType.GASTEST_PRINTCOPY_CUSTOMER);
                    procedure.Increment();
                    break;

                case TestStepType.DisplayReport:
                    meter.Pump = false;
                    procedure.Finish();
                    break;

                default:
                    if (IsPrompt(step.Value))
                    {
                        // Prompts wait for Next; one with a limit shows the engine speed check
                        CheckRpm(step, data);
                        if (next)
                            procedure.Increment();
                    }
                    else
                    {
                        MeasureStep(step, data);
                    }
                    break;
            }
        }

        /// <summary>
        /// First pass of a step: sends the request its type names. A request the device refuses
        /// is sent again on the next pass.
        /// </summary>
        private bool StartStep(TestStep step)
        {
            switch (step.Value)
            {
                case TestStepType.Configuring:
                    meter.FuelType = test.Vehicle.fuel;
                    meter.Pump = true;
                    return true;
                case TestStepType.Zeroing:
                    return meter.ReqPerformZeroing() == GasCode.Success;
                case TestStepType.Zeroing2:
                    return meter.ReqPerformZeroSmoke() == GasCode.Success;
                case TestStepType.LeakCheck:
                    return meter.ReqPerformLeakTest() == GasCode.Success;
                case TestStepType.HcCheck:
                case TestStepType.HcHangupCheck:
                    return meter.ReqPerformHCTest() == GasCode.Success;
                case TestStepType.WeeklyCheck:
                    return meter.ReqPerformWeeklyCheck() == GasCode.Success;
            }
            return true;
        }

        /// <summary>
        /// A device procedure runs while its status bit is set; it is done once the bit has
        /// cleared, and failed when its error bit is set then.
        /// </summary>
        private void DeviceStep(TestStep step, bool running, bool failed, string failMsg)
        {
            ShowDeviceInstruction(step, step.Description);
            if (step.SecElapsed < 2 || running)
                return;
            if (failed)
                StepFailed(failMsg);
            else
                procedure.Increment();
        }

        /// <summary>
        /// A failed check aborts the test; it is still calculated and recorded.
        /// </summary>
        private void StepFailed(string msg)
        {
            Misc.DisplayErrorMsg(msg);
            procedure.Cancel();
        }

        private void ShowDeviceInstruction(TestStep step, string fallback)
        {
            string text = meter.GasStatus.InstructionString;
            if (string.IsNullOrEmpty(text))
                text = fallback;
            mainForm.lTestProcInstruction.Text = step.Title + "\r\n" + text;
            mainForm.lTestProcCountDown.Text = meter.GasStatus.Countdown;
        }

        private bool OilTempReached(GasBenchDataType data)
        {
            GTLimit oil = test.Limits.FastIdle.Oil;
            if (test.procedureManager != null && test.procedureManager.Current != null &&
                test.procedureManager.Current.Limit.enabled && test.procedureManager.Current.Limit.MinLimit != GTLimit.UNDEFINED)
                oil = test.procedureManager.Current.Limit;
            return oil.MinLimit == GTLimit.UNDEFINED || data.Oil >= oil.MinLimit;
        }

        /// <summary>
        /// A step that only counts down goes on when its countdown has run out.
        /// </summary>
        private void TimedStep(TestStep step)
        {
            if (!step.Countdown.enabled)
                return;
            long left = step.Countdown.maxValue - step.SecElapsed;
            mainForm.lTestProcCountDown.Text = Math.Max(0, left).ToString();
            if (left <= 0)
                procedure.Increment();
        }

        /// <summary>
        /// Timed steps: the countdown runs while the engine speed is within the step's limit; out
        /// of range it carries on (None), holds (Freeze) or starts again with the samples
        /// (Reset). Readings are taken as the step's SampleConfig says, into the measurement its
        /// type stands for; the sampling cycle of smoke steps repeats its block of steps.
        /// </summary>
        private void MeasureStep(TestStep step, GasBenchDataType data)
        {
            bool inRange = CheckRpm(step, data);

            if (!inRange && step.RpmOutOfRangeSec >= 1)
            {
                if (step.Countdown.outOfRangeType == OutOfRangeMethod.Reset)
                {
                    step.SecElapsed = 0;
                    window = null;
                    peakWindows = 0;
                }
                else if (step.Countdown.outOfRangeType == OutOfRangeMethod.Freeze)
                {
                    if (frozenElapsed < 0)
                        frozenElapsed = step.SecElapsed;
                    step.SecElapsed = frozenElapsed;
                    return;
                }
            }
            frozenElapsed = -1;

            Sample(step, data);

            if (!step.Countdown.enabled)
            {
                NextOrCycle(step);
                return;
            }

            long left = step.Countdown.maxValue - step.SecElapsed;
            mainForm.lTestProcCountDown.Text = Math.Max(0, left).ToString();
            if (left <= 0)
            {
                EndSample(step);
                NextOrCycle(step);
            }
        }

        private void NextOrCycle(TestStep step)
        {
            TestStepCycle cycle = step.Cycle;
            if (cycle.Enabled && step.Value == cycle.finalStep)
            {
                cycle.Increment();
                if (cycle.Index < cycle.Count)
                {
                    procedure.Jump(cycle.initStep);
                    return;
                }
            }
            procedure.Increment();
        }

        /// <summary>
        /// Engine speed against the step's limit; a manual RPM source is not checked. Out of range
        /// starts the step's out-of-range clock and says so.
        /// </summary>
        private bool CheckRpm(TestStep step, GasBenchDataType data)
        {
            TestStepLimit limit = step.Limit;
            if (!limit.enabled || test.IsRpmManual())
                return true;

            bool inRange = (limit.MinLimit == GTLimit.UNDEFINED || data.Rpm >= limit.MinLimit) &&
                           (limit.MaxLimit == GTLimit.UNDEFINED || data.Rpm <= limit.MaxLimit);
            if (inRange)
            {
                step.RpmOutOfRangeClear();
                mainForm.lTestProcInstruction.Text = step.Title + "\r\n" + StepText(step, step.Description2);
            }
            else
            {
                step.RpmOutOfRangeSet();
                mainForm.lTestProcInstruction.Text = step.Title + "\r\n" + StepText(step, step.Description) +
                    "\r\nEngine speed " + data.Rpm.ToString("0") + " rpm is out of range";
            }
            return inRange;
        }

        /// <summary>
        /// The measurement a sampling step fills.
        /// </summary>
        private GTGasData Target(TestStepType type)
        {
            switch (type)
            {
                case TestStepType.InitIdleTest:
                    return test.Meas.InitData;
                case TestStepType.IdleTest:
                case TestStepType.IdleTest2:
                case TestStepType.EuSmokeIdleTest:
                    return test.Meas.IdleData;
                case TestStepType.FastIdleTest:
                case TestStepType.HcFastIdle:
                    return test.Meas.FastIdle1Data;
                case TestStepType.FastIdleTest2:
                    return test.Meas.FastIdle2Data;
            }
            return null;
        }

        /// <summary>
        /// AvgOverall averages every reading of the first duration seconds; SegmentedAvg, from
        /// duration seconds on, keeps the average of the last whole window of averageWindow
        /// seconds; PeakValue takes the highest gas values of the averageWindow-second averages
        /// within duration seconds (0: the whole step) and the mean of the rest.
        /// </summary>
        private void Sample(TestStep step, GasBenchDataType data)
        {
            if (step.Value == TestStepType.EuSmokeSampling)
            {
                test.Meas.SmokeData.Sample(step.Cycle.Index, data);
            }

            TestStepSampleConfig cfg = step.SampleConfig;
            GTGasData target = Target(step.Value);
            if (target == null || cfg.method == TestStepSampleMethod.None)
                return;

            long sec = step.SecElapsed;
            test.Meas.Samples.Add(new GTGasData(data));

            switch (cfg.method)
            {
                case TestStepSampleMethod.AvgOverall:
                    if (window == null)
                    {
                        target.ResetAverage();
                        window = target;
                    }
                    if (cfg.duration <= 0 || sec < cfg.duration)
                        target.UpdateAveragePoint(data);
                    break;

                case TestStepSampleMethod.SegmentedAvg:
                    if (sec < cfg.duration)
                        break;
                    if (window == null)
                    {
                        window = new GTGasData();
                        window.ResetAverage();
                    }
                    window.UpdateAveragePoint(data);
                    if (window.GetSumTimeSoFar() >= Math.Max(1, cfg.averageWindow))
                    {
                        window.CalculateAverage();
                        CopyData(window, target);
                        window = null;
                    }
                    break;

                case TestStepSampleMethod.PeakValue:
                    if (cfg.duration > 0 && sec >= cfg.duration)
                        break;
                    if (window == null)
                    {
                        window = new GTGasData();
                        window.ResetAverage();
                        if (peakWindows == 0)
                            target.Clear();
                    }
                    window.UpdateAveragePoint(data);
                    if (window.GetSumTimeSoFar() >= Math.Max(1, cfg.averageWindow))
                    {
                        window.CalculateAverage();
                        target.UpdatePeakOnly(window, data, null);
                        peakWindows++;
                        window = null;
                    }
                    break;
            }
        }

        /// <summary>
        /// Closes the step's sampling: the overall average is worked out, peak sampling turns its
        /// sums into means.
        /// </summary>
        private void EndSample(TestStep step)
        {
            TestStepSampleConfig cfg = step.SampleConfig;
            GTGasData target = Target(step.Value);
            if (target == null)
                return;

            switch (cfg.method)
            {
                case TestStepSampleMethod.AvgOverall:
                    target.CalculateAverage();
                    break;
                case TestStepSampleMethod.PeakValue:
                    if (peakWindows > 0)
                    {
                        target.Afr /= peakWindows;
                        target.Pef /= peakWindows;
                        target.Rpm /= peakWindows;
                        target.O2 /= peakWindows;
                        target.Oil /= peakWindows;
                        target.Lambda /= peakWindows;
                        if (target.counter > 0)
                            target.MeanSmoke = target.Dummy / target.counter;
                    }
                    break;
            }
        }

        private static void CopyData(GTGasData from, GTGasData to)
        {
            to.SmokeItems = from.SmokeItems;
            to.Opacity.val = from.Opacity.val;
            to.IsValid = 1;
            to.TimeStamp = DateTime.Now.ToOADate();
        }

        /// <summary>
        /// Steps that wait for the user to do something and press Next.
        /// </summary>
        private static bool IsPrompt(TestStepType type)
        {
            switch (type)
            {
                case TestStepType.RunEngine:
                case TestStepType.InsertGasProbe:
                case TestStepType.EuInsertSmokeProbe:
                case TestStepType.RemoveGasProbe:
                case TestStepType.RemoveRPMProbe:
                case TestStepType.RemoveOilTempProbe:
                case TestStepType.RemoveOilTempProbeIfHigh:
                case TestStepType.EuSmokeRemoveOilProbe:
                case TestStepType.OilLevelCheck:
                case TestStepType.OilTempPrompt:
                case TestStepType.RpmPrompt:
                case TestStepType.RpmCheck:
                case TestStepType.OilTempCheck:
                case TestStepType.EngineConditionCheck:
                case TestStepType.SmokeLevelCheck:
                case TestStepType.SmokeLevelCheck2:
                case TestStepType.EuSmokeRecheckConnection:
                case TestStepType.EuSmokeFasTest:
                case TestStepType.EuSmokeZeroDrift:
                case TestStepType.PrintThermalPromptMore:
                    return true;
            }
            return false;
        }

        /// <summary>
        /// $1 and $2 in a step's text stand for its engine speed limits, # for its countdown.
        /// </summary>
        private static string StepText(TestStep step, string text)
        {
            if (text == null)
                return "";
            return text.Replace("$1", step.Limit.MinLimit.ToString("0"))
                       .Replace("$2", step.Limit.MaxLimit.ToString("0"))
                       .Replace("#", step.Countdown.maxValue.ToString());
        }

        private void PrintThermal(ThermalReportType type)
        {
            ThermalReport report = test.GenerateThermalReport(type, settings);
            if (report == null)
                return;
            foreach (string line in report.ToLines(true))
            {
                meter.ReqPrintLine(line);
            }
        }

        #region Graphs

        /// <summary>
        /// One graph per reading on panTestProcGraphs (smoke on panTestProcSmokeData for smoke
        /// tests): a value box, a limit box and the trend.
        /// </summary>
        private void CreateGraphs()
        {
            graphs.Clear();
            mainForm.panTestProcGraphs.Controls.Clear();
            mainForm.panTestProcSmokeData.Controls.Clear();

            bool smoke = (test.Method == GTMethod.SmokeTest);
            Panel panel = smoke ? mainForm.panTestProcSmokeData : mainForm.panTestProcGraphs;
            List<GasFields> fields = new List<GasFields>();
            if (smoke)
            {
                fields.Add(GasFields.OPACITY);
                fields.Add(GasFields.RPM);
                fields.Add(GasFields.OIL);
            }
            else
            {
                fields.Add(settings.coAsPpm ? GasFields.COASPPM : GasFields.COCOR);
                fields.Add(GasFields.HC);
                fields.Add(GasFields.CO2);
                fields.Add(GasFields.O2);
                if (test.Meter.meterModel == DEV_MODELTYPE.FIVEGAS)
                    fields.Add(GasFields.NOX);
                fields.Add(GasFields.RPM);
                if (test.Method == GTMethod.Combo)
                    fields.Add(GasFields.OPACITY);
            }

            Color[] colors = { Color.Blue, Color.Red, Color.Green, Color.DarkOrange, Color.Purple, Color.Black, Color.Brown };
            int rowHeight = panel.Height / fields.Count;
            for (int i = 0; i < fields.Count; i++)
            {
                PictureBox text = new PictureBox();
                text.SetBounds(0, i * rowHeight, 250, rowHeight - 4);
                PictureBox limitbox = new PictureBox();
                limitbox.SetBounds(252, i * rowHeight, 130, rowHeight - 4);
                ZedGraphControl graph = new ZedGraphControl();
                graph.SetBounds(384, i * rowHeight, panel.Width - 386, rowHeight - 4);
                panel.Controls.Add(text);
                panel.Controls.Add(limitbox);
                panel.Controls.Add(graph);

                GraphElement g = new GraphElement(fields[i], colors[i % colors.Length], graph, text, limitbox);
                g.UpdateLimits(test, settings);
                graphs.Add(g);
            }

            mainForm.panTestProcGraphs.Visible = !smoke;
            mainForm.panTestProcSmokeData.Visible = smoke;
        }

        private void UpdateGraphs()
        {
            GasBenchDataType data = meter.GasData;
            test.Meas.LiveData = new GTGasData(data);
            foreach (GraphElement g in graphs)
            {
                g.AddPoint(data, settings);
                g.Refresh();
                // The boxes are drawn into their images; show the new ones
                g.text.Invalidate();
                g.limitbox.Invalidate();
            }
        }

        #endregion
    }
}
