using System;

namespace AutoGasLib
{
    /// <summary>
    /// Class to convert between units
    /// </summary>
    public class Units
    {
        /// <summary>
        /// Effective optical path lengths in metres, used as the eopl argument of the opacity
        /// conversions.
        /// </summary>
        public static double EOPL_215_UNFILTERED = 0.215;
        public static double EOPL_430_FILTERED = 0.43;

        /// <summary>
        /// Convert between KM and miles
        /// </summary>
        /// <param name="km"></param>
        /// <returns></returns>
        public static double KmToMile(double km)
        {
            return (double)(km / 1.609344); ;
        }

        /// <summary>
        /// Convert between miles and km
        /// </summary>
        /// <param name="mile"></param>
        /// <returns></returns>
        public static double MileToKm(double mile)
        {
            return (double)mile * 1.609344; ;
        }

        /// <summary>
        /// Convert between celsius and fahreneheit
        /// </summary>
        /// <param name="celsius"></param>
        /// <returns></returns>
        public static double CelsiusToFahrenheit(double celsius)
        {
            return (((double)celsius * 9.0 / 5.0)) + (double)32.0;
        }

        /// <summary>
        /// Convet between fahreneheit and celsius
        /// </summary>
        /// <param name="fahrenheit"></param>
        /// <returns></returns>
        public static double FahrenheitToCelsius(double fahrenheit)
        {
            return ((double)fahrenheit - (double)32.0) * (5.0 / 9.0);
        }

        /// <summary>
        /// Get Opactiy in % for smoke meter, 
        /// </summary>
        /// <param name="absorption"></param>
        /// <param name="eopl"></param>
        /// <returns></returns>
        public static double GetOpacity(double absorption, double eopl)
        {
            try
            {
                return 100 * (1.0 - Math.Exp(-absorption * eopl));
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// Get Absorption in m^-1
        /// </summary>
        /// <param name="opacity"></param>
        /// <param name="eopl"></param>
        /// <returns></returns>
        public static double GetAbsorption(double opacity, double eopl)
        {
            try
            {
                return -Math.Log(1.0 - (double)opacity / 100.0) / eopl;
            }
            catch
            {
                // on error, return 0
                return 0;
            }
        }

        /// <summary>
        /// Convert Between Gas CALCULATED% and PPM
        /// </summary>
        /// <param name="percent_vol"></param>
        /// <returns></returns>
        public static float GasPercentToPPM(float percent_vol)
        {
            // 1 % by volume is 10,000 ppm.
            return (float) ( (float) percent_vol * 10000);
        }

        /// <summary>
        /// Convert Between Gas PPM and Calculated%
        /// </summary>
        /// <param name="ppm_value"></param>
        /// <returns></returns>
        public static float GasPpmToPercent(float ppm_value)
        {
            return (float) ( (float) ppm_value / 10000 );
        }

    }
}
