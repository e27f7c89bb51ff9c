namespace AutoGasLib
{
    /// <summary>
    /// Countdown of a test step: whether it runs, its length in seconds and what happens to it
    /// while a reading is out of range.
    /// </summary>
    public class TestStepCountdown
    {
        public bool enabled = false;
        public int maxValue = 0;
        public OutOfRangeMethod outOfRangeType = OutOfRangeMethod.None;
    }
}
