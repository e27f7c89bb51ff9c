using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

namespace WebCamera
{
    /// <summary>
    /// A video capture driver reached through the Video for Windows calls in Avicap32/User32.
    /// Where those libraries do not exist (not Windows), no device is listed.
    /// </summary>
    public class WebcamDevice
    {
        // Video for Windows numbers its capture drivers 0 to 9.
        private const int MAX_DRIVERS = 10;

        private readonly int index;
        private readonly string name;
        private IntPtr hWnd = IntPtr.Zero;

        private WebcamDevice(int index, string name)
        {
            this.index = index;
            this.name = name;
        }

        public string Name
        {
            get { return name; }
        }

        /// <summary>
        /// Lists the installed capture drivers; empty when there are none or the capture library
        /// is missing.
        /// </summary>
        public static List<WebcamDevice> GetDevices()
        {
            List<WebcamDevice> devices = new List<WebcamDevice>();
            try
            {
                for (int i = 0; i < MAX_DRIVERS; i++)
                {
                    StringBuilder driverName = new StringBuilder(100);
                    StringBuilder driverVersion = new StringBuilder(100);
                    if (Avicap32.capGetDriverDescription((ushort)i, driverName, driverName.Capacity, driverVersion, driverVersion.Capacity) != IntPtr.Zero)
                    {
                        devices.Add(new WebcamDevice(i, driverName.ToString()));
                    }
                }
            }
            catch (DllNotFoundException)
            {
                devices.Clear();
            }
            catch (EntryPointNotFoundException)
            {
                devices.Clear();
            }
            return devices;
        }

        /// <summary>
        /// The device whose name matches, ignoring case and surrounding spaces; null if none does.
        /// </summary>
        public static WebcamDevice FindDevice(string deviceName)
        {
            if (deviceName == null)
                return null;
            deviceName = deviceName.Trim();
            foreach (WebcamDevice device in GetDevices())
            {
                if (string.Equals(device.Name.Trim(), deviceName, StringComparison.OrdinalIgnoreCase))
                    return device;
            }
            return null;
        }

        /// <summary>
        /// Shows the camera's live preview inside the given control.
        /// </summary>
        public void Attach(Control control)
        {
            Detach();
            hWnd = Avicap32.capCreateCaptureWindow(index.ToString(), Constants.WS_VISIBLE | Constants.WS_CHILD,
                                                   0, 0, control.Width, control.Height, control.Handle, 0);
            if (User32.SendMessage(hWnd, Constants.WM_CAP_DRIVER_CONNECT, (IntPtr)index, IntPtr.Zero) == IntPtr.Zero)
            {
                User32.DestroyWindow(hWnd);
                hWnd = IntPtr.Zero;
                return;
            }
            User32.SendMessage(hWnd, Constants.WM_CAP_SET_SCALE, (IntPtr)1, IntPtr.Zero);
            User32.SendMessage(hWnd, Constants.WM_CAP_SET_PREVIEWRATE, (IntPtr)66, IntPtr.Zero);
            User32.SendMessage(hWnd, Constants.WM_CAP_SET_PREVIEW, (IntPtr)1, IntPtr.Zero);
        }

        public void Detach()
        {
            if (hWnd == IntPtr.Zero)
                return;
            User32.SendMessage(hWnd, Constants.WM_CAP_DRIVER_DISCONNECT, (IntPtr)index, IntPtr.Zero);
            User32.DestroyWindow(hWnd);
            hWnd = IntPtr.Zero;
        }

        /// <summary>
        /// The current frame, copied through the clipboard; null when not attached or no image
        /// came.
        /// </summary>
        public Bitmap Capture()
        {
            if (hWnd == IntPtr.Zero)
                return null;
            User32.SendMessage(hWnd, Constants.WM_CAP_EDIT_COPY, IntPtr.Zero, IntPtr.Zero);
            IDataObject data = Clipboard.GetDataObject();
            if (data == null || !data.GetDataPresent(DataFormats.Bitmap))
                return null;
            Image image = (Image)data.GetData(DataFormats.Bitmap);
            return image == null ? null : new Bitmap(image);
        }
    }
}
