using System.Drawing;
using AutoGasLib;

namespace AutoGasApp
{
    /// <summary>
    /// Kind of test chosen on the test-type tab of the new-test wizard.
    /// </summary>
    enum TestType
    {
        GasTest = 0,
        SmokeTest,
        Combo,
    }

    /// <summary>
    /// Car (light) or truck (heavy), chosen on the vehicle-type tab.
    /// </summary>
    enum VehicleType
    {
        LightVehicle = 0,
        HeavyVehicle,
    }

    /// <summary>
    /// Vehicle details entered on the vehicle-detail tab. PageNewTest fills the object in place
    /// through a reference, so this is a class, not a struct.
    /// </summary>
    class VehicleDetail
    {
        public string rego = "";
        public string vin = "";
        public string customer = "";
        public string make = "";
        public string model = "";
        public string series = "";
        public string color = "";
        public string body = "";
        public int year;
        public int month;
        public OdometerUnit odometerType;
        public int odometer;
        public float engineSizeL;
        public Bitmap image;
        public int cylinders;
        public float plateSmokeLimit;
        public string noPlatePrintOut = "";
    }

    /// <summary>
    /// The choices collected by the new-test wizard, copied into the GasTestType when the test
    /// starts.
    /// </summary>
    class TestInfo
    {
        public TestType testType;
        public VehicleType vehicleType;
        public GTFuelType fuelType;
        public GTRpmType rpmType;
        public EngineType engineType;
        public bool correlation;
        public Examiner examiner;
        public VehicleDetail vehicleDetail = new VehicleDetail();
    }
}
