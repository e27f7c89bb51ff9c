/*
 * Service and calibration actions for a connected gas analyser. Nearly every handler first calls
 * IsDeviceConnected, then reads or writes a gasMeter property or Req* command and reports the
 * result through Misc message boxes. For gas calibration, btnGasCalibrate_Click passes the chosen
 * file to IsCalibTokenValid(path, isGas). That method gets the token from verifyIsCalibToken
 * (XXTea decryption and '|' field parsing), checks its time window with validateTokenUtc, and
 * matches its serial list against gasMeter.ReqInfoSerialNo(). The overloads without a path do the
 * same over every *.tok file that buildCalibTokenList finds in calibTokensDir. The leak test
 * starts the leakTestTimer field, which polls the device's status every second until the test flag
 * clears.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Globalization;
using System.Timers;
using Microsoft.VisualBasic;
using AutoGasLib;

namespace AutoGasApp
{
    public partial class frmCalib : System.Windows.Forms.Form
    {
        /// <summary>
        /// Writes the typed text to the device as its serial number. Here the text only has to be
        /// non-empty and pass Information.IsNumeric. A value such as "12.5" passes that check, so
        /// whether the device takes it is up to the DeviceSerialNo setter, whose exception is shown
        /// and stops the success message.
        /// </summary>
        private void btnUpdateSerial_Click(System.Object sender, System.EventArgs e)
        {

            if (!IsDeviceConnected())
                return;

            String strInput = txtGasSerialNo.Text;
            // The empty check runs before IsNumeric so that empty input gets its own message.
            if (strInput.Length == 0)
            {
                Misc.MsgBox("Serial number cannot be empty. Please enter a valid serial number.", MsgBoxStyle.Critical);
                return;
            }

            if (!Information.IsNumeric(strInput))
            {
                Misc.MsgBox("Serial number has to be numeric. Please enter a valid serial number.", MsgBoxStyle.Critical);
                return;
            }

            try
            {
                // The setter talks to the device, so a write failure shows up as an exception and
                // not as a return code.
                gasMeter.DeviceSerialNo = strInput;
            }
            catch (Exception x)
            {
                Misc.DisplayErrorMsg("Could not set Gas Analyser serial number.", x);
                return;
            }

            Misc.DisplayInfoMsg(string.Format("Successfully set Gas Analyser serial number to {0}", strInput));
        }

        /// <summary>
        /// Maps a token error code to user text for the message boxes in IsCalibTokenValid(path,
        /// isGas). Any value not listed falls to default and gives an empty string, so the box
        /// shows no text.
        /// </summary>
        private static string GetErrorDescription(calib_token_error_t calibErrFlag)
        {
            string str = "";

            switch (calibErrFlag)
            {
                case calib_token_error_t.NO_ERROR:
                    str = "No Error";
                    break;
                case calib_token_error_t.INVALID_DIR:
                    str = "Invalid Directory.";
                    break;
                case calib_token_error_t.UTC_CREATED:
                    str = "UTC Created.";
                    break;
                case calib_token_error_t.UTC_EXPIRY:
                    str = "The token has expired.";
                    break;
                case calib_token_error_t.SERIAL_MISMATCH:
                    str = "The token is invalid due to mismatching serial number.";
                    break;
                case calib_token_error_t.NOT_A_TOKEN:
                    str = "The selected file is not a verifiable token.";
                    break;
                default:
                    str = "";
                    break;
            }

            return str;
        }

        /// <summary>
        /// Decrypts the file with XXTea and gCalibTokenEncPass, then cuts the text into as many
        /// '|'-terminated fields as gCalibTokenLines has entries. Each of the first six fields must
        /// start with its expected prefix. Returns null when a field is missing or a prefix
        /// differs. It also returns null when any step throws, such as an unreadable file, failed
        /// decryption, a bad date, or fewer than six expected entries, because the catch swallows
        /// all of these.
        /// </summary>
        private CalibToken verifyIsCalibToken(string path)
        {
            try 
            {
                // first decrypt the token
                // Decrypt the token
                String strTokenContent = XXTea.Decrypt(File.ReadAllText(path), globalMod.gCalibTokenEncPass);

                // parse the content based on the token file format
                // we need divide the content into lines
                string[] lines = new string[globalMod.gCalibTokenLines.Length];
                // Set when a field has no terminating '|'. Every field, the last included, must
                // end with one.
                bool bInvalidContent = false;
                for (int i = 0; i < lines.Length; i++)
                {
                    // for each line, find the delimeter ("|")
                    int nDelimPos = strTokenContent.IndexOf("|", StringComparison.Ordinal);
                    // The test is > 0, not >= 0, so an empty field (text starting with '|') counts
                    // as missing. Example with two expected fields: "A|B|" gives "A" and "B",
                    // while "A||" fails on the second field because the rest, "|", has its
                    // delimiter at 0.
                    if (nDelimPos > 0)
                    {
                        // delimeter found
                        // ok to extract the content
                        lines[i] = strTokenContent.Substring(0, nDelimPos);

                        // remove the current line from the content string
                        strTokenContent = strTokenContent.Substring(nDelimPos + 1);
                    }
                    else
                    {
                        bInvalidContent = true;
                        break;
                    }
                }

                // A missing field rejects the file before the header checks below, which read
                // lines[0] to lines[5] and need them filled.
                if (bInvalidContent)
                    return null;

                // convert content to CalibToken struct
                string[] content = (string[])globalMod.gCalibTokenLines.Clone();
                // Six prefixes are checked, but only the first five fields are stored. The sixth
                // is only tested for its prefix.
                CalibToken token = new CalibToken();

                // check for header
                if (lines[0].StartsWith(content[0]) &&
                    lines[1].StartsWith(content[1]) &&
                    lines[2].StartsWith(content[2]) &&
                    lines[3].StartsWith(content[3]) &&
                    lines[4].StartsWith(content[4]) &&
                    lines[5].StartsWith(content[5]))
                {
                    // all the headers are valid, extract the content now
                    token.version = lines[0].Substring(content[0].Length);
                    // The text after the prefix must match "dd/MM/yyyy HH:mm:ss" exactly in the
                    // invariant culture. Any other layout throws and the catch returns null. The
                    // parsed value is later compared with DateTime.UtcNow as it stands.
                    token.utc_created = DateTime.ParseExact((lines[1].Substring(content[1].Length)), "dd/MM/yyyy HH:mm:ss",
                        System.Globalization.CultureInfo.InvariantCulture);
                    token.utc_expiry = DateTime.ParseExact((lines[2].Substring(content[2].Length)), "dd/MM/yyyy HH:mm:ss",
                        System.Globalization.CultureInfo.InvariantCulture);
                    // The serial fields stay as raw text. IsCalibTokenValid splits them on commas
                    // later.
                    token.gas_serial = lines[3].Substring(content[3].Length);
                    token.smoke_serial = lines[4].Substring(content[4].Length);

                    return token;
                }
            } catch
            {
                // no need to handle, just exit
                return null;
            }

            // Reached only when one of the six prefixes did not match.
            return null;
        }

        /// <summary>
        /// Appends to the caller's list, without clearing it, every *.tok file in calibTokensDir
        /// that decrypts and parses by the same rules as verifyIsCalibToken. Files that fail any
        /// step are skipped silently. Directory.GetFiles is outside the try, so a problem with the
        /// directory itself reaches the caller.
        /// </summary>
        private void buildCalibTokenList(List<CalibToken> calibTokenList)
        {
            var arrFiles = Directory.GetFiles(calibTokensDir, "*.tok");

            foreach (string f in arrFiles)
            {
                try
                {
                    // convert content to CalibToken struct
                    string[] content = (string[])globalMod.gCalibTokenLines.Clone();
                    CalibToken token = new CalibToken();

                    // Decrypt the token
                    String strTokenContent = XXTea.Decrypt(File.ReadAllText(f), globalMod.gCalibTokenEncPass);
                    // Same field splitting as verifyIsCalibToken: each of the expected fields must
                    // end in '|' and must not be empty.
                    bool bInvalidContent = false;
                    // parse the content based on the token file format
                    // we need divide the content into lines
                    string[] lines = new string[globalMod.gCalibTokenLines.Length];
                    for (int i = 0; i < lines.Length; i++)
                    {
                        // for each line, find the delimeter ("|")
                        int nDelimPos = strTokenContent.IndexOf("|", StringComparison.Ordinal);
                        if (nDelimPos > 0)
                        {
                            // delimeter found
                            // ok to extract the content
                            lines[i] = strTokenContent.Substring(0, nDelimPos);

                            // remove the current line from the content string
                            strTokenContent = strTokenContent.Substring(nDelimPos + 1);
                        }
                        else
                        {
                            bInvalidContent = true;
                            break;
                        }
                    }

                    // An incomplete file moves the scan to the next file instead of ending it.
                    if (bInvalidContent)
                        continue;  // this token is invalid

                    // check for header
                    if (lines[0].StartsWith(content[0]) &&
                        lines[1].StartsWith(content[1]) &&
                        lines[2].StartsWith(content[2]) &&
                        lines[3].StartsWith(content[3]) &&
                        lines[4].StartsWith(content[4]) &&
                        lines[5].StartsWith(content[5]))
                    {
                        // all the headers are valid, extract the content now
                        token.version = lines[0].Substring(content[0].Length);
                        // A date that does not parse throws into the catch below, which drops only
                        // this file.
                        token.utc_created = DateTime.ParseExact(lines[1].Substring(content[1].Length), "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
                        token.utc_expiry = DateTime.ParseExact(lines[2].Substring(content[2].Length), "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
                        token.gas_serial = lines[3].Substring(content[3].Length);
                        token.smoke_serial = lines[4].Substring(content[4].Length);

                        // all good, add the token to the list
                        calibTokenList.Add(token);
                    }
                } catch
                {
                    // ignore invalid token files
                }
            }
        }
        /// <summary>
        /// Accepts the token only while UTC now lies between utc_created and utc_expiry, both ends
        /// included. Example: a creation time one day ahead gives X.TotalDays of -1 and is
        /// rejected. An expiry equal to now gives 0 and is accepted.
        /// </summary>
        private bool validateTokenUtc(CalibToken token)
        {
            DateTime dtUtcNow = DateTime.UtcNow;

            // check expiry date
            System.TimeSpan X = dtUtcNow.Subtract(token.utc_created);
            // A negative span means the token's creation time is still in the future.
            if (X.TotalDays < 0)
                return false;
            X = token.utc_expiry.Subtract(dtUtcNow);
            if (X.TotalDays < 0)
                return false;

            return true;
        }

        /// <summary>
        /// These four wrappers only pick the token field. True reads gas_serial and false reads
        /// smoke_serial. The forms with a path check one chosen file, and the others scan the token
        /// directory.
        /// </summary>
        private calib_token_error_t IsGasCalibTokenValid()
        {
            return IsCalibTokenValid(true);
        }
        private calib_token_error_t IsGasCalibTokenValid(string path)
        {
            return IsCalibTokenValid(path, true);
        }
        private calib_token_error_t IsSmokeCalibTokenValid()
        {
            return IsCalibTokenValid(false);
        }
        private calib_token_error_t IsSmokeCalibTokenValid(string path)
        {
            return IsCalibTokenValid(path, false);
        }
        /// <summary>
        /// Returns NO_ERROR at the first token, in file order, whose time window holds and whose
        /// serial list covers the connected device. Otherwise it shows one message and returns
        /// SERIAL_MISMATCH. The device serial always comes from gasMeter.ReqInfoSerialNo(); isGas
        /// changes only which token field is read.
        /// </summary>
        private calib_token_error_t IsCalibTokenValid(bool isGas)
        {
            List<CalibToken> calibTokenList = new List<CalibToken>();
            buildCalibTokenList(calibTokenList);


            // first get the serial number of selected device (gas or smoke)
            uint nCurrentDeviceSerialNo = 0;
            // Convert.ToUInt32 throws on a reply that is not a non-negative number, and this
            // method does not catch it.
            nCurrentDeviceSerialNo = Convert.ToUInt32(gasMeter.ReqInfoSerialNo());

            // search for a token that matches the serial number of the current device
            foreach (CalibToken token in calibTokenList)
            {
                // get the serial numbers to compare
                string strValidSerialNo = isGas ? token.gas_serial : token.smoke_serial;

                // valid the token file
                if (validateTokenUtc(token))
                {
                    // token has a valid UTC dates, we need to scan the serial no list
                    var serialList = strValidSerialNo.Split(',');
                    // Items are split on commas and not trimmed. Each item is "*", a single
                    // number, or an inclusive "from-to" range.
                    for (var i = 0; i < serialList.Length; i++)
                    {
                        var serial = serialList[i];
                        // "*" matches any device, but only when it is the whole item, with no
                        // spaces.
                        if (serial == "*")
                            return calib_token_error_t.NO_ERROR;

                        int nSerialNo;
                        // A plain number is compared directly. If it does not match, the loop
                        // moves to the next item without trying the range form.
                        if (int.TryParse(serial, out nSerialNo))
                        {
                            // ok to compare the serial number
                            if (nSerialNo == nCurrentDeviceSerialNo)
                                return calib_token_error_t.NO_ERROR;

                            continue;
                        }

                        //serial = "10-20"
                        var tmpSerial = serial.Split('-');
                        int nSerialFrom;
                        int nSerialTo;
                        // Example: "10-20" splits into "10" and "20" and covers serials 10 to 20.
                        // "20-10" is skipped because to < from. "10-20-30" uses only its first two
                        // parts. "abc" has one part and is skipped.
                        if (tmpSerial.Length <= 1
                            || int.TryParse(tmpSerial[0], out nSerialFrom) == false
                            || int.TryParse(tmpSerial[1], out nSerialTo) == false
                            || nSerialTo < nSerialFrom)
                            continue;

                        // Each value from nSerialFrom to nSerialTo is compared in turn. The int is
                        // widened to compare with the uint serial, so a negative value never
                        // matches.
                        for (nSerialNo = nSerialFrom; nSerialNo <= nSerialTo; nSerialNo++)
                        {
                            if (nSerialNo == nCurrentDeviceSerialNo)
                                return calib_token_error_t.NO_ERROR;
                        }
                    }
                }
            }

            // Reached when the directory has no parsable token, every token is outside its time
            // window, or no item covers the serial. All three cases give this one message and
            // SERIAL_MISMATCH.
            Misc.MsgBox($"No valid token found in " + calibTokensDir + "\r\n" + $"You will need to move a valid token into the token directory", MsgBoxStyle.OkOnly);

            // no valid token was found, return the error
            return calib_token_error_t.SERIAL_MISMATCH;
            }
        /// <summary>
        /// Checks one chosen file and returns a specific code: NOT_A_TOKEN when it does not parse,
        /// UTC_EXPIRY when now is outside its window, NO_ERROR on a serial match, and
        /// SERIAL_MISMATCH otherwise. Every failure shows its own message before returning, so the
        /// caller only has to stop.
        /// </summary>
        private calib_token_error_t IsCalibTokenValid(string path, bool isGas)
        {
            // first, find if the selected file is a valid token
            CalibToken calibToken = verifyIsCalibToken(path);
            if (calibToken == null)
            {
                Misc.MsgBox($"{GetErrorDescription(calib_token_error_t.NOT_A_TOKEN)}", MsgBoxStyle.OkOnly);
                return calib_token_error_t.NOT_A_TOKEN;
            }

            // first get the serial number of selected device (gas or smoke)
            uint nCurrentDeviceSerialNo = 0;
            // The serial is read before the time check, so a failing read throws even for a token
            // that would be rejected as expired.
            nCurrentDeviceSerialNo = Convert.ToUInt32(gasMeter.ReqInfoSerialNo());

            // search for a token that matches the serial number of the current device
            // get the serial numbers to compare
            string strValidSerialNo = isGas ? calibToken.gas_serial : calibToken.smoke_serial;

            // valid the token file
            if (validateTokenUtc(calibToken) == false)
            {
                // validateTokenUtc does not tell a token that is not yet valid from an expired
                // one, so both get the "expired" text.
                Misc.MsgBox($"{GetErrorDescription(calib_token_error_t.UTC_EXPIRY)}", MsgBoxStyle.OkOnly);
                return calib_token_error_t.UTC_EXPIRY;
            }

            // token has a valid UTC dates, we need to scan the serial no list
            var serialList = strValidSerialNo.Split(',');
            // Same item rules as the directory scan: "*", a single number, or an inclusive
            // "from-to" range.
            for (var i = 0; i < serialList.Length; i++)
            {
                var serial = serialList[i];
                if (serial == "*")
                    return calib_token_error_t.NO_ERROR;

                int nSerialNo;
                if (int.TryParse(serial, out nSerialNo))
                {
                    // ok to compare the serial number
                    if (nSerialNo == nCurrentDeviceSerialNo)
                        return calib_token_error_t.NO_ERROR;

                    continue;
                }

                //serial = "10-20"
                var tmpSerial = serial.Split('-');
                int nSerialFrom;
                int nSerialTo;
                if (tmpSerial.Length <= 1
                    || int.TryParse(tmpSerial[0], out nSerialFrom) == false
                    || int.TryParse(tmpSerial[1], out nSerialTo) == false
                    || nSerialTo < nSerialFrom)
                    continue;

                for (nSerialNo = nSerialFrom; nSerialNo <= nSerialTo; nSerialNo++)
                {
                    if (nSerialNo == nCurrentDeviceSerialNo)
                        return calib_token_error_t.NO_ERROR;
                }
            }

            // Shown when the file is a valid, current token but none of its items covers the
            // connected serial.
            Misc.MsgBox($"{path}" + $" is not a valid token file for the connected hardware." + "\r\n", MsgBoxStyle.OkOnly);

            // no valid token was found, return the error
            return calib_token_error_t.SERIAL_MISMATCH;
        }

        /// <summary>
        /// Runs in this order: connection check, device clock sync to UTC, token file choice and
        /// check against the connected serial, parsing of the three reference values and a check
        /// that each is positive, the calibration run, then a possible change to the calibration
        /// date. Any stop before ReqRunCalibration leaves the device's calibration untouched.
        /// </summary>
        private void btnGasCalibrate_Click(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            OpenFileDialog openFile = new OpenFileDialog();
            openFile.Filter = "AutoGas Token|*.tok";
            openFile.Title = "Select a Token File";

            // we check for the current date and time on device, if different, need to correct time

            DateTime deviceDateTime = gasMeter.DeviceDateTime;
            // DateTime.UtcNow carries fractions of a second, so equality needs a match to the
            // tick. dtSet below drops the fraction by rebuilding the time from whole fields.
            DateTime currentDateTime = DateTime.UtcNow;
            if (deviceDateTime != currentDateTime)
            {
                Misc.MsgBox("Synchronise device date.", MsgBoxStyle.OkOnly);
                DateTime dtSet = new DateTime(currentDateTime.Year, currentDateTime.Month, currentDateTime.Day,
                                              currentDateTime.Hour, currentDateTime.Minute, currentDateTime.Second);

                // A failed time set is reported but does not stop the calibration.
                try
                {
                    gasMeter.DeviceDateTime = dtSet;

                    // Display info for general configuration
                    Misc.DisplayInfoMsg("Successfully synchronised date to: " + dtSet.ToLongDateString());
                }
                catch (Exception x)
                {
                    Misc.DisplayErrorMsg("Could not set time.", x);
                }
            }

            // let us pass the gas calibration utc check
            if (openFile.ShowDialog() == DialogResult.OK)
            {
                // Load calibration token
                if (IsGasCalibTokenValid(openFile.FileName) != calib_token_error_t.NO_ERROR)
                    return;
            }
            else
            {
                // Cancelling the file dialog ends the handler without calibrating.
                return;
            }

            // Convert.ToSingle on a string follows the current culture, so the decimal separator
            // comes from system settings. Each parse failure shows its own message and stops.
            float fltActualCOValue;
            float fltActualCO2Value;
            float fltActualHCValue;

            try
            {
                fltActualCOValue = System.Convert.ToSingle(txtActualCO.Text);
            }
            catch
            {
                Misc.MsgBox("Invalid CO value entered.", MsgBoxStyle.Critical);
                return;
            }

            try
            {
                fltActualCO2Value = System.Convert.ToSingle(txtActualCO2.Text);
            }
            catch
            {
                Misc.MsgBox("Invalid CO2 value entered.", MsgBoxStyle.Critical);
                return;
            }

            try
            {
                fltActualHCValue = System.Convert.ToSingle(txtActualHC.Text);
            }
            catch
            {
                Misc.MsgBox("Invalid HC value entered.", MsgBoxStyle.Critical);
                return;
            }

            // Parsing runs in CO, CO2, HC order, but the sign checks run HC, CO, CO2. With several
            // non-positive values, only the HC message appears.
            if (fltActualHCValue <= 0)
            {
                Misc.MsgBox("HC value cannot be zero or negative.", MsgBoxStyle.Critical);
                return;
            }

            if (fltActualCOValue <= 0)
            {
                Misc.MsgBox("CO value cannot be zero or negative.", MsgBoxStyle.Critical);
                return;
            }

            if (fltActualCO2Value <= 0)
            {
                Misc.MsgBox("CO2 value cannot be zero or negative.", MsgBoxStyle.Critical);
                return;
            }

            GasCode gRet;
            try
            {
                // An exception is shown and turned into Failure, so the general error box at the
                // gRet test also appears.
                gRet = gasMeter.ReqRunCalibration(fltActualCOValue, fltActualCO2Value, fltActualHCValue);
            }
            catch (Exception x)
            {
                Misc.DisplayErrorMsg("Could not run calibration.", x);
                gRet = GasCode.Failure;
            }

            // Both dates are read from the device before gRet is tested. Neither read is inside a
            // try.
            DateTime gasLastCalibratedDateTime = gasMeter.GasCalibrationDate;

            DateTime gasCurrentDateTime = gasMeter.DeviceDateTime;

            if (gRet != GasCode.Success)
            {
                Misc.MsgBox("Error occurred while running calibration.", MsgBoxStyle.Critical);
                return;
            }

            // only update calibration date if the 6 months calibration became due
            // within the last 14 days

            DateTime gasValidCalibrationDateTime = gasLastCalibratedDateTime.AddMonths(6);
            // The date changes only when the six-month mark (last date + 6 months) has passed by
            // 14 days or less, and it is set to that mark, not to today. Example: with mark M, a
            // device date of M + 10 days sets M. A date of M + 20 days, or any date before M,
            // leaves it unchanged.
            if(gasValidCalibrationDateTime < gasCurrentDateTime)
            {
               if((gasCurrentDateTime - gasValidCalibrationDateTime).TotalDays <= 14)
               {
                    // set new calibration date
                    // ok to update calibration date and time
                    bool bContinue = true;
                    // The loop body runs once: a successful set reaches break, and a failure
                    // returns after its message.
                    while (bContinue)
                    {
                        try
                        {
                            gasMeter.GasCalibrationDate = gasValidCalibrationDateTime;
                        }
                        catch (Exception x)
                        {
                            Misc.DisplayErrorMsg("Could not set gas calibration date and time.", x);
                            return;
                        }

                        break;
                    }
                }
            }
            // This message appears whether or not the calibration date was moved.
            Misc.MsgBox("Calibration has been successfully finished.", MsgBoxStyle.Information);
        }

        /// <summary>
        /// Selecting everything on entry lets typing replace the old value.
        /// </summary>
        private void txtActualCO_Enter(System.Object sender, System.EventArgs e)
        {
            txtActualCO.SelectAll();
        }

        private void txtActualCO2_Enter(System.Object sender, System.EventArgs e)
        {
            txtActualCO2.SelectAll();
        }

        private void txtActualHC_Enter(System.Object sender, System.EventArgs e)
        {
            txtActualHC.SelectAll();
        }

        /// <summary>
        /// Changes made before IsFormLoaded is true are ignored, which keeps the combo's setup from
        /// writing to the device. Index 1 sets FOURGAS and index 2 sets FIVEGAS.
        /// </summary>
        private void cbModelType_SelectedIndexChanged(System.Object sender, System.EventArgs e)
        {
            if (IsFormLoaded)
            {
                if (!IsDeviceConnected())
                    return;

                try
                {
                    if (cbModelType.SelectedIndex == 1)
                        gasMeter.DevModelType = DEV_MODELTYPE.FOURGAS;
                    else if (cbModelType.SelectedIndex == 2)
                        gasMeter.DevModelType = DEV_MODELTYPE.FIVEGAS;
                }
                catch
                {
                    Misc.MsgBox("Could not set device model type.", MsgBoxStyle.Critical);
                    return;
                }
                Misc.MsgBox("Successfully set device model type.", MsgBoxStyle.Information);
            }
        }

        /// <summary>
        /// Two-point temperature calibration. Each point pairs a typed temperature with the ADC
        /// reading that lnkTempPoint1 or lnkTempPoint2 put in its label. All four texts are checked
        /// for presence and for numbers before any conversion, so the Convert.ToSingle calls below
        /// get checked text.
        /// </summary>
        private void btnTempCalib_Click(System.Object sender, System.EventArgs e)
        {

            AutoGasLib.SensorTempCalib inCalib = new SensorTempCalib();

            if (!IsDeviceConnected())
                return;

            String strInput = txtTempPoint1.Text;
            if (strInput.Length == 0)
            {
                Misc.MsgBox("Please enter temperature value for point 1.");
                txtTempPoint1.Focus();
                txtTempPoint1.SelectAll();
                return;
            }

            if (!Information.IsNumeric(strInput))
            {
                Misc.MsgBox("Please enter a valid number for temperature point 1.");
                txtTempPoint1.Focus();
                txtTempPoint1.SelectAll();
                return;
            }

            strInput = txtTempPoint2.Text;
            if (strInput.Length == 0)
            {
                Misc.MsgBox("Please enter temperature value for point 2.");
                txtTempPoint2.Focus();
                txtTempPoint2.SelectAll();
                return;
            }

            if (!Information.IsNumeric(strInput))
            {
                Misc.MsgBox("Please enter a valid number for temperature point 2.");
                txtTempPoint2.Focus();
                txtTempPoint2.SelectAll();
                return;
            }

            // After a failed or unfinished read the label holds "ERR!" or "Loading...". Both fail
            // IsNumeric and give the missing-ADC message.
            strInput = lblTempPoint1.Text;
            if (strInput.Length == 0)
            {
                Misc.MsgBox("ADC value for for point 1 is missing.");
                return;
            }

            if (!Information.IsNumeric(strInput))
            {
                Misc.MsgBox("ADC value for for point 1 is missing.");
                return;
            }

            strInput = lblTempPoint2.Text;
            if (strInput.Length == 0)
            {
                Misc.MsgBox("ADC value for for point 2 is missing.");
                return;
            }

            if (!Information.IsNumeric(strInput))
            {
                Misc.MsgBox("ADC value for for point 2 is missing.");
                return;
            }

            inCalib.point1.temp = Convert.ToSingle(txtTempPoint1.Text);
            inCalib.point2.temp = Convert.ToSingle(txtTempPoint2.Text);
            inCalib.point1.adc = Convert.ToSingle(lblTempPoint1.Text);
            inCalib.point2.adc = Convert.ToSingle(lblTempPoint2.Text);

            // inCalib goes by ref with both points filled. Only the GasCode result decides the
            // message.
            if (gasMeter.ReqSensorTempCalibrate(ref inCalib) == GasCode.Success)
            {
                Misc.MsgBox("Successfully calibrated temperature sensor.", MsgBoxStyle.Information);
            }
            else
            {
                Misc.MsgBox("Error calibrating temperature sensor.", MsgBoxStyle.Critical);
                return;
            }
        }

        /// <summary>
        /// Fetches the sensor's current ADC value into the point 1 label. Refresh paints
        /// "Loading..." at once, because the UI thread would not repaint before this handler
        /// returns.
        /// </summary>
        private void lnkTempPoint1_LinkClicked(System.Object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
        {

            AutoGasLib.SensorTempCalib inCalib = new SensorTempCalib();

            if (!IsDeviceConnected())
                return;

            lblTempPoint1.Text = "Loading...";
            lblTempPoint1.Refresh();
            if (gasMeter.ReqSensorTempRead(ref inCalib) == GasCode.Success)
            {
                // The "0000" format pads and rounds to whole digits, so a reading of 87.4 shows as
                // "0087".
                lblTempPoint1.Text = Strings.Format(inCalib.current.adc, "0000");
                return;
            }
            lblTempPoint1.Text = "ERR!";
        }

        /// <summary>
        /// Same as the point 1 link, but fills the point 2 label.
        /// </summary>
        private void lnkTempPoint2_LinkClicked(System.Object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
        {

            AutoGasLib.SensorTempCalib inCalib = new SensorTempCalib();

            if (!IsDeviceConnected())
                return;

            lblTempPoint2.Text = "Loading...";
            lblTempPoint2.Refresh();
            if (gasMeter.ReqSensorTempRead(ref inCalib) == GasCode.Success)
            {
                lblTempPoint2.Text = Strings.Format(inCalib.current.adc, "0000");
            }
            else
            {
                lblTempPoint2.Text = "ERR!";
            }
        }
        private void btnFormat_Click(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            // DefaultButton2 makes No the default, so pressing Enter keeps the data. Only an
            // explicit No stops here.
            if (Misc.MsgBox("This will erase all stored test data on gas analyser." + "\r\nAre you sure you want to erase all data and format dataflash?", MsgBoxStyle.YesNo | MsgBoxStyle.Question | MsgBoxStyle.DefaultButton2) == MsgBoxResult.No)
                return;

            if (gasMeter.ReqMemoryFormat() == GasCode.Success)
                Misc.MsgBox("Successfully formated dataflash.", MsgBoxStyle.Information);
            else
                Misc.MsgBox("Error formating dataflash.", MsgBoxStyle.Critical);
        }

        private void btnFirmwareLaunchBootloader_Click(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            // Success here means the command was accepted. This handler does not check the
            // device's state after launch.
            if (gasMeter.ReqLaunchBootloader() == GasCode.Success)
                Misc.MsgBox("Successfully launched bootloader.", MsgBoxStyle.Information);
            else
                Misc.MsgBox("Error launching bootloader.", MsgBoxStyle.Critical);
        }

        private void btnCalibDateGasSet_Click(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            DateTime dt = dtCalibDateGas.Value;
            // Keeps the date picked in dtCalibDateGas but takes hour, minute and second from the
            // local clock, read three times. The calibration handler instead works from UTC.
            DateTime dtSet = new DateTime(dt.Year, dt.Month, dt.Day, System.DateTime.Now.Hour, System.DateTime.Now.Minute, System.DateTime.Now.Second);

            try
            {
                gasMeter.GasCalibrationDate = dtSet;
            }
            catch (Exception x)
            {
                Misc.DisplayErrorMsg("Could not set gas calibration date and time.", x);
                return;
            }

            Misc.MsgBox("Successfully set gas calibration date and time.", MsgBoxStyle.Information);
        }

        /// <summary>
        /// The period must be a whole number from 1 to 12. IsNumeric accepts "2.5", but
        /// Convert.ToInt32 on that string throws, nMonths becomes 0, and the out-of-range message
        /// follows.
        /// </summary>
        private void btnCalibSetMonthsGas_Click(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            int nMonths;
            String strInput = txtCalibMonthsGas.Text.Trim();
            if (strInput.Length == 0)
            {
                Misc.MsgBox("Please enter calibration period in months.", MsgBoxStyle.Exclamation);
                return;
            }

            if (!Information.IsNumeric(strInput))
            {
                Misc.MsgBox("Please make sure the calibraiton period is a valid numeric integer.", MsgBoxStyle.Exclamation);
                return;
            }

            try
            {
                nMonths = Convert.ToInt32(strInput);
            }
            catch
            {
                nMonths = 0;
            }

            if ((nMonths < 1) || (nMonths > 12))
            {
                Misc.MsgBox("Calibration period is out of range. Enter a valid number between 1 and 12.", MsgBoxStyle.Exclamation);
                return;
            }

            try
            {
                // The cast cannot lose value because the range 1–12 was enforced above.
                byte byteMonths = (byte)nMonths;
                var gRet = gasMeter.ReqSetCalibPeriod(MeterType.GasAnalyser, ref byteMonths, true);
                if (gRet == GasCode.Success)
                    Misc.MsgBox("Successfully set gas calibration period to " + nMonths.ToString() + " months.", MsgBoxStyle.Information);
                else
                    Misc.MsgBox("Could not set gas calibration period.", MsgBoxStyle.Critical);

            }
            catch (Exception x)
            {
                Misc.DisplayErrorMsg("Could not set gas calibration period.", x);
                return;
            }
        }

        private void btnLockMeter_Click(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            try
            {
                // The lock is written with no confirmation prompt, as soon as the button is
                // clicked.
                gasMeter.ActivationState = UNIT_ACIVATION_STATE.LOCKED;
            }
            catch (Exception x)
            {
                Misc.DisplayErrorMsg("Could not set activation state.", x);
                return;
            }

            Misc.MsgBox("Successfully set activation state.", MsgBoxStyle.Information);
        }

        private void btnCalibCert_Click(System.Object sender, System.EventArgs e)
        {
            DisplayCalibCertificate();
        }

        /// <summary>
        /// Each field that fails to parse, an empty one included, stays at -1000 while the others
        /// still parse. So the certificate can get a mix of entered values and -1000.
        /// </summary>
        private AmbientCondition getAmbient()
        {
            AmbientCondition ambientCondition = new AmbientCondition();
            float temp = -1000;
            float press = -1000;
            float humid = -1000;
            try
            {
                temp = Convert.ToSingle(txtAmbientTemp.Text);
            }
            catch
            {
            }

            try
            {
                press = Convert.ToSingle(txtAmbientPress.Text);
            }
            catch
            {
            }

            try
            {
                humid = Convert.ToSingle(txtAmbientHumidity.Text);
            }
            catch
            {
            }

            ambientCondition.temperature = temp;
            ambientCondition.pressure = press;
            ambientCondition.humidity = humid;

            return ambientCondition;
        }

        private void DisplayCalibCertificate()
        {
            AmbientCondition ambientCondition = getAmbient();

            // The report is shown modally. A form shown with ShowDialog is not disposed when it
            // closes, so it is disposed below, and any error from that is ignored.
            frmReport report = new frmReport(globalMod, 1, null, settings, ambientCondition);
            report.StartPosition = FormStartPosition.CenterParent;
            report.ShowDialog();
            if (!report.IsDisposed)
            {
                try
                {
                    report.Dispose();
                }
                catch
                {
                }
            }
        }

        private void btnCalibCtrlPump_Click(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            // A failed read of the pump state ends the handler silently, with no message and no
            // write.
            bool bValue;
            try
            {
                bValue = gasMeter.Pump;
            }
            catch
            {
                return;
            }

            // The button caption is set to the action the next click will take, opposite to the
            // state being written.
            if (bValue)
            {
                bValue = false;
                btnCalibCtrlPump.Text = "Turn On Pump";
            }
            else
            {
                bValue = true;
                btnCalibCtrlPump.Text = "Turn Off Pump";
            }

            try
            {
                gasMeter.Pump = bValue;
            }
            catch
            {
                Misc.MsgBox("Could not update the state of the pump.", MsgBoxStyle.Critical);
            }
        }

        private void cbCalibCtrlInlsets_SelectedIndexChanged(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            GasInletType gasInlet;

            // Index 1 means fresh air, 2 exhaust gas and 3 calibration gas. Index 0, or no
            // selection (-1), returns without writing.
            switch (cbCalibCtrlInlsets.SelectedIndex)
            {
                case 1:
                    gasInlet = GasInletType.FreshAir;
                    break;

                case 2:
                    gasInlet = GasInletType.ExhaustGas;
                    break;

                case 3:
                    gasInlet = GasInletType.CalibrationGas;
                    break;

                default:
                    return;
            }

            try
            {
                gasMeter.GasInlet = gasInlet;
            }
            catch
            {
                Misc.MsgBox("Could not update gas inlet port.", MsgBoxStyle.Critical);
            }
        }

        private void btnCalibInstallNox_Click(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            bool bSuccess = false;

            try
            {
                // install new NOx sensor, once it has been registered, we run zeroing new
                bSuccess = gasMeter.ReqIcalInstallCheckNewNOx() == GasCode.Success
                        && gasMeter.ReqPerformZeroing() == GasCode.Success;
            }
            catch
            {
            }

            if (bSuccess)
            {
                Misc.MsgBox("Successfully registered new NOx sensor on the gas bench.\r\n\r\nPlease allow zeroing to finish.", MsgBoxStyle.Information);
                return;
            }

            Misc.MsgBox("An error occurred while registering new NOx sensor.", MsgBoxStyle.Critical);
        }

        private void btnCalibRestoreFactoryDefault_Click(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            // Only Yes goes on to the restore. Enter picks No through DefaultButton2.
            if (Misc.MsgBox("Are you sure you want to restore eeprom data on gas bench board to factory defaults?", MsgBoxStyle.YesNo | MsgBoxStyle.Question | MsgBoxStyle.DefaultButton2) != MsgBoxResult.Yes)
                return;

            bool bSuccess = false;

            try
            {
                bSuccess = gasMeter.ReqIcalRestoreEepromToDefault() == GasCode.Success;
            }
            catch
            {
            }

            if (bSuccess)
            {
                Misc.MsgBox("Successfully restored eeprom data on gas bench board to factory defaults.", MsgBoxStyle.Information);
                return;
            }

            Misc.MsgBox("An error occurred while restoring eeprom data on gas bench board to factory defaults.", MsgBoxStyle.Critical);
        }

        private void btnCalibZeroing_Click(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            bool bSuccess = false;

            try
            {
                bSuccess = gasMeter.ReqPerformZeroing() == GasCode.Success;
            }
            catch
            {
            }

            if (bSuccess)
            {
                // The message confirms that the command was sent, not that zeroing has finished.
                Misc.MsgBox("Successfully sent zeroing command.", MsgBoxStyle.Information);
                return;
            }

            Misc.MsgBox("An error occurred while issuing zeroing command.", MsgBoxStyle.Critical);
        }

        private void btnCalibLeaktest_Click(System.Object sender, System.EventArgs e)
        {
            if (!IsDeviceConnected())
                return;

            bool bSuccess = false;

            try
            {
                bSuccess = gasMeter.ReqPerformLeakTest() == GasCode.Success;
            }
            catch
            {
            }

            if (bSuccess)
            {
                // The message box blocks, so polling starts only after the user closes it.
                Misc.MsgBox("Plug leak-check stopper onto gas sampling probe.\nHold it shut until further prompt (up to 40 seconds).", MsgBoxStyle.Information);

                // A new timer is assigned to the leakTestTimer field on each successful start.
                // Every second it calls onLeakTestTimedEvent, which stops it.
                leakTestTimer = new System.Timers.Timer();
                leakTestTimer.Interval = 1000;
                leakTestTimer.Elapsed += onLeakTestTimedEvent;
                leakTestTimer.AutoReset = true;
                leakTestTimer.Enabled = true;

                return;
            }

            Misc.MsgBox("An error occurred while issuing leak test command.", MsgBoxStyle.Critical);
        }

        /// <summary>
        /// Runs on a thread-pool thread, as System.Timers.Timer raises Elapsed there. While
        /// GasStatus.LeakTest is set, the tick does nothing. Once the flag clears, it stops the
        /// timer and reports pass or fail from GasErrors.LeakTest_Err.
        /// </summary>
        private void onLeakTestTimedEvent(Object source, ElapsedEventArgs e)
        {
            var gasStatus = gasMeter.GasStatus;
            if (!gasStatus.LeakTest)
            {
                // The timer is turned off before the result box so that no further ticks poll the
                // device while the box waits for the user.
                leakTestTimer.Enabled=false;
                var gasErrors = gasMeter.GasErrors;
                if (gasErrors.LeakTest_Err)
                {
                    Misc.MsgBox("Leak test has failed. Please run it again.", MsgBoxStyle.Critical);
                } else {
                    Misc.MsgBox("Leak test has passed.", MsgBoxStyle.Information);
                }
            }
        }
    }
}
