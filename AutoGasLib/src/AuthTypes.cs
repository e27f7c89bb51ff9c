namespace AutoGasLib
{
    /// <summary>
    /// Wireless authentication types.
    /// </summary>
    public enum AuthTypes : byte 
        { 
            OPEN = 1, 
            WPA = 2, 
            WEP = 3,
            DOT1 = 4,
            // The Options page casts its security list index (0 open, 1 to 3) to these three.
            AuthWEPSHARED = 1, AuthWPA2PSK = WPA, AuthWPA2MIXED = 3
        };
}
