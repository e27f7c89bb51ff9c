using System.Drawing;
using System.IO;
using System.Reflection;

namespace AutoGasApp.Properties
{
    /// <summary>
    /// The program's images and report templates. The images are blank placeholders; the two
    /// report templates are the .htm files in the project's Resources folder, embedded in the
    /// assembly.
    /// </summary>
    internal static class Resources
    {
        private static Bitmap Blank(int width, int height)
        {
            return new Bitmap(width, height);
        }

        private static string Template(string fileName)
        {
            using (Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("AutoGasApp.Resources." + fileName))
            using (StreamReader reader = new StreamReader(stream))
            {
                return reader.ReadToEnd();
            }
        }

        internal static Bitmap Arrow { get { return Blank(64, 32); } }
        internal static Bitmap Arrow_Flip { get { return Blank(64, 32); } }
        internal static Bitmap Arrow_Straight { get { return Blank(64, 32); } }
        internal static Bitmap RS232_cable { get { return Blank(64, 32); } }
        internal static Bitmap RS232_cable_Flip { get { return Blank(64, 32); } }
        internal static Bitmap RS232_cable_Straight { get { return Blank(64, 32); } }
        internal static Bitmap WiFi_Router { get { return Blank(48, 48); } }
        internal static Bitmap WiFi_icon1 { get { return Blank(48, 48); } }
        internal static Bitmap Smoke_meter { get { return Blank(96, 96); } }
        internal static Bitmap UK_Gas_Analyser2 { get { return Blank(96, 96); } }
        internal static Bitmap Refresh { get { return Blank(16, 16); } }
        internal static Bitmap four_five_gas_opacity_header_48 { get { return Blank(48, 48); } }

        /// <summary>
        /// Report template used when no template file is set or found.
        /// </summary>
        internal static string Default_test_report { get { return Template("Default_test_report.htm"); } }

        /// <summary>
        /// Report template used when graphs are shown on the report.
        /// </summary>
        internal static string Test_Report_Mining { get { return Template("Test_Report_Mining.htm"); } }
    }
}
