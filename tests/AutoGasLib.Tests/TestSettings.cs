using System;
using System.IO;

namespace AutoGasLib.Tests
{
    /// <summary>
    /// GasSettings keeps config.dat in ..\ProgramData\Gas Analyser AU WiFi\ beside the program
    /// folder and copies it from the program folder on first run. The test host is not the
    /// program folder, so the shipped file is put in place first, at the path GasSettings forms.
    /// GasSettings also needs the program folder as it names it (with a trailing backslash, which
    /// without MONO_IOMAP is part of a folder's name), else it keeps that folder as the data folder.
    /// </summary>
    internal static class TestSettings
    {
        public static void Install()
        {
            // Test classes run in parallel, and the test projects share this folder; the first two
            // must not both copy the file.
            lock (typeof(TestSettings))
            {
                Directory.CreateDirectory(Misc.ApplicationRootPath());
                string dataDir = new DirectoryInfo(Misc.ApplicationRootPath()).Parent.FullName + @"\ProgramData\Gas Analyser AU WiFi\";
                if (!File.Exists(dataDir + "config.dat"))
                {
                    Directory.CreateDirectory(dataDir);
                    File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.dat"), dataDir + "config.dat", true);
                }
            }
        }
    }
}
