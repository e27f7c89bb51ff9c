/*
 * Declares GasCalibration, an internal subclass of AutoGasMeter whose constructor only calls the
 * base constructor and whose Calibrate has no statements, and GasMeterCalibrationType, a plain
 * record of one calibration's test number, dates, examiner, comment, leak test flag and gas
 * readings.
 */
using System;

namespace AutoGasLib
{
    class GasCalibration : AutoGasMeter
    {
        public GasCalibration() : base()
        {
            
        }


        public void Calibrate()
        {
            
        }

    }

    public class GasMeterCalibrationType
    {
        public int TestNumber;
        public DateTime TestDateTime;
        public string DeviceSerialNo;
        public DateTime CalibrationDate;

        public GTCatalystType NextCalibType;
        public DateTime NextCalibrationDateTime;

        public GTOperator Examiner;
        public string Comment;

        public float PefValue;

        public bool LeakTest;

        public GTGasData Result;
        public GTGasData BeforeCalib;
        public GTGasData AfterCalib;
        public GTGasData Reference;

        public GTTestStatus Status;


        public GasMeterCalibrationType()
        {
            // Every field gets a value, so reference fields start as new objects or empty strings
            // rather than null, and each date starts at DateTime.MinValue.
            TestNumber = 0;
            TestDateTime = new DateTime();
            DeviceSerialNo = "";
            CalibrationDate = new DateTime();
            NextCalibType = GTCatalystType.NoCatalyst;
            NextCalibrationDateTime = new DateTime();

            Examiner = new GTOperator();
            Comment = "";

            PefValue = 0;

            LeakTest = false;

            Result = new GTGasData(); 
            BeforeCalib = new GTGasData();
            AfterCalib = new GTGasData();
            Reference = new GTGasData();

            Status = GTTestStatus.UNKNOWN;
        }
    }
}
