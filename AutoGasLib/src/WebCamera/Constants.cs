/*
 * Message and window-style numbers for driving a video-capture window through SendMessage and
 * capCreateCaptureWindow.
 */
using Microsoft.VisualBasic;


namespace WebCamera
{
	//'///////////////////////////////////////////////////
	//'     API Constants.
	//'     Values taked from the VC++ "Vfw.h" file
	//'//////////////////////////////////////////////////
	public class Constants
	{
		/// <summary>
		/// Capture messages are offsets from WM_CAP; WS_CHILD and WS_VISIBLE are style flags
		/// combined with |.
		/// </summary>
		public const uint WM_CAP = 0x400;
		public const uint WM_CAP_DRIVER_CONNECT = WM_CAP + 10;
		public const uint WM_CAP_DRIVER_DISCONNECT = WM_CAP + 11;
		public const uint WM_CAP_EDIT_COPY = WM_CAP + 30;
		public const uint WM_CAP_SET_PREVIEW = WM_CAP + 50;
		public const uint WM_CAP_SET_OVERLAY = WM_CAP + 51;
		public const uint WM_CAP_SET_PREVIEWRATE = WM_CAP + 52;
		public const uint WM_CAP_SET_SCALE = WM_CAP + 53;
		public const uint WS_CHILD = 1073741824;
		public const uint WS_VISIBLE = 268435456;

	}
}
