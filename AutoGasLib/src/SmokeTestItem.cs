/*
 * Collects smoke opacity samples over a series of readings and reduces them to peak, mean and a
 * recent-mean figure that is also used for zero drift. GTSmokeReadings keeps a list of
 * GTSmokeReading indexed by fasIndex and grows it on demand. Sample, SetMeterPeak and SetZeroDrift
 * feed that list until StopSampling freezes them. Calculate then asks each reading for its mean
 * and peak, after which CalcRecentMean or CalcFinalRecentMean average the last peaks, up to three,
 * in absorption terms into the shared GTSmokeRecentMean. IsZeroDriftFailed compares the difference
 * between initial and final zero drift against a limit scaled from that recent average.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace AutoGasLib
{
    //
    // A single GT reading
    //
    public class GTSmokeReading
    {
        /// <summary>
        /// Raw samples for one reading, kept in arrival order; Read replaces the list with a new
        /// one.
        /// </summary>
        private List<GTSmokeSample> samples;
        private Opacity zeroDrift;
        private Opacity peakOpacity;
        private Opacity meanOpacity;
        /// <summary>
        /// Peak reported directly by a meter through SetMeterPeak. It competes with the sample
        /// peak, is zeroed by Clear and is not serialized.
        /// </summary>
        public  Opacity meterPeak;

        public GTSmokeReading()
        {
            samples = new List<GTSmokeSample>();
            zeroDrift = new Opacity();
            peakOpacity = new Opacity();
            meanOpacity = new Opacity();
            meterPeak = new Opacity();
        }
        //
        // Clear members for a new testing cycle
        //
        public void Clear()
        {
            // zeroDrift keeps its value here, unlike the other values.
            samples.Clear();

            peakOpacity.val = 0;
            meanOpacity.val = 0;

            meterPeak.val = 0;
        }
        //
        // Serialize data
        //
        public bool Write(EndianStream stream)
        {
            // Layout is the sample count, the samples, then zero drift, peak and mean.
            int count = 0;

            if (samples != null)
                count = samples.Count;

            stream.WriteInt32(count);

            for (int xx = 0; xx < count; xx++)
            {
                GTSmokeSample tempItem = samples[xx];
                // A null entry is written as a default sample, so the number of samples that
                // follow still matches the count written above.
                if (tempItem == null)
                    tempItem = new GTSmokeSample();

                tempItem.Write(stream);
            }
            zeroDrift.Write(stream);
            peakOpacity.Write(stream);
            meanOpacity.Write(stream);

            return true;
        }
        //
        // Deserialize data
        //
        public bool Read(EndianStream stream)
        {
            int countItems = 0;

            countItems = stream.ReadInt32();

            samples = new List<GTSmokeSample>();
            for (int xx = 0; xx < countItems; xx++)
            {
                GTSmokeSample item = new GTSmokeSample();
                item.Read(stream);

                samples.Add(item);
            }
            zeroDrift.Read(stream);
            peakOpacity.Read(stream);
            meanOpacity.Read(stream);

            return true;
        }
        //
        // GetPeakSample
        //
        public GTSmokeSample GetPeakSample()
        {
            float peakValue;
            // If no sample exceeds 0, rpm and oil temperature come from this default sample.
            GTSmokeSample tempSample = new GTSmokeSample();
            GTSmokeSample retSample = new GTSmokeSample();

            peakValue = 0;
            for (int yy = 0; yy < samples.Count; yy++)
            {

                if (samples[yy].opacity.val > peakValue)
                {
                    tempSample = samples[yy];
                    peakValue = tempSample.opacity.val;
                }
            }
            retSample.oilTemperature = tempSample.oilTemperature;
            // The returned opacity is this reading's own peakOpacity object, which CalculatePeak
            // may have raised to the meter peak, not the chosen sample's opacity.
            retSample.opacity = peakOpacity;
            retSample.rpm = tempSample.rpm;

            return retSample;
        }
        //
        // AddSample
        // 
        public void AddSample(float opacity, float rpm, float oil)
        {
            GTSmokeSample sample = new GTSmokeSample();

            sample.opacity.val = opacity;
            // Rpm and oil temperature are truncated toward zero, so 2499.7 rpm is kept as 2499.
            sample.rpm = (int)rpm;
            sample.oilTemperature = (int)oil;

            samples.Add(sample);
        }
        //
        // SetZeroDrift
        //
        public void SetZeroDrift(float value)
        {
            zeroDrift.val = value;
        }
        //
        // CalculatePeak
        //
        public Opacity CalculatePeak()
        {
            float peakValue;

            // Starting at 0 means that a reading with no samples, or only negative ones, gets a
            // peak of 0 unless the meter peak is higher.
            peakValue = 0;
            for (int yy = 0; yy < samples.Count; yy++)
            {
                if (samples[yy].opacity.val > peakValue)
                    peakValue = samples[yy].opacity.val;
            }

            // Check if the meter gave us the peak
            if (meterPeak != null)
            {
                if (meterPeak.val > peakValue)
                    peakValue = meterPeak.val;
            }

            // Updates the stored object in place, so references obtained earlier through Peak see
            // the new value.
            peakOpacity.val = peakValue;

            return (peakOpacity);
        }
        //
        // CalculateMean
        //
        public Opacity CalculateMean()
        {
            float sumValue = 0;
            int count = samples.Count;

            for (int yy = 0; yy < count; yy++)
            {
                sumValue += samples[yy].opacity.val;
            }

            // With no samples the mean stays 0. Samples of 10, 20 and 30 give a mean of 20.
            meanOpacity.val = 0;
            if (count != 0)
                meanOpacity.val = (float)(((float)sumValue / (float)count));

            return meanOpacity;
        }
        public Opacity Peak
        {
            get
            {
                // Returns whichever of the meter peak and the sample peak is larger, as the object
                // itself. peakOpacity is current only after CalculatePeak or Read.
                if ((meterPeak != null) && (peakOpacity != null))
                {
                    if (meterPeak.val > peakOpacity.val)
                    {
                        return meterPeak;
                    }
                }

                return peakOpacity;
            }
        }
        public Opacity Mean
        {
            get { return meanOpacity; }
        }
        public Opacity ZeroDrift
        {
            get { return zeroDrift; }
        }

    }
    //
    // Recent Mean Values At End Of CO2
    // 
    public class GTSmokeRecentMean
    {
        /// <summary>
        /// Peaks that met the cutoff in the last calculation. These are the same Opacity objects
        /// the readings return from Peak.
        /// </summary>
        private List<Opacity> items;
        private Opacity average;
        /// <summary>
        /// Holds 0.75 of a mean absorption, not an opacity, even though it is stored in an Opacity.
        /// </summary>
        private Opacity meanReference;
        /// <summary>
        /// Number of peaks used for the average; CalcFinalRecentMean may overwrite it after a
        /// recount.
        /// </summary>
        private int averageCount;

        public GTSmokeRecentMean()
        {
            items = new List<Opacity>();
            average = new Opacity();
            meanReference = new Opacity();
            averageCount = 0;
        }
        public void Clear()
        {
            items.Clear();
            average.val = 0;
            meanReference.val = 0;
            averageCount = 0;
        }
        //
        // Serialize data
        //
        public bool Write(EndianStream stream)
        {
            int count = 0;

            if (items != null)
                count = items.Count;

            stream.WriteInt32(count);

            for (int xx = 0; xx < count; xx++)
            {
                Opacity tempItem = items[xx];
                if (tempItem == null)
                    tempItem = new Opacity();

                tempItem.Write(stream);
            }
            average.Write(stream);
            MeanReference.Write(stream);

            return true;
        }
        //
        // Deserialize data
        //
        public bool Read(EndianStream stream)
        {
            int countItems = 0;

            countItems = stream.ReadInt32();

            items = new List<Opacity>();
            for (int xx = 0; xx < countItems; xx++)
            {
                Opacity item = new Opacity();
                item.Read(stream);

                items.Add(item);
            }
            average.Read(stream);
            MeanReference.Read(stream);

            return true;
        }
        public int Count { get { return items.Count; } }
        public List<Opacity> Items { get { return items; } }
        public Opacity Average { get { return average; } }
        public int AverageCount
        {
            get
            {
                return averageCount;
            }
            set { averageCount = value; }
        }
        public Opacity MeanReference { get { return meanReference; } }
    }
    //
    // Readings for the whole GT test
    //
    public class GTSmokeReadings
    {
        private List<GTSmokeReading> items;
        private GTSmokeRecentMean recent;
        /// <summary>
        /// Once this is true, Sample, SetMeterPeak and SetZeroDrift return without effect until
        /// Clear resets it.
        /// </summary>
        private bool stopSampling;
        /// <summary>
        /// Zero drift at the start and at the end of the test, whose difference feeds
        /// GetMeanZeroDrift; neither value is serialized.
        /// </summary>
        private Opacity initZeroDrift;
        private Opacity finalZeroDrift;
        public GTSmokeReadings()
        {
            items = new List<GTSmokeReading>();
            recent = new GTSmokeRecentMean();
            stopSampling = false;
            initZeroDrift = new Opacity();
            finalZeroDrift = new Opacity();
        }
        public void Clear()
        {
            items.Clear();

            recent.Clear();
            stopSampling = false;
            initZeroDrift.val = 0;
            finalZeroDrift.val = 0;
        }
        public void Sample(int fasIndex, GasBenchDataType gasData)
        {
            int indx;

            indx = fasIndex;

            if (stopSampling)
                return;

            // Pads the list first, so a fasIndex past the end gets a slot instead of being
            // dropped.
            allocateArray(fasIndex);

            if (indx < items.Count)
                items[indx].AddSample(gasData.SmokeOpacity.val, gasData.Rpm, gasData.Oil);

        }

        // Set reading from pressure pulse smoke meter
        public void SetMeterPeak(int fasIndex, SmokePeak peak)
        {
            int indx;

            indx = fasIndex;

            if (stopSampling)
                return;

            allocateArray(fasIndex);

            if (indx < items.Count)
               items[indx].meterPeak = new Opacity(peak.opacity.val);
        }

        //
        // Serialize data
        //
        public bool Write(EndianStream stream)
        {
            int count = 0;

            if (items != null)
                count = items.Count;

            // Layout is the reading count, each reading, the recent mean block, then the stop
            // flag.
            stream.WriteInt32(count);

            for (int xx = 0; xx < count; xx++)
            {
                GTSmokeReading tempItem = items[xx];

                if (tempItem == null)
                    tempItem = new GTSmokeReading();

                tempItem.Write(stream);
            }
            recent.Write(stream);
            stream.WriteBool(stopSampling);

            return true;
        }
        //
        // Deserialize data
        //
        public bool Read(EndianStream stream)
        {
            int countItems = stream.ReadInt32();

            items = new List<GTSmokeReading>();
            for (int xx = 0; xx < countItems; xx++)
            {
                GTSmokeReading item = new GTSmokeReading();
                item.Read(stream);

                items.Add(item);
            }
            recent.Read(stream);
            stopSampling = stream.ReadBool();

            return true;
        }
        //
        // StopSampling
        //
        public void StopSampling()
        {
            stopSampling = true;
        }
       

        // Some gas testers do not give a reading until CO2 has entered the smoke chamber
        // We can use this to fill in the Smoke items that are blank so all items have a smoke value.
        private void allocateArray(int fasIndex)
        {
            int xx;

            // Appends empty readings until index fasIndex exists: with 1 item and a fasIndex of 3,
            // indices 1 to 3 are added.
            for (xx = 0; xx <= fasIndex; xx++)
            {
                if (xx >= items.Count)
                    items.Add(new GTSmokeReading());
            }
        }
       
        public Opacity GetMeanZeroDrift()
        {
            // Takes the absolute difference, so drift in either direction counts: an initial 1.2
            // and a final 0.4 give 0.8.
            return new Opacity((float)Math.Abs(finalZeroDrift.val - initZeroDrift.val));
        }
        public bool IsZeroDriftFailed(Absorption driftLimit)
        {
            // If the values are too small and our drift is zero we pass the test
            GTSmokeRecentMean recent;

            // Recomputes the shared recent mean and replaces what RecentMean last held. With no
            // readings the result is null and the test passes.
            recent = CalcRecentMean();
            if (recent == null)
                return false;

            Opacity limit = driftLimit.ToOpacity(Units.EOPL_215_UNFILTERED);
            Opacity dr = GetMeanZeroDrift();
            // The limit is raised to 5% of the recent average opacity when that is larger. A limit
            // of 0.5 with an average of 20 becomes 1.0, so a drift of 0.8 passes.
            if (limit.val < recent.Average.val * 0.05f)
                limit.val = recent.Average.val * 0.05f;

            if (dr.val > limit.val)
                return true;

            return false;
        }
        public void SetZeroDrift(int fasIndex, float opacity)
        {
            if (stopSampling)
                return;

            allocateArray(fasIndex);

            if (fasIndex < items.Count)
                items[fasIndex].SetZeroDrift(opacity);
        }
        public void SetInitZeroDrift(float opacity)
        {
            initZeroDrift.val = opacity;
        }
        public void SetFinalZeroDrift(float opacity)
        {
            finalZeroDrift.val = opacity;

            float zeroDrift = (float)Math.Abs(finalZeroDrift.val - initZeroDrift.val);
            // Stores the same drift in every reading that exists now; readings added later keep
            // their own value.
            for (int xx = 0; xx < items.Count; xx++)
            {
                items[xx].ZeroDrift.val = zeroDrift;
            }
        }

        public void Calculate()
        {
            GTSmokeRecentMean lastMean;

            for (int item = 0; item < items.Count; item++)
            {
                // Means and peaks must be recalculated before CalcRecentMean, because it reads
                // each reading's Peak.
                items[item].CalculateMean();
                items[item].CalculatePeak();
            }

            lastMean = CalcRecentMean();
            // LastMeanOpacity returns the last reading's own mean object, so this replaces that
            // reading's mean with the recent average.
            if ((lastMean != null) && (LastMeanOpacity != null))
            {
                LastMeanOpacity.val = (float)lastMean.Average.val;
            }
        }
        public List<GTSmokeReading> Items { get { return items; } }

        //
        // Return the sample of last GT measurements*
        // 
        public Opacity LastMeanOpacity
        {
            get
            {
                int indx = (items.Count - 1);

                // Returns null when there are no readings.
                if (indx < 0)
                    return null;

                return (items[indx].Mean);
            }
        }
        public Opacity LastPeakOpacity
        {
            get
            {
                int indx = (items.Count - 1);

                if (indx < 0)
                    return null;

                return (items[indx].Peak);
            }
        }
        //
        // RecentMean
        //
        public GTSmokeRecentMean RecentMean
        {
            get { return recent; }
        }
        //
        // CalcRecentMean
        //
        public GTSmokeRecentMean CalcRecentMean()
        {
            if (items.Count == 0)
                return null;

            int count;
            double sumValues;
            double meanValue;
            int startIndex;

            // Start with the last three samples, 
            if (items.Count < 3)
                startIndex = 0;
            else
                startIndex = items.Count - 3;

            // Use the last 3 readings and the absorption reading to deterime the mean peak for the reference mean
            recent.Clear();
            // The first pass takes the mean absorption of the last peaks, up to three, and scales
            // it by 0.75 to get the cutoff. Absorptions of 1.0, 2.0 and 3.0 average 2.0, so the
            // cutoff is 1.5.
            count = 0;
            sumValues = 0;
            for (int xx = startIndex; xx < items.Count; xx++)
            {
                double item = 0;

                item = Units.GetAbsorption(items[xx].Peak.val, Units.EOPL_215_UNFILTERED);
                sumValues += item;
                count++;
            }
            meanValue = sumValues / count;
            recent.MeanReference.val = (float)meanValue * 0.75f;

            // Average the readings at or above the reference mean
            count = 0;
            // The second pass keeps the peaks at or above the cutoff, here 2.0 and 3.0. It
            // averages their absorption to 2.5 and converts that back to opacity for Average.
            sumValues = 0;
            for (int xx = startIndex; xx < items.Count; xx++)
            {
                Opacity op;

                op = items[xx].Peak;
                if (op != null)
                {
                    if (Units.GetAbsorption(op.val, Units.EOPL_215_UNFILTERED) >= recent.MeanReference.val)
                    {
                        sumValues += Units.GetAbsorption(op.val, Units.EOPL_215_UNFILTERED);
                        count++;

                        recent.Items.Add(op);
                    }
                }

            }

            recent.AverageCount = count;

            // Returns null when no peak reached the cutoff; recent then holds only the reference
            // and AverageCount.
            if ((count == -1) || (count == 0))
                return null;

            meanValue = sumValues / count;
            recent.Average.val = (float)(Units.GetOpacity(meanValue, Units.EOPL_215_UNFILTERED));

            return recent;
        }

        //
        // CalcFinalRecentMean
        //
        public GTSmokeRecentMean CalcFinalRecentMean()
        {
            double sumValues;
            double meanValue;
            int count;
            int startIndex;

            if (items.Count == 0)
                return null;

            // Start with the last three samples, 
            if (items.Count < 3)
                startIndex = 0;
            else
                startIndex = items.Count - 3;

            // Use the last 3 readings and the absorption reading to deterime the mean peak for the reference mean
            recent.Clear();
            // Runs the same two passes as CalcRecentMean before the extra recount below.
            count = 0;
            sumValues = 0;
            for (int xx = startIndex; xx < items.Count; xx++)
            {
                double item = 0;

                item = Units.GetAbsorption(items[xx].Peak.val, Units.EOPL_215_UNFILTERED);
                sumValues += item;
                count++;
            }
            meanValue = sumValues / count;
            recent.MeanReference.val = (float)meanValue * 0.75f;

            // Average the readings at or above the reference mean
            count = 0;
            sumValues = 0;
            for (int xx = startIndex; xx < items.Count; xx++)
            {
                Opacity op;

                op = items[xx].Peak;
                if (op != null)
                {
                    if (Units.GetAbsorption(op.val, Units.EOPL_215_UNFILTERED) >= recent.MeanReference.val)
                    {
                        sumValues += Units.GetAbsorption(op.val, Units.EOPL_215_UNFILTERED);
                        count++;

                        recent.Items.Add(op);
                    }
                }
            }

            recent.AverageCount = count;

            // With more than three readings and exactly two kept peaks, those two are checked
            // again against 0.75 of their own mean, using a strict comparison. For 2.0 and 3.0 the
            // cutoff is 1.875 and both remain, so AverageCount stays 2.
            if ((items.Count > 3) && (recent.AverageCount == 2))
            {
                // Recalculate mean 
                count = 0;
                sumValues = 0;
                for (int xx = 0; xx < recent.Items.Count; xx++)
                {
                    double item = 0;

                    item = Units.GetAbsorption(recent.Items[xx].val, Units.EOPL_215_UNFILTERED);
                    sumValues += item;
                    count++;
                }
                meanValue = sumValues / count;
                recent.MeanReference.val = (float)meanValue * 0.75f;

                count = 0;
                for (int xx = 0; xx < recent.Items.Count; xx++)
                {
                    if (Units.GetAbsorption(recent.Items[xx].val, Units.EOPL_215_UNFILTERED) > recent.MeanReference.val)
                        count++;
                }
                recent.AverageCount = count;
            }

            // A lone reading is accepted with a single peak; with more readings, fewer than two
            // kept peaks gives null.
            if ((items.Count > 1) && (recent.AverageCount < 2)) // Must be atleast 2 device samples used to calculate the EOPL Opacity
                return null;

            // sumValues still holds the absorptions summed above and count holds the latest tally,
            // so the average covers only the kept peaks.
            meanValue = sumValues / count;
            recent.Average.val = (float)(Units.GetOpacity(meanValue, Units.EOPL_215_UNFILTERED));

            return recent;
        }

    }
}
