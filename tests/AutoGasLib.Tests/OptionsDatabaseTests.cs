using System;
using System.IO;
using EmissionsDb;
using Xunit;

namespace AutoGasLib.Tests
{
    /// <summary>
    /// The edits the options page and its dialogs make: vehicles in the emissions database,
    /// examiners, and the settings in config.dat, each saved and read back as at the next start.
    /// </summary>
    public class OptionsDatabaseTests
    {
        [Fact]
        public void VehiclesAddedRenamedAndDeletedAreSavedAndLoadedBack()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".dat");
            TestCondition limits = new TestCondition();
            limits.loadDefaults();
            limits.idle.Co.MaxLimit = 0.05f;

            // As frmNewVehicle adds a series: the missing levels are made and the series is custom.
            EmissionsDatabase db = new EmissionsDatabase();
            db.Add("ZETA", "ROADSTER", "MK1", 0, limits.Clone()).findModel("ROADSTER").findSeries("MK1").Custom = true;
            db.Add("ZETA", "ROADSTER", "MK2", 0, limits.Clone());
            db.Add("ZETA", "COUPE", "S2", 0, limits.Clone());
            db.Add("FORD", "FOCUS", "1.6", 0, limits.Clone());
            // As PageOptions renames and deletes nodes.
            VehicleMake zeta = db.findMake("zeta");
            zeta.findModel("ROADSTER").Title = "SPIDER";
            VehicleModel coupe = zeta.findModel("COUPE");
            db.Remove(coupe, coupe.findSeries("S2"));
            db.Remove(db.findMake("FORD"));
            Assert.True(db.RequireSave);
            Assert.True(db.SaveToCsv(file));

            EmissionsDatabase loaded = new EmissionsDatabase();
            Assert.True(loaded.Load(file));
            File.Delete(file);
            // A model left without series has no line to be saved in.
            VehicleMake make = Assert.Single(loaded.makes);
            Assert.Equal("ZETA", make.Title);
            VehicleModel model = Assert.Single(make.models);
            Assert.Equal("SPIDER", model.Title);
            Assert.Equal(new[] { "MK1", "MK2" }, model.series.ConvertAll(s => s.Title));
            Assert.True(model.series[0].Custom);
            Assert.False(model.series[1].Custom);
            Assert.Equal(0.05f, model.series[0].Conditions.idle.Co.MaxLimit);
            Assert.Equal(2000f, model.series[0].Conditions.fastIdle.Rpm.MinLimit);
        }

        [Fact]
        public void ExaminersAddedEditedAndDeletedAreSavedAtOnce()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".dat");
            // frmMainNew loads the file before there is one; that names the file the edits save to.
            ExaminerDb db = new ExaminerDb();
            Assert.False(db.Load(file));
            db.Add(new Examiner() { firstName = "Ann", lastName = "Lee", id = "E1" });
            db.Add(new Examiner() { firstName = "Bob", lastName = "Ray", id = "B2" });
            // frmNewExaminer changes the examiner in place; Edit then saves.
            db.Items[0].firstName = "Anne";
            db.Edit(0, db.Items[0]);
            db.RemoveAt(1);

            ExaminerDb loaded = new ExaminerDb();
            Assert.True(loaded.Load(file));
            File.Delete(file);
            Examiner examiner = Assert.Single(loaded.Items);
            Assert.Equal("Anne Lee", examiner.getFullName());
            Assert.Equal("E1", examiner.id);
        }

        [Fact]
        public void ChangedSettingsAndAnEditedLimitHoldAtTheNextStartAndDecideTheNextTest()
        {
            TestSettings.Install();
            GasSettings settings = new GasSettings(true);
            string file = settings.GetSettingsFilePath();
            byte[] original = File.ReadAllBytes(file);
            try
            {
                Assert.True(settings.LoadSettings());
                Assert.Equal(0.15f, settings.testConditions.fastIdle.Co.MaxLimit);
                Assert.Equal(GTResult.PASS, FastIdleCo(settings, 0.1f));

                settings.testResponseTimeFastIdle = 60;
                settings.reportShowBody = false;
                settings.testStation.Name = "Station X";
                settings.testConditions.fastIdle.Co.MaxLimit = 0.05f;
                Assert.True(settings.SaveSettings());

                GasSettings next = new GasSettings(true);
                Assert.True(next.LoadSettings());
                Assert.Equal(60, next.testResponseTimeFastIdle);
                Assert.False(next.reportShowBody);
                Assert.Equal("Station X", next.testStation.Name);
                Assert.Equal(0.05f, next.testConditions.fastIdle.Co.MaxLimit);
                Assert.Equal(GTResult.FAIL, FastIdleCo(next, 0.1f));
            }
            finally
            {
                File.WriteAllBytes(file, original);
            }
        }

        /// <summary>
        /// The fast idle CO verdict for a measured CO, on the default limits the new-test wizard
        /// gives a test (PageNewTest.LoadLimits).
        /// </summary>
        private static GTResult FastIdleCo(GasSettings settings, float co)
        {
            GasTestType test = new GasTestType();
            test.Limits.Idle = settings.testConditions.idle.Clone();
            test.Limits.FastIdle = settings.testConditions.fastIdle.Clone();
            test.TestStatus = GTTestStatus.COMPLETE;
            test.Meas.FastIdle1Data.Co = co;
            test.Meas.FastIdle1Data.Rpm = 2500;
            test.Calculate(test.Results.FastIdle, test.Meas.FastIdle1Data, test.Limits.FastIdle, false);
            return test.Results.FastIdle.Co;
        }
    }
}
