/*
 * Tests the calibration-token rules of frmCalib that need no real token. NewForm builds the form
 * over the installed test settings, and Call reaches the form's private methods through
 * reflection, so a test drives each rule directly without going through the user interface.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using AutoGasApp;
using AutoGasLib;
using Xunit;

namespace AutoGasApp.Tests
{
    /// <summary>
    /// The calibration token rules of frmCalib that hold without a token: no token is made here.
    /// The pass phrase stays unset (CGlobal.gCalibTokenEncPass), as the program ships.
    /// </summary>
    public class CalibTokenTests
    {
        /// <summary>
        /// The overload is picked by the runtime types of the arguments, so each argument must have
        /// exactly the parameter's type; a null argument cannot be passed, since GetType is called
        /// on it.
        /// </summary>
        private static object Call(frmCalib form, string name, params object[] args)
        {
            MethodInfo m = typeof(frmCalib).GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic, null, Array.ConvertAll(args, a => a.GetType()), null);
            return m.Invoke(form, args);
        }

        /// <summary>
        /// Test settings must be installed before GasSettings loads them, so the form reads the
        /// test's folders and not the program's own.
        /// </summary>
        private static frmCalib NewForm(out GasSettings settings)
        {
            AutoGasLib.Tests.TestSettings.Install();
            settings = new GasSettings(true);
            settings.LoadSettings();
            return new frmCalib(new CGlobal(null), settings);
        }

        [Fact]
        public void AMissingTokenFolderIsMadeWhenTheCalibratorOpens()
        {
            GasSettings settings;
            NewForm(out settings).Dispose();
            // The first form is opened only to learn the folder path; deleting the folder and
            // opening a second form shows that the constructor makes the folder again.
            string dir = settings.GetCalibTokensDirPath();
            Directory.Delete(dir, true);

            NewForm(out settings).Dispose();

            Assert.True(Directory.Exists(dir));
        }

        [Fact]
        public void AFileThatIsNoTokenIsRefused()
        {
            GasSettings settings;
            using (frmCalib form = NewForm(out settings))
            {
                string file = Path.Combine(settings.GetCalibTokensDirPath(), "no-token.tok");
                // The file has the .tok extension, so it is picked up as a token file, but it is
                // no token.
                File.WriteAllText(file, "VERSION=1|UTC_CREATED=01/01/2020 00:00:00|");
                try
                {
                    Assert.Null(Call(form, "verifyIsCalibToken", file));

                    List<CalibToken> tokens = new List<CalibToken>();
                    Call(form, "buildCalibTokenList", tokens);
                    Assert.Empty(tokens);
                }
                finally
                {
                    // The file is deleted even when an assertion fails, so later tests do not find
                    // it in the shared folder.
                    File.Delete(file);
                }
            }
        }

        /// <summary>
        /// The dates are checked on the decrypted token's fields (validateTokenUtc), so the rule is
        /// tested there: now must lie between the UTC created and UTC expiry dates.
        /// </summary>
        [Fact]
        public void ATokenIsValidOnlyBetweenItsUtcCreatedAndExpiryDates()
        {
            GasSettings settings;
            using (frmCalib form = NewForm(out settings))
            {
                // All three tokens are measured from one instant, and each date lies a day or more
                // from it, so the clock reading inside validateTokenUtc cannot fall on the other
                // side of a boundary.
                DateTime now = DateTime.UtcNow;
                CalibToken expired = new CalibToken() { utc_created = now.AddDays(-30), utc_expiry = now.AddDays(-1) };
                CalibToken notYetValid = new CalibToken() { utc_created = now.AddDays(1), utc_expiry = now.AddDays(30) };
                CalibToken current = new CalibToken() { utc_created = now.AddDays(-1), utc_expiry = now.AddDays(1) };

                Assert.False((bool)Call(form, "validateTokenUtc", expired));
                Assert.False((bool)Call(form, "validateTokenUtc", notYetValid));
                Assert.True((bool)Call(form, "validateTokenUtc", current));
            }
        }
    }
}
