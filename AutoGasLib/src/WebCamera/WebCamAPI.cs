/*
 * Declares platform-invoke entry points into avicap32.dll and user32.dll for listing capture
 * drivers, creating a capture window, sending it messages, and positioning or destroying it.
 */
using System;

using System.Text;
using System.Windows.Forms;
using System.Runtime.InteropServices;


namespace WebCamera
{
	//    Avicap32.dll API Calls
	public class Avicap32
	{
		/// <summary>
		/// Fills name and description for the driver at index, up to the given capacities; a zero
		/// return means no driver there.
		/// </summary>
		[DllImport("avicap32.dll")]
		public static extern IntPtr capGetDriverDescription(ushort index, StringBuilder name, int nameCapacity, StringBuilder description, int descriptionCapacity);

		[DllImport("avicap32.dll")]
		public static extern IntPtr capCreateCaptureWindow(string title, uint style, int x, int y, int width, int height, IntPtr window, int id);
	}

	//    User32.dll API Calls
	public class User32
	{
		/// <summary>
		/// Carries the Constants capture messages to the capture window; wParam and lParam hold
		/// each message's arguments.
		/// </summary>
		[DllImport("user32.dll")]
		public static extern IntPtr SendMessage(IntPtr hWnd, uint Msg, IntPtr wParam, IntPtr lParam);

		[DllImport("user32.dll")]
		public static extern IntPtr SetWindowPos(IntPtr hWnd, IntPtr hWndInsertAfter, int X, int Y, int cx, int cy, uint uFlags);

		[DllImport("user32")]
		public static extern IntPtr DestroyWindow(IntPtr hWnd);

	}



}
