/*
 * Holds the vehicle and customer details for a test and serializes them to EndianStream. The
 * stream holds a customer block first, then fixed-length strings, integers, byte-sized enums and a
 * float. Read must consume the fields in exactly the order and widths that Write produces, and
 * both take the string widths from the LEN_ constants. The photo, the manufacturer plate smoke
 * limit and the plate printout are outside both serialization and Clear.
 */
using System.Resources;
using System.Drawing;

namespace AutoGasLib
{
    public class GTVehicleType
    {
        /// <summary>
        /// String widths used by WriteString and ReadString. The same value must be used on both
        /// sides, so changing one changes the stream layout and data written with the old width no
        /// longer lines up.
        /// </summary>
        private static int LEN_REGO = 32;
        private static int LEN_REGO_STATE = 32;
        private static int LEN_VIN = 64;
        private static int LEN_MAKE = 64;
        private static int LEN_MODEL = 64;
        private static int LEN_SERIES = 64;
        private static int LEN_BODY = 32;
        private static int LEN_BODYCOLOR = 32;

        public GTCustomer customer;  // all the interesting details about the customer
        public string rego;
        public string regoState;
        public string vin;
        public string make;
        public string model;
        public string series;
        public int year;
        public int month;
        public bool isPassengerCar;
        public int odometerKm;
        public GTFuelType fuel;
        public GTEngineType cylinders;
        public GTEngineStroke strokes;
        public float engineSizeCc;
        public string body;
        public string bodyColor;
        public Bitmap photo;
        public float mfgPlateSmokeLimit;
        public string mfgPlatePrintOut;

        public GTVehicleType()
        {
            // customer must exist before Clear runs, because Clear calls customer.Clear.
            customer = new GTCustomer();
            // Starts with a 10 by 10 bitmap so that photo is never null after construction.
            photo = new Bitmap(10, 10);
            Clear();
        }
        //
        // Clear all elements
        //
        public void Clear()
        {
            rego = "";
            regoState = "";
            vin = "";
            make = "";
            model = "";
            series = "";
            year = 0;
            month = 1;
            // Defaults assume a four-stroke passenger car with unknown fuel and cylinder type.
            isPassengerCar = true;
            odometerKm = 0;
            fuel = GTFuelType.UNKNOWN;
            cylinders = GTEngineType.UNKNOWN;
            strokes = GTEngineStroke.FOUR_STROKE;
            engineSizeCc = 0.0f;
            body = "";
            bodyColor = "";
            customer.Clear();
        }
        //
        // Serialize data
        //
        public bool Write(EndianStream stream)
        {
            // Customer data comes first in the stream, ahead of every vehicle field.
            customer.Write(stream);

            stream.WriteString(rego, LEN_REGO);
            stream.WriteString(regoState, LEN_REGO_STATE);
            stream.WriteString(vin, LEN_VIN);
            stream.WriteString(make, LEN_MAKE);
            stream.WriteString(model, LEN_MODEL);
            stream.WriteString(series, LEN_SERIES);
            stream.WriteInt32(year);
            stream.WriteInt32(month);
            stream.WriteBool(isPassengerCar);
            stream.WriteInt32(odometerKm);
            // Enums are written as single bytes, so their values must fit 0 to 255. Read casts
            // each byte straight back without checking that it names a defined member.
            stream.WriteByte((byte)fuel);
            stream.WriteByte((byte)cylinders);
            stream.WriteByte((byte)strokes);
            stream.WriteSingle(engineSizeCc);
            stream.WriteString(body, LEN_BODY);
            stream.WriteString(bodyColor, LEN_BODYCOLOR);

            return true;
        }
        //
        // Deserialize data
        //
        public bool Read(EndianStream stream)
        {
            customer.Read(stream);

            rego = stream.ReadString(LEN_REGO);
            regoState = stream.ReadString(LEN_REGO_STATE);
            vin = stream.ReadString(LEN_VIN);
            make = stream.ReadString(LEN_MAKE);
            model = stream.ReadString(LEN_MODEL);
            series = stream.ReadString(LEN_SERIES);
            year = stream.ReadInt32();
            month = stream.ReadInt32();
            isPassengerCar = stream.ReadBool();
            odometerKm = stream.ReadInt32();
            fuel = (GTFuelType)stream.ReadByte();
            cylinders = (GTEngineType)stream.ReadByte();
            strokes = (GTEngineStroke)stream.ReadByte();
            engineSizeCc = stream.ReadSingle();
            body = stream.ReadString(LEN_BODY);
            bodyColor = stream.ReadString(LEN_BODYCOLOR);
            return true;
        }
    }
}
