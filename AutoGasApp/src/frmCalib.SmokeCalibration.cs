/*
 * Runs the smoke meter and gas bench controls of the calibration form, sending each user action to
 * the device through gasMeter and reporting the outcome with Misc dialogs. Smoke calibration is a
 * step procedure. The start button checks a token file and builds smokecalib_proc, and
 * smoke_calib_page_refresh then drives the current step through smoke_calib_page_proc_steps on
 * each call. The fields smokecalib_state, smokecalib_proc, smokecalib_data and previousCalibration
 * carry a run across these calls. Other handlers read or write board versions, serial numbers,
 * offset formulas and fan or O2 thresholds, and convert filter values between percent opacity and
 * an absorption coefficient.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using AutoGasLib;

namespace AutoGasApp
{
    public partial class frmCalib : Form
    {



        /// <summary>
        /// Checks and converts both board numbers before anything is sent, so the device sees only
        /// a pair of valid Int16 values. If either box fails, neither is written.
        /// </summary>
        private void btnUpdateBoardVer_Click(System.Object sender, System.EventArgs e)
		{

			//Request status
			if (!IsDeviceConnected()) {
				return;
			}

			string mainBoardVerStr = txtBoardVerMain.Text;
			string rpmBoardVerStr = txtBoardVerRPM.Text;

			BoardVersion boardVer = new BoardVersion();


			if (mainBoardVerStr.Length == 0 || rpmBoardVerStr.Length == 0 ) {
				Misc.MsgBox("Board version cannot be empty. Please enter a valid board version number.", MsgBoxStyle.Critical);
				return;
			}

			// IsNumeric alone is not enough. "1.5" passes here but Convert.ToInt16 rejects it, and
			// "40000" passes but overflows Int16, so the try blocks below catch both cases with a
			// message naming the board.
			if (!Information.IsNumeric(mainBoardVerStr) || !Information.IsNumeric(rpmBoardVerStr))
			{
				Misc.MsgBox("Please enter a valid board revision number.", MsgBoxStyle.Exclamation);
				return;
			}

			try
			{
				boardVer.mainBoard = Convert.ToInt16(mainBoardVerStr);
			}
			catch
			{
				Misc.MsgBox("Please enter a valid main board revision number.", MsgBoxStyle.Exclamation);
				return;
			}

			try
			{
				boardVer.rpmBoard = Convert.ToInt16(rpmBoardVerStr);
			}
			catch
			{
				Misc.MsgBox("Please enter a valid RPM board revision number.", MsgBoxStyle.Exclamation);
				return;
			}

			try
			{
				// A non-success code and an exception both show the same message. The exception
				// version also passes the exception to the dialog.
				if (GasCode.GAS_SUCCESS != gasMeter.SetDeviceHardwareVersion(boardVer)) {
					Misc.DisplayErrorMsg("Could not update board revision number.");
				}
			}
			catch (Exception ex)
			{
				Misc.DisplayErrorMsg("Could not update board revision number.", ex);
			}


		}

		/// <summary>
		/// Writes the serial number to the smoke meter itself (WRITE_TO_SMOKE_METER), unlike the
		/// pairing button, which writes to the GA cache.
		/// </summary>
		private void btnSerialNoSmokeSet_Click(Object sender, EventArgs e)
		{
			//Send Serial No. update request to GB

			//Request status
			if (!IsDeviceConnected()) {
				return;
			}


			uint sn;

			try
			{
				// ToUInt32 throws on text, on negatives and on values above 4294967295, and each
				// of these ends here with the error message.
				sn = Convert.ToUInt32(txtSmokeSerialNo.Text);
			}
			catch
			{
				Misc.DisplayErrorMsg("Please enter a valid serial number.");
				return;
			}

			if (GasCode.GAS_SUCCESS != gasMeter.ReqSmokeMeterSerialChange(sn, SMOKEMETER_SERIALNO.WRITE_TO_SMOKE_METER))
			{
				Misc.DisplayErrorMsg("Could not set Smoke Meter serial number.");
				return;
			}
			
			Misc.DisplayInfoMsg("Successfully set Smoke Meter serial number to " + sn + "." + "\nReady to reload device info.");

			// After a successful write, the smoke fields are cleared and the date pickers reset so
			// that stale values are not shown. Re-arming tmrStartup then reloads the device info.
			txtSmokeSerialNo.Clear();
			dtCalibDateSmoke.Value = DateTime.Now;
			txtCalibMonthsSmoke.Clear();
			dtCalibWCDate.Value = DateTime.Now;
			txtCalibWCFilter.Clear();

			tmrStartup.Interval = 100; //Request next query after 0.1 seconds
			tmrStartup.Enabled = true;
		}

		/// <summary>
		/// Only schedules the tmrStartup tick. A fresh Interval and Enabled set is all this button
		/// changes.
		/// </summary>
		private void btnRefresh_Click(System.Object sender, System.EventArgs e)
		{
			//Ask for Device Info after 0.5 seconds
			tmrStartup.Interval = 500;
			tmrStartup.Enabled = true;

		}

		private void btnPairSmokeMeter_Click(object sender, EventArgs e)
		{
			//Send SMOKEMETER_SERIALNO_PAIR request to GB

			//Request status
			if (!IsDeviceConnected()) {
				return;
			}


			// InputBox returns an empty string when cancelled, so the check below treats cancel
			// and empty input alike. "12345" is only the pre-filled suggestion.
			string str = Interaction.InputBox("Enter the serial number of the Smoke Meter:", "Smoke Meter Pairing", "12345");

			if (str == null || str.Length == 0) {
				return;
			}

			uint sn;
			try {
				sn = Convert.ToUInt32(str);
			} catch {
				Misc.DisplayErrorMsg("Invalid serial number entered: " + str);
				return;
			}

			if (GasCode.GAS_SUCCESS != gasMeter.ReqSmokeMeterSerialChange(sn, SMOKEMETER_SERIALNO.WRITE_TO_GA_CACHE)) {
				Misc.DisplayErrorMsg("Could not pair the Smoke Meter");
				return;
			}

			Misc.DisplayInfoMsg("Successfully sent Smoke Meter pairing request.");

			//Refresh after 100ms
			tmrStartup.Interval = 100;
			tmrStartup.Enabled = true;

		}

		//Smoke meter set weekly check date
		private void btnCalibSetWCDate_Click(object sender, EventArgs e)
		{

			//Request status
			if (!IsDeviceConnected()) {
				return;
			}


			// The check is always recorded as PASS, using the date chosen in dtCalibWCDate.
			WeeklyCheck wc = new WeeklyCheck();

			wc.checkDate = dtCalibWCDate.Value;
			wc.status = WeeklyCheckStatus.PASS;

			if (GasCode.GAS_SUCCESS != gasMeter.ReqSetWeeklyCheck(wc, true))
			{
				Misc.DisplayErrorMsg("Could not set last weekly check date.");
				return;
			}
				
			Misc.DisplayInfoMsg("Successfully set last weekly check date.");
		}

		/// <summary>
		/// Filter 1's K box stays read-only whatever cbValueToggle says. Only the Enabled state
		/// follows the checkbox.
		/// </summary>
		private void ckSmCalibFilter1_CheckedChanged(object sender, System.EventArgs e)
		{
			tbSmCalibFilter1.Enabled = ckSmCalibFilter1.Checked;
			tbSmCalibFilterK1.Enabled = ckSmCalibFilter1.Checked;
			tbSmCalibFilterK1.ReadOnly = true;
		}

		/// <summary>
		/// Besides Enabled, the percent box and K box for filter 2 are made read-only in turn to
		/// match cbValueToggle. Filter 3 below does the same.
		/// </summary>
		private void ckSmCalibFilter2_CheckedChanged(object sender, System.EventArgs e)
		{
			tbSmCalibFilter2.Enabled = ckSmCalibFilter2.Checked;
			tbSmCalibFilterK2.Enabled = ckSmCalibFilter2.Checked;
			tbSmCalibFilter2.ReadOnly = cbValueToggle.Checked;
			tbSmCalibFilterK2.ReadOnly = !cbValueToggle.Checked;
		}

		private void ckSmCalibFilter3_CheckedChanged(object sender, System.EventArgs e)
		{
			tbSmCalibFilter3.Enabled = ckSmCalibFilter3.Checked;
			tbSmCalibFilterK3.Enabled = ckSmCalibFilter3.Checked;
			tbSmCalibFilter3.ReadOnly = cbValueToggle.Checked;
			tbSmCalibFilterK3.ReadOnly = !cbValueToggle.Checked;
		}

		/// <summary>
		/// One button toggles the run. From Init or Cancel it starts a new procedure, and while
		/// running it stops the current one.
		/// </summary>
		private void btnSmCalibStart_Click(object sender, EventArgs e)
		{
			switch (smokecalib_state)
			{
				case TestStepState.Init:
				case TestStepState.Cancel:
					// Load the token file
					OpenFileDialog dialog = new OpenFileDialog();
					dialog.Filter = "AutoGas Token|*.tok";
					dialog.Title = "Select a Token File";

					// IsSmokeCalibTokenValid returning 0 is taken as a valid token. A cancelled
					// dialog or a bad token leaves the state unchanged.
					if (dialog.ShowDialog() == DialogResult.OK && IsSmokeCalibTokenValid(dialog.FileName) == 0)
					{
						// Stores the device's calibration date before the run, so ApplyCalibration
						// can base the next date on it after the new calibration is written.
						previousCalibration = gasMeter.SmokeCalibrationDate;

						smokecalib_state = TestStepState.Run;
						smokecalib_proc = SmokeCalibProcedure.GenerateProcedure();

						// Filter steps for unused filters are dropped, using the Enabled state
						// that the filter checkboxes set. This means the checkboxes must be set
						// before Start is pressed.
						if (!tbSmCalibFilter2.Enabled)
						{
							smokecalib_proc.RemoveStep(SmokeCalibStepType.SMOKECALIB_FILTER2);
						}
						if (!tbSmCalibFilter3.Enabled)
						{
							smokecalib_proc.RemoveStep(SmokeCalibStepType.SMOKECALIB_FILTER3);
						}

						// The step-change event updates the title and message labels whenever the
						// procedure moves to another step.
						smokecalib_proc.OnStepChange += new SmokeCalibProcedure.EventOnStepChange(smokecalib_proc_OnStepChange);
						smoke_calib_page_refresh();
					}

					break;
				case TestStepState.Run:
					smoke_calib_stop();
					break;
			}
		}

		/// <summary>
		/// Syncs the Start/Stop label and the visibility of the step labels with smokecalib_state,
		/// then processes the current step. The step processing returns at once unless a run is
		/// active.
		/// </summary>
		private void smoke_calib_page_refresh()
		{
			if (smokecalib_state == TestStepState.Run)
			{
				if ((string)btnSmCalibStart.Text !="Stop")
				btnSmCalibStart.Text = "Stop";

				lblSmCalibMsg.Visible = true;
				lblSmCalibTitle.Visible = true;
			}
			else
			{
				if ((string)btnSmCalibStart.Text != "Start")
				btnSmCalibStart.Text = "Start";

				lblSmCalibMsg.Visible = false;
				lblSmCalibTitle.Visible = false;
			}

			//Update smoke calibration steps
			smoke_calib_page_proc_steps();
		}

		/// <summary>
		/// Repeats the start sequence of btnSmCalibStart, but uses the token check that takes no
		/// file name.
		/// </summary>
		private void smoke_calib_start()
		{
			// Load the token file
			if (IsSmokeCalibTokenValid() != 0)
			{
				return;
			}

			smokecalib_state = TestStepState.Run;
			smokecalib_proc = SmokeCalibProcedure.GenerateProcedure();

			if (!tbSmCalibFilter2.Enabled)
			{
				smokecalib_proc.RemoveStep(SmokeCalibStepType.SMOKECALIB_FILTER2);
			}
			if (!tbSmCalibFilter3.Enabled)
			{
				smokecalib_proc.RemoveStep(SmokeCalibStepType.SMOKECALIB_FILTER3);
			}


			smokecalib_proc.OnStepChange += new SmokeCalibProcedure.EventOnStepChange(smokecalib_proc_OnStepChange);

			smoke_calib_page_refresh();
		}

		private void smokecalib_proc_OnStepChange(SmokeCalibStep lastStep, SmokeCalibStep newStep)
		{
			lblSmCalibTitle.Text = newStep.Title;
			lblSmCalibMsg.Text = newStep.Description;
		}

		/// <summary>
		/// Setting Cancel before the refresh makes the button read "Start" again and stops further
		/// step processing.
		/// </summary>
		private void smoke_calib_stop()
		{
			smokecalib_state = TestStepState.Cancel;
			smokecalib_proc.Cancel();

			smoke_calib_page_refresh();

		}

		/// <summary>
		/// Advances the procedure by one step. This is how the user confirms the steps that show
		/// the Next button, such as filter insertion or removal.
		/// </summary>
		private void btnSmCalibNext_Click(object sender, EventArgs e)
		{
			SmokeCalibStep step;

			if (smokecalib_proc == null)
			{
				return;
			}

			step = smokecalib_proc.Current;

			if (step == null)
			{
				return;
			}

			if (step.Value == SmokeCalibStepType.SMOKECALIB_FILTER_INS) {
				smokecalib_proc.Increment();
			}
			else
			{
				smokecalib_proc.Increment();
			}
		}

		/// <summary>
		/// Turns an opacity string such as "12.5 %" into "12.5" by replacing '%' with a space and
		/// trimming, then parses it.
		/// </summary>
		private float stringToOpacity(string str)
		{
			if (str != null)
			{
				str = str.Replace('%', ' ');
				str = str.Trim();
			}

			return stringToFloat(str);
		}

		/// <summary>
		/// Keeps only the text before the first space when that space is not at index 0, so "12.5
		/// m" parses as 12.5. Returns 0 for null and -1 for anything Convert.ToSingle rejects,
		/// including an empty string.
		/// </summary>
		private float stringToFloat(string str)
		{
			if (str == null)
			{
				return 0.0F;
			}

			float val;
			int ind = str.IndexOf(' ');

			if (ind > 0)
			{
				str = str.Substring(0, ind);
			}

			try
			{
				val = Convert.ToSingle(str);
			}
			catch
			{
				val = -1;
			}

			return val;
		}

		/// <summary>
		/// An unchecked filter returns true without adding a point. A checked filter adds a point
		/// only when its reference lies in (0, 100]. For example, "0" gives 0 and text gives -1,
		/// and both return false.
		/// </summary>
		private bool smoke_calib_add_point(SmokeCalibData data, CheckBox ck, TextBox tb)
		{
			if (ck.Checked)
			{
				SmokeCalibPoint point = new SmokeCalibPoint();

				point.reference.val = stringToFloat(tb.Text);

				//Check the existing of the filter
				if (point.reference.val > 0.0F && point.reference.val <= 100)
				{
					// Points are appended in the order 1, 2, 3. When an earlier filter is
					// unchecked, the later points take lower list indexes.
					data.points.Add(point);
				}
				else
				{
					return false;
				}
			}

			return true;
		}

		/// <summary>
		/// Handles only the current step on each call, so a run moves forward only when this method
		/// is called again. Steps wait on their SecElapsed counter or on live gasMeter readings
		/// before they call Increment.
		/// </summary>
		private void smoke_calib_page_proc_steps()
		{
			SmokeCalibStep step;
			SmokeCalibProcedure proc;
			bool btnSmCalibNextVis = false;

			if (smokecalib_proc == null)
			{
				return;
			}

			if (smokecalib_state != TestStepState.Run)
			{
				return;
			}

			proc = smokecalib_proc;
			step = proc.Current;

			switch (step.Value)
			{
				case SmokeCalibStepType.UserInputs:
					// Waits more than one second, then builds a fresh data set from the three
					// filter inputs.
					if (step.SecElapsed > 1)
					{
						//Initial
						smokecalib_data = new SmokeCalibData();

						if (!smoke_calib_add_point(smokecalib_data, ckSmCalibFilter1, tbSmCalibFilter1))
						{

							Misc.DisplayErrorMsg("The value of filter 1 is invalid.");
							smoke_calib_stop();
						}


						if (!smoke_calib_add_point(smokecalib_data, ckSmCalibFilter2, tbSmCalibFilter2))
						{
							Misc.DisplayErrorMsg("The value of filter 2 is invalid.");
							smoke_calib_stop();
						}

						if (!smoke_calib_add_point(smokecalib_data, ckSmCalibFilter3, tbSmCalibFilter3))
						{
							Misc.DisplayErrorMsg("The value of filter 3 is invalid.");
							smoke_calib_stop();
						}

						proc.Increment();
					}

					break;
				case SmokeCalibStepType.ConnectionCheck:
					// Advances only when the device link is up and the device reports the smoke
					// meter as connected.
					if (step.SecElapsed > 0 && gasMeter.IsConnected() && gasMeter.GasStatus.SmokeMeterConnected)
						{
							proc.Increment();
						}

						break;
				case SmokeCalibStepType.MeterReadyCheck:

					// Waits until the smoke meter no longer reports the request-token status.
					if (step.SecElapsed > 0 && !(gasMeter.SmokeData.status.HasError(SmokeMeterStatusType.SMOKEMTR_STATUS_REQ_SMOKE_TOKEN)))
						{
							proc.Increment();
						}

						break;
				case SmokeCalibStepType.SMOKECALIB_FILTER_INS:
					btnSmCalibNextVis = true;

					break;
				case SmokeCalibStepType.RemoveFilter:
					// An opacity below 1% means the slot is empty, so the step advances by itself.
					// Otherwise Next stays visible so the user can confirm.
					if (gasMeter.SmokeData.opacity.val < 1.0F)
					{
						proc.Increment();
					}
					else
					{
						btnSmCalibNextVis = true;
					}

					break;
				case SmokeCalibStepType.ZeroSmoke1:
				case SmokeCalibStepType.ZeroSmoke2:
				case SmokeCalibStepType.ZeroSmoke3:
					// The first call after one second sends a zero command and marks the step Run,
					// so the command is sent only once. SecElapsed is not reset here, so the step
					// ends once 6 seconds have passed since it began.
					if (step.SecElapsed > 0)
					{
						if (step.State == TestStepState.Init)
						{
							gasMeter.ReqPerformZeroSmoke();
							step.State = TestStepState.Run;
						}
						else if (step.SecElapsed >= 6)
						{
							proc.Increment();
						}
					}

					break;
				case SmokeCalibStepType.CmdDetectorInitialise:
					if (step.SecElapsed > 0)
					{
						if (step.State == TestStepState.Init)
						{
							SmokemeterRtn rtn = SmokemeterRtn.SMOKEMTR_RTN_NONE;
							// If the meter does not return OK, the step stays Init and the command
							// is sent again on the next call. On OK, SecElapsed is reset so the
							// wait of more than 5 seconds counts from when the command was
							// accepted.
							gasMeter.ReqSmokeMeterCommand(SmokemeterCmd.SM_CMD_INIT_DETECTOR, ref rtn);

							if (rtn == SmokemeterRtn.SMOKEMTR_RTN_OK)
							{
								step.State = TestStepState.Run;
								step.SecElapsed = 0;
							}
						}
						else if (step.SecElapsed > 5)
						{
							proc.Increment();
						}
					}

					break;
				case SmokeCalibStepType.CmdSetReference:
					if (step.SecElapsed > 0)
					{
						if (step.State == TestStepState.Init)
						{
							SmokemeterRtn rtn = SmokemeterRtn.SMOKEMTR_RTN_NONE;
							// Uses the same send-once-and-wait pattern as detector initialisation,
							// this time for the clean reference command.
							gasMeter.ReqSmokeMeterCommand(SmokemeterCmd.SM_CMD_SET_CLEAN_REF, ref rtn);

							if (rtn == SmokemeterRtn.SMOKEMTR_RTN_OK)
							{
								step.State = TestStepState.Run;
								step.SecElapsed = 0;
							}
						}
						else if (step.SecElapsed > 5)
						{
							proc.Increment();
						}
					}

					break;
				case SmokeCalibStepType.CheckDirtiness:
					// Needs more than 4 seconds in this step and a window factor of at least 90
					// before moving on.
					if (step.SecElapsed > 4 && gasMeter.SmokeData.windowFactor >= 90)
					{
						proc.Increment();
					}

					break;
				case SmokeCalibStepType.SMOKECALIB_FILTER1:
				case SmokeCalibStepType.SMOKECALIB_FILTER2:
				case SmokeCalibStepType.SMOKECALIB_FILTER3:

					float calib_val;
					int pointIndx;

	
					// Maps each filter step to its slot in smokecalib_data.points. The 100
					// fallback is never a valid index, so the skip check below catches it.
					if (step.Value == SmokeCalibStepType.SMOKECALIB_FILTER1)
					{
						pointIndx = 0;
					}
					else if (step.Value == SmokeCalibStepType.SMOKECALIB_FILTER2)
					{
						pointIndx = 1;
					}
					else if (step.Value == SmokeCalibStepType.SMOKECALIB_FILTER3)
					{
						pointIndx = 2;
					}
					else
					{
						pointIndx = 100;
					}

					//Skip the step if it's not necessary
					if (pointIndx >= smokecalib_data.points.Count)
					{
						proc.Increment();
						break;

					}

					calib_val = smokecalib_data.points[pointIndx].reference.val;

					// The tolerance is ±5% of the reference. For a 40% filter, readings from 38 to
					// 42 count as inserted.
					float lower_bound = calib_val * 0.95F;
					float upper_bound = calib_val * 1.05F;

					float corrected = gasMeter.SmokeData.opacity.val;

					if (corrected >= lower_bound && corrected <= upper_bound)
					{
						if (cbValueToggle.Checked == true)
						{
							// With cbValueToggle checked, the live value is shown as an absorption
							// coefficient using Units and EOPL_215_UNFILTERED. Otherwise it is
							// shown in percent.
							lblSmCalibMsg.Text = "Checking filter... " + step.SecElapsed.ToString() + " sec"
								+ "\r\n\r\nLive value: " + string.Format("{0:0.00}m⁻¹", Units.GetAbsorption(corrected, Units.EOPL_215_UNFILTERED));
						}
						else
						{
							lblSmCalibMsg.Text = "Checking filter... " + step.SecElapsed.ToString() + " sec"
								+ "\r\n\r\nLive value: " + corrected.ToString("0.0") + " %";
						}

						// The reading must stay in the band for more than 5 seconds. Only then are
						// the corrected opacity and the opacity2 reading stored as the point's
						// corrected and uncorrected values.
						if (step.SecElapsed > 5)
						{
							smokecalib_data.points[pointIndx].corrected.val = gasMeter.SmokeData.opacity.val;
							smokecalib_data.points[pointIndx].uncorrected.val = gasMeter.SmokeData.opacity2.val;
							proc.Increment();
						}
					}
					else
					{
						if (cbValueToggle.Checked == true)
						{
							lblSmCalibMsg.Text = "Insert filter with opacity value of " + String.Format("{0:0.00}m⁻¹", Units.GetAbsorption(calib_val, Units.EOPL_215_UNFILTERED)) + " into the smoke meter's filter slot"
								+ "\r\n\r\nLive value: " + String.Format("{0:0.00}m⁻¹", Units.GetAbsorption(corrected, Units.EOPL_215_UNFILTERED));
						}
						else
						{
							lblSmCalibMsg.Text = "Insert filter with opacity value of " + calib_val.ToString("0.0") + " %" + " into the smoke meter's filter slot"
								+ "\r\n\r\nLive value: " + corrected.ToString("0.0") + " %";
						}
						// Leaving the band resets the counter, so the 5-second hold starts again
						// once the filter reads in range.
						step.SecElapsed = 0;
					}

					break;

				case SmokeCalibStepType.Result:

					if (step.SecElapsed > 0)
					{
						// Takes the largest absolute gap between corrected and reference for any
						// point, both converted to absorption. With no points the maximum stays 0,
						// so the result is Pass.
						float max_error = 0;
						for (int i = 0; i < smokecalib_data.points.Count; i++)
						{
							SmokeCalibPoint point = smokecalib_data.points[i];
							float TmpErr = Math.Abs(point.corrected.ToAbsorption(Units.EOPL_215_UNFILTERED).val - point.reference.ToAbsorption(Units.EOPL_215_UNFILTERED).val);

							if (max_error < TmpErr)
							{
								max_error = TmpErr;
							}
						}

						// The pass limit is 0.1 in absorption units. For example, a gap of 0.12 on
						// any single point fails the whole calibration.
						if (max_error > (float)0.1)
						{
							smokecalib_data.status = SmokeCalibResult.Failed;
						}
						else
						{
							smokecalib_data.status = SmokeCalibResult.Pass;
						}
						proc.Increment();
					}

					break;

				case SmokeCalibStepType.ApplyCalibration:
					// If sending the calibration fails, the step is not advanced and the send is
					// tried again on the next call.
					if (GasCode.GAS_SUCCESS == gasMeter.ReqSetSmokeCalib(smokecalib_data, true))
					{
						//Calc Nxt calib date
						if (previousCalibration == DateTime.MinValue)
						{
							previousCalibration = gasMeter.SmokeCalibrationDate;
						}

						DateTime curr = gasMeter.DeviceDateTime;
						DateTime nxtcalib = previousCalibration.AddYears(1);

						// The calibration date is moved to exactly one year after the previous one
						// only when that anniversary has already passed by 31 days or fewer. For
						// example, if the previous calibration was one year and 19 days ago, the
						// date becomes the anniversary. At 40 days late, or before the
						// anniversary, this code leaves the date alone.
						if (nxtcalib < curr)
						{
							if ((curr - nxtcalib).TotalDays <= 31)
							{
								do
								{
									try
									{
										gasMeter.SmokeCalibrationDate = nxtcalib;
										break;
									}
									catch (Exception ex)
									{
										Misc.DisplayErrorMsg("Could not set smoke calibration date and time.", ex);
										break;
									}
								} while (true);
							}
						}

						proc.Increment();
					}

					break;

				case SmokeCalibStepType.PrintReport:

					// Checking State Init makes sure the certificate is shown only once. Setting
					// smokecalib_state to Cancel ends the run, so the next refresh shows Start and
					// stops step processing.
					if (step.SecElapsed > 3 && step.State == TestStepState.Init)
					{
						step.State = TestStepState.Run;
						ShowSmokeCalibCert();
						smokecalib_state = TestStepState.Cancel;

						proc.Increment();
					}

					break;
			}

			btnSmCalibNext.Visible = btnSmCalibNextVis;
		}

		private void btnSmCalibFlush_Click(object sender, EventArgs e)
		{
			// A confirmation is shown only on success. A failed flush gives no message.
			if (gasMeter.ReqSmokeCalibFlush() == GasCode.GAS_SUCCESS)
			{
				Misc.DisplayInfoMsg("Successfully sent flush command.");
			}
		}

		private void btnSmCalibRetrieve_Click(object sender, EventArgs e)
		{
			if (gasMeter.ReqSmokeCalibRetrieve() == GasCode.GAS_SUCCESS)
			{
				Misc.DisplayInfoMsg("Successfully sent retrieve command." + "\nReady to reload device info.");

				// A successful retrieve clears the same fields as a serial number change and
				// schedules a device info reload after 100 ms.
				txtSmokeSerialNo.Clear();
				dtCalibDateSmoke.Value = DateTime.Now;
				txtCalibMonthsSmoke.Clear();
				dtCalibWCDate.Value = DateTime.Now;
				txtCalibWCFilter.Clear();

				tmrStartup.Interval = 100; //Request next query after 0.1 seconds
				tmrStartup.Enabled = true;
			}
		}

		private void btnOffsetClr_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}

			try
			{
				// Indexes 0 to 4 match the CO, CO2, O2, HC and NOx boxes used by Retrieve and Set.
				// Clearing sets every m to 1 and every c to 0.
				for (byte i = 0; i < 5; ++i)
				{
					gasMeter.GasBenchOffsetFormula.m[i] = 1.0F;
					gasMeter.GasBenchOffsetFormula.c[i] = 0.0F;
				}

				// GasBenchOffsetFormulaData is called with 1 after GasBenchOffsetFormula is
				// filled, and with 0 before its values are read back.
				if (gasMeter.GasBenchOffsetFormulaData(1) == GasCode.GAS_SUCCESS)
				{
					Misc.MsgBox("Offset formula has been succcessfully cleared.", MsgBoxStyle.Information);
				}
				else
				{
					Misc.MsgBox("Error occurred while clearing offset formula.", MsgBoxStyle.Critical);
				}

			}
			catch
			{
				Misc.MsgBox("Invalid value entered.", MsgBoxStyle.Critical);
			}
		}

		private void btnOffsetRetrieve_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}

			try
			{
				gasMeter.GasBenchOffsetFormulaData(0);
				// The "#0.0" format shows one decimal place, so finer values read from the device
				// appear rounded in the boxes.
				txtOffsetCoM.Text = gasMeter.GasBenchOffsetFormula.m[0].ToString("#0.0");
				txtOffsetCoC.Text = gasMeter.GasBenchOffsetFormula.c[0].ToString("#0.0");
				txtOffsetCo2M.Text = gasMeter.GasBenchOffsetFormula.m[1].ToString("#0.0");
				txtOffsetCo2C.Text = gasMeter.GasBenchOffsetFormula.c[1].ToString("#0.0");
				txtOffsetO2M.Text = gasMeter.GasBenchOffsetFormula.m[2].ToString("#0.0");
				txtOffsetO2C.Text = gasMeter.GasBenchOffsetFormula.c[2].ToString("#0.0");
				txtOffsetHcM.Text = gasMeter.GasBenchOffsetFormula.m[3].ToString("#0.0");
				txtOffsetHcC.Text = gasMeter.GasBenchOffsetFormula.c[3].ToString("#0.0");
				txtOffsetNoxM.Text = gasMeter.GasBenchOffsetFormula.m[4].ToString("#0.0");
				txtOffsetNoxC.Text = gasMeter.GasBenchOffsetFormula.c[4].ToString("#0.0");
			}
			catch
			{
				Misc.MsgBox("Error retriving offset formula data.", MsgBoxStyle.Critical);
			}
		}

		private void btnOffsetSet_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}

			try
			{
				// Any box that Convert.ToSingle rejects throws into the catch below, and the
				// formula is then not sent.
				gasMeter.GasBenchOffsetFormula.m[0] = Convert.ToSingle(txtOffsetCoM.Text);
				gasMeter.GasBenchOffsetFormula.c[0] = Convert.ToSingle(txtOffsetCoC.Text);
				gasMeter.GasBenchOffsetFormula.m[1] = Convert.ToSingle(txtOffsetCo2M.Text);
				gasMeter.GasBenchOffsetFormula.c[1] = Convert.ToSingle(txtOffsetCo2C.Text);
				gasMeter.GasBenchOffsetFormula.m[2] = Convert.ToSingle(txtOffsetO2M.Text);
				gasMeter.GasBenchOffsetFormula.c[2] = Convert.ToSingle(txtOffsetO2C.Text);
				gasMeter.GasBenchOffsetFormula.m[3] = Convert.ToSingle(txtOffsetHcM.Text);
				gasMeter.GasBenchOffsetFormula.c[3] = Convert.ToSingle(txtOffsetHcC.Text);
				gasMeter.GasBenchOffsetFormula.m[4] = Convert.ToSingle(txtOffsetNoxM.Text);
				gasMeter.GasBenchOffsetFormula.c[4] = Convert.ToSingle(txtOffsetNoxC.Text);

				if (gasMeter.GasBenchOffsetFormulaData(1) == GasCode.GAS_SUCCESS)
				{
					Misc.MsgBox("Offset formula has been succcessfully set.", MsgBoxStyle.Information);
				}
				else
				{
					Misc.MsgBox("Error occurred while setting offset formula.", MsgBoxStyle.Critical);
				}
			}
			catch
			{
				Misc.MsgBox("Invalid value entered.", MsgBoxStyle.Critical);
			}
		}

		private void btnOtherSettingClr_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}

			try
			{
				// These are the fixed values used for "clear": an O2 voltage window of 7 to 15 and
				// a fan trigger of 30 with a stop of 28, written with
				// GasBenchOtherSettingsData(1).
				gasMeter.GasBenchOtherSettings.o2VoltThresMin = 7.0F;
				gasMeter.GasBenchOtherSettings.o2VoltThresMax = 15.0F;
				gasMeter.GasBenchOtherSettings.fanAmbientTmpTrigger = 30.0F; 
				gasMeter.GasBenchOtherSettings.fanAmbientTmpStop = 28.0F;


				if (gasMeter.GasBenchOtherSettingsData(1) == GasCode.GAS_SUCCESS)
				{
					Misc.MsgBox("Other settings has been succcessfully cleared.", MsgBoxStyle.Information);
				}
				else
				{
					Misc.MsgBox("Error occurred while clearing other settings.", MsgBoxStyle.Critical);
				}
			}
			catch
			{
				Misc.MsgBox("Invalid value entered.", MsgBoxStyle.Critical);
			}
		}

		private void btnOtherSettingRetrieve_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}

			try
			{
				gasMeter.GasBenchOtherSettingsData(0);
				txtO2VoltMin.Text = gasMeter.GasBenchOtherSettings.o2VoltThresMin.ToString("#0.0");
				txtO2VoltMax.Text = gasMeter.GasBenchOtherSettings.o2VoltThresMax.ToString("#0.0");
				txtFanAmbientTrigger.Text = gasMeter.GasBenchOtherSettings.fanAmbientTmpTrigger.ToString("#0.0");
				txtFanAmbientStop.Text = gasMeter.GasBenchOtherSettings.fanAmbientTmpStop.ToString("#0.0");
			}
			catch
			{
				Misc.MsgBox("Error retrieving offset formula data.", MsgBoxStyle.Critical);
			}
		}

		private void btnOtherSettingSet_Click(object sender, EventArgs e)
		{
			if (!IsDeviceConnected())
			{
				return;
			}

			try
			{
				// The typed values are assigned to GasBenchOtherSettings before the range checks.
				// A rejected pair is not sent, but it stays in that object.
				gasMeter.GasBenchOtherSettings.o2VoltThresMin = Convert.ToSingle(txtO2VoltMin.Text);
				gasMeter.GasBenchOtherSettings.o2VoltThresMax = Convert.ToSingle(txtO2VoltMax.Text);
				gasMeter.GasBenchOtherSettings.fanAmbientTmpTrigger = Convert.ToSingle(txtFanAmbientTrigger.Text);
				gasMeter.GasBenchOtherSettings.fanAmbientTmpStop = Convert.ToSingle(txtFanAmbientStop.Text);

				// The O2 max must be strictly above the min, and the fan trigger strictly above
				// the stop temperature. For example, min 7 with max 7 is rejected.
				if (gasMeter.GasBenchOtherSettings.o2VoltThresMax <= gasMeter.GasBenchOtherSettings.o2VoltThresMin)
				{
					Misc.MsgBox("O2 max voltage cannot be less than or equal to min.", MsgBoxStyle.Information);
					return;
				}

				if (gasMeter.GasBenchOtherSettings.fanAmbientTmpTrigger <= gasMeter.GasBenchOtherSettings.fanAmbientTmpStop)
				{
					Misc.MsgBox("Ambient fan triggering temperature cannot be less than or equal to stop temperature.", MsgBoxStyle.Information);
					return;
				}

				if (gasMeter.GasBenchOtherSettingsData(1) == GasCode.GAS_SUCCESS)
				{
					Misc.MsgBox("Other settings has been succcessfully set.", MsgBoxStyle.Information);
				}
				else
				{
					Misc.MsgBox("Error occurred while setting various others settings.", MsgBoxStyle.Critical);
				}
			}
			catch
			{
				Misc.MsgBox("Invalid value entered.", MsgBoxStyle.Critical);
			}
		}

		private void rbLiveData_CheckedChanged(object sender, EventArgs e)
		{
			lvLiveData.Items.Clear();
		}

		private void rbLiveStatus_CheckedChanged(object sender, EventArgs e)
		{
			lvLiveStatus.Items.Clear();
		}

		private void rbLiveError_CheckedChanged(object sender, EventArgs e)
		{
			lvLiveError.Items.Clear();
		}

		private void pageConfSmokeCalib_Click(object sender, EventArgs e)
		{

		}

		/// <summary>
		/// When checked, the percent boxes become read-only and the K boxes editable, and
		/// unchecking reverses this. Filters 2 and 3 change only while their checkbox is ticked.
		/// </summary>
		private void cbValueToggle_CheckedChanged(object sender, EventArgs e)
		{
			tbSmCalibFilter1.ReadOnly = cbValueToggle.Checked;
			tbSmCalibFilterK1.ReadOnly = !cbValueToggle.Checked;
			if (ckSmCalibFilter2.Checked)
			{
				tbSmCalibFilter2.ReadOnly = cbValueToggle.Checked;
				tbSmCalibFilterK2.ReadOnly = !cbValueToggle.Checked;
			}
			if (ckSmCalibFilter3.Checked)
			{
				tbSmCalibFilter3.ReadOnly = cbValueToggle.Checked;
				tbSmCalibFilterK3.ReadOnly = !cbValueToggle.Checked;
			}
		}

		/// <summary>
		/// Converts between percent opacity N and the absorption coefficient k with a path factor
		/// of 0.215, using k = -ln(1 - N/100) / 0.215 and N = 100(1 - e^(-0.215k)). For example,
		/// 50% gives about 3.22, and k = 1 gives about 19.35%. An unknown unit returns 0.
		/// </summary>
		private double convertSmokeUnits(double value, SmokeUnit unit)
		{
			double ctimesd = 0.215;   // c * d
			double converted = 0;

			switch (unit)
			{
				case SmokeUnit.Opacity:
					converted = -Math.Log(1 - (value / 100)) / ctimesd;
					break;
				case SmokeUnit.Coefficient:
					converted = 100 * (1 - Math.Exp(-(value * ctimesd)));
					break;
			}

			return converted;
		}

		/// <summary>
		/// Fills linked_tb with the converted value of linked_sender, rounded to 2 decimals. Empty
		/// or "." input counts as 0.
		/// </summary>
		private void update_TextBoxValue(TextBox linked_tb, TextBox linked_sender, SmokeUnit unit)
		{
			string curript = linked_sender.Text;

			if (curript.Equals("") || curript.Equals("."))
			{
				curript = "0";
			}

			double value = double.Parse(curript);

			switch (unit)
			{
				case SmokeUnit.Opacity:
					// 100% or more would make the log argument zero or negative. Instead, the pair
					// 99.99 / 42.83 is written into both boxes and focus moves to the form.
					if (value >= 100)
					{
						linked_sender.Text = "99.99";
						linked_tb.Text = "42.83";
						this.Focus();
						return;
					}
					break;
				case SmokeUnit.Coefficient:
					// The coefficient is capped at 42.83 and paired with 99.99%, to match the
					// opacity cap.
					if (value > 42.83)
					{
						linked_sender.Text = "42.83";
						linked_tb.Text = "99.99";
						this.Focus();
						return;
					}
					break;
			}

			double converted = Math.Round(convertSmokeUnits(value, unit), 2);
			linked_tb.Text = converted.ToString();

		}

		/// <summary>
		/// Lets through control keys, digits and a single '.', so the text stays a plain decimal
		/// that update_TextBoxValue can parse.
		/// </summary>
		private void custom_KeyPress_Handler(object sender, KeyPressEventArgs e)
		{

			if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && (e.KeyChar != '.'))
			{
				e.Handled = true;
			}

			// A second '.' is blocked when the sender is a TextBox that already contains one.
			if (e.KeyChar == '.' && (sender as TextBox).Text.IndexOf('.') > -1)
			{
				e.Handled = true;
			}

		}
	}
}
