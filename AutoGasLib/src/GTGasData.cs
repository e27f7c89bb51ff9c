/*
 * Holds one set of exhaust gas bench values with a timestamp and smoke opacity, and writes and
 * reads them in a fixed field order through EndianStream. Values arrive in three ways. Update
 * copies them from a GasBenchDataType. UpdatePeakOnly builds running sums, maxima and a filtered
 * smoke total on top of whatever the fields already hold. The averaging path runs ResetAverage,
 * then repeated UpdateAveragePoint, then CalculateAverage, while GetSumTimeSoFar reports the whole
 * seconds since the first sample. The private sumPoint instance carries the per-channel sums
 * between those calls, and CalculatePassFail grades the current values against a GTGasDataLimit
 * into a GTResultItem.
 */
using System;
using System.Linq;

namespace AutoGasLib
{
    // data to be sent to GT
    public class GTGasData
    {
        public float Co;
        public float Co2;
        public float O2;
        public float Hc;
        public float Nox;
        public float Lambda;
        public float Afr;
        public float Rpm;
        public float Oil;
        public float Pef;
        /// <summary>
        /// Doubles as MeanSmoke: UpdatePeakOnly adds qualifying opacity readings into it and Update
        /// resets it to 0.
        /// </summary>
        public float Dummy;
        /// <summary>
        /// Set to 1 by every update path and exposed again through Count; Clear sets it to 0.
        /// </summary>
        public byte IsValid;
        /// <summary>
        /// OLE Automation date taken from local time by Update.
        /// </summary>
        public double TimeStamp;
        public Opacity Opacity;
        /// <summary>
        /// Number of opacity readings above 1 that UpdatePeakOnly has added into Dummy; it is not
        /// serialized.
        /// </summary>
        public int counter;

        /// <summary>
        /// Running totals for the averaging path, created by ResetAverage. It is itself a
        /// GTGasData, so each of its fields holds the sum of one channel.
        /// </summary>
        private GTGasData sumPoint;
        private int sumCount;
        /// <summary>
        /// DateTime ticks of the first sample after a reset; 0 means no sample has arrived yet.
        /// </summary>
        private Int64 sumTimestamp;

        public GTGasData()
        {
            InitVariables();
        }

        public GTGasData(GasBenchDataType gasData)
        {
            InitVariables();
            Update(gasData, null);
        }

        private void InitVariables()
        {
            // Opacity must exist before Clear runs, because Clear writes Opacity.val.
            this.Opacity = new Opacity();
            sumPoint = null;
            sumCount = 0;
            sumTimestamp = 0;
            Clear();
        }
        //
        // Serialize data
        //
        public bool Write(EndianStream stream)
        {
            // Read must consume fields in this exact order; counter and the averaging state are
            // not written.
            stream.WriteByte(this.IsValid);
            stream.WriteSingle(this.Co);
            stream.WriteSingle(this.Co2);
            stream.WriteSingle(this.O2);
            stream.WriteSingle(this.Hc);
            stream.WriteSingle(this.Nox);
            stream.WriteSingle(this.Lambda);
            stream.WriteSingle(this.Afr);
            stream.WriteSingle(this.Rpm);
            stream.WriteSingle(this.Oil);
            stream.WriteSingle(this.Pef);
            stream.WriteSingle(this.Dummy);
            stream.WriteDouble(this.TimeStamp);
            this.Opacity.Write(stream);

            return true;
        }
        //
        // Deserialize data
        //
        public bool Read(EndianStream stream)
        {
            this.IsValid = stream.ReadByte();
            this.Co = stream.ReadSingle();
            this.Co2 = stream.ReadSingle();
            this.O2 = stream.ReadSingle();
            this.Hc = stream.ReadSingle();
            this.Nox = stream.ReadSingle();
            this.Lambda = stream.ReadSingle();
            this.Afr = stream.ReadSingle();
            this.Rpm = stream.ReadSingle();
            this.Oil = stream.ReadSingle();
            this.Pef = stream.ReadSingle();
            this.Dummy = stream.ReadSingle();
            this.TimeStamp = stream.ReadDouble();
            this.Opacity.Read(stream);

            return true;
        }
        public void Clear()
        {
            Co = 0;
            Co2 = 0;
            O2 = 0;
            Hc = 0;
            Nox = 0;
            Lambda = 0;
            Afr = 0;
            Rpm = 0;
            Oil = 0;
            Pef = 0;
            Dummy = 0;
            IsValid = 0;
            TimeStamp = 0;
            counter = 0;
            Opacity.val = 0;
        }
        /// <summary>
        /// Copies every gas channel from gasData, marks the record valid and stamps it with local
        /// time. Opacity is replaced with a new object, so a reference to the previous Opacity held
        /// elsewhere no longer follows this record. The opacity value comes from smokeData when one
        /// is given, otherwise from gasData.
        /// </summary>
        public void Update(GasBenchDataType gasData, GasBenchDataType smokeData)
        {
            Co = gasData.Co;
            Co2 = gasData.Co2;
            O2 = gasData.O2;
            Hc = gasData.Hc;
            Nox = gasData.Nox;
            Lambda = gasData.Lambda;
            Afr = gasData.Afr;
            Rpm = gasData.Rpm;
            Oil = gasData.Oil;
            Pef = gasData.Pef;
            Dummy = 0;
            IsValid = 1;
            TimeStamp = DateTime.Now.ToOADate();
            Opacity = new Opacity();

            if (smokeData == null)
                Opacity.val = gasData.SmokeOpacity.val;
            else
                Opacity.val = smokeData.SmokeOpacity.val;
            counter = 0;
        }

        // Use this one for peak readings only
        public void UpdatePeakOnly(GTGasData avgData, GasBenchDataType benchData, GasBenchDataType benchDataSmoke)
        {
            IsValid = 1;

            // These six channels are added rather than replaced, so after n calls they hold totals
            // of n readings. Co, Co2, Hc and Nox instead keep the highest value seen in avgData,
            // and Opacity keeps the highest smoke reading.
            this.Afr += benchData.Afr;
            this.Pef += benchData.Pef;
            this.Rpm += benchData.Rpm;
            this.O2 += benchData.O2;

            this.Oil += benchData.Oil;
            this.Lambda += benchData.Lambda;


            if (this.Co < avgData.Co)
                this.Co = avgData.Co;
            if (this.Co2 < avgData.Co2)
                this.Co2 = avgData.Co2;
            if (this.Hc < avgData.Hc)
                this.Hc = avgData.Hc;
            if (this.Nox < avgData.Nox)
                this.Nox = avgData.Nox;
            // Smoke comes from benchDataSmoke when it is supplied, else from benchData; the same
            // choice is made again below for the smoke total.
            if (benchDataSmoke == null)
            {
                if (this.Opacity.val < benchData.SmokeOpacity.val)
                    this.Opacity.val = benchData.SmokeOpacity.val;
            }
            else
            {
                if (this.Opacity.val < benchDataSmoke.SmokeOpacity.val)
                    this.Opacity.val = benchDataSmoke.SmokeOpacity.val;
            }

            // Only readings above 1 go into the total: readings 0.5, 20 and 30 add 50 to Dummy and
            // raise counter by 2.
            if (benchDataSmoke == null)
            {
                if (benchData.SmokeOpacity.val > 1) // validate that we have actual reading and not from contaminated data
                {
                    Dummy += benchData.SmokeOpacity.val;
                    counter++;
                }
            }
            else
            {
                if (benchDataSmoke.SmokeOpacity.val > 1) // validate that we have actual reading and not from contaminated data
                {
                    Dummy += benchDataSmoke.SmokeOpacity.val;
                    counter++;
                }

            }
        }
        /// <summary>
        /// Starts a new averaging run; the new sumPoint is zeroed by its own constructor.
        /// </summary>
        public void ResetAverage()
        {
            sumPoint = new GTGasData();
            sumCount = 0;
            sumTimestamp = 0;
        }
        public void UpdateAveragePoint(GasBenchDataType benchData)
        {
            // Just in case
            if (sumPoint == null)
                ResetAverage();

            // The first sample after a reset starts the clock that GetSumTimeSoFar measures.
            if (sumCount == 0)
                sumTimestamp = DateTime.Now.Ticks;

            sumPoint.IsValid = 1;
            // This also overwrites this record's own values with the latest sample, so until
            // CalculateAverage runs the instance shows the newest reading rather than the mean.
            Update(benchData, null);

            sumPoint.Afr += benchData.Afr;
            sumPoint.Lambda += benchData.Lambda;
            sumPoint.Co += benchData.Co;
            sumPoint.Co2 += benchData.Co2;
            sumPoint.Hc += benchData.Hc;
            sumPoint.Nox += benchData.Nox;
            sumPoint.O2 += benchData.O2;
            sumPoint.Oil += benchData.Oil;
            sumPoint.Pef += benchData.Pef;
            sumPoint.Rpm += benchData.Rpm;
            sumPoint.Opacity.val += benchData.SmokeOpacity.val;

            sumCount++;
        }
        /// <summary>
        /// Divides each sum by the sample count; with no samples nothing changes. TimeStamp and
        /// Dummy keep whatever the last Update set. Example: Co summing to 1.5 over 3 samples gives
        /// Co 0.5.
        /// </summary>
        public void CalculateAverage()
        {
            // Just in case
            if (sumPoint == null)
                ResetAverage();

            int div = sumCount;

            if (sumCount > 0)
            {
                Afr = sumPoint.Afr / div;
                Co = sumPoint.Co / div;
                Co2 = sumPoint.Co2 / div;
                Hc = sumPoint.Hc / div;
                Lambda = sumPoint.Lambda / div;
                Nox = sumPoint.Nox / div;
                O2 = sumPoint.O2 / div;
                Oil = sumPoint.Oil / div;
                Opacity.val = sumPoint.Opacity.val / div;
                Pef = sumPoint.Pef / div;
                Rpm = sumPoint.Rpm / div;
                IsValid = 1;
            }
        }
        public int GetSumTimeSoFar()
        {
            // Returns 0 before ResetAverage has run and, through the check below, before the first
            // sample.
            if (sumPoint == null)
                return 0;

            Int64 dif;

            if (sumTimestamp == 0)
                dif = 0;
            else
                dif = (Int64)DateTime.Now.Ticks - (Int64)sumTimestamp;

            // There are 10,000,000 ticks in a second and integer division truncates, so 25,000,000
            // elapsed ticks gives 2.
            dif = (Int64)(dif / 10000000);   // convert from 100 ns to sec

            return ((int)dif);
        }
        /// <summary>
        /// Defaults to automatic rpm, a complete test and lambda checking.
        /// </summary>
        public GTResult CalculatePassFail(GTResultItem result,
                                          GTGasDataLimit limit)
        {
            return (CalculatePassFail(result, limit, GTRpmType.Auto, GTTestStatus.COMPLETE));
        }

        public GTResult CalculatePassFail(GTResultItem result,
                                      GTGasDataLimit limit,
                                      GTRpmType rpmSource,
                                      GTTestStatus testStatus)
        {
            return (CalculatePassFail(result, limit, rpmSource, testStatus, true));
        }

        public GTResult CalculatePassFail(GTResultItem result,
                                        GTGasDataLimit limit,
                                        GTRpmType rpmSource,
                                        GTTestStatus testStatus,
                                        bool checkLambda)
        {
            // Clears result first, so channels not graded here keep their cleared state.
            result.Clear();

            result.Co = GasTestType.GetPassFail(this.Co, limit.Co);
            result.Hc = GasTestType.GetPassFail(this.Hc, limit.Hc);
            result.Lambda = GasTestType.GetPassFail(this.Lambda, limit.Lambda);
            result.Nox = GasTestType.GetPassFail(this.Nox, limit.Nox);

            // AU smoke limits use the mean smoke
            if (Config.IsBuildAU())
            {
                // MeanSmoke is Dummy, so the AU grade uses the smoke total that UpdatePeakOnly
                // built, not the peak held in Opacity.
                result.SmokeOpacity = GasTestType.GetPassFail(this.MeanSmoke, limit.SmokeOpacity);
            }
            else
            {
                result.SmokeOpacity = GasTestType.GetPassFail(this.Opacity.val, limit.SmokeOpacity);
            }

            // Manual Rpm gives an unknown Rpm result
            if ((rpmSource == GTRpmType.Manual) ||
                (rpmSource == GTRpmType.ManualPrompt))
            {
                result.Rpm = GTResult.UNKNOWN;
            }
            else
            {
                result.Rpm = GasTestType.GetPassFail(this.Rpm, limit.Rpm);
            }

            // Only COMPLETE and RUNNING can produce PASS or FAIL; every other status gives ABORT.
            if ((testStatus == GTTestStatus.COMPLETE) ||
                (testStatus == GTTestStatus.RUNNING))
            {
                result.Overall = GTResult.PASS;
                if (Config.IsBuildAU())
                {
                    // AU builds fail on Rpm but ignore Lambda. Other builds ignore Rpm and fail on
                    // Lambda only when checkLambda is true. Any grade other than FAIL, such as an
                    // UNKNOWN rpm, leaves Overall at PASS.
                    if ((result.Co == GTResult.FAIL) ||
                         (result.Hc == GTResult.FAIL) ||
                         (result.Nox == GTResult.FAIL) ||
                         (result.Rpm == GTResult.FAIL) ||
                         (result.SmokeOpacity == GTResult.FAIL))
                    {
                        result.Overall = GTResult.FAIL;
                    }
                }
                else
                {
                    if ((result.Co == GTResult.FAIL) ||
                        (result.Hc == GTResult.FAIL) ||
                        ((result.Lambda == GTResult.FAIL) && checkLambda) ||
                        (result.Nox == GTResult.FAIL) ||
                        (result.SmokeOpacity == GTResult.FAIL))
                    {
                        result.Overall = GTResult.FAIL;
                    }
                }
            }
            else
            {
                result.Overall = GTResult.ABORT;
            }

            if ((testStatus == GTTestStatus.ABORT_KEEP_RESULT) ||
                (testStatus == GTTestStatus.ABORT))
            {
                result.Overall = GTResult.ABORT;
            }

            return (result.Overall);
        }
        /// <summary>
        /// The index follows SmokeItems order, from 0 for Co to 10 for Dummy; an index of 11 or
        /// more returns 0.
        /// </summary>
        public float GetValueAt(int index)
        {
            float[] items = SmokeItems;
            if (items == null)
                return 0;

            if (index >= items.Length)
                return 0;

            return items[index];
        }
        public float[] SmokeItems
        {
            get { return new[] { Co, Co2, O2, Hc, Nox, Lambda, Afr, Rpm, Oil, Pef, Dummy }; }
            // An array shorter than 11 is ignored as a whole, and elements past index 10 are not
            // used.
            set
            {
                float[] items = value;

                if (items.Length >= 11)
                {
                    this.Co = items[0];
                    this.Co2 = items[1];
                    this.O2 = items[2];
                    this.Hc = items[3];
                    this.Nox = items[4];
                    this.Lambda = items[5];
                    this.Afr = items[6];
                    this.Rpm = items[7];
                    this.Oil = items[8];
                    this.Pef = items[9];
                    this.Dummy = items[10];
                }
            }
        }
        /// <summary>
        /// Backed by the one-byte IsValid field, so it shares storage with the valid flag.
        /// </summary>
        public int Count
        {
            get { return ((int)IsValid); }
            set { IsValid = (byte)value; }
        }
        public float MeanSmoke
        {
            get { return Dummy; }
            set { Dummy = value; }
        }
    }
}
