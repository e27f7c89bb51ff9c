using System;

namespace AutoGasLib
{
    /// <summary>
    /// One step of a test procedure: its type, run state, timing, texts and per-step settings.
    /// Title and descriptions fall back to built-in text for the step type unless overridden.
    /// </summary>
    public class TestStep
    {
        private TestStepType value;
        private TestStepState state;
        private long startTime;
        private string title;
        private string description;
        private string description2;
        private TestStepCountdown countdown;
        private TestStepLimit limit;
        private TestStepSampleConfig sampleConfig;
        private TestStepCycle cycle;
        private object data;
        private long rpmOutOfRangeStart;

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
            cycle = new TestStepCycle();
            data = null;
            rpmOutOfRangeStart = -1;
        }

        public string Title
        {
            get
            {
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
                long ticks = DateTime.Now.Ticks - startTime;
                // DateTime ticks are 100 ns, so 10,000,000 ticks make one second.
                return (long)(ticks / 10000000D);
            }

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
        /// Whole seconds the engine speed has been out of range in this step; 0 while in range.
        /// </summary>
        public long RpmOutOfRangeSec
        {
            get
            {
                if (rpmOutOfRangeStart < 0)
                    return 0;
                return (DateTime.Now.Ticks - rpmOutOfRangeStart) / 10000000L;
            }
        }

        /// <summary>
        /// Marks the engine speed out of range; the first call of a run starts the timer.
        /// </summary>
        public void RpmOutOfRangeSet()
        {
            if (rpmOutOfRangeStart < 0)
                rpmOutOfRangeStart = DateTime.Now.Ticks;
        }

        public void RpmOutOfRangeClear()
        {
            rpmOutOfRangeStart = -1;
        }

        public static string GetTitle(TestStepType step)
        {
            return step.ToString();
        }

        private static string GetDescription(TestStepType step)
        {
            return "Please wait...";
        }
    }
}
