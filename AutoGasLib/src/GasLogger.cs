/*
 * Appends tab-separated gas bench and smoke readings to a text log while logging is both started
 * and enabled. It also holds test limit and measurement records that write themselves to an
 * EndianStream and read themselves back. GasLogger writes a header row when the target file does
 * not exist, then one timestamped row per LogData call. A write failure sets status to
 * ErrorLogging, which blocks later rows until Start is called again. GasTestLimits and
 * GasTestMeasurement write and read their parts in one fixed order, so Write and Read must keep
 * matching sequences.
 */
using System.Collections.Generic;
using System.IO;

namespace AutoGasLib
{
    public class GasLogger
    {
        /// <summary>
        /// The field and the Enabled property both expose this flag; LogData writes nothing while
        /// it is false, even when status is Logging.
        /// </summary>
        public bool enabled;
        public string logfile;
        public GasLoggerStatus status;

        public GasLogger()
        {
            enabled = false;
            logfile = "";
            status = GasLoggerStatus.Idle;
        }

        public bool Enabled { get => enabled; set => enabled = value; }

        /// <summary>
        /// Calling Start while already logging just redirects to the new file. Start also moves
        /// status out of ErrorLogging, so it is the way to resume after a failure.
        /// </summary>
        public void Start(string targetFile)
        {
            if (status == GasLoggerStatus.Logging)
                Stop();
            status = GasLoggerStatus.Logging;
            logfile = targetFile;
        }

        public void Stop()
        {
            status = GasLoggerStatus.Idle;
        }

        /// <summary>
        /// Both checks must pass. Start without Enabled, or Enabled without Start, writes nothing.
        /// </summary>
        public void LogData(GasBenchDataType gasData, SmokeDataType smokeData)
        {
            string line;
            if (status != GasLoggerStatus.Logging)
                return;
            if (!enabled)
                return;
            // The header is written only when the file is missing, so appending to an existing
            // file does not check that its columns match.
            if (!File.Exists(logfile))
            {
                line = "Ticks\tDate\tTime\t" + GasBenchDataType.GetHeaderLine("\t") + "\t" + SmokeDataType.GetHeaderLine("\t");
                try
                {
                    File.WriteAllText(logfile, line + "\r\n");
                }
                catch (System.Exception ex)
                {
                    // Only a failure while creating the header shows a message box. The method
                    // still goes on to try appending the row below.
                    System.Windows.Forms.MessageBox.Show(ex.Message);
                    status = GasLoggerStatus.ErrorLogging;
                }
            }
            // The first three columns line up with the "Ticks", "Date" and "Time" header names,
            // followed by the gas and smoke columns.
            line = System.DateTime.Now.Ticks.ToString() + "\t" + System.DateTime.Now.ToLongDateString() + "\t" + System.DateTime.Now.ToLongTimeString()
                   + "\t" + gasData.ToString("\t")
                   + "\t" + smokeData.ToString("\t");
            try
            {
                File.AppendAllText(logfile, line + "\r\n");
            }
            catch (System.Exception)
            {
                // A failed append is silent apart from the status change, and later calls return
                // early.
                status = GasLoggerStatus.ErrorLogging;
            }
        }
    }
    public class GasTestLimits
    {
        public GTGasDataLimit Idle;
        public GTGasDataLimit FastIdle;

        public GasTestLimits()
        {
            Idle = new GTGasDataLimit();
            FastIdle = new GTGasDataLimit();
            Clear();
        }

        public void Clear()
        {
            Idle.Clear();
            FastIdle.Clear();
        }

        public bool Write(EndianStream stream)
        {
            Idle.Write(stream);
            FastIdle.Write(stream);

            // Always returns true. Idle is written before FastIdle, the same order Read expects.
            return true;
        }

        public bool Read(EndianStream stream)
        {
            Idle.Read(stream);
            FastIdle.Read(stream);
            return true;
        }
    }
    public class GasTestMeasurement
    {
        public float OilTempInitalValue;
        public float OilTempFinalValue;
        public GTGasData InitData;
        public GTGasData IdleData;
        public GTGasData FastIdle1Data;
        public GTGasData FastIdle2Data;
        public GTGasData FinalData;
        public GTGasData LiveData;
        public GTSmokeReadings SmokeData;

        public List<GTGasData> Samples;
        public List<GTGasData> OriginalSamples;

        public GasTestMeasurement()
        {
            InitData = new GTGasData();
            IdleData = new GTGasData();
            FastIdle1Data = new GTGasData();
            FastIdle2Data = new GTGasData();
            FinalData = new GTGasData();
            LiveData = new GTGasData();
            Samples = new List<GTGasData>();
            OriginalSamples = new List<GTGasData>();
            SmokeData = new GTSmokeReadings();
            Clear();
        }

        public void Clear()
        {
            // Both oil temperatures reset to -100. A fresh instance holds the same value, because
            // the constructor calls Clear.
            OilTempInitalValue = -100;
            OilTempFinalValue = -100;
            InitData.Clear();
            IdleData.Clear();
            FastIdle1Data.Clear();
            FastIdle2Data.Clear();
            FinalData.Clear();
            LiveData.Clear();
            Samples.Clear();
            OriginalSamples.Clear();
            SmokeData.Clear();
        }

        public bool Write(EndianStream stream)
        {
            stream.WriteSingle(OilTempInitalValue);
            stream.WriteSingle(OilTempFinalValue);

            InitData.Write(stream);
            IdleData.Write(stream);
            FastIdle1Data.Write(stream);
            FastIdle2Data.Write(stream);
            FinalData.Write(stream);
            LiveData.Write(stream);
            SmokeData.Write(stream);
            // Each list is stored as an Int32 count followed by that many records. A null list is
            // written as count 0 and reads back as an empty list.
            int cnt = 0;
            if (Samples != null)
                cnt = Samples.Count;
            stream.WriteInt32(cnt);
            for (int i = 0; i < cnt; i++)
            {
                Samples[i].Write(stream);
            }
            cnt = 0;
            if (OriginalSamples != null)
                cnt = OriginalSamples.Count;
            stream.WriteInt32(cnt);
            for (int i = 0; i < cnt; i++)
            {
                OriginalSamples[i].Write(stream);
            }
            return true;
        }

        public bool Read(EndianStream stream)
        {
            OilTempInitalValue = stream.ReadSingle();
            OilTempFinalValue = stream.ReadSingle();
            InitData.Read(stream);
            IdleData.Read(stream);
            FastIdle1Data.Read(stream);
            FastIdle2Data.Read(stream);
            FinalData.Read(stream);
            LiveData.Read(stream);
            SmokeData.Read(stream);
            int cnt = stream.ReadInt32();
            // Read replaces both lists with new instances rather than clearing them, so code
            // holding the old lists keeps their old contents.
            Samples = new List<GTGasData>();
            for (int i = 0; i < cnt; i++)
            {
                GTGasData gd = new GTGasData();
                gd.Read(stream);
                Samples.Add(gd);
            }
            cnt = stream.ReadInt32();
            OriginalSamples = new List<GTGasData>();
            for (int i = 0; i < cnt; i++)
            {
                GTGasData gd = new GTGasData();
                gd.Read(stream);
                OriginalSamples.Add(gd);
            }
            return true;
        }

        /// <summary>
        /// These smoke properties return the same objects as the gas slots. For example, changing
        /// SmokeOpacity changes InitData, and both are serialized once, in the InitData position.
        /// </summary>
        public GTGasData SmokeOpacity { get => InitData; }
        public GTGasData SmokeAbsorption { get => IdleData; }
        public GTGasData SmokeRpm { get => FastIdle1Data; }
        public GTGasData SmokeZeroVal { get => FastIdle2Data; }
        public GTGasData SmokeOilTemp { get => FinalData; }
    }
}
