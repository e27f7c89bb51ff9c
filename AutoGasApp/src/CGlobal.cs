using System;
using System.Threading;
using System.Windows.Forms;

using AutoGasLib;
using GasLibVb;

namespace AutoGasApp
{
    /// <summary>
    /// The session shared by the main window's pages, frmCalib and the dialogs: the connected
    /// meter(s), their streams and the test in hand. EstablishConnection opens the meter on the
    /// channel the settings name (the in-process Simulator in a simulator build) and waits for
    /// the meter's own background login; Disconnect closes everything it opened.
    /// </summary>
    public class CGlobal
    {
        // Baud rate CComStream takes for a gas analyser; any other rate opens a smoke meter.
        private const int GAS_ANALYSER_BAUDRATE = 115200;
        private const int SMOKE_METER_BAUDRATE = 19200;

        // How long EstablishConnection waits for the meter's login answer.
        private const int LOGIN_TIMEOUT_MS = 10000;
        private const int LOGIN_POLL_MS = 100;

        /// <summary>
        /// The device tests and pages talk to (gas analyser or smoke meter).
        /// </summary>
        public CGasMeter gGasMeter;
        /// <summary>
        /// The second device of a combo session (the one of the other kind).
        /// </summary>
        public CGasMeter gGasMeter2;
        /// <summary>
        /// Holds a meter while gGasMeter and gGasMeter2 are swapped.
        /// </summary>
        public CGasMeter gGasMeterTemp;
        /// <summary>
        /// The test being set up, run or shown.
        /// </summary>
        public GasTestType gGasTest;
        public bool gIsOffline;
        /// <summary>
        /// True while the session holds two devices (gGasMeter and gGasMeter2).
        /// </summary>
        public bool connectBothDevices;
        /// <summary>
        /// The vehicle OBD link; this program opens none, so it stays null.
        /// </summary>
        public object obdCon;
        /// <summary>
        /// The stream under gGasMeter as opened by EstablishConnection.
        /// </summary>
        public CComStream gCommPort;

        /// <summary>
        /// Pass phrase the calibration tokens are encrypted with. None is set in this program:
        /// it belongs to whoever issues the tokens, so without it every token is refused.
        /// </summary>
        public string gCalibTokenEncPass;
        /// <summary>
        /// The line headers of a decrypted calibration token, in order: version, UTC created,
        /// UTC expiry, gas serial numbers, smoke serial numbers, end.
        /// </summary>
        public string[] gCalibTokenLines = new string[]
        {
            "VERSION=",
            "UTC_CREATED=",
            "UTC_EXPIRY=",
            "GAS_SERIAL=",
            "SMOKE_SERIAL=",
            "END",
        };

        private Form owner;
        private GasSettings settings;
        private CComStream gCommPort2;

        public CGlobal(Form owner)
        {
            this.owner = owner;
            gGasTest = new GasTestType();
        }

        public bool IsDeviceConnected()
        {
            return (gGasMeter != null) && gGasMeter.IsConnected();
        }

        /// <summary>
        /// Opens the meter named by the settings (both meters when bothDevices), and reports
        /// whether it answered the login. A meter that does not answer is closed again.
        /// </summary>
        public bool EstablishConnection(GasSettings settings, bool isCancelled, bool bothDevices)
        {
            if (isCancelled)
                return false;

            this.settings = settings;
            Disconnect();
            connectBothDevices = bothDevices;

            // The first device is the one the settings say is in use; in a combo session the
            // second is the other kind, on connectionType2. The fields are filled as the streams
            // and meters are made, so a cancel from another thread can close them.
            bool firstIsGas = settings.isGasAnalyser;
            if (!OpenMeter(settings, settings.connectionType, firstIsGas, out gCommPort, out gGasMeter))
            {
                Disconnect();
                return false;
            }

            if (bothDevices)
            {
                if (!OpenMeter(settings, settings.connectionType2, !firstIsGas, out gCommPort2, out gGasMeter2))
                {
                    Disconnect();
                    return false;
                }
            }

            gIsOffline = false;
            return true;
        }

        /// <summary>
        /// A gas analyser uses rs232Port and ipaddr, a smoke meter rs232Port2 and ipaddrsmoke.
        /// </summary>
        private bool OpenMeter(GasSettings settings, Channels channel, bool isGas, out CComStream comm, out CGasMeter meter)
        {
            meter = null;
            if (Config.IsSimulator())
                channel = Channels.SIMULATOR;

            string rs232Port = null;
            int baudrate = isGas ? GAS_ANALYSER_BAUDRATE : SMOKE_METER_BAUDRATE;
            string bluetoothPort = null;
            string zigbeePort = null;
            string tcpPort = null;
            string ipAddress = null;

            switch (channel)
            {
                case Channels.RS232:
                    rs232Port = isGas ? settings.rs232Port : settings.rs232Port2;
                    // A single device uses the rate chosen on the connection page.
                    if (!connectBothDevices)
                        baudrate = settings.comPortBaudrate;
                    break;
                case Channels.BLUETOOTH:
                    bluetoothPort = settings.bluetoothPort;
                    break;
                case Channels.ZIGBEE:
                    zigbeePort = settings.zigbeePort;
                    break;
                case Channels.WIFI:
                    tcpPort = settings.tcpsocket;
                    ipAddress = isGas ? settings.ipaddr : settings.ipaddrsmoke;
                    break;
            }

            comm = new CComStream(rs232Port, baudrate, bluetoothPort, zigbeePort, tcpPort, ipAddress, settings.serialNo, 0);
            if (comm.Open(channel) < 1)
            {
                comm.Close();
                comm = null;
                return false;
            }

            // Serial and WiFi streams learn the device kind from the link; the Simulator does not
            // say, so the kind asked for is used.
            if (comm.testDev == null)
                comm.testDev = isGas ? "Gas Analyser" : "Smoke Meter";

            // The meter logs in from its own polling thread once the link is up.
            meter = new CGasMeter(ref comm, settings.userName, settings.password);
            int waited = 0;
            while (meter.LoginState != GALoginState.LoginOK &&
                   meter.LoginState != GALoginState.LoginFailed &&
                   waited < LOGIN_TIMEOUT_MS)
            {
                Thread.Sleep(LOGIN_POLL_MS);
                waited += LOGIN_POLL_MS;
            }

            if (meter.LoginState != GALoginState.LoginOK)
            {
                meter.Close();
                meter = null;
                comm.Close();
                comm = null;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Logs out of and closes the meter(s) and their streams.
        /// </summary>
        public void ShutdownGasMeter()
        {
            if (gGasMeter2 != null)
            {
                try
                {
                    gGasMeter2.Close();
                }
                catch
                {
                }
                gGasMeter2 = null;
            }
            if (gGasMeter != null)
            {
                try
                {
                    gGasMeter.Close();
                }
                catch
                {
                }
                gGasMeter = null;
            }
            if (gCommPort2 != null)
            {
                gCommPort2.Close();
                gCommPort2 = null;
            }
            if (gCommPort != null)
            {
                gCommPort.Close();
                gCommPort = null;
            }
        }

        public void Disconnect()
        {
            ShutdownGasMeter();
            gGasMeterTemp = null;
            connectBothDevices = false;
        }

        /// <summary>
        /// Asks for the activation code of the device (serial "0": any device); frmActivationCode
        /// checks it with Licensing and stores an accepted one with LicenseRegistry.
        /// </summary>
        public void PromptDeviceActivation(string serialNo)
        {
            using (frmActivationCode frm = new frmActivationCode(serialNo))
            {
                frm.StartPosition = FormStartPosition.CenterParent;
                frm.ShowDialog(owner);
            }
        }

        public void CalibCert_Show(GasCalibCert cert)
        {
            ShowCertificate(1, cert);
        }

        public void CalibCert_Show(SmokeCalibCert cert)
        {
            ShowCertificate(3, cert);
        }

        private void ShowCertificate(int kind, object cert)
        {
            using (frmReport report = new frmReport(this, kind, cert, settings, null))
            {
                report.StartPosition = FormStartPosition.CenterParent;
                report.ShowDialog(owner);
            }
        }
    }
}
