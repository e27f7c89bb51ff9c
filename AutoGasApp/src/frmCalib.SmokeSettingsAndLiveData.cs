/*
 * Drives the smoke and rpm settings, certificate storage, device commands and live readouts of the
 * calibration form. Most click handlers first return when IsDeviceConnected is false, then
 * validate any text input, make a request on the shared gasMeter field and report the returned
 * GasCode or any exception in a message box. The two certificate handlers fetch a certificate from
 * the meter, save it through CalibrationDb, reopen the saved file and show it via globalMod. The
 * three Update methods each reset a cursor field to zero and then call Add helpers that overwrite
 * or append the list row at that cursor, so rows keep fixed positions between refreshes. A radio
 * button per list picks the gas source, and otherwise the smoke source is used, except that the
 * error list then adds nothing.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using AutoGasLib;
using GasLibVb;
using Microsoft.VisualBasic;
namespace AutoGasApp
{
	public partial class frmCalib : Form
	{
		/// <summary>
		/// Fetches the gas calibration certificate from the meter, stores it in the certificate
		/// database folder and then displays it. The display goes through the saved file: the path
		/// returned by SaveCertificate is opened into cert, and that object is what CalibCert_Show
		/// receives.
		/// </summary>
		private void btnStoreCertDb_Click(object sender, EventArgs e)
		{
			CalibrationDb calibrationDb = new CalibrationDb();
			GasCalibCert cert = new GasCalibCert();
			if (!IsDeviceConnected())
			{
				Misc.MsgBox("Gas analyser is not connected. Cannot retrieve the certificate.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
			}
			else
			{
				GasCode gasCode = gasMeter.GetGasCalibrationCertificate(ref cert);
				if (gasCode != GasCode.GASCODE_SUCCESS)
				{
					string text = "Could not retrieve calibration certificate.";
					// Only GASCODE_CANT_COMM_WITH_MCU is reported as a lost connection. Every
					// other failing code falls into the generic communication error line.
					text = text + "\r\n" + ((gasCode != GasCode.GASCODE_CANT_COMM_WITH_MCU) ? "Communication error." : "Connection lost.");
					Misc.MsgBox(text, Microsoft.VisualBasic.MsgBoxStyle.Critical);
				}
				else
				{
					string fileSavedName;
					CalibrationDb.CalibDbReturnCodes calibDbReturnCodes = CalibrationDb.SaveCertificate(gasMeter.CalibCertGas, forceOverride: false, out fileSavedName);
					// CALIBDB_DUPLICATED_FILE is accepted alongside CALIBDB_SUCCESS, so a
					// certificate the database already holds still goes on to be opened and shown.
					// Any other code stops here with an error message.
					if (calibDbReturnCodes != CalibrationDb.CalibDbReturnCodes.CALIBDB_SUCCESS && calibDbReturnCodes != CalibrationDb.CalibDbReturnCodes.CALIBDB_DUPLICATED_FILE)
					{
						Misc.MsgBox("Error occurred while saving certificate file to the database folder.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
					}
					else if (File.Exists(fileSavedName))
					{
						// Only a CALIBDB_SUCCESS result from reading the saved file back reaches
						// CalibCert_Show.
						calibDbReturnCodes = calibrationDb.OpenCertificate(fileSavedName, cert);
						if (calibDbReturnCodes == CalibrationDb.CalibDbReturnCodes.CALIBDB_SUCCESS)
						{
							globalMod.CalibCert_Show(cert);
						}
						else
						{
							Misc.MsgBox("Error reading certificate.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
						}
					}
				}
			}
		}

		/// <summary>
		/// Sends the bootloader launch request only while btnRunBootloader is visible. While that
		/// button is hidden the click does nothing, and there is no connection check or result
		/// message here.
		/// </summary>
		private void btnBootloader_Click(object sender, EventArgs e)
		{
			if (btnRunBootloader.Visible)
			{
				gasMeter.ReqLaunchBootloader();
			}
		}

		private void ShowSmokeCalibCert()
		{
			frmReport frmReport = new frmReport(globalMod, 3, null, settings, null);
			frmReport.StartPosition = FormStartPosition.CenterParent;
			// ShowDialog blocks until the report form closes.
			frmReport.ShowDialog();
			// A WinForms form closed after ShowDialog is hidden rather than disposed, so it is
			// disposed here explicitly. Any exception from Dispose is swallowed.
			if (!frmReport.IsDisposed)
			{
				try
				{
					frmReport.Dispose();
				}
				catch
				{
				}
			}
		}

		private void btnSmokeCertView_Click(object sender, EventArgs e)
		{
			ShowSmokeCalibCert();
		}

		/// <summary>
		/// Validates a smoke calibration period of 1 to 12 months from the text box and sends it to
		/// the meter. The text is trimmed first, so "  6 " is accepted as 6.
		/// </summary>
		private void btnCalibSetMonthsSmoke_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}
			string text = this.txtCalibMonthsSmoke.Text.Trim();
			if (text.Length == 0)
			{
				Misc.MsgBox("Please enter calibration period in months.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
				return;
			}
			// IsNumeric also accepts decimals, which Convert.ToInt32 rejects. For example, "6.5"
			// passes here, throws FormatException below, becomes 0 and is then reported as out of
			// range. A value too large for int, such as "99999999999", ends the same way through
			// OverflowException.
			if (!Microsoft.VisualBasic.Information.IsNumeric((object)text))
			{
				Misc.MsgBox("Please make sure the calibraiton period is a valid numeric integer.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
				return;
			}
			int num;
			try
			{
				num = System.Convert.ToInt32(text);
			}
			catch
			{
				num = 0;
			}
			// This range check also catches the 0 set by the catch, so any unparsable input ends
			// in the range message instead of being sent.
			if (num < 1 || num > 12)
			{
				Misc.MsgBox("Calibration period is out of range. Enter a valid number between 1 and 12.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
				return;
			}
			byte period;
			GasCode gasCode;
			try
			{
				// The byte cast cannot wrap because num is already between 1 and 12. period goes
				// by ref, and the success message reports num, not whatever period holds
				// afterwards.
				period = (byte)num;
				gasCode = gasMeter.ReqSetCalibPeriod(MeterType.SmokeMeter, ref period, true);
			}
			catch (Exception ex)
			{
				Misc.DisplayErrorMsg("Could not update calibration period.", ex);
				return;
			}
			if (gasCode == GasCode.GASCODE_SUCCESS)
			{
				Misc.MsgBox("Successfully set smoke calibration period to " + num + " months.", Microsoft.VisualBasic.MsgBoxStyle.Information);
			}
			else
			{
				Misc.MsgBox("Could not set smoke caliration period.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
			}
		}

		/// <summary>
		/// Reads the weekly check filter as absorption in m⁻¹, converts it to opacity and sends
		/// that opacity to the meter.
		/// </summary>
		private void btnCalibSetWCFilter_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}
			string text = txtCalibWCFilter.Text.Trim();
			if (text.Length == 0)
			{
				Misc.MsgBox("Please enter the weekly check filter in m⁻¹ absorption.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
				return;
			}
			if (!Information.IsNumeric((object)text))
			{
				Misc.MsgBox("Please make sure the weekly check filter value is numeric.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
				return;
			}
			Absorption absorption;
			try
			{
				// A conversion failure yields an absorption of 0, which the range check below
				// rejects, so an unparsable value is never sent.
				absorption = new Absorption(System.Convert.ToSingle(text));
			}
			catch
			{
				absorption = new Absorption(0f);
			}
			// Both ends are inclusive: 0.1 and 4 are accepted, while "0.05" or "4.5" stop here
			// with a message.
			if (absorption.val < 0.1 || absorption.val > 4)
			{
				Misc.MsgBox("The weekly check filter value is out of range. Please enter the value between 0.1 and 4.0 m⁻¹.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
				return;
			}
			GasCode gasCode;
			try
			{
				// The meter receives opacity, not the entered absorption. The value is converted
				// with the EOPL_215_UNFILTERED unit and passed by ref.
				var filterOpacity = absorption.ToOpacity(Units.EOPL_215_UNFILTERED).val;
				gasCode = gasMeter.ReqSetCalibWeeklyFilter(ref filterOpacity, true);
			}
			catch (Exception ex)
			{
				Misc.DisplayErrorMsg("Could not set weekly check filter.", ex);
				return;
			}
			if (gasCode == GasCode.GASCODE_SUCCESS)
			{
				// The conversion is repeated to show both values: the absorption as entered and
				// its opacity formatted to two decimals.
				Misc.MsgBox(string.Format("Successfully set weekly check filter to {0}m⁻¹ ({1:0.00}%)", absorption, absorption.ToOpacity(Units.EOPL_215_UNFILTERED)), Microsoft.VisualBasic.MsgBoxStyle.Information);
			}
			else
			{
				Misc.MsgBox("Could not set weekly check filter.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
			}
		}

		/// <summary>
		/// Writes the smoke calibration date through the gasMeter.SmokeCalibrationDate setter. A
		/// failure surfaces as an exception from that setter and is shown with its details.
		/// </summary>
		private void btnCalibDateSmokeSet_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}
			DateTime value = dtCalibDateSmoke.Value;
			// Only the day comes from the picker; the time of day is taken from the local clock at
			// the moment of the click. For example, a picked day with the clock at 14:07:30 is
			// sent as that day at 14:07:30.
			DateTime dateTime = new DateTime(value.Year, value.Month, value.Day, DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second);
			try
			{
				gasMeter.SmokeCalibrationDate = dateTime;
			}
			catch (Exception ex)
			{
				Misc.DisplayErrorMsg("Could not set smoke calibration date and time.", ex);
				return;
			}
			Misc.MsgBox("Successfully set smoke calibration date and time.", Microsoft.VisualBasic.MsgBoxStyle.Information);
		}

		/// <summary>
		/// Focused is true only while the box has input focus, so Checked changes made by code
		/// while another control has focus are not written to ReqFastPass. The same checkbox is
		/// also read into fastTest when the smoke limits are saved.
		/// </summary>
		private void chkSmokeFastPass_CheckedChanged(object sender, EventArgs e)
		{
			if (this.chkSmokeFastPass.Focused) {
				gasMeter.ReqFastPass = this.chkSmokeFastPass.Checked;
			}
		}

		/// <summary>
		/// Same flow as btnStoreCertDb_Click, but for the smoke certificate: fetch it, save it from
		/// gasMeter.CalibCertSmoke, reopen the saved file and show it.
		/// </summary>
		private void btnStoreSmokeCertDb_Click(object sender, EventArgs e)
		{
			CalibrationDb calibrationDb = new CalibrationDb();
			SmokeCalibCert cert = new SmokeCalibCert();
			if (!IsDeviceConnected())
			{
				Misc.MsgBox("Gas analyser is not connected. Cannot retrieve the certificate.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
			}
			else
			{
				GasCode gasCode = gasMeter.GetSmokeCalibrationCertificate(ref cert);
				if (gasCode != GasCode.GASCODE_SUCCESS)
				{
					string text = "Could not retrieve calibration certificate.";
					text = text + "\r\n" + ((gasCode != GasCode.GASCODE_CANT_COMM_WITH_MCU) ? "Communication error." : "Connection lost.");
					Misc.MsgBox(text, Microsoft.VisualBasic.MsgBoxStyle.Critical);
				}
				else
				{
					string fileSavedName;
					CalibrationDb.CalibDbReturnCodes calibDbReturnCodes = CalibrationDb.SaveCertificate(gasMeter.CalibCertSmoke, forceOverride: false, out fileSavedName);
					if (calibDbReturnCodes != CalibrationDb.CalibDbReturnCodes.CALIBDB_SUCCESS && calibDbReturnCodes != CalibrationDb.CalibDbReturnCodes.CALIBDB_DUPLICATED_FILE)
					{
						Misc.MsgBox("Error occurred while saving certificate file to the database folder.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
					}
					else if (File.Exists(fileSavedName))
					{
						calibDbReturnCodes = calibrationDb.OpenCertificate(fileSavedName, cert);
						if (calibDbReturnCodes == CalibrationDb.CalibDbReturnCodes.CALIBDB_SUCCESS)
						{
							globalMod.CalibCert_Show(cert);
						}
						else
						{
							Misc.MsgBox("Error reading certificate.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
						}
					}
				}
			}
		}

		/// <summary>
		/// Checks four fields in order: non-turbo, turbo, fast pass and oil temperature. The first
		/// empty or non-numeric field gets a message and the focus, and nothing is sent. Only when
		/// all four pass are they converted and sent together in one ReqSmokeConfig call.
		/// </summary>
		private void btnSmokeLimitSet_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}
			GasCode gasCode;
			// Starting from the meter's current SmokeConfig means any field not set below keeps
			// the value it returned.
			GTSmokeConfig gTSmokeConfig = gasMeter.SmokeConfig;
			// Unlike the calibration period, these fields are not trimmed before the length check.
			string text = this.txtSmokeLimitNonTurbo.Text;
			if (text.Length == 0)
			{
				Misc.MsgBox("Please enter smoke limit for non-turbo.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
				this.txtSmokeLimitNonTurbo.Focus();
			}
			else if (!Microsoft.VisualBasic.Information.IsNumeric((object)text))
			{
				Misc.MsgBox("Please make sure the smoke limit for non-turbo is a valid number.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
				this.txtSmokeLimitNonTurbo.Focus();
			}
			else
			{
				text = this.txtSmokeLimitTurbo.Text;
				if (text.Length == 0)
				{
					Misc.MsgBox("Please enter smoke limit for turbo.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
					this.txtSmokeLimitTurbo.Focus();
				}
				else if (!Microsoft.VisualBasic.Information.IsNumeric((object)text))
				{
					Misc.MsgBox("Please make sure the smoke limit for turbo is a valid number.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
					this.txtSmokeLimitTurbo.Focus();
				}
				else
				{
					text = this.txtSmokeLimitFastPass.Text;
					if (text.Length == 0)
					{
						Misc.MsgBox("Please enter smoke limit for fast pass.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
						this.txtSmokeLimitFastPass.Focus();
					}
					else if (!Microsoft.VisualBasic.Information.IsNumeric((object)text))
					{
						Misc.MsgBox("Please make sure the smoke limit for fast pass is a valid number.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
						this.txtSmokeLimitFastPass.Focus();
					}
					else
					{
						text = this.txtSmokeLimitOil.Text;
						if (text.Length == 0)
						{
							Misc.MsgBox("Please enter min. temperature limit for engine oil.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
							this.txtSmokeLimitOil.Focus();
						}
						else if (!Microsoft.VisualBasic.Information.IsNumeric((object)text))
						{
							Misc.MsgBox("Please make sure the min. temperature limit for engine oil is a valid number.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
							this.txtSmokeLimitOil.Focus();
						}
						else
						{
							// fastTest is taken from the fast pass checkbox at the moment of
							// saving, not from a text field.
							gTSmokeConfig.fastTest = this.chkSmokeFastPass.Checked;
							try
							{
								// Each conversion is guarded separately so that the message names
								// the failing field. A failure returns before ReqSmokeConfig, so
								// nothing is sent.
								gTSmokeConfig.limitNonTurbo.Value = System.Convert.ToSingle(this.txtSmokeLimitNonTurbo.Text);
							}
							catch
							{
								Misc.MsgBox(Config.GetOpacityTitle() + " limit for non-turbo vehicles is not valid!");
								return;
							}
							try
							{
								gTSmokeConfig.limitTurbo.Value = System.Convert.ToSingle(this.txtSmokeLimitTurbo.Text);
							}
							catch
							{
								Misc.MsgBox(Config.GetOpacityTitle() + " limit for turbo vehicles is not valid!");
								return;
							}
							try
							{
								gTSmokeConfig.limitFastPass.Value = System.Convert.ToSingle(this.txtSmokeLimitFastPass.Text);
							}
							catch
							{
								Misc.MsgBox(Config.GetOpacityTitle() + " limit for fast pass is not valid!");
								return;
							}
							try
							{
								// temperatureLimit is a byte, so the oil limit must be a whole
								// number from 0 to 255. For example, "90.5" throws FormatException
								// and "300" throws OverflowException, and both end in the error
								// message.
								gTSmokeConfig.temperatureLimit = System.Convert.ToByte(this.txtSmokeLimitOil.Text);
							}
							catch
							{
								Misc.MsgBox("Oil. temperature limit for is not valid!");
								return;
							}
							try
							{
								gasCode = gasMeter.ReqSmokeConfig(gTSmokeConfig, true);
							}
							catch (Exception ex)
							{
								Misc.DisplayErrorMsg("Could not set smoke limits.", ex);
								return;
							}
							// A non-success code is handled apart from exceptions and gives a
							// generic failure message with no details.
							if (gasCode == GasCode.GASCODE_SUCCESS)
							{
								Misc.MsgBox("Successfully set smoke limits.", Microsoft.VisualBasic.MsgBoxStyle.Information);
							}
							else
							{
								Misc.MsgBox("Could not set smoke limits.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
							}
						}
					}
				}
			}
		}

		private void btnRPMCylindersSet_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}
			GTEngineType engineType;
			try
			{
				// The selected item's text is parsed as the engine type's numeric value. A missing
				// or non-numeric item falls to UNKNOWN, and the handler returns without a
				// message.
				engineType = (GTEngineType)(byte)System.Convert.ToInt32((string)this.cbRPMCylinders.SelectedItem);
			}
			catch
			{
				engineType = GTEngineType.UNKNOWN;
			}
			// UNKNOWN doubles as the parse-failure marker, so an item whose number converts to
			// UNKNOWN is also dropped silently.
			if (engineType == GTEngineType.UNKNOWN)
			{
				return;
			}
			try
			{
				gasMeter.RPMCylinders = engineType;
			}
			catch (Exception ex)
			{
				Misc.DisplayErrorMsg("Could not set cylinder number.", ex);
				return;
			}
			Misc.MsgBox("Successfully set cylinder number.", Microsoft.VisualBasic.MsgBoxStyle.Information);
		}

		private void btnRPMStrokeSet_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}
			// SelectedIndex 0 picks two-stroke. Any other index, including -1 when nothing is
			// selected, picks four-stroke.
			GTEngineStroke gTEngineStroke = ((cbRPMStroke.SelectedIndex != 0) ? GTEngineStroke.FOUR_STROKE : GTEngineStroke.TWO_STROKE);
			try
			{
				gasMeter.RPMStroke = gTEngineStroke;
			}
			catch (Exception ex)
			{
				Misc.DisplayErrorMsg("Could not set stroke type.", ex);
				return;
			}
			Misc.MsgBox("Successfully set stroke type.", Microsoft.VisualBasic.MsgBoxStyle.Information);
		}

		/// <summary>
		/// Issues a one-shot rpm calibration command. An exception and a non-success code produce
		/// the same error text, so the message does not tell them apart. The printer test, smoke
		/// zero and weekly check handlers follow the same pattern.
		/// </summary>
		private void btnRpmCalibrate_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}
			GasCode gasCode;
			try
			{
				gasCode = gasMeter.ReqPerformRpmCalibration();
			}
			catch
			{
				Misc.MsgBox("An error occurred while issuing rpm calib command.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
				return;
			}
			if (gasCode == GasCode.GASCODE_SUCCESS)
			{
				Misc.MsgBox("Successfully sent rpm calib command.", Microsoft.VisualBasic.MsgBoxStyle.Information);
			}
			else
			{
				Misc.MsgBox("An error occurred while issuing rpm calib command.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
			}
		}

		private void btnPrinterTest_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}
			GasCode gasCode;
			try
			{
				// The test line carries the current long time string and ends with "\n".
				gasCode = gasMeter.ReqPrintLine("Hello world! Time is " + DateTime.Now.ToLongTimeString() + "\n");
			}
			catch
			{
				Misc.MsgBox("An error occurred while issuing print command.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
				return;
			}
			if (gasCode == GasCode.GASCODE_SUCCESS)
			{
				Misc.MsgBox("Successfully sent print command.", Microsoft.VisualBasic.MsgBoxStyle.Information);
			}
			else
			{
				Misc.MsgBox("An error occurred while issuing print command.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
			}
		}

		private void btnZeroSmoke_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}
			GasCode gasCode;
			try
			{
				gasCode = gasMeter.ReqPerformZeroSmoke();
			}
			catch
			{
				Misc.MsgBox("An error occurred while issuing smoke zero command.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
				return;
			}
			if (gasCode == GasCode.GASCODE_SUCCESS)
			{
				Misc.MsgBox("Successfully sent smoke zero command.", Microsoft.VisualBasic.MsgBoxStyle.Information);
			}
			else
			{
				Misc.MsgBox("An error occurred while issuing smoke zero command.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
			}
		}

		private void btnObd2Connect_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}
			GasCode gasCode;
			try
			{
				// Toggles on the current state: when GasStatus reports OBD2 connected, a stop
				// request is sent, otherwise a start request. The messages say "connect" in both
				// cases.
				gasCode = ((!gasMeter.GasStatus.Obd2Connected) ? gasMeter.ReqObd2Connection(isReqStart: true) : gasMeter.ReqObd2Connection(isReqStart: false));
			}
			catch
			{
				Misc.MsgBox("An error occurred while issuing obd connect command.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
				return;
			}
			if (gasCode == GasCode.GASCODE_SUCCESS)
			{
				Misc.MsgBox("Successfully sent obd connect command.", Microsoft.VisualBasic.MsgBoxStyle.Information);
			}
			else
			{
				Misc.MsgBox("An error occurred while issuing obd connect command.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
			}
		}

		/// <summary>
		/// Refreshes the live data list from gas bench data when rbLiveDataGas is checked, and from
		/// smoke meter data otherwise. liveDataIndex is reset to zero first so that each
		/// AddLiveViewItem call writes the next row in order. The gas set writes 17 rows and the
		/// smoke set 21, so after switching from smoke to gas, rows 18 to 21 are not touched and
		/// keep their last smoke text.
		/// </summary>
		private void UpdateLiveData()
		{
			if (rbLiveDataGas.Checked)
			{
				GasBenchDataType gasData = gasMeter.GasData;
				liveDataIndex = 0;
				// The format strings fix the decimals shown: "0.000" turns 1.23456 into "1.235",
				// and "0" rounds HC to whole ppm.
				AddLiveViewItem("CO", gasData.Co.ToString("0.000"), "%");
				AddLiveViewItem("HC", gasData.Hc.ToString("0"), "ppm");
				AddLiveViewItem("CO2", gasData.Co2.ToString("0.00"), "%");
				AddLiveViewItem("O2", gasData.O2.ToString("0.00"), "%");
				AddLiveViewItem("NOX", gasData.Nox.ToString("0"), "ppm");
				AddLiveViewItem("PEF", gasData.Pef.ToString("0.000"));
				AddLiveViewItem("Lambda", gasData.Lambda.ToString("0.000"));
				AddLiveViewItem("Afr", gasData.Afr.ToString("0.00"));
				AddLiveViewItem("RPM", gasData.Rpm.ToString("0"), "rpm");
				AddLiveViewItem("OIL", gasData.Oil.ToString("0.0"), "˚C");
				AddLiveViewItem("Ambient temp", gasData.AmbientTemp.ToString("0.0"), "˚C");
				AddLiveViewItem("Detector temp", gasData.DetectorTemp.ToString("0.0"), "˚C");
				AddLiveViewItem("Gas Pressure", gasData.GasPressure.ToString("0.0"), "mBar");
				AddLiveViewItem("O2 Volt", gasData.O2Volt.ToString("0.000"), "mV");
				AddLiveViewItem("Vacuum", gasData.VacuumPressure.ToString("0.0"), "mBar");
				AddLiveViewItem("Opacity (EOPL 215)", gasData.SmokeOpacity.val.ToString("0.0"), "%");
				AddLiveViewItem("Opacity2 (EOPL 430)", gasData.SmokeOpacity2.val.ToString("0.0"), "%");
			}
			else
			{
				SmokeDataType smokeData = gasMeter.SmokeData;
				liveDataIndex = 0;
				// The smoke values use ToString with no format string, so the digits shown depend
				// on each value's own type.
				AddLiveViewItem("Version", smokeData.deviceVersion.ToString());
				AddLiveViewItem("Signature", smokeData.deviceSignature);
				AddLiveViewItem("Meter SN#", smokeData.meterSerialNo.ToString());
				AddLiveViewItem("Smoke Bench SN#", smokeData.benchSerialNo);
				AddLiveViewItem("Trigger", smokeData.triggerLevel.ToString(), "%");
				AddLiveViewItem("Opacity (EOPL 215)", smokeData.opacity.ToString(), "%");
				AddLiveViewItem("Opacity2 (EOPL 430)", smokeData.opacity2.ToString(), "%");
				AddLiveViewItem("Ambient", smokeData.ambientTemperature.ToString(), "degC");
				AddLiveViewItem("Gas", smokeData.gasTemperature.ToString(), "degC");
				AddLiveViewItem("Tube", smokeData.tubeTemperature.ToString(), "degC");
				AddLiveViewItem("Detector", smokeData.detectorTemperature.ToString(), "degC");
				AddLiveViewItem("Status", smokeData.status.ToString());
				AddLiveViewItem("Supply Volt", smokeData.supplyVoltage.ToString(), "V");
				AddLiveViewItem("Fan Speed", smokeData.fanSpeed.ToString(), "RPM");
				AddLiveViewItem("Window", smokeData.windowFactor.ToString(), "%");
				AddLiveViewItem("LED Off", smokeData.ledOffIntensity.ToString());
				AddLiveViewItem("LED On", smokeData.ledOnIntensity.ToString());
				AddLiveViewItem("Acq Index", smokeData.acquisitionIndex.ToString());
				AddLiveViewItem("Peak Absorption", smokeData.Peak.absorption.ToString());
				AddLiveViewItem("Peak Opacity", smokeData.Peak.opacity.ToString());
				AddLiveViewItem("Peak Status", smokeData.Peak.status.ToString());
			}
		}

		/// <summary>
		/// Passes an empty unit, so a reused row has its unit cell cleared instead of keeping an
		/// older unit.
		/// </summary>
		private void AddLiveViewItem(string title, string data)
		{
			AddLiveViewItem(title, data, "");
		}

		/// <summary>
		/// Writes the row at liveDataIndex and then advances the index. Past the end of the list, a
		/// new row with title, data and unit cells is appended; otherwise the existing row's three
		/// texts are overwritten. Reuse indexes SubItems[1] and [2] directly, which holds because
		/// every row is created here with both sub-items.
		/// </summary>
		private void AddLiveViewItem(string title, string data, string unit)
		{
			if (liveDataIndex >= lvLiveData.Items.Count)
			{
				ListViewItem listViewItem = new ListViewItem();
				listViewItem.Text = title;
				listViewItem.SubItems.Add(data);
				listViewItem.SubItems.Add(unit);
				lvLiveData.Items.Add(listViewItem);
			}
			else
			{
				ListViewItem listViewItem2 = lvLiveData.Items[liveDataIndex];
				listViewItem2.Text = title;
				listViewItem2.SubItems[1].Text = data;
				listViewItem2.SubItems[2].Text = unit;
			}
			liveDataIndex++;
		}

		/// <summary>
		/// Uses the same cursor pattern as UpdateLiveData, with liveStatusIndex and lvLiveStatus.
		/// It writes 22 rows from GasStatus when rbLiveStatusGas is checked, and otherwise 15 flag
		/// rows from the smoke data.
		/// </summary>
		private void UpdateLiveStatus()
		{
			if (rbLiveStatusGas.Checked)
			{
				GasStatus gasStatus = gasMeter.GasStatus;
				liveStatusIndex = 0;
				AddLiveStatusItem("WarmingUp", gasStatus.WarmingUp.ToString());
				AddLiveStatusItem("WeeklyCheck", gasStatus.WeeklyCheck.ToString());
				AddLiveStatusItem("Zeroing", gasStatus.Zeroing.ToString());
				AddLiveStatusItem("ZeroSmoke", gasStatus.ZeroSmoke.ToString());
				AddLiveStatusItem("HCTest", gasStatus.HCTest.ToString());
				AddLiveStatusItem("LeakTest", gasStatus.LeakTest.ToString());
				AddLiveStatusItem("PowerMode", gasStatus.PowerMode.ToString());
				AddLiveStatusItem("Printing", gasStatus.Printing.ToString());
				AddLiveStatusItem("PumpStarted", gasStatus.PumpStarted.ToString());
				AddLiveStatusItem("RpmCalibration", gasStatus.RpmCalibration.ToString());
				AddLiveStatusItem("SmokeMeterConnected", gasStatus.SmokeMeterConnected.ToString());
				AddLiveStatusItem("Obd2Connected", gasStatus.Obd2Connected.ToString());
				AddLiveStatusItem("BtConnecting", gasStatus.BtConnecting.ToString());
				AddLiveStatusItem("TestComplete", gasStatus.TestComplete.ToString());
				AddLiveStatusItem("TestPassed", gasStatus.TestPassed.ToString());
				AddLiveStatusItem("TestRunning", gasStatus.TestRunning.ToString());
				AddLiveStatusItem("BootloaderStarted", gasStatus.BootloaderStarted.ToString());
				AddLiveStatusItem("Countdown", gasStatus.Countdown);
				AddLiveStatusItem("instructionId", gasStatus.instructionId.ToString());
				AddLiveStatusItem("InstructionString", gasStatus.InstructionString);
				AddLiveStatusItem("ResultShown", gasStatus.ResultShown.ToString());
                AddLiveStatusItem("SequenceNo", gasStatus.SequenceNo.ToString());
			}
			else
			{
				SmokeMeterStatus status = gasMeter.SmokeData.status;
				SmokeDataType smokeData = gasMeter.SmokeData;
				liveStatusIndex = 0;
				// Each row is one HasStatusFlag test on the smoke data, shown as True or False
				// through the bool overload.
				AddLiveStatusItem("Ambient Temp Invalid", smokeData.HasStatusFlag(SmokeMeterStatusType.AMBIENT_TEMP_INVALID));
				AddLiveStatusItem("Detector Temp Invalid", smokeData.HasStatusFlag(SmokeMeterStatusType.DET_TEMP_INVALID));
				AddLiveStatusItem("Tube Temp Invalid", smokeData.HasStatusFlag(SmokeMeterStatusType.TUBE_TEMP_INVALID));
				AddLiveStatusItem("Supply Volt OOR", smokeData.HasStatusFlag(SmokeMeterStatusType.SUPPLY_VOLT_OOR));
				AddLiveStatusItem("Fan Stopped", smokeData.HasStatusFlag(SmokeMeterStatusType.FAN_STOPPED));
				AddLiveStatusItem("Opacity OOR", smokeData.HasStatusFlag(SmokeMeterStatusType.OPACITY_OOR));
				AddLiveStatusItem("Opacity N/A", smokeData.HasStatusFlag(SmokeMeterStatusType.OPACITY_NON_AVAIL));
				AddLiveStatusItem("Transducer Standby", smokeData.HasStatusFlag(SmokeMeterStatusType.TRANSDUCER_IN_STANDBY));
				AddLiveStatusItem("Zeroing", smokeData.HasStatusFlag(SmokeMeterStatusType.ZERO_RUNNING));
				AddLiveStatusItem("Dirty Window", smokeData.HasStatusFlag(SmokeMeterStatusType.DIRTY_WINDOWS));
				AddLiveStatusItem("Sampling", smokeData.HasStatusFlag(SmokeMeterStatusType.SAMPLE_IN_PROGRESS));
				AddLiveStatusItem("Trig Activated", smokeData.HasStatusFlag(SmokeMeterStatusType.TRIG_ACTIVATED));
				AddLiveStatusItem("Faulty Fans", smokeData.HasStatusFlag(SmokeMeterStatusType.FAULTY_FANS));
				AddLiveStatusItem("Gas too Cold", smokeData.HasStatusFlag(SmokeMeterStatusType.GAS_TEMP_TOO_COLD));
				AddLiveStatusItem("Detector sensor dead", smokeData.HasStatusFlag(SmokeMeterStatusType.TEMP_SENSOR_DEAD));
			}
		}

		private void AddLiveStatusItem(string title, bool value)
		{
			AddLiveStatusItem(title, value.ToString());
		}

		/// <summary>
		/// Works like AddLiveViewItem but with a single value cell, so only SubItems[1] is updated
		/// on reuse.
		/// </summary>
		private void AddLiveStatusItem(string title, string value)
		{
			if (liveStatusIndex >= lvLiveStatus.Items.Count)
			{
				ListViewItem listViewItem = new ListViewItem();
				listViewItem.Text = title;
				listViewItem.SubItems.Add(value);
				lvLiveStatus.Items.Add(listViewItem);
			}
			else
			{
				ListViewItem listViewItem2 = lvLiveStatus.Items[liveStatusIndex];
				listViewItem2.Text = title;
				listViewItem2.SubItems[1].Text = value;
			}
			liveStatusIndex++;
		}

		/// <summary>
		/// Fills 19 rows from the gas errors when rbLiveErrorGas is checked. The other branch only
		/// resets liveErrorIndex and adds nothing, so the list keeps whatever rows it last showed.
		/// </summary>
		private void UpdateLiveError()
		{
			if (rbLiveErrorGas.Checked)
			{
				GasError gErr = gasMeter.GasErrors;
				liveErrorIndex = 0;
				AddLiveErrorItem("Real Time Clock", gErr.RTC_Err.ToString());
				AddLiveErrorItem("Calibration Expired", gErr.Calib_Expired.ToString());
				AddLiveErrorItem("Meter Locked", gErr.Meter_Locked.ToString());
				AddLiveErrorItem("Gasbench Failed", gErr.GasBench_Err.ToString());
				AddLiveErrorItem("Leak Test", gErr.LeakTest_Err.ToString());
				AddLiveErrorItem("HC Text", gErr.HCTest_Err.ToString());
				AddLiveErrorItem("Zero Test", gErr.ZeroTest_Err.ToString());
				AddLiveErrorItem("O2 Sensor", gErr.O2Sensor_Err.ToString());
				AddLiveErrorItem("NOX Sensor", gErr.NoxSensor_Err.ToString());
				AddLiveErrorItem("RPM", gErr.RPMBoard_Err.ToString());
				AddLiveErrorItem("LED", gErr.LEDBoard_Err.ToString());
				AddLiveErrorItem("Printer", gErr.Printer_Err.ToString());
				AddLiveErrorItem("Gas EEPROM", gErr.GasEeprom_Err.ToString());
				AddLiveErrorItem("Gas Channel", gErr.GasChannel_Err.ToString());
				AddLiveErrorItem("Weekly Check", gErr.WeeklyCheck_Err.ToString());
				AddLiveErrorItem("No Paper", gErr.NoPaper_Err.ToString());
				AddLiveErrorItem("Data Flash", gErr.Dataflash_Err.ToString());
				AddLiveErrorItem("Zigbee", gErr.Zigbee_Err.ToString());
				AddLiveErrorItem("Bluetooth", gErr.Bluetooth_Err.ToString());
			}
			else
			{
				liveErrorIndex = 0;
			}
		}

		/// <summary>
		/// bool.ToString gives exactly "True" for a set flag, which is the string AddLiveErrorItem
		/// colours red.
		/// </summary>
		private void AddLiveErrorItem(string title, bool value)
		{
			AddLiveErrorItem(title, value.ToString());
		}

		private void AddLiveErrorItem(string title, string value)
		{
			if (liveErrorIndex >= lvLiveError.Items.Count)
			{
				ListViewItem listViewItem = new ListViewItem();
				listViewItem.Text = title;
				// The colour is chosen by exact string match: only "True" turns the row red, while
				// "False" or any other text gives black. Both branches set it, so a reused row
				// goes back to black once its error clears.
				listViewItem.ForeColor = (value == "True" ? System.Drawing.Color.Red : System.Drawing.Color.Black);
				listViewItem.SubItems.Add(value);
				lvLiveError.Items.Add(listViewItem);
			}
			else
			{
				ListViewItem listViewItem2 = lvLiveError.Items[liveErrorIndex];
				listViewItem2.Text = title;
				listViewItem2.ForeColor = (value == "True" ? System.Drawing.Color.Red : System.Drawing.Color.Black);
				listViewItem2.SubItems[1].Text = value;
			}
			liveErrorIndex++;
		}

		/// <summary>
		/// Sends the weekly check command. As with the other one-shot commands, an exception and a
		/// non-success code show the same error message.
		/// </summary>
		private void btnSmokeWeeklyCheck_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}
			GasCode gasCode;
			try
			{
				gasCode = gasMeter.ReqPerformWeeklyCheck();
			}
			catch
			{
				Misc.MsgBox("An error occurred while issuing weekly check command.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
				return;
			}
			if (gasCode == GasCode.GASCODE_SUCCESS)
			{
				Misc.MsgBox("Successfully sent weekly check command.", Microsoft.VisualBasic.MsgBoxStyle.Information);
			}
			else
			{
				Misc.MsgBox("An error occurred while issuing weekly check command.", Microsoft.VisualBasic.MsgBoxStyle.Critical);
			}
		}
	}
}
