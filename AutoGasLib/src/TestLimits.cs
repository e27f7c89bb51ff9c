/*
 * Holds fixed European exhaust-emission limit values and copies some of them into a GasTestType's
 * limits, chosen by its procedure, method and year division. It also defines small classes that
 * describe a test step: a limit that can be switched on, how samples are taken, and a bounded
 * cycle counter. UpdateLimits writes straight into test.Limits, so Procedure, Method and YearDiv
 * should already be set when it is called. TestStepCycle keeps its own index, which Set restarts
 * and Increment advances up to the cycle count.
 */
using System;

namespace AutoGasLib
{
    public class TestLimitsEuro
    {
        // Limits for European Procedure P- Type Test
        public static float ENTC_LIMITS_1986_CO_MIN = GTLimit.UNDEFINED;
        public static float ENTC_LIMITS_1986_CO_MAX = 4.5F;

        public static float ENTC_LIMITS_1992_CO_MIN = GTLimit.UNDEFINED;
        public static float ENTC_LIMITS_1992_CO_MAX = 3.5F;

        public static float ENTC_LIMITS_HC_MIN = GTLimit.UNDEFINED;
        public static float ENTC_LIMITS_HC_MAX = 1200.0F;

        /// <summary>
        /// The 1995 and 2002 RPM windows hold identical values; UpdateLimits reads the RPM window
        /// from the 1995 set.
        /// </summary>
        public static float CAT_LIMITS_1995_RPM_IDLE_MIN = 450.0F;
        public static float CAT_LIMITS_1995_RPM_IDLE_MAX = 1500.0F;
        public static float CAT_LIMITS_1995_RPM_FIDLE_MIN = 2500.0F;
        public static float CAT_LIMITS_1995_RPM_FIDLE_MAX = 3000.0F;

        public static float CAT_LIMITS_1995_CO_IDLE_MIN = GTLimit.UNDEFINED;
        public static float CAT_LIMITS_1995_CO_IDLE_MAX = 0.5F;

        public static float CAT_LIMITS_1995_CO_FIDLE_MIN = GTLimit.UNDEFINED;
        public static float CAT_LIMITS_1995_CO_FIDLE_MAX = 0.3F;
        public static float CAT_LIMITS_1995_HC_FIDLE_MIN = GTLimit.UNDEFINED;
        public static float CAT_LIMITS_1995_HC_FIDLE_MAX = 200.0F;
        public static float CAT_LIMITS_1995_LAMBDA_FIDLE_MIN = 0.97F;
        public static float CAT_LIMITS_1995_LAMBDA_FIDLE_MAX = 1.03F;

        public static float CAT_LIMITS_2002_RPM_IDLE_MIN = 450.0F;
        public static float CAT_LIMITS_2002_RPM_IDLE_MAX = 1500.0F;
        public static float CAT_LIMITS_2002_RPM_FIDLE_MIN = 2500.0F;
        public static float CAT_LIMITS_2002_RPM_FIDLE_MAX = 3000.0F;
        public static float CAT_LIMITS_2002_CO_IDLE_MIN = GTLimit.UNDEFINED;
        public static float CAT_LIMITS_2002_CO_IDLE_MAX = 0.3F;
        public static float CAT_LIMITS_2002_CO_FIDLE_MIN = GTLimit.UNDEFINED;
        public static float CAT_LIMITS_2002_CO_FIDLE_MAX = 0.2F;
        public static float CAT_LIMITS_2002_HC_FIDLE_MIN = GTLimit.UNDEFINED;
        public static float CAT_LIMITS_2002_HC_FIDLE_MAX = 200.0F;
        public static float CAT_LIMITS_2002_LAMBDA_FIDLE_MIN = 0.97F;
        public static float CAT_LIMITS_2002_LAMBDA_FIDLE_MAX = 1.03F;

        public static float BET_LIMIT_RPM_IDLE_MIN = 450.0F;
        public static float BET_LIMIT_RPM_IDLE_MAX = 1500.0F;
        public static float BET_LIMIT_RPM_FIDLE_MIN = 2500.0F;
        public static float BET_LIMIT_RPM_FIDLE_MAX = 3000.0F;
        public static float BET_LIMIT_CO_IDLE_MIN = GTLimit.UNDEFINED;
        public static float BET_LIMIT_CO_IDLE_MAX = 0.3F;
        public static float BET_LIMIT_HC_IDLE_MIN = GTLimit.UNDEFINED;
        public static float BET_LIMIT_CO_FIDLE_MIN = GTLimit.UNDEFINED;
        public static float BET_LIMIT_CO_FIDLE_MAX = 0.2F;
        public static float BET_LIMIT_HC_FIDLE_MIN = GTLimit.UNDEFINED;
        public static float BET_LIMIT_HC_FIDLE_MAX = 200.0F;
        public static float BET_LIMIT_LAMBDA_FIDLE_MIN = 0.97F;
        public static float BET_LIMIT_LAMBDA_FIDLE_MAX = 1.03F;

        /// <summary>
        /// Fills test.Limits in place, and only the fields named below are assigned; any other
        /// field keeps its earlier value unless the EuropeanVosa method clears it first. Procedures
        /// other than the three tested here get only the RPM windows. Example: NonCatalyst with
        /// YearDiv BTW_1975_1986 ends with idle RPM 450–1500, fast idle RPM 2500–3000, idle CO max
        /// 4.5 and idle HC max 1200.
        /// </summary>
        public static void UpdateLimits(GasTestType test)
        {
            // The Catalyst procedure returns before anything is touched, including the clear, so
            // its limits stay exactly as they were.
            if (test.Procedure == GTProcedure.Catalyst)
            {
                return;
            }

            if (test.Method == GTMethod.EuropeanVosa)
            {
                // The clear runs before the RPM assignments, so for EuropeanVosa the result holds
                // only what this method writes.
                test.ClearLimits();
            }

            test.Limits.Idle.Rpm.MinLimit = TestLimitsEuro.CAT_LIMITS_1995_RPM_IDLE_MIN;
            test.Limits.Idle.Rpm.MaxLimit = TestLimitsEuro.CAT_LIMITS_1995_RPM_IDLE_MAX;
            test.Limits.FastIdle.Rpm.MinLimit = TestLimitsEuro.CAT_LIMITS_1995_RPM_FIDLE_MIN;
            test.Limits.FastIdle.Rpm.MaxLimit = TestLimitsEuro.CAT_LIMITS_1995_RPM_FIDLE_MAX;

            // Smoke tests receive only the two RPM windows and no gas limits.
            if (test.Method == GTMethod.SmokeTest)
            {
                return;
            }


            // The basic emission test takes the 2002 catalyst figures: idle CO max 0.3, fast idle
            // CO max 0.2, HC max 200 and lambda 0.97–1.03, plus an oil minimum of 60 at both idle
            // and fast idle.
            if (test.Procedure == GTProcedure.BasicEmissionTest)
            {
                test.Limits.Idle.Co.MinLimit = TestLimitsEuro.CAT_LIMITS_2002_CO_IDLE_MIN;
                test.Limits.Idle.Co.MaxLimit = TestLimitsEuro.CAT_LIMITS_2002_CO_IDLE_MAX;
                test.Limits.Idle.Oil.MinLimit = 60.0F;

                test.Limits.FastIdle.Co.MinLimit = TestLimitsEuro.CAT_LIMITS_2002_CO_FIDLE_MIN;
                test.Limits.FastIdle.Co.MaxLimit = TestLimitsEuro.CAT_LIMITS_2002_CO_FIDLE_MAX;
                test.Limits.FastIdle.Hc.MinLimit = TestLimitsEuro.CAT_LIMITS_2002_HC_FIDLE_MIN;
                test.Limits.FastIdle.Hc.MaxLimit = TestLimitsEuro.CAT_LIMITS_2002_HC_FIDLE_MAX;
                test.Limits.FastIdle.Lambda.MinLimit = TestLimitsEuro.CAT_LIMITS_2002_LAMBDA_FIDLE_MIN;
                test.Limits.FastIdle.Lambda.MaxLimit = TestLimitsEuro.CAT_LIMITS_2002_LAMBDA_FIDLE_MAX;
                test.Limits.FastIdle.Oil.MinLimit = 60.0F;

            }
            else if (test.Procedure == GTProcedure.NonCatalyst)
            {
                // Year division BTW_1975_1986 takes the looser CO maximum of 4.5; any other value
                // takes 3.5.
                if (test.YearDiv == GTYearDiv.BTW_1975_1986)
                {
                    test.Limits.Idle.Co.MinLimit = TestLimitsEuro.ENTC_LIMITS_1986_CO_MIN;
                    test.Limits.Idle.Co.MaxLimit = TestLimitsEuro.ENTC_LIMITS_1986_CO_MAX;
                }
                else
                {
                    test.Limits.Idle.Co.MinLimit = TestLimitsEuro.ENTC_LIMITS_1992_CO_MIN;
                    test.Limits.Idle.Co.MaxLimit = TestLimitsEuro.ENTC_LIMITS_1992_CO_MAX;
                }
                // The HC maximum of 1200 applies whatever the year division.
                test.Limits.Idle.Hc.MinLimit = TestLimitsEuro.ENTC_LIMITS_HC_MIN;
                test.Limits.Idle.Hc.MaxLimit = TestLimitsEuro.ENTC_LIMITS_HC_MAX;
            }
        }
    }

    /// <summary>
    /// A GTLimit with an on/off flag; a new instance starts disabled and becomes enabled through
    /// SetValue or by writing the public field.
    /// </summary>
    public class TestStepLimit : GTLimit
    {
        public bool enabled;

        public TestStepLimit()
        {
            enabled = false;
        }

        /// <summary>
        /// Copies both bounds and the type from the given limit and enables this one; a null limit
        /// throws on the first member read.
        /// </summary>
        public void SetValue(GTLimit limit)
        {
            this.enabled = true;
            this.MaxLimit = limit.MaxLimit;
            this.MinLimit = limit.MinLimit;
            this.type = limit.type;
        }
    }

    public class TestStepSampleConfig
    {
        public TestStepSampleMethod method;
        public int duration;  // second
        public int averageWindow;

        /// <summary>
        /// Defaults to peak-value sampling with zero duration and a zero averaging window until
        /// Setup is called.
        /// </summary>
        public TestStepSampleConfig()
        {
            method = TestStepSampleMethod.PeakValue;
            duration = 0;
            averageWindow = 0;
        }

        /// <summary>
        /// Stores all three settings as given with no range check, so zero or negative values are
        /// kept unchanged.
        /// </summary>
        public void Setup(TestStepSampleMethod method, int duration, int avgWindow)
        {
            this.method = method;
            this.duration = duration;
            this.averageWindow = avgWindow;
        }
    }

    /// <summary>
    /// Records a start step, a final step and a cycle limit, with index counting Increment calls up
    /// to that limit.
    /// </summary>
    public class TestStepCycle
    {
        public bool enabled;
        public int maxCycles;
        public int index;
        public TestStepType initStep;
        public TestStepType finalStep;

        public TestStepCycle()
        {
            enabled = false;
            maxCycles = 0;
            index = 0;
            initStep = TestStepType.Undefined;
            finalStep = TestStepType.Undefined;
        }

        /// <summary>
        /// Restarts the count before storing the new settings. Enabled follows maxCycles: Set(a, b,
        /// 0) stores the steps but leaves the cycle disabled, while Set(a, b, 2) enables it.
        /// </summary>
        public void Set(TestStepType initStep, TestStepType finalStep, int maxCycles)
        {
            this.Reset();
            this.initStep = initStep;
            this.finalStep = finalStep;
            this.maxCycles = maxCycles;
            if (maxCycles <= 0)
            {
                this.enabled = false;
            }
            else
            {
                this.enabled = true;
            }
        }

        /// <summary>
        /// Advances index by one until it reaches maxCycles and then holds it there; with maxCycles
        /// 3, successive calls give 1, 2, 3, 3. If index is above maxCycles, as with a negative
        /// maxCycles of -1 and index 0, it is pulled down to -1.
        /// </summary>
        public void Increment()
        {
            if (index < maxCycles)
            {
                index++;
            }
            else if (index > maxCycles)
            {
                index = maxCycles;
            }
        }

        /// <summary>
        /// Zeroes only the counter; the steps, the limit and the enabled flag stay as set.
        /// </summary>
        public void Reset()
        {
            index = 0;
        }

        /// <summary>
        /// Count is the configured limit, not how many increments have happened; Index gives that.
        /// </summary>
        public int Count
        {
            get { return maxCycles; }
        }
        public int Index
        {
            get { return index; }
        }
        /// <summary>
        /// The setter bypasses Set, so a cycle can be enabled even with maxCycles 0, in which case
        /// Increment never moves index off 0.
        /// </summary>
        public bool Enabled
        {
            set { enabled = value; }
            get { return enabled; }
        }
    }
}
