/*
 * Holds the state of one procedure step and derives from it what the user sees. Each text is
 * stored as a nullable override: when the field is null, the getter computes the default from the
 * step type through GetTitle or GetDescription, so setting null clears an override. Two timers are
 * kept as raw DateTime tick counts with -1 meaning "not running". One is the step start, read
 * through SecElapsed. The other is the start of an engine-speed fault, driven by RpmOutOfRangeSet
 * and RpmOutOfRangeClear and read through RpmOutOfRangeSec. The settings objects are created in
 * InitStep, and only Cycle can be replaced afterwards.
 */
using System;

namespace AutoGasLib
{
    /// <summary>
    /// One step of a test procedure: its type, run state, timing, texts and per-step settings.
    /// Title and descriptions fall back to built-in text for the step type unless overridden.
    /// </summary>
    public class TestStep
    {
        /// <summary>
        /// The step type decides the default texts. It is set once in InitStep and Value has no
        /// setter, so a step never changes type.
        /// </summary>
        private TestStepType value;
        /// <summary>
        /// Starts at IDLE; the State setter stores any value without checks or transitions.
        /// </summary>
        private TestStepState state;
        /// <summary>
        /// Start of the step in DateTime.Now ticks, or -1 until the SecElapsed setter has run.
        /// </summary>
        private long startTime;
        private string title;
        private string description;
        private string description2;
        private TestStepCountdown countdown;
        private TestStepLimit limit;
        private TestStepSampleConfig sampleConfig;
        private TestStepCycle cycle;
        /// <summary>
        /// Payload held for callers; this class never reads it, and InitStep resets it to null.
        /// </summary>
        private object data;
        /// <summary>
        /// Tick count when the engine speed first went out of range, or -1 while it is in range.
        /// </summary>
        private long rpmOutOfRangeStart;

        /// <summary>
        /// Title and both descriptions stay null, so all three getters return the defaults for val.
        /// </summary>
        public TestStep(TestStepType val)
        {
            InitStep(val);
        }

        public TestStep(TestStepType val, string description)
        {
            InitStep(val);
            // An empty description is stored as null so the getter falls back to the default text
            // for the step type instead of showing a blank.
            if (description != null &&
                description.Length == 0)
                description = null;
            // A non-empty text is stored as given and also serves Description2 until that is set.
            this.description = description;
        }

        /// <summary>
        /// Shared by both constructors; every settings object is created fresh so Limit,
        /// SampleConfig and Countdown never return null.
        /// </summary>
        private void InitStep(TestStepType val)
        {
            value = val;
            
            state = TestStepState.IDLE;
            // -1 marks "not started"; SecElapsed reports 0 until the setter has been called.
            startTime = -1;
            description = null;
            description2 = null;
            title = null;
            countdown = new TestStepCountdown();
            limit = new TestStepLimit();
            sampleConfig = new TestStepSampleConfig();
            // Created like the other settings objects, but the Cycle setter can replace it later,
            // including with null.
            cycle = new TestStepCycle();
            data = null;
            // -1 makes RpmOutOfRangeSec read 0 and lets the first RpmOutOfRangeSet start the
            // timer.
            rpmOutOfRangeStart = -1;
        }

        public string Title
        {
            get
            {
                // Only null falls through to the default; an empty string set through the setter
                // is returned as is and shows as a blank title.
                if (title != null)
                    return title;
                return GetTitle(value);
            }
            set { title = value; }
        }

        public TestStepState State
        {
            get { return state; }
            set { state = value; }
        }

        /// <summary>
        /// Read-only: the type chosen at construction also keys the default texts.
        /// </summary>
        public TestStepType Value
        {
            get { return value; }
        }

        public TestStepLimit Limit
        {
            get { return limit; }
        }

        public TestStepSampleConfig SampleConfig
        {
            get { return sampleConfig; }
        }

        /// <summary>
        /// Unlike Limit, SampleConfig and Countdown, this object can be replaced, so after a null
        /// is set the getter returns null.
        /// </summary>
        public TestStepCycle Cycle
        {
            get { return cycle; }
            set { cycle = value; }
        }

        /// <summary>
        /// Whole seconds since the start time, truncated. Setting it back-dates the start, e.g.
        /// setting 5 makes the getter return 5 now and 6 a second later.
        /// </summary>
        public long SecElapsed
        {
            get
            {
                // Also covers the -1 "not started" marker.
                if (startTime < 1)
                    return 0;
                // Worked example: a start 25,000,000 ticks ago gives 2.5 seconds, which the cast
                // truncates to 2.
                long ticks = DateTime.Now.Ticks - startTime;
                // DateTime ticks are 100 ns, so 10,000,000 ticks make one second.
                return (long)(ticks / 10000000D);
            }

            // Setting 0 puts the start at the current time and so starts the timer; a larger value
            // back-dates the start by that many seconds.
            set
            {
                // Seconds times 1E7 gives ticks; fractional seconds are kept to tick precision.
                startTime = DateTime.Now.Ticks - (long)(value * 1E7D);
            }
        }

        public string Description
        {
            get
            {
                // An empty string set through this property is not null and comes back as a blank,
                // whereas the constructor turns an empty argument into null.
                if (description != null)
                    return description;  
                return GetDescription(value);
            }

            set
            {
                description = value;
            }
        }

        /// <summary>
        /// Falls back first to the explicit Description, then to the default text for the step
        /// type.
        /// </summary>
        public string Description2
        {
            get
            {
                // Example: with only Description set to "Wait", Description2 returns "Wait". With
                // neither set, it returns the type's default, such as "Zeroing the analyser...
                // Please wait." for Zeroing.
                if (description2 != null)
                    return description2;
                if (description != null)
                    return description;
                return GetDescription(value);
            }

            set
            {
                description2 = value;
            }
        }

        /// <summary>
        /// Read-only; the object created in InitStep is kept for the life of the step.
        /// </summary>
        public TestStepCountdown Countdown
        {
            get { return countdown; }
        }

        /// <summary>
        /// Any object or null; its meaning is left to the code that sets it.
        /// </summary>
        public object Data
        {
            get { return data; }
            set { data = value; }
        }

        /// <summary>
        /// Whole seconds the engine speed has been out of range in this step; 0 while in range.
        /// </summary>
        public long RpmOutOfRangeSec
        {
            get
            {
                if (rpmOutOfRangeStart < 0)
                    return 0;
                // Integer division truncates: 37,000,000 ticks since the first out-of-range call
                // give 3 seconds.
                return (DateTime.Now.Ticks - rpmOutOfRangeStart) / 10000000L;
            }
        }

        /// <summary>
        /// Marks the engine speed out of range; the first call of a run starts the timer.
        /// </summary>
        public void RpmOutOfRangeSet()
        {
            // Later calls while still out of range leave the start alone, so the count keeps
            // growing instead of restarting.
            if (rpmOutOfRangeStart < 0)
                rpmOutOfRangeStart = DateTime.Now.Ticks;
        }

        public void RpmOutOfRangeClear()
        {
            // After this, RpmOutOfRangeSec reads 0 and the next RpmOutOfRangeSet starts a new
            // count from that moment.
            rpmOutOfRangeStart = -1;
        }

        /// <summary>
        /// Default title per step type, for the types the procedures add without a title of their
        /// own; unlisted types get the type name.
        /// </summary>
        public static string GetTitle(TestStepType step)
        {
            // Starts from the enum member's name, so a type with no case below gets its identifier
            // as its title.
            string retval = step.ToString();

            // Each case only replaces retval and none returns early, so the single return at the
            // end serves all of them.
            switch (step)
            {
                case TestStepType.Warmup:
                    retval = "Analyser Warm-up";
                    break;

                case TestStepType.ConnectionCheck:
                    retval = "Connection Check";
                    break;

                case TestStepType.FaultCheck:
                    retval = "Fault Check";
                    break;

                case TestStepType.Configuring:
                    retval = "Configuring";
                    break;

                case TestStepType.Zeroing:
                    retval = "Zeroing";
                    break;

                case TestStepType.Zeroing2:
                    retval = "Smoke Zeroing";
                    break;

                case TestStepType.LeakCheck:
                    retval = "Leak Check";
                    break;

                case TestStepType.HcHangupCheck:
                    retval = "HC Residue Check";
                    break;

                case TestStepType.WeeklyCheck:
                    retval = "Weekly Check";
                    break;

                case TestStepType.OilLevelCheck:
                    retval = "Oil Level Check";
                    break;

                case TestStepType.RunEngine:
                    retval = "Start Engine";
                    break;

                case TestStepType.RpmPrompt:
                    retval = "Connect RPM Probe";
                    break;

                case TestStepType.RpmCheck:
                    retval = "Engine Speed Check";
                    break;

                case TestStepType.RpmWait:
                    retval = "Waiting for Engine Speed";
                    break;

                case TestStepType.OilTempPrompt:
                    retval = "Fit Oil Temperature Probe";
                    break;

                case TestStepType.OilTempWait:
                    retval = "Waiting for Oil Temperature";
                    break;

                case TestStepType.OilTempCheck:
                    retval = "Oil Temperature Check";
                    break;

                case TestStepType.InsertGasProbe:
                    retval = "Insert Exhaust Probe";
                    break;

                case TestStepType.Prelude:
                    retval = "Preparing Idle Test";
                    break;

                case TestStepType.InitIdleTest:
                    retval = "Initial Idle Test";
                    break;

                case TestStepType.SecondPrelude:
                    retval = "Preparing Fast Idle Test";
                    break;

                case TestStepType.FastIdleTest:
                    retval = "Fast Idle Test";
                    break;

                case TestStepType.IdleTest:
                    retval = "Idle Test";
                    break;

                case TestStepType.IdleTest2:
                    retval = "Second Idle Test";
                    break;

                case TestStepType.SmokeLevelCheck:
                    retval = "Smoke Level Check";
                    break;

                case TestStepType.SmokeLevelCheck2:
                    retval = "Second Smoke Level Check";
                    break;

                case TestStepType.RemoveGasProbe:
                    retval = "Remove Exhaust Probe";
                    break;

                case TestStepType.RemoveRPMProbe:
                    retval = "Remove RPM Probe";
                    break;

                // These three oil-probe removal types share one title, although
                // RemoveOilTempProbeIfHigh has a description of its own.
                case TestStepType.RemoveOilTempProbe:
                case TestStepType.RemoveOilTempProbeIfHigh:
                case TestStepType.EuSmokeRemoveOilProbe:
                    retval = "Remove Oil Temperature Probe";
                    break;

                case TestStepType.EuSmokeShowLimits:
                    retval = "Smoke Limits";
                    break;

                case TestStepType.EuInsertSmokeProbe:
                    retval = "Insert Smoke Probe";
                    break;

                case TestStepType.EuSmokeRecheckConnection:
                    retval = "Smoke Probe Check";
                    break;

                // The title names the whole free-acceleration test, while this step's prompt only
                // asks the user to get ready; the measuring is done under EuSmokeSampling.
                case TestStepType.EuSmokeFasTest:
                    retval = "Free Acceleration";
                    break;

                case TestStepType.EuSmokeSampling:
                    retval = "Smoke Sampling";
                    break;

                case TestStepType.EuSmokeIdleTest:
                    retval = "Return to Idle";
                    break;

                case TestStepType.EuSmokeZeroDrift:
                    retval = "Zero Drift Check";
                    break;

                case TestStepType.Calculate:
                    retval = "Calculating Results";
                    break;

                case TestStepType.SaveTest:
                    retval = "Saving Test";
                    break;

                case TestStepType.PrintThermalOfficial:
                    retval = "Print Station Copy";
                    break;

                case TestStepType.PrintThermalClient:
                    retval = "Print Customer Copy";
                    break;

                case TestStepType.PrintThermalPromptMore:
                    retval = "Printed Copies";
                    break;

                case TestStepType.DisplayReport:
                    retval = "Report";
                    break;
            }

            return retval;
        }

        /// <summary>
        /// Default prompt per step type, for the types the procedures add without a description of
        /// their own: a step that waits for the user says what to do and to press Next, a step the
        /// program runs by itself says what it is doing. Unlisted types get "Please wait...".
        /// </summary>
        private static string GetDescription(TestStepType step)
        {
            // Returned for any type with no case below, so a new type shows a neutral wait message
            // rather than nothing.
            string retval = "Please wait...";

            switch (step)
            {
                case TestStepType.Warmup:
                    retval = "Analyser warming up... Please wait.";
                    break;

                case TestStepType.ConnectionCheck:
                    retval = "Checking connection with the analyser... Please wait.";
                    break;

                case TestStepType.FaultCheck:
                    retval = "Checking the analyser for faults... Please wait.";
                    break;

                case TestStepType.Configuring:
                    retval = "Configuring the analyser... Please wait.";
                    break;

                case TestStepType.Zeroing:
                    retval = "Zeroing the analyser... Please wait.";
                    break;

                case TestStepType.Zeroing2:
                    retval = "Zeroing the smoke meter... Please wait.";
                    break;

                case TestStepType.LeakCheck:
                    // This text mixes an instruction with a progress notice but asks for no Next
                    // press.
                    retval = "Please seal the probe with the leak-check stopper. Checking for leaks... Please wait.";
                    break;

                case TestStepType.HcHangupCheck:
                    retval = "Checking for HC residue... Please wait.";
                    break;

                case TestStepType.WeeklyCheck:
                    retval = "Running the weekly check... Please wait.";
                    break;

                case TestStepType.OilLevelCheck:
                    retval = "Please check the engine oil level. Press Next to continue.";
                    break;

                case TestStepType.RunEngine:
                    retval = "Please start the engine and allow it to idle. Press Next to continue.";
                    break;

                case TestStepType.RpmPrompt:
                    retval = "Please connect the engine speed (RPM) probe. Press Next to continue.";
                    break;

                case TestStepType.RpmCheck:
                    retval = "Checking the engine speed. Press Next when the engine is running.";
                    break;

                case TestStepType.RpmWait:
                    retval = "Waiting for the engine speed... Please wait.";
                    break;

                case TestStepType.OilTempPrompt:
                    retval = "Please insert the oil temperature probe into the dipstick tube. " +
                        "Press Next to continue.";
                    break;

                case TestStepType.OilTempWait:
                    retval = "Waiting for the oil temperature... Please wait.";
                    break;

                case TestStepType.OilTempCheck:
                    retval = "Please bring the engine to normal operating temperature. " +
                        "Press Next to continue.";
                    break;

                case TestStepType.InsertGasProbe:
                    retval = "Please insert the exhaust probe into the exhaust pipe. Press Next to continue.";
                    break;

                case TestStepType.Prelude:
                    retval = "Keep the engine at idle... Please wait.";
                    break;

                case TestStepType.SecondPrelude:
                    retval = "Raise the engine speed to fast idle... Please wait.";
                    break;

                // The three idle measuring types share this prompt; their titles still differ.
                case TestStepType.InitIdleTest:
                case TestStepType.IdleTest:
                case TestStepType.IdleTest2:
                    retval = "Measuring at idle... Please wait.";
                    break;

                case TestStepType.FastIdleTest:
                    retval = "Hold the engine at fast idle. Measuring... Please wait.";
                    break;

                // Both smoke level checks share one prompt, told apart only by their titles.
                case TestStepType.SmokeLevelCheck:
                case TestStepType.SmokeLevelCheck2:
                    retval = "Please check the exhaust smoke level. Press Next to continue.";
                    break;

                case TestStepType.RemoveGasProbe:
                    retval = "Please remove the exhaust probe from the exhaust pipe. Press Next to continue.";
                    break;

                case TestStepType.RemoveRPMProbe:
                    retval = "Please remove the engine speed (RPM) probe. Press Next to continue.";
                    break;

                // EuSmokeRemoveOilProbe gets the same text as the plain removal step.
                case TestStepType.RemoveOilTempProbe:
                case TestStepType.EuSmokeRemoveOilProbe:
                    retval = "Please remove the oil temperature probe. Press Next to continue.";
                    break;

                // Only this removal type warns that the probe may be hot.
                case TestStepType.RemoveOilTempProbeIfHigh:
                    retval = "Please remove the oil temperature probe, it may be hot. " +
                        "Press Next to continue.";
                    break;

                case TestStepType.EuSmokeShowLimits:
                    retval = "Showing the smoke limits for this test... Please wait.";
                    break;

                case TestStepType.EuInsertSmokeProbe:
                    retval = "Please insert the smoke probe into the exhaust pipe. Press Next to continue.";
                    break;

                case TestStepType.EuSmokeRecheckConnection:
                    retval = "Please check the smoke probe is in the exhaust pipe and connected. " +
                        "Press Next to continue.";
                    break;

                case TestStepType.EuSmokeFasTest:
                    retval = "Please get ready to fully depress the accelerator. Press Next to continue.";
                    break;

                case TestStepType.EuSmokeSampling:
                    retval = "Measuring smoke... Please wait.";
                    break;

                case TestStepType.EuSmokeIdleTest:
                    retval = "Release the accelerator and allow the engine to idle... Please wait.";
                    break;

                // The title speaks of a zero drift check, while the prompt asks the user to take
                // the smoke probe out of the exhaust.
                case TestStepType.EuSmokeZeroDrift:
                    retval = "Please remove the smoke probe from the exhaust pipe. Press Next to continue.";
                    break;

                case TestStepType.Calculate:
                    retval = "Calculating results... Please wait.";
                    break;

                case TestStepType.SaveTest:
                    retval = "Saving the test... Please wait.";
                    break;

                case TestStepType.PrintThermalOfficial:
                    retval = "Printing the station copy... Please wait.";
                    break;

                case TestStepType.PrintThermalClient:
                    retval = "Printing the customer copy... Please wait.";
                    break;

                case TestStepType.PrintThermalPromptMore:
                    retval = "Please collect the printed copies. Press Next to continue.";
                    break;

                case TestStepType.DisplayReport:
                    retval = "Opening the test report... Please wait.";
                    break;
            }

            // The same string for a given type on every call, since nothing here depends on the
            // step's own state.
            return retval;
        }
    }
}
