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
            DOT1 = 4
        };
}
