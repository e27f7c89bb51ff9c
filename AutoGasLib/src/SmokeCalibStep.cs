/*
 * Holds the state of one step in a smoke calibration sequence: the step kind, its run state, a
 * settable elapsed-seconds clock, and its own countdown, limit, sample-config and cycle objects.
 * Title and description text come from optional overrides that, when null, fall back to fixed
 * English strings chosen by step kind in GetTitle and GetDescription. Callers read Value to know
 * which step they hold and update State and SecElapsed as the step runs. Data carries any object a
 * caller attaches.
 */
using System;

namespace AutoGasLib
{
    /// <summary>
    /// Each instance gets fresh helper objects from InitStep, so no two steps share a countdown,
    /// limit, sample config or cycle.
    /// </summary>
    public class SmokeCalibStep
    {
        private SmokeCalibStepType value;
        private TestStepState state;
        /// <summary>
        /// Kept in DateTime ticks (100 ns units); it is -1 until SecElapsed is set, and the getter
        /// reports 0 while it stays below 1.
        /// </summary>
        private long startTime;
        private string title;
        private string description;
        private string description2;
        private TestStepCountdown countdown;
        private TestStepLimit limit;
        private TestStepSampleConfig sampleConfig;
        private TestStepCycle cycle;
        private object data;

        /// <summary>
        /// Builds a step that shows the default title and description for its kind.
        /// </summary>
        public SmokeCalibStep(SmokeCalibStepType val)
        {
            InitStep(val);
        }

        public SmokeCalibStep(SmokeCalibStepType val, string description)
        {
            // InitStep must run first: it resets description to null, so swapping the order would
            // wipe out the caller's text.
            InitStep(val);
            // An empty string is turned into null so that Description falls back to the per-step
            // default rather than showing blank text.
            if (description != null &&
                description.Length == 0)
                description = null;
            this.description = description;
        }

        /// <summary>
        /// Sets every field to its starting value; the constructors depend on it being the only
        /// place the helper objects are created.
        /// </summary>
        private void InitStep(SmokeCalibStepType val)
        {
            value = val;
            
            state = TestStepState.IDLE;
            startTime = -1;
            description = null;
            description2 = null;
            title = null;
            // Limit, SampleConfig and Countdown have no setters, so these objects stay with the
            // step for its whole life and callers change them in place; Cycle can be replaced.
            countdown = new TestStepCountdown();
            limit = new TestStepLimit();
            sampleConfig = new TestStepSampleConfig();
            cycle = new TestStepCycle();
            data = null;
        }

        public string Title
        {
            get
            {
                // Setting Title back to null restores the default from GetTitle.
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

        public SmokeCalibStepType Value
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

        public TestStepCycle Cycle
        {
            get { return cycle; }
            set { cycle = value; }
        }

        public long SecElapsed
        {
            get
            {
                // Any start value below 1 tick, including the -1 from InitStep, means the clock
                // has not started.
                if (startTime < 1)
                    return 0;
                long ticks = DateTime.Now.Ticks - startTime;
                // Ticks are divided by 10,000,000 and truncated: 25,999,999 ticks is 2.5999999 s
                // and gives 2.
                return (long)(ticks / 10000000D);
            }

            set
            {
                // Backdates the start so the clock reads the given value right away: setting 5
                // puts startTime 50,000,000 ticks in the past, and the getter then returns 5 plus
                // the time that passes after. Setting 0 starts the clock now.
                startTime = DateTime.Now.Ticks - (long)(value * 1E7D);
            }
        }

        public string Description
        {
            get
            {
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
        /// Falls back through three levels, its own override, then the Description override, then
        /// the per-step default, so a step with only Description set shows that same text here.
        /// </summary>
        public string Description2
        {
            get
            {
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

        public TestStepCountdown Countdown
        {
            get { return countdown; }
        }

        public object Data
        {
            get { return data; }
            set { data = value; }
        }

        /// <summary>
        /// Step kinds with no case here get "n/a"; the three zeroing steps share one title.
        /// </summary>
        public static string GetTitle(SmokeCalibStepType step)
        {
            string retval = "n/a";

            switch (step)
            {
                case SmokeCalibStepType.UserInputs:
                    retval = "Preparing";
                    break;

                case SmokeCalibStepType.ConnectionCheck:
                    retval = "Checking connection";
                    break;

                case SmokeCalibStepType.MeterReadyCheck:
                    retval = "Checking meter";
                    break;
                
                    case SmokeCalibStepType.CleanSmokeBench:
                    retval = "Clean smoke bench";
                    break;

                case SmokeCalibStepType.RemoveFilter:
                    retval = "Remove optical filter";
                    break;

                case SmokeCalibStepType.ZeroSmoke1:
                case SmokeCalibStepType.ZeroSmoke2:
                case SmokeCalibStepType.ZeroSmoke3:
                    retval = "Zeroing";
                    break;
                case SmokeCalibStepType.CmdDetectorInitialise:
                    retval = "Initialising detector";
                    break;
                case SmokeCalibStepType.CmdSetReference:
                    retval = "Setting new reference";
                    break;
                case SmokeCalibStepType.CheckDirtiness:
                    retval = "Checking dirtiness";
                    break;

                case SmokeCalibStepType.InsertFilter1:
                    retval = "Insert Filter 1";
                    break;

                case SmokeCalibStepType.InsertFilter2:
                    retval = "Insert Filter 2";
                    break;

                case SmokeCalibStepType.InsertFilter3:
                    retval = "Insert Filter 3";
                    break;

                case SmokeCalibStepType.Result:
                    retval = "Calculating result";
                    break;

                case SmokeCalibStepType.ApplyCalibration:
                    retval = "Applying calibration";
                    break;

                case SmokeCalibStepType.PrintReport:
                    retval = "Report";
                    break;
            }

            return retval;
        }

        /// <summary>
        /// Private counterpart of GetTitle used by both description getters, with the same "n/a"
        /// result for kinds it does not list.
        /// </summary>
        private static string GetDescription(SmokeCalibStepType step)
        {
            string retval = "n/a";

            switch (step)
            {
                case SmokeCalibStepType.UserInputs:
                    retval = "Please wait";
                    break;

                case SmokeCalibStepType.ConnectionCheck:
                    retval = "Checking connection with the smoke meter...";
                    break;

                case SmokeCalibStepType.MeterReadyCheck:
                    retval = "Waiting for the smoke meter to get ready...";
                    break;
                case SmokeCalibStepType.CleanSmokeBench:
                    retval = "Please clean the smoke bench with the brush and use a piece of dry cotton rag to " +
                        "clean the lenses.";
                    break;

                case SmokeCalibStepType.RemoveFilter:
                    retval = "Please remove optical filter(s). Press next to continue.";
                    break;

                case SmokeCalibStepType.ZeroSmoke1:
                case SmokeCalibStepType.ZeroSmoke2:
                case SmokeCalibStepType.ZeroSmoke3:
                    retval = "Zeroing smoke... Please wait.";
                    break;

                case SmokeCalibStepType.CmdDetectorInitialise:
                    retval = "Configuring smoke detector... Please wait...";
                    break;

                case SmokeCalibStepType.CmdSetReference:
                    retval = "Configuring new reference point... Please wait...";
                    break;

                case SmokeCalibStepType.CheckDirtiness:
                    retval = "Checking dirtiness level... Please wait...";
                    break;

                case SmokeCalibStepType.InsertFilter1:
                    retval = "Please Insert Filter 1";
                    break;

                case SmokeCalibStepType.InsertFilter2:
                    retval = "Please Insert Filter 2";
                    break;

                case SmokeCalibStepType.InsertFilter3:
                    retval = "Please Insert Filter 3";
                    break;

                case SmokeCalibStepType.Result:
                    retval = "Calculating result... Please wait...";
                    break;

                case SmokeCalibStepType.ApplyCalibration:
                    retval = "Applying calibration... Please wait...";
                    break;

                case SmokeCalibStepType.PrintReport:
                    retval = "Generating calibration report...";
                    break;
            }

            return retval;
        }
    }
}
