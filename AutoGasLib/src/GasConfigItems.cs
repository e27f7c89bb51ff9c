using System;


namespace AutoGasLib
{
    /// <summary>
    /// Odometer unit in KM, Mile or Hours.
    /// </summary>
    public enum OdometerUnit : byte {
        /// <summary>
        /// No explicit values, so KM is 0, MILE is 1 and HOURS is 2; inserting a member renumbers
        /// the ones after it.
        /// </summary>
        KM,
        MILE,
        HOURS,
        Mi = MILE, OdometerUnit_Miles = MILE, OdometerUnit_EngineHours = HOURS
    };

    /// <summary>
    /// Fast Pass for Diesel Smoke Test.
    /// </summary>
    public enum TriggerMethod : byte
    {
        Disable = 0,
        Enable = 1,
    }

    /// <summary>
    /// Method Out-Of-Range Gas and Smoke Level.
    /// </summary>
    public enum OutOfRangeMethod : int
    {
        /// <summary>
        /// This enum has an int base, unlike the byte base of its neighbours, so it takes four
        /// bytes when stored.
        /// </summary>
        None = 0,
        Reset = 1,
        Freeze = 2
    };

    /// <summary>
    /// Wi-Fi Station Settings.
    /// </summary>
    public enum WiFiModes : byte
    {
        STA = 0,
        AP = 1,
        ViaAP = STA, wifiWPA2 = STA, wifiAd = AP
    };

    public enum REGION_CODE : byte
    {
        /// <summary>
        /// REGION_UNDEFINED is 0, so a zeroed byte reads as no region.
        /// </summary>
        REGION_UNDEFINED = 0,
        REGION_AU = 1,
        REGION_UK = 2,
        REGION_FIJI = 3,
        REGION_AUMINING = 4
    }

}
