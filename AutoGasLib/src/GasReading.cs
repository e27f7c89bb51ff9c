namespace AutoGasLib
{
    /// <summary>
    /// Each reading holds one double value and reports its unit and title as strings.
    /// </summary>
    public interface GasReading {
        /// <summary>
        /// Returns Current Reading Value.
        /// </summary>
        /// <returns></returns>
        double getValue();

        /// <summary>
        /// Sets Reading Value.
        /// </summary>
        /// <param name="newValue"></param>
        /// <returns></returns>
        void setValue(double newValue);

        /// <summary>
        /// Readings Unit (ppm, %, mg/s)
        /// </summary>
        /// <returns></returns>
        string getUnit();

        /// <summary>
        /// Readings Tile (ppm, %, mg/s)
        /// </summary>
        /// <returns></returns>
        string getTitle();
    };
}
