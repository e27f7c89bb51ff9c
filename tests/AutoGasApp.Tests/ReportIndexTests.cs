/*
 * Exercises the main window's reports page against a temporary test database. Each test builds a
 * window, writes or syncs known records, presses the page's buttons with PerformClick and reads
 * the registrations shown in the list. The export and import test runs a timer that answers the
 * modal dialogs those buttons open, and the synchronise test connects the window to the Simulator
 * meter first. Each test closes the window's database and deletes its temporary files in a finally
 * block.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using AutoGasApp;
using AutoGasLib;
using GasLibVb;
using Xunit;

namespace AutoGasApp.Tests
{
    /// <summary>
    /// The reports page (PageIndex) on the main window: filters, Show, and the export and import
    /// of the test database.
    /// </summary>
    public class ReportIndexTests
    {
        /// <summary>
        /// Builds a EuropeanVosa record from the given registration, customer name and date, with a
        /// fixed examiner name, so the filter tests can tell the records apart by these three
        /// fields.
        /// </summary>
        private static GasTestType NewTest(string rego, string customer, DateTime date)
        {
            GasTestType t = new GasTestType();
            t.Method = GTMethod.EuropeanVosa;
            t.Vehicle.rego = rego;
            t.Vehicle.customer.Name = customer;
            t.Examiner.Name = "Examiner";
            t.TestDateTime = date;
            return t;
        }

        /// <summary>
        /// Writes the three records in the order the list is later expected to show them;
        /// WriteRecord must return a positive value for each.
        /// </summary>
        private static void WriteThreeTests(CGasDB db)
        {
            Assert.True(db.WriteRecord(NewTest("ABC123", "John Smith", new DateTime(2026, 3, 10, 10, 0, 0))) > 0);
            Assert.True(db.WriteRecord(NewTest("XYZ789", "Acme Motors Ltd", new DateTime(2025, 7, 1, 9, 30, 0))) > 0);
            Assert.True(db.WriteRecord(NewTest("DEF456", "Jane Doe", new DateTime(2024, 1, 15, 14, 0, 0))) > 0);
        }

        /// <summary>
        /// Each test closes the window's test database when done, so the next window can open it.
        /// </summary>
        private static frmMainNew NewMainWindow()
        {
            // Installs the test settings before the window is constructed, in the same order as
            // Run in the procedure-page tests.
            AutoGasLib.Tests.TestSettings.Install();
            frmMainNew main = new frmMainNew();
            main.Show();
            return main;
        }

        private static string[] ListedRegos(frmMainNew main)
        {
            // Sub-item 3 is the list column the tests compare with registrations, so it is read as
            // the registration of each row.
            return main.lvIdxReports.Items.Cast<ListViewItem>().Select(i => i.SubItems[3].Text).ToArray();
        }

        private static string[] Filter(frmMainNew main, string rego, string customer, DateTime from, DateTime to)
        {
            // Sets all four filter fields on every call, so no value is left over from an earlier
            // filter.
            main.txtIdxFilterRego.Text = rego;
            main.txtIdxFilterCustomer.Text = customer;
            main.dateIdxFilterFrom.Value = from;
            main.dateIdxFilterTo.Value = to;
            main.btnIdxFilter.PerformClick();
            return ListedRegos(main);
        }

        [Fact]
        public void FiltersNarrowTheListAndShowOpensTheChosenRecord()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() + ".db");
            using (frmMainNew main = NewMainWindow())
            {
                // Closes the database the window opened and replaces it with an empty temporary
                // file, so the list holds only the three records written below.
                main.gasDb.Close();
                main.gasDb = new CGasDB(file);
                try
                {
                    WriteThreeTests(main.gasDb);
                    main.UIShowPage(main.pageIndex);
                    Assert.Equal(new[] { "ABC123", "XYZ789", "DEF456" }, ListedRegos(main));

                    // The range runs from ten years back to now, so in the rule checks that use it
                    // only the registration or customer filter decides.
                    DateTime from = DateTime.Now.AddYears(-10), to = DateTime.Now;
                    // Registration: whole, after trimming, any case.
                    Assert.Equal(new[] { "XYZ789" }, Filter(main, " xyz789 ", "", from, to));
                    // A registration missing its last character matches nothing, because the
                    // registration must match in full.
                    Assert.Empty(Filter(main, "XYZ78", "", from, to));
                    // Customer: any part of the name, any case.
                    Assert.Equal(new[] { "XYZ789" }, Filter(main, "", "MOTORS", from, to));
                    // Dates: both ends count; reversed ends turn the date filter off.
                    Assert.Equal(new[] { "ABC123", "XYZ789" }, Filter(main, "", "", new DateTime(2025, 7, 1, 9, 30, 0), to));
                    // This range holds only the middle record's date, so the other two fall
                    // outside it.
                    Assert.Equal(new[] { "XYZ789" }, Filter(main, "", "", new DateTime(2024, 12, 15), new DateTime(2025, 12, 15)));
                    // The start is after the end here, so the date filter is off and all three
                    // records stay listed.
                    Assert.Equal(3, Filter(main, "", "", new DateTime(2025, 12, 15), new DateTime(2024, 12, 15)).Length);
                    // Rules combine.
                    Assert.Empty(Filter(main, "ABC123", "Acme", from, to));

                    // Clear brings back every record, whatever filter was last applied.
                    main.btnIdxClear.PerformClick();
                    Assert.Equal(3, ListedRegos(main).Length);

                    // Row 2 is the third row, the DEF456 record, given the order asserted above.
                    main.lvIdxReports.Items[2].Selected = true;
                    main.btnIdxShowReport.PerformClick();
                    // Show moves the window to the report page and loads the chosen record as the
                    // current test.
                    Assert.Same(main.pageReport, ((TabControl)main.pageReport.Parent).SelectedTab);
                    Assert.Equal("DEF456", main.getTest().Vehicle.rego);
                    Assert.Equal("Jane Doe", main.getTest().Vehicle.customer.Name);
                }
                finally
                {
                    main.gasDb.Close();
                    File.Delete(file);
                }
            }
        }

        /// <summary>
        /// Answers the modal dialogs the program opens, as Mono's WinForms builds them: a file
        /// dialog gets the file name fileName() gives and its Save or Open button pressed, a
        /// message box its OK button.
        /// </summary>
        private static Timer AnswerDialogs(Form main, Func<string> fileName)
        {
            // A WinForms Timer ticks on the UI thread while the modal dialog pumps messages, so it
            // can reach dialogs that block the PerformClick call that opened them.
            Timer timer = new Timer();
            timer.Interval = 100;
            timer.Tick += (s, e) =>
            {
                // Takes a snapshot with ToArray, because pressing a button closes the dialog and
                // changes OpenForms while it is being enumerated.
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f != main && f.Visible).ToArray())
                {
                    Control[] controls = f.Controls.Cast<Control>().ToArray();
                    // Picks only a plain ComboBox with an editable drop-down, which is where the
                    // name is typed in the file dialog.
                    ComboBox name = controls.OfType<ComboBox>().FirstOrDefault(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle == ComboBoxStyle.DropDown);
                    if (name != null)
                        name.Text = fileName();
                    // Presses the first button labelled Save, Open or OK that it finds, which
                    // closes the dialog.
                    Button ok = controls.OfType<Button>().FirstOrDefault(b => b.Text == "Save" || b.Text == "Open" || b.Text == "OK");
                    if (ok != null)
                        ok.PerformClick();
                }
            };
            timer.Start();
            return timer;
        }

        [Fact]
        public void ExportMovesTheTestsOutAndImportBringsThemBack()
        {
            string earlier = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() + ".db");
            string exported = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() + ".db");
            string target = earlier;
            using (frmMainNew main = NewMainWindow())
            {
                // The lambda reads target at each tick, so changing target later sends the next
                // dialogs to another file.
                Timer dialogs = AnswerDialogs(main, () => target);
                try
                {
                    // The first export moves out whatever earlier runs left in the test database.
                    main.UIShowPage(main.pageIndex);
                    // Exporting to the first file leaves the window's database empty, as the next
                    // assert checks, so the counts below start from zero.
                    main.btnIdxExportReport.PerformClick();
                    Assert.Equal(0, main.gasDb.TotalRecords);
                    WriteThreeTests(main.gasDb);
                    main.btnIdxRefresh.PerformClick();
                    Assert.Equal(3, ListedRegos(main).Length);

                    target = exported;
                    // Export goes to the second file; the window stays connected to a now-empty
                    // database.
                    main.btnIdxExportReport.PerformClick();
                    Assert.True(main.gasDb.IsDatabaseConnected);
                    Assert.Equal(0, main.gasDb.TotalRecords);
                    Assert.Empty(ListedRegos(main));
                    // Opens the exported file directly to check that it holds all three records.
                    CGasDB file = new CGasDB(exported);
                    Assert.Equal(3, file.TotalRecords);
                    file.Close();

                    // target still names the exported file, so Open imports those three records
                    // back, in their written order.
                    main.btnIdxImportReport.PerformClick();
                    Assert.Equal(3, main.gasDb.TotalRecords);
                    Assert.Equal(new[] { "ABC123", "XYZ789", "DEF456" }, ListedRegos(main));
                }
                finally
                {
                    // Stops the timer before cleanup, so no later dialog is answered with these
                    // files.
                    dialogs.Stop();
                    main.gasDb.Close();
                    // File.Delete does not throw when the file does not exist.
                    File.Delete(earlier);
                    File.Delete(exported);
                }
            }
        }

        [Fact]
        public void SynchroniseCopiesTheTestsStoredOnTheMeterIntoTheList()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() + ".db");
            using (frmMainNew main = NewMainWindow())
            {
                main.gasDb.Close();
                main.gasDb = new CGasDB(file);
                CGlobal global = main.getGlobalModule();
                GasSettings settings = main.getSettings();
                settings.connectionType = Channels.SIMULATOR;
                settings.isGasAnalyser = true;
                // Only message boxes are expected here; they get OK, and an empty name goes into
                // any file dialog.
                Timer dialogs = AnswerDialogs(main, () => "");
                try
                {
                    // Connects the window's global module to the Simulator, which acts as the
                    // meter.
                    Assert.True(global.EstablishConnection(settings, false, false));
                    CGasMeter meter = global.gGasMeter;
                    // Tests started and stopped on the meter stay stored on it, as aborted tests.
                    foreach (string rego in new[] { "SIM111", "SIM222" })
                    {
                        GasTestType t = NewTest(rego, "Customer " + rego, DateTime.Now);
                        // Each start and stop leaves one aborted test stored on the meter.
                        Assert.Equal(GasCode.Success, meter.ReqTestStart(ref t));
                        Assert.Equal(GasCode.Success, meter.ReqTestStop());
                    }
                    main.UIShowPage(main.pageIndex);
                    // Synchronise copies the meter's stored tests into the window's database and
                    // refreshes the list.
                    main.btnIdxSynchronise.PerformClick();

                    Assert.Equal(new[] { "SIM111", "SIM222" }, ListedRegos(main));
                    GasTestType copied = new GasTestType();
                    // Record 2 is the second test copied, SIM222; ReadRecord returns the index it
                    // read.
                    Assert.Equal(2, main.gasDb.ReadRecord(ref copied, 2, true));
                    Assert.Equal("Customer SIM222", copied.Vehicle.customer.Name);
                    Assert.Equal(GTResult.ABORT, copied.Results.Overall);
                    // No tests remain stored on the meter after synchronising.
                    Assert.Equal(0, meter.ReqUploadTestCount());
                }
                finally
                {
                    dialogs.Stop();
                    // Disconnects the meter before closing the database and deleting the file.
                    global.Disconnect();
                    main.gasDb.Close();
                    File.Delete(file);
                }
            }
        }
    }
}
