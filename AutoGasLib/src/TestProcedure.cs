/*
 * Builds and steps through an ordered list of exhaust-test steps. A TestProcedure keeps TestStep
 * objects, one per TestStepType when added through AddStep, and an index cursor. Jump, Increment
 * and Decrement move the cursor; each move resets the entered step and raises OnStepChange. Start,
 * Finish and Cancel only set three flags and raise their own events; they do not run any step. The
 * static GenerateProcedure assembles a full sequence from settings and the test type, and several
 * of its helpers also rewrite limits, triggers and the RPM source on the GasTestType passed in.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;


namespace AutoGasLib
{
    /// <summary>
    /// Holds the step list and the cursor into it. The cursor is -1 only while no step has been
    /// appended; the first append through AddStep moves it to 0. Current, Previous and Next return
    /// null instead of throwing when the cursor is out of range.
    /// </summary>
    public class TestProcedure
    {
        /// <summary>
        /// Handler types for the four events below. OnStepChange receives the step left and the
        /// step entered; either can be null, for example when Start runs while the cursor was -1.
        /// </summary>
        public delegate void EventOnTestStart();
        public delegate void EventOnTestFinish();
        public delegate void EventOnTestCancel();
        public delegate void EventOnStepChange(TestStep lastStep, TestStep newStep);

        private string title;
        private string description;

        /// <summary>
        /// Only Start, Finish and Cancel change these flags. They are separate booleans, so Cancel
        /// can leave isCancelled true while isStarted is still true.
        /// </summary>
        private bool isStarted;
        private bool isCancelled;
        private bool isFinished;

        /// <summary>
        /// Ordered steps. FindStep returns the first match by type, and AddStep never appends a
        /// second step of a type already present.
        /// </summary>
        private List<TestStep> steps;
        /// <summary>
        /// Cursor into steps. RemoveStep adjusts it only when the removed step was the current one,
        /// and Steps hands out the list itself, so Current, Previous and Next re-check bounds on
        /// every read.
        /// </summary>
        private int index;

        /// <summary>
        /// Each event is invoked directly on the calling thread, and only when a handler is
        /// attached.
        /// </summary>
        public event EventOnTestStart OnTestStart;
        public event EventOnTestFinish OnTestFinish;
        public event EventOnTestCancel OnTestCancel;
        public event EventOnStepChange OnStepChange;

        // Gas test im test procedure pdf/audits
        private const float GASTEST_AU_LIMIT_RPM_IDLE_MIN = 450f;
        /// <summary>
        /// RPM windows in rpm: idle 450 to 1500 and fast idle 2150 to 2850, the same for both
        /// groups. AppendStepsEuSmokeTest writes the smoke pair into the test limits.
        /// AppendStepsEuBasicEmission uses the AU idle pair and sets its fast-idle window from
        /// literals.
        /// </summary>
        private const float GASTEST_AU_LIMIT_RPM_IDLE_MAX = 1500f;
        private const float GASTEST_AU_LIMIT_RPM_FIDLE_MIN = 2150f;
        private const float GASTEST_AU_LIMIT_RPM_FIDLE_MAX = 2850f;
        private const float GASTEST_SMOKE_LIMIT_RPM_IDLE_MIN = 450f;
        private const float GASTEST_SMOKE_LIMIT_RPM_IDLE_MAX = 1500f;
        private const float GASTEST_SMOKE_LIMIT_RPM_FIDLE_MIN = 2150f;
        private const float GASTEST_SMOKE_LIMIT_RPM_FIDLE_MAX = 2850f;
        /// <summary>
        /// Both are absorption figures that reach the test only after Units.GetOpacity with
        /// Units.EOPL_215_UNFILTERED. The first becomes the idle and fast-idle smoke MaxLimit, and
        /// the second becomes the smoke trigger value.
        /// </summary>
        private const float SMOKETEST_PASSFAIL_LIMIT_ABSORPTION = 2.5f;
        private const float SMOKE_TRIG_LEVEL_ABSORPTION = 0.2f;
        public TestProcedure()
        {
            // Leaves the title and description empty.
            this.Init();
        }
        public TestProcedure(string title, string description)
        {
            // Init must run first because it blanks the title and description. Assigning them
            // before it would lose the arguments.
            this.Init();

            this.title = title;
            this.description = description;
        }

        /// <summary>
        /// Puts the object into its empty state: no steps, cursor -1 and all three flags false.
        /// Only the constructors call it, so an existing procedure cannot be cleared through this
        /// class.
        /// </summary>
        private void Init()
        {
            this.steps = new List<TestStep>();
            this.index = -1;

            this.title = "";
            this.description = "";

            this.isStarted = false;
            this.isCancelled = false;
            this.isFinished = false;
        }

        public string Title
        {
            get
            {
                return this.title;
            }

            set
            {
                this.title = value;
            }
        }

        public string Description
        {
            get
            {
                return this.description;
            }

            set
            {
                this.description = value;
            }
        }

        /// <summary>
        /// Read-only. The cursor changes only through Jump, Increment, Decrement and Start, and
        /// through the adjustments in AddStep and RemoveStep.
        /// </summary>
        public int Index
        {
            get
            {
                return this.index;
            }
        }

        /// <summary>
        /// Rewinds the current step's elapsed seconds, sets its state back to IDLE and clears its
        /// RPM out-of-range record, so a step entered again starts fresh. It reads Current without
        /// a null check, so callers must already have put the cursor on an existing step, as Jump,
        /// Increment and Decrement do.
        /// </summary>
        private void ResetStartTime()
        {
            this.Current.SecElapsed = 0;
            this.Current.State = TestStepState.IDLE;
            this.Current.RpmOutOfRangeClear();
        }

        /// <summary>
        /// Moves the cursor to the first step of the given type. If there is none, it returns null
        /// and leaves the cursor, the steps and the events untouched. Otherwise the order is fixed:
        /// remember the old step, move, reset the new step, then notify with both.
        /// </summary>
        public TestStep Jump(TestStepType type)
        {
            int idx = FindStep(type);

            if (idx != -1)
            {
                TestStep lastStep = this.Current;

                this.index = idx;
                this.ResetStartTime();
                this.NotifyChange(lastStep, this.Current);
                return this.Current;
            }

            return null;
        }
        /// <summary>
        /// Adds a step with no message; the two-argument overload holds the rules on duplicates.
        /// </summary>
        public TestStep AddStep(TestStepType type)
        {
            return AddStep(type, null);
        }

        /// <summary>
        /// Returns the step for this type, creating it at the end of the list only if none exists
        /// yet. For a type already present, message is ignored and the existing step keeps its
        /// place, so later property writes by the caller go to that earlier step. For example,
        /// adding Warmup twice leaves one step, and the second call returns the first one.
        /// </summary>
        public TestStep AddStep(TestStepType type, string message)
        {
            TestStep step;
            int index = FindStep(type);

            if (index != -1)
            {
                step = this.steps[index];
            }
            else
            {
                step = new TestStep(type, message);
                this.steps.Add(step);

                // The first appended step makes the cursor valid; later appends leave the cursor
                // where it is.
                if (this.index == -1)
                {
                    this.index = 0;
                }
            }

            return step;
        }
        /// <summary>
        /// Linear search on each step's Value. It returns the index of the first match, or -1 when
        /// nothing matches or the list is empty.
        /// </summary>
        public int FindStep(TestStepType type)
        {
            for (int i = 0; i < this.steps.Count; i++)
            {
                if (this.steps[i].Value == type)
                {
                    return i;
                }
            }

            return -1;
        }
        /// <summary>
        /// Combines FindStep and GetStep; null means there is no step of that type.
        /// </summary>
        public TestStep FindStepObject(TestStepType type)
        {
            int idx = this.FindStep(type);

            if (idx < 0)
            {
                return null;
            }

            return this.GetStep(idx);
        }
        /// <summary>
        /// Bounds-checked lookup. Any index below 0, or at or past Count, gives null instead of an
        /// exception.
        /// </summary>
        public TestStep GetStep(int index)
        {
            if (index >= 0 && index < this.steps.Count)
            {
                return this.steps[index];
            }

            return null;
        }
        /// <summary>
        /// Removes the first step of the given type and does nothing if there is none. The cursor
        /// steps back only when it pointed at the removed step and was above 0. Removing an earlier
        /// step leaves index unchanged. Example: with steps A, B, C and index 2, removing A leaves
        /// index 2 past the new end, so Current returns null.
        /// </summary>
        public void RemoveStep(TestStepType type)
        {
            int idx = FindStep(type);

            if (idx != -1)
            {
                this.steps.RemoveAt(idx);

                if (this.index == idx)
                {
                    if (this.index > 0)
                    {
                        this.index--;
                    }
                }
            }
        }

        /// <summary>
        /// Raises OnStepChange only when a handler is attached. Callers invoke it after the cursor
        /// has moved, so handlers already see the new step through Current.
        /// </summary>
        private void NotifyChange(TestStep last, TestStep current)
        {
            if (this.OnStepChange != null)
            {
                this.OnStepChange(last, current);
            }
        }

        /// <summary>
        /// Acts only when not already started, so a second call does nothing until Finish clears
        /// isStarted. It rewinds the cursor to 0, clears the finished and cancelled flags, raises
        /// OnTestStart, then raises OnStepChange with the previous and first steps. It does not
        /// call ResetStartTime, so the first step's timer and state are left as they were.
        /// </summary>
        public void Start()
        {
            if (this.Started == false)
            {
                // Captured before the rewind so the change event can report where the cursor was.
                // A value of -1 or an out-of-range index gives a null last step.
                int startIndex = this.index;

                this.index = 0;
                this.isStarted = true;
                this.isFinished = false;
                this.isCancelled = false;

                if (this.OnTestStart != null)
                {
                    this.OnTestStart();
                }

                this.NotifyChange(this.GetStep(startIndex), this.GetStep(this.index));
            }
        }
        /// <summary>
        /// Runs once per finish: a repeat call does nothing until Start has reset isFinished. It
        /// clears Started and Cancelled, so a cancelled test afterwards reports only Finished. The
        /// cursor stays where it is.
        /// </summary>
        public void Finish()
        {
            if (this.isFinished == false)
            {
                this.isStarted = false;
                this.isFinished = true;
                this.isCancelled = false;

                if (this.OnTestFinish != null)
                {
                    this.OnTestFinish();
                }
            }
        }
        /// <summary>
        /// Sets the cancelled flag and raises OnTestCancel on every call, even a repeated one or
        /// one made before Start. Started and Finished stay unchanged, and only a later Start or
        /// Finish that actually acts clears the flag again.
        /// </summary>
        public void Cancel()
        {
            this.isCancelled = true;

            if (this.OnTestCancel != null)
            {
                this.OnTestCancel();
            }
        }

        public bool Started
        {
            get
            {
                return this.isStarted;
            }
        }
        public bool Cancelled
        {
            get
            {
                return this.isCancelled;
            }
        }
        public bool Finished
        {
            get
            {
                return this.isFinished;
            }
        }

        /// <summary>
        /// Step under the cursor. It is null while the cursor is -1, after removals have left it
        /// past the end, or when the list is empty.
        /// </summary>
        public TestStep Current
        {
            get
            {
                if (this.index >= 0 && this.index < this.steps.Count)
                {
                    return this.steps[index];
                }

                return null;
            }
        }
        /// <summary>
        /// Step before the cursor, or null when the cursor is 0 or -1.
        /// </summary>
        public TestStep Previous
        {
            get
            {
                if (this.index - 1 >= 0 && this.index - 1 < this.steps.Count)
                {
                    return this.steps[this.index - 1];
                }

                return null;
            }
        }
        /// <summary>
        /// Step after the cursor, or null when the cursor is on the last step or beyond.
        /// </summary>
        public TestStep Next
        {
            get
            {
                if (this.index + 1 >= 0 && this.index + 1 < this.steps.Count)
                {
                    return this.steps[this.index + 1];
                }

                return null;
            }
        }
        /// <summary>
        /// Advances one step when there is a next one, resetting the entered step and raising
        /// OnStepChange. At the end it changes nothing and raises no event. Either way it returns
        /// Current, so the result alone does not show whether the cursor moved.
        /// </summary>
        public TestStep Increment()
        {
            if (this.index + 1 < this.steps.Count)
            {
                TestStep lastStep = this.Current;

                this.index++;
                this.ResetStartTime();
                this.NotifyChange(lastStep, this.Current);
            }

            return this.Current;
        }
        /// <summary>
        /// Mirror of Increment: at index 0 the cursor stays put and no event is raised.
        /// </summary>
        public TestStep Decrement()
        {
            if (this.index - 1 >= 0)
            {
                TestStep lastStep = this.Current;

                this.index--;
                this.ResetStartTime();
                this.NotifyChange(lastStep, this.Current);
            }

            return this.Current;
        }
        /// <summary>
        /// Returns the live list. Adding or removing through it bypasses AddStep's duplicate check
        /// and RemoveStep's cursor adjustment.
        /// </summary>
        public List<TestStep> Steps
        {
            get
            {
                return this.steps;
            }
        }

        /// <summary>
        /// Assembles a procedure in phases: common setup steps, an optional weekly check, the block
        /// for test.Procedure, then the calculate, save, print and report steps, and finally
        /// removals that depend on method and procedure. Because AddStep keeps one step per type,
        /// the removals can strip steps added by any earlier phase. The append helpers write into
        /// test, so this call also changes the GasTestType passed in.
        /// </summary>
        public static TestProcedure GenerateProcedure(GasSettings settings, GasTestType test)
        {
            // The empty title and description match what Init already sets.
            TestProcedure steps = new TestProcedure("", "");

            // The list order here is the run order; these six steps come before any
            // procedure-specific step.
            steps.AddStep(TestStepType.Warmup);
            steps.AddStep(TestStepType.ConnectionCheck);
            steps.AddStep(TestStepType.FaultCheck);
            steps.AddStep(TestStepType.Configuring);
            steps.AddStep(TestStepType.Zeroing);
            steps.AddStep(TestStepType.LeakCheck);

            // Peformed after zeroing and leak test, before proper testing
            if (Config.IsBuildUK())
            {
                // UK builds add the weekly check for every Combo or SmokeTest method, regardless
                // of settings.
                if (test.Method == GTMethod.Combo || test.Method == GTMethod.SmokeTest)
                {
                    steps.AddStep(TestStepType.WeeklyCheck);
                }
            }
            else if (Config.IsBuildAU())
            {
                // AU builds add it only when the weekly check setting is on, smokeRefFilter is
                // positive and the method involves smoke. Builds that are neither UK nor AU never
                // get this step.
                if (settings.weeklyCheck && settings.smokeRefFilter > 0)
                {
                    if (test.Method == GTMethod.Combo || test.Method == GTMethod.SmokeTest)
                    {
                        steps.AddStep(TestStepType.WeeklyCheck);
                    }
                }
            }

            // Each listed procedure has its own append method. SmokeNonTurbo and SmokeTurbo both
            // end in the same smoke sequence, and any procedure not listed falls to the AU mining
            // sequence.
            switch (test.Procedure)
            {
                case GTProcedure.Visual:
                    AppendStepsEuVisual(settings, test, steps);
                    break;

                case GTProcedure.NonCatalyst:
                    AppendStepsEuNonCatalyst(settings, test, steps);
                    break;

                case GTProcedure.Catalyst:
                    AppendStepsEuCatalyst(settings, test, steps);
                    break;

                case GTProcedure.BasicEmissionTest:
                    AppendStepsEuBasicEmission(settings, test, steps);
                    break;

                case GTProcedure.SmokeVisual:
                    AppendStepsEuSmokeVisual(settings, test, steps);
                    break;

                case GTProcedure.SmokeNonTurbo:
                    AppendStepsEuSmokeNonTurbo(settings, test, steps);
                    break;

                case GTProcedure.SmokeTurbo:
                    AppendStepsEuSmokeTurbo(settings, test, steps);
                    break;

                default:
                    AppendStepsAuMining(settings, test, steps);
                    break;
            }

            // Calculate and SaveTest are appended after every procedure block, so they always
            // follow the measurement steps.
            steps.AddStep(TestStepType.Calculate);

            steps.AddStep(TestStepType.SaveTest);
            // Thermal printing steps are added only outside UK builds, and only for the
            // EuropeanVosa or Combo methods. The three print steps sit between SaveTest and
            // DisplayReport.
            if (!Config.IsBuildUK())
            {
                if (test.Method == GTMethod.EuropeanVosa || test.Method == GTMethod.Combo)
                {
                    steps.AddStep(TestStepType.PrintThermalOfficial);
                    steps.AddStep(TestStepType.PrintThermalClient);
                    steps.AddStep(TestStepType.PrintThermalPromptMore);
                }
            }
            steps.AddStep(TestStepType.DisplayReport);

            // Removals run last so they also reach steps from the common prefix. RemoveStep does
            // nothing for an absent type, such as HcCheck when no block added it. The cursor is
            // still 0 here, and removing steps after it never moves it.
            if (test.Method == GTMethod.SmokeTest)
            {
                steps.RemoveStep(TestStepType.LeakCheck);
                steps.RemoveStep(TestStepType.HcCheck);
            }

            // Catalyst tests drop zeroing and the leak check from the common prefix.
            if (test.Procedure == GTProcedure.Catalyst)
            {
                steps.RemoveStep(TestStepType.Zeroing);
                steps.RemoveStep(TestStepType.LeakCheck);
            }

            // Visual tests drop every prefix step except Warmup, so Warmup and any WeeklyCheck
            // added above lead straight into the visual steps.
            if (test.Procedure == GTProcedure.Visual)
            {
                steps.RemoveStep(TestStepType.ConnectionCheck);
                steps.RemoveStep(TestStepType.FaultCheck);
                steps.RemoveStep(TestStepType.Configuring);
                steps.RemoveStep(TestStepType.Zeroing);
                steps.RemoveStep(TestStepType.LeakCheck);
            }

            return steps;
        }

        /// <summary>
        /// Fallback sequence for procedures without their own block, split by method. The smoke
        /// branch first rewrites test (RPM source, opacity and oil limits, smoke trigger) and then
        /// builds a repeated free-acceleration cycle. Every other method gets a gas sequence of
        /// preludes and timed idle and fast-idle samples whose lengths come from settings.
        /// </summary>
        private static void AppendStepsAuMining(GasSettings settings, GasTestType test, TestProcedure steps)
        {
            TestStep step;

            // Behaves slightly differently to EU procedures
            if (test.Method == GTMethod.SmokeTest)
            {
                // A plain Manual RPM source is changed to ManualPrompt; any other source is left
                // as set.
                if (test.RpmSource == GTRpmType.Manual)
                {
                    test.RpmSource = GTRpmType.ManualPrompt;
                }

                // Unlike AppendStepsEuSmokeTest, this branch sets smoke and oil limits but leaves
                // the RPM windows of test untouched. An oil MinLimit of 60 is written for both
                // idle and fast idle.
                test.Limits.Idle.SmokeOpacity.MaxLimit = (float) Units.GetOpacity(SMOKETEST_PASSFAIL_LIMIT_ABSORPTION, Units.EOPL_215_UNFILTERED);
                test.Limits.Idle.Oil.MinLimit = 60;
                test.Limits.FastIdle.SmokeOpacity.MaxLimit = (float) Units.GetOpacity(SMOKETEST_PASSFAIL_LIMIT_ABSORPTION, Units.EOPL_215_UNFILTERED);
                test.Limits.FastIdle.Oil.MinLimit = 60;

                test.Trigger.smoke.val = (float) Units.GetOpacity(SMOKE_TRIG_LEVEL_ABSORPTION, Units.EOPL_215_UNFILTERED);

                TestStepCycle cycle;
                int nCycles;

                // The cycle count is the only thing the correlation mode changes in this branch.
                if (test.correlation == GTCorrelationMode.SmokeCorrelation)
                {
                    nCycles = 10; // IE Correlation Asks for 10
                }
                else
                {
                    nCycles = 6; // AU Guidelines suggests 6-10
                }
                // One TestStepCycle object is attached to the three sampling steps below, so all
                // three refer to the same instance. It spans EuSmokeFasTest to EuSmokeIdleTest,
                // which are appended in that order with EuSmokeSampling between them.
                cycle = new TestStepCycle();
                cycle.Set(TestStepType.EuSmokeFasTest, TestStepType.EuSmokeIdleTest, nCycles);

                step = steps.AddStep(TestStepType.EuSmokeShowLimits);
                step.Countdown.maxValue = 5;
                step.Countdown.enabled = true;

                step = steps.AddStep(TestStepType.RunEngine, "Start engine and allow to idle");

                // Emission measurement - Smoke opacity and/or HC
                if (settings.testParamSkipOilTempCheck == false)
                {
                    // The oil temperature check and the oil probe removal are left out together
                    // when the skip setting is on.
                    step = steps.AddStep(TestStepType.OilTempCheck, "Ensure the engine is at normal operating temperature");
                    step.Description2 = "Run the engine at fast idle (2000-3000 rpm) until the minimum oil temperature is reached";

                    step = steps.AddStep(TestStepType.EuSmokeRemoveOilProbe);
                }

                step = steps.AddStep(TestStepType.EuInsertSmokeProbe);
                step.Limit.enabled = true;
                step.Description = "Insert the probe as far as possible into the exhaust pipe. Press Next (->) when ready.";

                // Actual test (requests emissions live feed)
                step = steps.AddStep(TestStepType.EuSmokeFasTest);
                step.Description = "FULLY DEPRESS ACCELERATOR, QUICKLY AND CONTINUOUSLY";
                step.Cycle = cycle;

                step = steps.AddStep(TestStepType.EuSmokeSampling);
                step.Countdown.enabled = true;
                step.Countdown.maxValue = 10;
                step.Cycle = cycle;

                // Of the cycle steps, only this idle step receives an RPM window, the test's idle
                // window through SetValue.
                step = steps.AddStep(TestStepType.EuSmokeIdleTest);
                step.Countdown.enabled = true;
                step.Countdown.maxValue = 10;
                step.Limit.SetValue(test.Limits.Idle.Rpm);
                step.Cycle = cycle;

                // Zero drift
                step = steps.AddStep(TestStepType.EuSmokeZeroDrift);
            }
            else
            {
                // Gas branch: the RPM check always runs here, and the oil check is again optional.
                step = steps.AddStep(TestStepType.RunEngine);
                step = steps.AddStep(TestStepType.RpmCheck);

                if (settings.testParamSkipOilTempCheck == false)
                {
                    step = steps.AddStep(TestStepType.OilTempCheck, "Ensure the engine is at normal operating temperature");
                }

                step = steps.AddStep(TestStepType.InsertGasProbe);

                // Each prelude counts down for a time taken from settings with sampling off, and
                // it comes directly before the sampled step that follows it.
                step = steps.AddStep(TestStepType.Prelude);
                step.Countdown.maxValue = settings.testParamPreludeTimeInitIdle;
                step.Countdown.enabled = true;
                step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

                step = steps.AddStep(TestStepType.InitIdleTest);
                step.Countdown.enabled = true;
                // Out-of-range handling is None for the initial idle step, whereas the fast-idle
                // test below uses Reset.
                step.Countdown.outOfRangeType = OutOfRangeMethod.None;
                step.Countdown.maxValue = settings.testResponseTimeInitIdle;
                step.Limit.SetValue(test.Limits.Idle.Rpm);

                //Acutal sampling start point
                if (settings.testParamAverageOrPeak == 0)
                {
                    // A testParamAverageOrPeak of 0 selects AvgOverall; any other value selects
                    // PeakValue with 5 as the third argument. The countdown length is read back
                    // from the step, so maxValue must be set before Setup is called.
                    step.SampleConfig.Setup(TestStepSampleMethod.AvgOverall, step.Countdown.maxValue, 1); // limit * interval * sampletime
                }
                else
                {
                    step.SampleConfig.Setup(TestStepSampleMethod.PeakValue, step.Countdown.maxValue, 5);
                }

                // Same pattern for fast idle: a prelude with its own settings time, then the
                // sampled fast-idle step.
                step = steps.AddStep(TestStepType.SecondPrelude);
                step.Countdown.maxValue = settings.testParamPreludeTimeFastIdle;
                step.Countdown.enabled = true;
                step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

                step = steps.AddStep(TestStepType.FastIdleTest);
                step.Countdown.enabled = true;
                step.Countdown.outOfRangeType = OutOfRangeMethod.Reset;
                step.Countdown.maxValue = settings.testResponseTimeFastIdle;
                step.Limit.SetValue(test.Limits.FastIdle.Rpm);

                //Acutal sampling start point
                if (settings.testParamAverageOrPeak == 0)
                {
                    step.SampleConfig.Setup(TestStepSampleMethod.AvgOverall, step.Countdown.maxValue, 1); // limit * interval * sampletime
                }
                else
                {
                    step.SampleConfig.Setup(TestStepSampleMethod.PeakValue, step.Countdown.maxValue, 5);
                }

                // For Combo we do an extra idle test to get both idle and fastidle
                if (test.Method == GTMethod.Combo)
                {
                    // Combo adds a 10-second unsampled message step and then a second idle sample
                    // after fast idle. This IdleTest always uses PeakValue with zero arguments,
                    // whatever testParamAverageOrPeak says.
                    step = steps.AddStep(TestStepType.IdleTestMsg);
                    step.Title = "Idle Engine";
                    step.Description = "Allow engine to idle naturally";
                    step.Countdown.enabled = true;
                    step.Countdown.maxValue = 10;
                    step.Limit.enabled = false;
                    step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

                    //Acutal sampling start point
                    step = steps.AddStep(TestStepType.IdleTest);
                    step.Countdown.enabled = true;
                    step.Countdown.outOfRangeType = OutOfRangeMethod.None;
                    step.Countdown.maxValue = settings.testResponseTimeIdle;
                    step.Limit.SetValue(test.Limits.Idle.Rpm);
                    step.SampleConfig.Setup(TestStepSampleMethod.PeakValue, 0, 0);
                }
            }
        }

        /// <summary>
        /// Visual-only sequence: a 20-second purge, a 15-second idle speed check, then a smoke
        /// level check. Both timed steps have Limit.enabled set false. GenerateProcedure later
        /// strips most prefix checks for this procedure.
        /// </summary>
        private static void AppendStepsEuVisual(GasSettings settings, GasTestType test, TestProcedure steps)
        {
            TestStep step;

            steps.AddStep(TestStepType.RunEngine, "Start engine and allow to idle");
            steps.AddStep(TestStepType.OilTempCheck, "Ensure the engine is at normal operating temperature");
            // Every EU block makes this same write to test.TempCheckMethod, so a value set by the
            // caller does not survive GenerateProcedure for those procedures.
            test.TempCheckMethod = GTTempCheckType.UNDEF;
            steps.AddStep(TestStepType.RpmCheck);

            // FastIdleTest is new in this sequence, so the message passed here becomes its text;
            // the title and Description2 are then set on the returned step.
            step = steps.AddStep(TestStepType.FastIdleTest, "Raise the engine speed to around 2500 rpm or half the maximum engine speed if this is lower.");
            step.Title = "Engine Purge";
            step.Description2 = "Maintain the engine speed at around 2500 rpm of half the maximum engine speed if this is lower.";
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 20;
            step.Limit.enabled = false;

            step = steps.AddStep(TestStepType.IdleTest, "Allow the engine to return to idle");
            step.Title = "Idle Speed Check";
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 15;
            step.Limit.enabled = false;

            steps.AddStep(TestStepType.SmokeLevelCheck);
        }

        /// <summary>
        /// Smoke visual sequence: two rounds of fast idle, idle and smoke level check. The second
        /// round uses the ...2 step types, because reusing the first-round types would make AddStep
        /// return the first-round steps.
        /// </summary>
        private static void AppendStepsEuSmokeVisual(GasSettings settings, GasTestType test, TestProcedure steps)
        {
            TestStep step;

            // Procedure
            test.TempCheckMethod = GTTempCheckType.UNDEF;
            // RpmSource is forced to ManualPrompt here, so the OBD_Engine test below always passes
            // and RemoveOilTempProbe is always added.
            test.RpmSource = GTRpmType.ManualPrompt;

            step = steps.AddStep(TestStepType.EngineConditionCheck);
            step.Title = "Engine Condition Check";
            step.Description = "Is engine condition satisfactory?";

            if (test.RpmSource != GTRpmType.OBD_Engine)
            {
                steps.AddStep(TestStepType.RemoveOilTempProbe);
            }

            step = steps.AddStep(TestStepType.FastIdleTest);
            step.Title = "Fast Idle";
            step.Description = "Raise engine speed to around 2500rpm or half the maximum engine speed if this is lower.";
            // Derived text: "Raise engine speed to around 2500rpm…" becomes "Maintain engine speed
            // to around 2500rpm…". Replace changes every "Raise", and this text contains one.
            step.Description2 = step.Description.Replace("Raise", "Maintain");
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Countdown.outOfRangeType = OutOfRangeMethod.None;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            step = steps.AddStep(TestStepType.IdleTest);
            step.Description = "Allow the engine to return to idle";
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            steps.AddStep(TestStepType.SmokeLevelCheck);

            // The second round repeats the first with a 10-second fast idle and a 5-second idle,
            // against 10 seconds for the first idle.
            step = steps.AddStep(TestStepType.FastIdleTest2);
            step.Title = "Fast Idle";
            step.Description = "Rapidly increase the RPM to 2500 rpm or half the maximum engine speed if this is lower.";
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Countdown.outOfRangeType = OutOfRangeMethod.None;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            step = steps.AddStep(TestStepType.IdleTest2);
            step.Description = "Allow the engine to return to idle";
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 5;
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            steps.AddStep(TestStepType.SmokeLevelCheck2);
        }

        /// <summary>
        /// Non-turbo and turbo smoke procedures produce identical steps and limits; both forward to
        /// AppendStepsEuSmokeTest.
        /// </summary>
        private static void AppendStepsEuSmokeNonTurbo(GasSettings settings, GasTestType test, TestProcedure steps)
        {
            AppendStepsEuSmokeTest(settings, test, steps);
        }

        private static void AppendStepsEuSmokeTurbo(GasSettings settings, GasTestType test, TestProcedure steps)
        {
            AppendStepsEuSmokeTest(settings, test, steps);
        }
        
        /// <summary>
        /// Full free-acceleration smoke test. It first rewrites test: RPM source, smoke opacity and
        /// oil limits, both RPM windows from the smoke constants, and the smoke trigger. The steps
        /// then cover oil and temperature preparation, an offset check and probe insertion. A cycle
        /// of recheck, free acceleration, sampling and idle follows, and a zero-drift check comes
        /// last.
        /// </summary>
        private static void AppendStepsEuSmokeTest(GasSettings settings, GasTestType test, TestProcedure steps)
        {
            TestStep step;
            TestStepCycle cycle;

            if (test.RpmSource == GTRpmType.Manual)
            {
                test.RpmSource = GTRpmType.ManualPrompt;
            }
            // Limits are written before the steps are built, so the SetValue call on
            // EuSmokeIdleTest below is handed test.Limits.Idle.Rpm after these writes.
            test.Limits.Idle.SmokeOpacity.MaxLimit = (float)Units.GetOpacity(SMOKETEST_PASSFAIL_LIMIT_ABSORPTION, Units.EOPL_215_UNFILTERED);
            test.Limits.Idle.Oil.MinLimit = 60;
            // The idle window becomes 450 to 1500 rpm and fast idle 2150 to 2850 rpm, replacing
            // whatever the caller had set.
            test.Limits.Idle.Rpm.MinLimit = GASTEST_SMOKE_LIMIT_RPM_IDLE_MIN;
            test.Limits.Idle.Rpm.MaxLimit = GASTEST_SMOKE_LIMIT_RPM_IDLE_MAX;
            test.Limits.FastIdle.SmokeOpacity.MaxLimit = (float)Units.GetOpacity(SMOKETEST_PASSFAIL_LIMIT_ABSORPTION, Units.EOPL_215_UNFILTERED);
            test.Limits.FastIdle.Oil.MinLimit = 60;
            test.Limits.FastIdle.Rpm.MinLimit = GASTEST_SMOKE_LIMIT_RPM_FIDLE_MIN;
            test.Limits.FastIdle.Rpm.MaxLimit = GASTEST_SMOKE_LIMIT_RPM_FIDLE_MAX;

            test.Trigger.smoke.val = (float)Units.GetOpacity(SMOKE_TRIG_LEVEL_ABSORPTION, Units.EOPL_215_UNFILTERED);

            int nCycles;

            if (test.correlation == GTCorrelationMode.SmokeCorrelation)
            {
                nCycles = 10; // IE Correlation Asks for 10
            }
            else
            {
                nCycles = 6; // AU Guidelines suggests 6-10
            }
            cycle = new TestStepCycle();
            // Unlike the AU mining cycle, this cycle starts at EuSmokeRecheckConnection rather
            // than EuSmokeFasTest.
            cycle.Set(TestStepType.EuSmokeRecheckConnection, TestStepType.EuSmokeIdleTest, nCycles);

            step = steps.AddStep(TestStepType.EuSmokeShowLimits);
            step.Countdown.maxValue = 5;
            step.Countdown.enabled = true;

            steps.AddStep(TestStepType.OilLevelCheck); // Oil level (dipstick) - UK legacy specific but we keep it
            steps.AddStep(TestStepType.RunEngine, "Start engine and allow to idle");

            steps.AddStep(TestStepType.OilTempPrompt);
            test.TempCheckMethod = GTTempCheckType.UNDEF;

            // A 40-second wait sits between the temperature prompt and the temperature check.
            step = steps.AddStep(TestStepType.OilTempWait);
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 40;

            step = steps.AddStep(TestStepType.OilTempCheck, "Ensure the engine is at normal operating temperature");
            step.Description2 = "Run the engine at fast idle (2000-3000 rpm) until the minimum oil temperature is reached";
            
            // Emission measurement
            if (test.RpmSource != GTRpmType.OBD_Engine)
            {
                // Only an OBD_Engine RPM source leaves out the oil probe removal step.
                step = steps.AddStep(TestStepType.EuSmokeRemoveOilProbe);
            }

            steps.AddStep(TestStepType.Zeroing2); // Offset check (Done first on UK spec, before sampling insert)

            step = steps.AddStep(TestStepType.EuInsertSmokeProbe);
            step.Limit.enabled = true;
            step.Description = "Insert the probe as far as possible into the exhaust pipe. Press Next (->) when ready.";

            // The same cycle object is attached to four steps: RecheckConnection, FasTest,
            // Sampling and IdleTest.
            steps.AddStep(TestStepType.EuSmokeRecheckConnection).Cycle = cycle; // Must be after insert sensor, before FASTest!!!

            step = steps.AddStep(TestStepType.EuSmokeFasTest);
            step.Description = "FULLY DEPRESS ACCELERATOR, QUICKLY AND CONTINUOUSLY";
            step.Cycle = cycle;

            step = steps.AddStep(TestStepType.EuSmokeSampling);
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Cycle = cycle;

            step = steps.AddStep(TestStepType.EuSmokeIdleTest);
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Limit.SetValue(test.Limits.Idle.Rpm);
            step.Cycle = cycle;

            // Zero drift is appended after EuSmokeIdleTest, the end type given to the cycle.
            steps.AddStep(TestStepType.EuSmokeZeroDrift);
        }

        /// <summary>
        /// Non-catalyst sequence: purge, idle speed check, then smoke and HC hang-up checks with
        /// the probe out. Then the probe goes in for an idle emissions sample and, except for CNG,
        /// an HC fast-idle sample. RemoveGasProbe is requested twice, but AddStep returns the same
        /// step both times, so it appears once, at its earlier position.
        /// </summary>
        private static void AppendStepsEuNonCatalyst(GasSettings settings, GasTestType test, TestProcedure steps)
        {
            TestStep step;

            steps.AddStep(TestStepType.RunEngine, "Start engine and allow to idle");
            steps.AddStep(TestStepType.OilTempCheck, "Ensure the engine is at normal operating temperature");
            test.TempCheckMethod = GTTempCheckType.UNDEF;
            steps.AddStep(TestStepType.RpmCheck);

            steps.AddStep(TestStepType.RemoveGasProbe).Limit.enabled = true; // Its to act early on the rpm limit check, its the same Limit object the 2 out of following steps share

            step = steps.AddStep(TestStepType.FastIdleTest);
            step.Title = "Engine Purge";
            step.Description = "Raise the engine speed to around 2500 rpm or half the maximum engine speed if this is lower.";
            step.Description2 = step.Description.Replace("Raise", "Maintain");
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 20;
            step.Limit.enabled = false;
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            // IdleTest2 is used for the idle speed check so that the IdleTest type stays free for
            // the emissions sample below.
            step = steps.AddStep(TestStepType.IdleTest2);
            step.Title = "Idle Speed Check";
            step.Description = "Allow the engine to return to idle";
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 15;
            step.Limit.enabled = false;
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            steps.AddStep(TestStepType.SmokeLevelCheck);
            steps.AddStep(TestStepType.HcHangupCheck);

            step = steps.AddStep(TestStepType.InsertGasProbe);
            step.Limit.enabled = true;
            step.Description = "Insert the probe as far as possible into the exhaust pipe. Press Next (->) when ready.";

            // Emissions measurement step
            // NOTE: When doing 4WD, use Low ratio
            step = steps.AddStep(TestStepType.IdleTest);
            step.Title = "Idle Emissions Check";
            step.Description = "Running idle test";
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 20;
            step.Limit.enabled = false;
            // SegmentedAvg with arguments 5 and 1 over a 20-second countdown, with the RPM limit
            // disabled.
            step.SampleConfig.Setup(TestStepSampleMethod.SegmentedAvg, 5, 1);

            // CNG vehicles skip the HC fast-idle sample. Every other fuel gets a 20-second
            // PeakValue sample whose first argument, 20, matches the countdown.
            if (test.Vehicle.fuel != GTFuelType.CNG)
            {
                step = steps.AddStep(TestStepType.HcFastIdle);
                step.Title = "HC Fast Idle Check";
                step.Description = "Raise engine speed to around 2000rpm";
                step.Description2 = step.Description.Replace("Raise", "Maintain");
                step.Countdown.enabled = true;
                step.Countdown.maxValue = 20;
                step.SampleConfig.Setup(TestStepSampleMethod.PeakValue, 20, 1);
            }

            // RemoveGasProbe already exists from earlier in this method, so this call only changes
            // that step's Description and Limit, and nothing is appended at the end.
            step = steps.AddStep(TestStepType.RemoveGasProbe);
            step.Description = "Remove the exhaust probe from the tailpipe";
            step.Limit.enabled = true;
        }

        /// <summary>
        /// Basic emission test. It sets the idle window from the AU constants and fast idle to a
        /// fixed 2500 to 3000 rpm. It then runs prompts, an HC residue check and timed fast-idle,
        /// catalyst stabilisation and natural-idle phases, each preceded by a 10-second message
        /// step, and ends with probe removal steps.
        /// </summary>
        private static void AppendStepsEuBasicEmission(GasSettings settings, GasTestType test, TestProcedure steps)
        {
            TestStep step;

            // Setup limits
            test.Limits.Idle.Rpm.MinLimit = GASTEST_AU_LIMIT_RPM_IDLE_MIN;
            test.Limits.Idle.Rpm.MaxLimit = GASTEST_AU_LIMIT_RPM_IDLE_MAX;
            // The fast-idle window comes from literals, not from the constants above.
            test.Limits.FastIdle.Rpm.MinLimit = 2500f;
            test.Limits.FastIdle.Rpm.MaxLimit = 3000f;

            steps.AddStep(TestStepType.OilLevelCheck); // Oil level (dipstick) - UK legacy specific but we keep it
            steps.AddStep(TestStepType.RunEngine, "Start engine and allow to idle");
            steps.AddStep(TestStepType.OilTempCheck, "Ensure the engine is at normal operating temperature");
            test.TempCheckMethod = GTTempCheckType.UNDEF;
            steps.AddStep(TestStepType.RpmPrompt); // Use Obd/Commanded so denied or not obd only gives prompt
            steps.AddStep(TestStepType.RpmCheck);
            steps.AddStep(TestStepType.RemoveGasProbe).Limit.enabled = true; // Its to act early on the rpm limit check, its the same Limit object the 2 out of following steps share
            steps.AddStep(TestStepType.HcHangupCheck);

            step = steps.AddStep(TestStepType.HcPassMsg);
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 3;
            step.Title = "HC Residue Check Passed";
            step.Description = "Insert the exhaust gas sampling probe";

            step = steps.AddStep(TestStepType.InsertGasProbe);
            step.Limit.enabled = true;
            step.Description = "Insert the probe as far as possible into the exhaust pipe. Press Next (->) when ready.";

            // Fast idle step from, with 10s response time (Step by step manually)
            step = steps.AddStep(TestStepType.FastIdleMsgManual);
            step.Title = "BET Fast Idle";
            // The "$1", "$2" and "#" markers stay as literal text; nothing in this class fills
            // them in.
            step.Description = "Raise the engine speed between " + "$1" + " and " + "$2" + " rpm for # seconds\r\nWhere available, use the vehicle tachometer to check the engine speed."; // $1 = min, $2 = max
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Countdown.outOfRangeType = OutOfRangeMethod.None;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0); // We gather data next step (15s + 5s segment)

            // Actual fast idle step, auto progress when range is broken
            step = steps.AddStep(TestStepType.FastIdleTest);
            step.Title = "BET Fast Idle";
            step.Description = "Maintain the fast idle speed between " + "$1" + " and " + "$2" + " rpm for # seconds"; // $1 = min, $2 = max
            // Description already starts with "Maintain", so Replace finds no "Raise", and
            // Description2 ends up identical to Description.
            step.Description2 = step.Description.Replace("Raise", "Maintain");
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 30;
            step.Countdown.outOfRangeType = OutOfRangeMethod.Reset;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            // SegmentedAvg with arguments 15 and 5 over a 30-second countdown, with Reset as the
            // out-of-range method.
            step.SampleConfig.Setup(TestStepSampleMethod.SegmentedAvg, 15, 5); // viewstart 15

            // Catalyst Stabilisation for Improved Measurement
            step = steps.AddStep(TestStepType.CatalystStabilisationMsgManual);
            step.Title = "Catalyst Stabilisation";
            step.Description = "Raise the engine speed between " + "$1" + " and " + "$2" + " rpm for # seconds\r\nWhere available, use the vehicle tachometer to check the engine speed."; // $1 = min, $2 = max
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Countdown.outOfRangeType = OutOfRangeMethod.None;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            // The stabilisation step keeps the fast-idle window but collects no samples.
            step = steps.AddStep(TestStepType.CatalystStabilisation);
            step.Title = "Catalyst Stabilisation";
            step.Description = "Maintain the fast idle speed between " + "$1" + " and " + "$2" + " rpm for # seconds"; // $1 = min, $2 = max
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 30;
            step.Countdown.outOfRangeType = OutOfRangeMethod.Reset;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            // Idle range check test
            step = steps.AddStep(TestStepType.IdleTestMsg);
            step.Title = "BET Natural Idle";
            step.Description = "Allow engine to idle naturally";
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Limit.enabled = false;
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            // Idle range check test
            step = steps.AddStep(TestStepType.IdleTest);
            // Natural idle uses the idle window set at the top of this method, 450 to 1500 rpm,
            // with the same 30-second countdown and 15 and 5 sampling arguments as fast idle.
            step.Title = "BET Natural Idle";
            step.Description = "Allow engine to idle naturally for # seconds";
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 30;
            step.Countdown.outOfRangeType = OutOfRangeMethod.Reset;
            step.Limit.SetValue(test.Limits.Idle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.SegmentedAvg, 15, 5); // viewstart 15

            // RemoveGasProbe was added earlier at the RPM check stage, so this call only
            // re-enables that step's limit and appends nothing. The removal steps that follow are
            // new and go at the end.
            steps.AddStep(TestStepType.RemoveGasProbe).Limit.enabled = true;

            // Do not display oil temp probe if we are using obd
            if (test.RpmSource != GTRpmType.OBD_Engine)
            {
                steps.AddStep(TestStepType.RemoveOilTempProbe).Limit.enabled = true;
            }

            // The RPM probe removal is added for every RPM source, including OBD_Engine.
            steps.AddStep(TestStepType.RemoveRPMProbe).Limit.enabled = true;
        }

        /// <summary>
        /// Catalyst sequence: warm-up and RPM checks, probe-out confirmation and an HC residue
        /// message. Then fast idle, up to 180 seconds of additional pre-conditioning, a second fast
        /// idle, catalyst stabilisation, natural idle and probe removal. RemoveGasProbe is
        /// requested three times, but AddStep returns the one step created after RpmWait, so it
        /// appears only there and the later calls rewrite its description and limit.
        /// </summary>
        private static void AppendStepsEuCatalyst(GasSettings settings, GasTestType test, TestProcedure steps)
        {
            TestStep step;
            steps.AddStep(TestStepType.OilLevelCheck); // Oil level (dipstick) - UK legacy specific but we keep it
            steps.AddStep(TestStepType.RunEngine, "Start engine and allow to idle");

            // Warm-Up the engine and load system (if oilcheck doesnt)
            steps.AddStep(TestStepType.OilTempPrompt);
            test.TempCheckMethod = GTTempCheckType.UNDEF;
            // 40-second wait after the temperature prompt.
            step = steps.AddStep(TestStepType.OilTempWait);
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 40;

            steps.AddStep(TestStepType.RpmPrompt); // Use Obd/Commanded so denied or not obd only gives prompt
            steps.AddStep(TestStepType.RpmCheck);

            // Checks if/if not engine is turning
            step = steps.AddStep(TestStepType.RpmWait);
            // RpmWait follows the RPM prompt and check with its own 40-second countdown.
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 40;

            // Connection check variant
            step = steps.AddStep(TestStepType.RemoveGasProbe);
            step.Limit.enabled = true;
            step.Description = "Do not insert exhaust probe at this stage. Remove exhaust probe from the exhaust.";

            // Oil level check
            step = steps.AddStep(TestStepType.OilTempCheck, "Ensure the engine is at normal operating temperature");
            step.Description2 = "Run the engine at fast idle (2000-3000 rpm) until the minimum oil temperature is reached";

            // Emission measurement (op)
            if (test.RpmSource != GTRpmType.OBD_Engine)
            {
                steps.AddStep(TestStepType.RemoveOilTempProbe).Limit.enabled = true;
            }

            // Disconnection check variant
            // Make sure the sensor is removed even though no smoke test is run implicitily
            step = steps.AddStep(TestStepType.RemoveGasProbe);
            // This second request returns the RemoveGasProbe step added a few lines above and sets
            // the same description and limit again. No step is appended, so HcPassMsg directly
            // follows RemoveOilTempProbe or OilTempCheck.
            step.Limit.enabled = true;
            step.Description = "Do not insert exhaust probe at this stage. Remove exhaust probe from the exhaust.";

            step = steps.AddStep(TestStepType.HcPassMsg);
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 3;
            step.Title = "HC Residue Check Passed";
            step.Description = "Insert the exhaust gas sampling probe";

            step = steps.AddStep(TestStepType.InsertGasProbe);
            step.Limit.enabled = true;
            step.Description = "Insert the probe as far as possible into the exhaust pipe. Press Next (->) when ready.";

            // Catalyst stabilisation
            // Fast idle step from, with 10s response time (Step by step manually)
            step = steps.AddStep(TestStepType.FastIdleMsgManual);
            step.Title = "Fast Idle";
            step.Description = "Raise the engine speed between " + "$1" + " and " + "$2" + " rpm for # seconds\r\nWhere available, use the vehicle tachometer to check the engine speed."; // $1 = min, $2 = max
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Countdown.outOfRangeType = OutOfRangeMethod.None;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            // Actual fast idle step, auto progress when range is broken
            step = steps.AddStep(TestStepType.FastIdleTest);
            step.Title = "Fast Idle";
            step.Description = "Maintain the fast idle speed between " + "$1" + " and " + "$2" + " rpm for # seconds"; // $1 = min, $2 = max
            step.Description2 = step.Description.Replace("Raise", "Maintain");
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 30;
            step.Countdown.outOfRangeType = OutOfRangeMethod.Reset;
            step.Limit.enabled = true; // Initially progress when user pressed this to be in range, after that we reset if out of range
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.SegmentedAvg, 15, 5); // viewstart 15

            // Additional pre-conditioning step and step
            step = steps.AddStep(TestStepType.AdditionalPreconditioningMsgManual);
            // Each timed fast-idle phase is preceded by a 10-second message step using the same
            // window, with out-of-range handling None and no sampling.
            step.Title = "Additional Pre-conditioning";
            step.Description = "Raise the engine speed between " + "$1" + " and " + "$2" + " rpm for # seconds\r\nWhere available, use the vehicle tachometer to check the engine speed."; // $1 = min, $2 = max
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Countdown.outOfRangeType = OutOfRangeMethod.None;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            // Additional pre-conditioning runs for up to 180 seconds, collects no samples and uses
            // Freeze rather than the Reset used by the other 30-second steps here.
            step = steps.AddStep(TestStepType.AdditionalPreconditioning);
            step.Title = "Additional Pre-conditioning";
            step.Description = "Maintain the fast idle speed between " + "$1" + " and " + "$2" + " rpm for # seconds"; // $1 = min, $2 = max
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 180;
            step.Countdown.outOfRangeType = OutOfRangeMethod.Freeze;
            step.Limit.enabled = true;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            // Second fast idle test
            step = steps.AddStep(TestStepType.FastIdle2MsgManual);
            step.Title = "Second Fast Idle";
            step.Description = "Raise the engine speed between " + "$1" + " and " + "$2" + " rpm for # seconds\r\nWhere available, use the vehicle tachometer to check the engine speed."; // $1 = min, $2 = max
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Countdown.outOfRangeType = OutOfRangeMethod.None;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            // FastIdleTest2 is a separate type, so the second fast idle gets its own step instead
            // of reconfiguring FastIdleTest.
            step = steps.AddStep(TestStepType.FastIdleTest2);
            step.Title = "Second Fast Idle";
            step.Description = "Maintain the fast idle speed between " + "$1" + " and " + "$2" + " rpm for # seconds"; // $1 = min, $2 = max
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 30;
            step.Countdown.outOfRangeType = OutOfRangeMethod.Reset;
            step.Limit.enabled = true; // Initial indefinite transition to next, next breach to catalyst = reset
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            // Same 15 and 5 segmented sampling as the first fast idle.
            step.SampleConfig.Setup(TestStepSampleMethod.SegmentedAvg, 15, 5);

            // Catalyst Stabilisation for Improved Measurement
            step = steps.AddStep(TestStepType.CatalystStabilisationMsgManual);
            step.Title = "Catalyst Stabilisation";
            step.Description = "Raise the engine speed between " + "$1" + " and " + "$2" + " rpm for # seconds\r\nWhere available, use the vehicle tachometer to check the engine speed."; // $1 = min, $2 = max
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Countdown.outOfRangeType = OutOfRangeMethod.None;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            step = steps.AddStep(TestStepType.CatalystStabilisation);
            step.Title = "Catalyst Stabilisation";
            step.Description = "Maintain the fast idle speed between " + "$1" + " and " + "$2" + " rpm for # seconds"; // $1 = min, $2 = max
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 30;
            step.Countdown.outOfRangeType = OutOfRangeMethod.Reset;
            step.Limit.enabled = true;
            step.Limit.SetValue(test.Limits.FastIdle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.None, 0, 0);

            // Idle range check test
            step = steps.AddStep(TestStepType.IdleTestMsg);
            step.Title = "Natural Idle";
            step.Description = "Allow engine to idle naturally";
            step.Countdown.enabled = true;
            step.Countdown.maxValue = 10;
            step.Limit.enabled = false;

            step = steps.AddStep(TestStepType.IdleTest);
            // Natural idle samples with arguments 30 and 5 over a 30-second countdown with the
            // idle RPM window, unlike the 15 and 5 used by the fast-idle steps.
            step.Countdown.enabled = true;
            step.Title = "Natural Idle";
            step.Description = "Allow engine to idle naturally for # seconds";
            step.Countdown.maxValue = 30;
            step.Limit.enabled = true;
            step.Countdown.outOfRangeType = OutOfRangeMethod.Reset;
            step.Limit.SetValue(test.Limits.Idle.Rpm);
            step.SampleConfig.Setup(TestStepSampleMethod.SegmentedAvg, 30, 5);

            // This third request again returns the earlier RemoveGasProbe step, so the new steps
            // at the end begin with RemoveRPMProbe.
            steps.AddStep(TestStepType.RemoveGasProbe).Limit.enabled = true;
            steps.AddStep(TestStepType.RemoveRPMProbe).Limit.enabled = true; // Good harness handling when this sensor is removed last (before oil temp if high)

            if (test.RpmSource != GTRpmType.OBD_Engine)
            {
                // RemoveOilTempProbeIfHigh receives the fast-idle oil limit through SetValue and
                // is added only when RPM does not come from OBD_Engine; this method does not set
                // that oil limit itself.
                steps.AddStep(TestStepType.RemoveOilTempProbeIfHigh).Limit.SetValue(test.Limits.FastIdle.Oil);
            }
        }
    }
}
