/*
 * Drives frmMainNew as a user would: switching pages, connecting to the built-in simulator through
 * CGlobal, and changing options. Each test runs over the installed test settings, and the cleanup
 * code closes the database and undoes any setting it changed.
 */
using System.Windows.Forms;
using AutoGasApp;
using AutoGasLib;
using Xunit;

namespace AutoGasApp.Tests
{
    public class MainWindowTests
    {
        [Fact]
        public void PagesSwitchAndTheSimulatorConnectsThroughCGlobal()
        {
            AutoGasLib.Tests.TestSettings.Install();
            using (frmMainNew main = new frmMainNew())
            {
                // The pages share a single TabControl, so its SelectedTab shows which page
                // UIShowPage or UIShowHome selected.
                TabControl tabs = (TabControl)main.pageHome.Parent;
                main.UIShowPage(main.pageConnection);
                Assert.Same(main.pageConnection, tabs.SelectedTab);
                main.UIShowPage(main.pageAbout);
                Assert.Same(main.pageAbout, tabs.SelectedTab);
                main.UIShowHome();
                Assert.Same(main.pageHome, tabs.SelectedTab);

                CGlobal global = main.getGlobalModule();
                GasSettings settings = main.getSettings();
                // Choosing the simulator channel lets EstablishConnection succeed without any
                // hardware attached.
                settings.connectionType = Channels.SIMULATOR;
                settings.isGasAnalyser = true;
                try
                {
                    Assert.True(global.EstablishConnection(settings, false, false));
                    Assert.True(global.IsDeviceConnected());
                    // The serial number is the one the simulator reports for its gas meter.
                    Assert.Equal("00001", global.gGasMeter.DeviceSerialNo);
                }
                finally
                {
                    // Disconnect and Close run even if an assertion fails, so the device link and
                    // the database are released.
                    global.Disconnect();
                    main.gasDb.Close();
                }
                Assert.False(global.IsDeviceConnected());
            }
        }

        [Fact]
        public void OptionsPageKeepsTheOdometerAndCoUnitsChosenOnIt()
        {
            AutoGasLib.Tests.TestSettings.Install();
            using (frmMainNew main = new frmMainNew())
            {
                GasSettings settings = main.getSettings();
                OdometerUnit odometer = settings.unitOdometer;
                bool coAsPpm = settings.coAsPpm;
                try
                {
                    main.UIShowPage(main.pageOptions);
                    // Index 2 of the odometer unit list is the one the test expects to be HOURS.
                    main.cbOptGenUnitOdometer.SelectedIndex = 2;
                    main.chkOptGenCoAsPPM.Checked = true;
                    // The assertions come after the page is left, so they check the values stored
                    // in settings, not only the state of the controls.
                    main.UIShowHome();
                    Assert.Equal(OdometerUnit.HOURS, settings.unitOdometer);
                    Assert.True(settings.coAsPpm);
                }
                finally
                {
                    // The old units are restored and saved, so the settings file ends with the
                    // values it had before the test.
                    settings.unitOdometer = odometer;
                    settings.coAsPpm = coAsPpm;
                    settings.SaveSettings();
                    main.gasDb.Close();
                }
            }
        }
    }
}
