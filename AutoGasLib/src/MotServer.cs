/*
 * Owns one serial port for the link and tracks whether it is Idle, Listening or Stopped. Connect
 * creates and opens the port at 9600 baud, even parity, 8 data bits and 1 stop bit with DTR and
 * RTS raised, then sets Listening. Disconnect closes the port, drops the reference and sets
 * Stopped. Port and Status expose this state to subclasses such as MotGasServer, whose listener
 * reads only while Status is Listening. IsConnected, ClearBuffer and SendBytes report failure as
 * false rather than throwing.
 */
using System;
using System.IO.Ports;

namespace AutoGasLib
{
    public class MotServer
    {
        private string portname;
        private SerialPort comport;
        private MotServerStatus status;

        public MotServer()
        {
            status = MotServerStatus.Idle;
            comport = null;
            portname = "COM1";
        }

        /// <summary>
        /// A null name returns InvalidArgument and changes nothing. Connecting while Listening
        /// closes the previous port first.
        /// </summary>
        public MotReturnCode Connect(string portname)
        {
            SerialPort port;

            MotReturnCode result;
            if (portname == null)
            {
                result = MotReturnCode.InvalidArgument;
            }
            else
            {
                if (status == MotServerStatus.Listening)
                    Disconnect();
                this.portname = portname;

                try
                {
                    port = new SerialPort(portname, 9600, Parity.Even, 8, StopBits.One);
                }
                catch (Exception ex)
                {
                    // On failure an error box is shown and the method returns before a new port is
                    // stored or Status is set to Listening.
                    Misc.DisplayErrorMsg("Could not create COM port '" + portname + "'.", ex);
                    return MotReturnCode.CannotCreatePort;
                }

                port.DtrEnable = true;
                port.RtsEnable = true;
                // The port is stored and Status is set to Listening even if Open fails below.
                // CannotOpenPort in the return value is then the only sign of it, and IsConnected
                // reports false.
                comport = port;
                result = MotReturnCode.Success;
                try
                {
                    port.Open();
                }
                catch (Exception ex)
                {
                    Misc.DisplayErrorMsg("Could not open COM port '" + portname + "'.", ex);
                    result = MotReturnCode.CannotOpenPort;
                }

                status = MotServerStatus.Listening;

                // start listening
                comport.DataReceived += new SerialDataReceivedEventHandler(comport_DataReceived);
            }

            return result;
        }

        private void comport_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
        }

        /// <summary>
        /// True only when a port exists and reports itself open; any exception while reading IsOpen
        /// gives false.
        /// </summary>
        public bool IsConnected()
        {
            bool state = false;

            if (Port != null)
            {
                try
                {
                    state = Port.IsOpen;
                }
                catch
                {
                }
            }

            return state;
        }

        public bool ClearBuffer()
        {
            bool state = false;
            if (IsConnected() == true)
            {
                try
                {
                    Port.DiscardInBuffer();
                    state = true;
                }
                catch
                {
                }
            }

            return state;
        }

        public bool SendBytes(byte[] bytes)
        {
            bool state = false;

            if (IsConnected() == true)
            {
                try
                {
                    Port.Write(bytes, 0, bytes.Length);
                    state = true;
                }
                catch
                {
                }
            }

            return state;
        }

        /// <summary>
        /// With no port, this only sets Status to Stopped. Errors from Close are ignored, and the
        /// reference is dropped either way.
        /// </summary>
        public void Disconnect()
        {
            if (comport != null)
            {
                try
                {
                    comport.Close();
                }
                catch
                {
                }

                comport = null;
            }

            status = MotServerStatus.Stopped;
        }

        public SerialPort Port
        {
            get
            {
                return comport;
            }
        }

        public MotServerStatus Status
        {
            get
            {
                return status;
            }
        }

        public virtual void Close()
        {
            Disconnect();
        }
    }
}
