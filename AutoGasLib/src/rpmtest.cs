using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Management;



namespace AutoGasLib
{
	/// <summary>
	/// Engine speed test
	/// </summary>
	internal class RpmTest
	{
		/// <summary>
		/// Engine speed test with no state or behaviour yet.
		/// </summary>
		public RpmTest()
		{
		}
	}
}
