/*
 * Estimates engine speed from one spectrum of (frequency, magnitude) points, using frequency = rpm
 * × cylinders / 120. The caller fills items with Add, sets the search window with setFreqRange or
 * setRpmRange, then calls FindFreq; until a window is set, freq_min and freq_max are 0 and the
 * window-checked estimators find nothing. FindFreq runs several estimators, logs each result as a
 * text line, picks one by a fixed priority and smooths it against the previous frequency into
 * freq. Several estimators read items[0] as a reference, so the order in which points are added
 * matters.
 */
using System;
using System.Collections.Generic;

namespace AutoGasLib
{
    public class FreqBlock
    {
        /// <summary>
        /// Magnitude a point must exceed, or reach in the median method, to count as a peak; also
        /// the floor of the magnitude method's threshold.
        /// </summary>
        public static float PARAM_NOISE_LEVEL = 8;
        /// <summary>
        /// Harmonic candidates below this rpm's frequency are ignored; with 4 cylinders that is 700
        /// × 4 / 120 ≈ 23.3 Hz.
        /// </summary>
        public static float PARAM_MIN_RPM_USE_HARMONIC = 700;
        /// <summary>
        /// Minimum rpm for the magnitude method when no point lies above 220 Hz.
        /// </summary>
        public static float PARAM_MIN_RPM_USE_MAGNITUDE = 680;

        /// <summary>
        /// Spectrum points in the order given to Add; methods that take the first match or read
        /// items[0] depend on that order.
        /// </summary>
        public List<FreqPoint> items;
        /// <summary>
        /// Smoothed result of the last FindFreq call; GetRpm(int) converts it to rpm.
        /// </summary>
        public double freq;
        public int cylinders;

        /// <summary>
        /// Window used by the median, peak and harmonic methods; both stay 0 until setFreqRange or
        /// setRpmRange is called.
        /// </summary>
        private float freq_max;
        private float freq_min;

        public FreqBlock(int cylinders)
        {
            this.items = new List<FreqPoint>();
            this.freq = 0;
            this.cylinders = cylinders;
        }

        public void Add(double freq, double mag)
        {
            items.Add(new FreqPoint(freq, mag));
        }

        public void setFreqRange(float freqMin, float freqMax)
        {
            this.freq_max = freqMax;
            this.freq_min = freqMin;
        }

        public void setRpmRange(float rpmMin, float rpmMax)
        {
            this.freq_max = RpmToFreq(rpmMax);
            this.freq_min = RpmToFreq(rpmMin);
        }

        public float RpmToFreq(float rpm)
        {
            return RpmToFreq(rpm, this.cylinders);
        }

        public float RpmToFreq(float rpm, int cylinders)
        {
            // rpm / 60 gives revolutions per second, times cylinders / 2. Example: 6 cylinders at
            // 1800 rpm gives 1800 × 6 / 120 = 90 Hz.
            return rpm * cylinders / 120f;
        }

        public float FreqToRpm(float freq)
        {
            return FreqToRpm(freq, this.cylinders);
        }

        public float FreqToRpm(float freq, int cylinders)
        {
            return freq * 120f / cylinders;
        }

        public bool IsAcFreq(float freq, float margin)
        {
            // True when freq lies strictly within margin of 50, 100, 150 or 200 Hz; only these
            // four multiples are checked. Example: 99.5 with margin 1 is true, 201 with margin 1
            // is false.
            float check = 50;
            for (int i = 1; i < 5; i += 1)
            {
                if (freq > (check - margin) && freq < (check + margin))
                {
                    return true;
                }
                check += 50;
            }
            return false;
        }

        /// <summary>
        /// Find closest frequency from a reference frequency
        /// maigThreshold excludes noise
        /// </summary>
        /// <param name="refFreq"></param>
        /// <param name="magThreshold"></param>
        /// <returns></returns>
        public float FindClosestFreq(float refFreq, float magThreshold)
        {
            float outFreq = 0;

            // A zero reference, or no point above magThreshold, gives 0; at equal distance the
            // earlier point wins.
            if (refFreq == 0)
                return 0;
            float minDiff = 100000;
            for (int i = 0; i < this.items.Count; i += 1)
            {
                FreqPoint f = this.items[i];
                if (f.mag > magThreshold)
                {
                    float diff = (float)(f.freq - refFreq);
                    if (diff < 0)
                        diff = -diff;
                    if (diff < minDiff)
                    {
                        outFreq = (float)f.freq;
                        minDiff = diff;
                    }
                }
            }
            return outFreq;
        }

        public float rpm_calc_weight_average(float oldAvg, float newFreq, float weight)
        {
            // With no usable history (oldAvg below 10) the new value is taken as is; otherwise
            // weight is the share kept from the old average. Example: old 30, new 40, weight 0.3
            // gives 9 + 28 = 37.
            if (oldAvg < 10) return newFreq;
            return (oldAvg * weight) + (newFreq * (1 - weight));
        }

        public float GetHarmonicNoiseThresh(float freq)
        {
            // The 1 Hz test runs first, so a frequency within 1 Hz of 50, 100, 150 or 200 Hz gets
            // 2.5, one within 2 Hz gets 4.5, and any other gets 4.
            if (IsAcFreq(freq, 1))
            {
                return 2.5f;
            }
            else if (IsAcFreq(freq, 2))
            {
                return 4.5f;
            }
            return 4;
        }

        /// <summary>
        /// Return the first FreqPoint whose frequency lies within margin of freq
        /// </summary>
        /// <param name="freq"></param>
        /// <param name="margin"></param>
        /// <returns></returns>
        public FreqPoint rpm_find_freq(float freq, float margin)
        {
            FreqPoint r = null;
            for (int i = 0; i < this.items.Count; i++)
            {
                float delta = (float)this.items[i].freq - freq;
                if (delta < 0)
                {
                    delta = -delta;
                }

                // The match must be strictly closer than margin; with none, null is returned.
                if (delta < margin)
                {
                    r = this.items[i];
                    break;
                }
            }
            return r;
        }

        public FreqPoint CalcRpmHarmonic()
        {
            // Scores each in-window point that clears its noise threshold by how many other points
            // of magnitude 2.5 or more are its harmonics, recording them in weight and subitems,
            // then returns the highest-scoring point, the earliest on ties, or null when no point
            // has any harmonic. weight is reset for every point on each call.
            FreqPoint candidate = null;
            float noiseLevel;
            float minFreq;
            int maxWeight = 0;

            float maxMag = 0;
            for (int i = 0; i < this.items.Count; i++)
            {
                if (this.items[i].mag > maxMag)
                {
                    maxMag = (float)this.items[i].mag;
                }
            }
            noiseLevel = maxMag / 10;

            minFreq = RpmToFreq(PARAM_MIN_RPM_USE_HARMONIC, this.cylinders);
            //find any other frequencies that are harmonics it
            for (int i = 0; i < this.items.Count; i++)
            {
                FreqPoint check;
                check = this.items[i];
                check.weight = 0;
                // Inclusive at both ends, unlike the peak and median methods, which exclude
                // freq_max.
                if (check.freq <= this.freq_max && check.freq >= this.freq_min
                    && check.freq >= minFreq)
                {
                    if (check.mag >= this.GetHarmonicNoiseThresh((float)check.freq))
                    {
                        for (int j = 0; j < this.items.Count; j++)
                        {
                            if (i != j)
                            {
                                FreqPoint check2;
                                check2 = this.items[j];


                                if (check2.mag >= 2.5)
                                {
                                    if (rpm_is_harmonic((float)check.freq, (float)check2.freq))
                                    {
                                        if (check.subitems == null)
                                        {
                                            check.subitems = new List<FreqPoint>();
                                        }
                                        check.subitems.Add(check2);
                                        check.weight += 1;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            for (int i = 0; i < this.items.Count; i += 1)
            {
                if (this.items[i].weight > maxWeight)
                {
                    candidate = this.items[i];
                    maxWeight = candidate.weight;
                }
            }

            if (candidate != null)
            {
                // find double of the frequency
                FreqPoint check;
                // Prefers the point within 2 Hz of double the candidate when items[0] lies above
                // the 2200-rpm frequency and the candidate below the 1000-rpm one. With 4
                // cylinders those are 73.3 Hz and 33.3 Hz, so a 30 Hz candidate with a point at
                // 60.5 Hz becomes 60.5 Hz.
                check = rpm_find_freq((float)candidate.freq * 2, 2);
                if (check != null && this.items[0].freq > RpmToFreq(2200) && candidate.freq < RpmToFreq(1000))
                {
                    candidate = check;
                }

            }

            return candidate;
        }

        /// <summary>
        /// Calculate RPM when frequency is very high > 4150Hz
        /// </summary>
        /// <returns></returns>
        public FreqPoint CalcRpmHighFreq()
        {
            FreqPoint result = null;
            // Applies only to six or more cylinders and only when items[0] or items[1] lies above
            // the 1800-rpm frequency; the first point above the 4150-rpm frequency is then halved
            // into a new point keeping its magnitude. Example with 6 cylinders: thresholds are 90
            // Hz and 207.5 Hz, and a point at 220 Hz gives 110 Hz, which is 2200 rpm.
            if (this.cylinders >= 6)
            {
                bool checkHighFreq = false;

                if (this.items.Count > 0 && this.items[0].freq > RpmToFreq(1800))
                {
                    checkHighFreq = true;
                }

                if (this.items.Count > 1 && this.items[1].freq > RpmToFreq(1800))
                {
                    checkHighFreq = true;
                }

                if (checkHighFreq)
                {
                    for (int i = 0; i < this.items.Count; i += 1)
                    {
                        FreqPoint f = this.items[i];
                        if (f.freq > RpmToFreq(4150))
                        {
                            result = new FreqPoint();
                            result.freq = f.freq / 2;
                            result.mag = f.mag;
                            break;
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Use the first FreqPoint that is within the specified Freq range
        /// </summary>
        /// <returns></returns>
        public FreqPoint CalcRpmPeakFreq()
        {
            FreqPoint result = null;
            for (int i = 0; i < this.items.Count; i += 1)
            {
                FreqPoint f = this.items[i];
                // The window excludes freq_max and the magnitude must exceed PARAM_NOISE_LEVEL;
                // with no match the result is null.
                if (f.freq >= this.freq_min && f.freq < this.freq_max
                    && f.mag > PARAM_NOISE_LEVEL)
                {
                    result = f;
                    break;
                }
            }

            return result;
        }


        public FreqPoint CalcRpmUsingMedian(int count, float noiseLevel, float minFreq)
        {
            // Collects in list order up to count (at most 5) in-window frequencies that reach
            // noiseLevel and exceed minFreq, and returns their median as a new point of magnitude
            // 0, or null when the median is 10 Hz or less, which includes collecting nothing.
            FreqPoint result = null;
            if (count > 5)
            {
                count = 5;
            }

            float[] array;
            int arrayCount = 0;
            array = new float[count];

            for (int i = 0; i < items.Count; i++)
            {
                FreqPoint f = this.items[i];
                if (f.freq >= this.freq_min && f.freq < this.freq_max
                    && f.mag >= noiseLevel && f.freq > minFreq)
                {
                    array[arrayCount++] = (float)f.freq;

                    if (arrayCount >= count)
                    {
                        break;
                    }
                }
            }

            float median;

            median = CalcMedian(array, arrayCount);
            if (median > 10)
            {
                //Check for double freq.
                const float DOUBLE_FREQ_DIFF = 1.5f;
                // If items[0] is in the window and the median is at least 1.5 times its frequency,
                // items[0] is taken instead. Example: a median of 60 Hz with items[0] at 30 Hz
                // (ratio 2) gives 30 Hz.
                if (this.items[0].freq >= this.freq_min && this.items[0].freq < this.freq_max && median / this.items[0].freq >= DOUBLE_FREQ_DIFF)
                {
                    median = (float)this.items[0].freq;
                }

                result = new FreqPoint();
                result.freq = median;
            }

            return result;
        }

        public float CalcMedian(float[] array, int count)
        {
            // Sorts a copy of the first count values and returns the element at index length / 2,
            // the upper of the two middle values for an even count. Example: {30, 10, 20, 40} with
            // count 4 sorts to 10, 20, 30, 40 and returns 30. A count below 1 gives 0; count is
            // capped at the array length.
            if (count < 1)
                return 0;
            if (array.Length < count)
                count = array.Length;

            float[] array2;
            float result;
            int midPoint;
            array2 = new float[count];
            for (int i = 0; i < count; i++)
            {
                array2[i] = array[i];
            }
            Array.Sort(array2);

            midPoint = array2.Length / 2;
            if (midPoint >= array2.Length)
                return 0;
            try
            {
                result = array2[midPoint];
            }
            catch
            {
                return 0;
            }

            return result;
        }

        public void FindFreq(
            List<string> output,
            List<float> history,
            List<float> result,
            double lastFreq)
        {
            // Runs each estimator on the current items, appends a text line per result to output,
            // then takes the first available of median, halved high peak, harmonic (when allowed)
            // and first peak; its raw frequency goes to history and its value smoothed against
            // lastFreq goes to result and freq. If none applies, nothing is appended and freq
            // becomes lastFreq. All three lists must be non-null.
            float outFreqMin = this.freq_min;
            float outLastFreq = (float)lastFreq;
            bool checkHighFreq;

            checkHighFreq = false;
            // The 220 Hz test is on raw frequency, not scaled by cylinders; any such point raises
            // the magnitude method's minimum to the 900-rpm frequency.
            for (var i = 0; i < items.Count; i++)
            {
                if (items[i].freq > 220)
                {
                    checkHighFreq = true;
                    break;
                }
            }

            FreqPoint highRpmFreq = this.CalcRpmHighFreq();
            FreqPoint harmonicPoint = this.CalcRpmHarmonic();
            if (highRpmFreq != null)
            {
                // When the halved high peak exists, the median method ignores points below the
                // 1200-rpm frequency.
                outFreqMin = RpmToFreq(1200);
            }
            FreqPoint medianPoint = this.CalcRpmUsingMedian(3, PARAM_NOISE_LEVEL, outFreqMin);
            FreqPoint peakPoint;
            FreqPoint magPoint;
            if (checkHighFreq)
            {
                magPoint = this.FindFreqMagLowFreq(5, RpmToFreq(900));
            }
            else
            {
                magPoint = this.FindFreqMagLowFreq(5, RpmToFreq(PARAM_MIN_RPM_USE_MAGNITUDE));
            }
            peakPoint = this.CalcRpmPeakFreq();

            bool useHarmonics = false;
            bool useMagnitudes = false;


            //If the harmonic and median points match, do not use the median
            if (medianPoint != null && harmonicPoint != null
                    && this.rpm_is_harmonic(harmonicPoint.freq, medianPoint.freq))
            {
                // rpm_is_harmonic needs a ratio above 1.5, so a median equal to the harmonic point
                // is kept; only a median near a whole multiple of it between 2 and 6 is dropped.
                medianPoint = null;
            }

            if (medianPoint != null)
            {
                //Frequencies above 3000 tend to skip too far, so suppress use by weighting them in
                //half
                if (highRpmFreq != null)
                {
                    // Example with 6 cylinders: the 3000-rpm frequency is 150 Hz, so a 160 Hz
                    // median with the high point at 110 Hz becomes 110 Hz, which is under the 125
                    // Hz (2500-rpm) test below and stays.
                    if (medianPoint.freq > RpmToFreq(3000) && medianPoint.freq > highRpmFreq.freq)
                    {
                        medianPoint = highRpmFreq;
                    }

                    if (medianPoint.freq > RpmToFreq(2500))
                    {
                        // A median still above the 2500-rpm frequency is averaged with the halved
                        // high peak into a new point of magnitude 0.
                        medianPoint = new FreqPoint((float)(medianPoint.freq + highRpmFreq.freq) / 2, 0);
                    }
                }

                if (harmonicPoint != null && medianPoint.freq > RpmToFreq(3000))
                {
                    // Above the 3000-rpm frequency the median is averaged again, now with the
                    // harmonic point.
                    medianPoint = new FreqPoint((float)(medianPoint.freq + harmonicPoint.freq) / 2, 0);
                }
                output.Add("\t\t\t ***  Freq Approx using median:    " + medianPoint.freq.ToString("0.00")
                    + "\tHz\t" + GetRpm(medianPoint, cylinders).ToString("0"));
            }

            FreqPoint outPoint = null;

            if (harmonicPoint != null)
            {
                output.Add("\t\t\t ***  Freq Approx using harmonics:    " + harmonicPoint.freq.ToString("0.00")
                    + "\tHz\t" + GetRpm(harmonicPoint, cylinders).ToString("0"));

                outPoint = harmonicPoint;

                // The harmonic result is allowed only when the first point is less than 6.5 times
                // as strong; harmonicPoint is non-null here, so items is not empty.
                if (this.items[0].mag / harmonicPoint.mag < 6.5)
                {
                    useHarmonics = true;
                }
            }

            if (magPoint != null)
            {
                bool useMagnitude = true;

                output.Add("\t\t\t ***  Freq Approx using magnitude:    " + magPoint.freq.ToString("0.00")
                    + "\tHz\t" + GetRpm(magPoint, cylinders).ToString("0"));

                if (outPoint == null)
                {
                    outPoint = magPoint;
                }

                if (harmonicPoint != null)
                {
                    if (rpm_is_harmonic(harmonicPoint.freq, magPoint.freq))
                    {
                        useMagnitude = false;
                    }
                    else
                    {
                        // A magnitude point that is not a harmonic of the harmonic point and is
                        // over 6.5 times stronger disables the harmonic result.
                        if (magPoint.mag / harmonicPoint.mag > 6.5)
                        {
                            useHarmonics = false;
                        }
                    }
                }
                useMagnitudes = useMagnitude;
            }

            if (highRpmFreq != null)
            {
                output.Add("\t\t\t ***  Using high freq /2 method:    " + highRpmFreq.freq.ToString("0.00")
                    + "\tHz\t" + GetRpm(highRpmFreq, cylinders).ToString("0"));
            }

            if (medianPoint != null)
            {
                // Each weight is the share kept from lastFreq, so the median moves the output
                // fastest. Example: lastFreq 25 and median 30 give 25 × 0.3 + 30 × 0.7 = 28.5.
                history.Add((float)medianPoint.freq);
                outLastFreq = rpm_calc_weight_average(outLastFreq, (float)medianPoint.freq, 0.3f);
                result.Add(outLastFreq);
            }
            else if (highRpmFreq != null)
            {
                history.Add((float)highRpmFreq.freq);
                outLastFreq = rpm_calc_weight_average(outLastFreq, (float)highRpmFreq.freq, 0.5f);
                result.Add(outLastFreq);
            }
            else if (useHarmonics)
            {
                history.Add((float)harmonicPoint.freq);
                outLastFreq = rpm_calc_weight_average(outLastFreq, (float)harmonicPoint.freq, 0.4f);
                result.Add(outLastFreq);
            }
            else if (peakPoint != null)
            {
                history.Add((float)peakPoint.freq);
                outLastFreq = rpm_calc_weight_average(outLastFreq, (float)peakPoint.freq, 0.6f);
                result.Add(outLastFreq);
            }

            this.freq = outLastFreq;
        }


        /// <summary>
        /// Check if 2 Freq are harmonic to each other. Harmonic frequency are
        /// </summary>
        /// <param name="fundamental"></param>
        /// <param name="freq"></param>
        /// <returns></returns>
        public bool rpm_is_harmonic(double fundamental, double freq)
        {
            return rpm_is_harmonic((float)fundamental, (float)freq);
        }

        public bool rpm_is_harmonic(float fundamental, float freq)
        {
            // True when freq / fundamental lies strictly between 1.5 and 6 and freq is within 2 Hz
            // of a whole multiple of fundamental; a zero fundamental gives false. Example:
            // fundamental 20 and freq 41 give ratio 2.05, remainder 0.05 ≤ 2/20, true; freq 39
            // gives remainder 0.95 ≥ 18/20, also true; freq 45 gives 0.25, false.
            bool result = false;

            if (fundamental != 0)
            {
                float check = freq / fundamental;
                //More than x2, less than x6 no point in checking up to x9 because it is usually just noise.
                if (check > 1.5 && check < 6)
                {
                    const float FREQ_MARGIN = 7;

                    int intPart;
                    float remainder, upper, lower;

                    // Both branches below clamp to 2, so the margin is 2 Hz whatever the
                    // fundamental.
                    float margin = fundamental / FREQ_MARGIN;
                    if (margin < 2)
                    {
                        margin = 2;
                    }
                    else if (margin > 2)
                    {
                        margin = 2; //some freq are 28 -> higher magnitude but still treat it like
                                    //as noise
                    }

                    lower = margin / fundamental;
                    upper = (fundamental - margin) / fundamental;
                    intPart = (int)check;
                    remainder = check - intPart;
                    if (remainder < 0)
                    {
                        remainder = -(float)remainder;
                    }

                    if ((remainder <= lower) || (remainder >= upper))
                    {
                        result = true;
                    }
                }
            }
            return result;
        }

        public FreqPoint FindFreqMagLowFreq(int maxCount, float minFreqReq)
        {
            // Sets a threshold of a quarter of the strongest magnitude among points above
            // minFreqReq, never below PARAM_NOISE_LEVEL, then returns the lowest frequency among
            // the first maxCount points above minFreqReq that reach it, or null when none do.
            // Example: a strongest magnitude of 40 gives a threshold of 10.
            FreqPoint outFreqMag = null;

            float minFreqMag = PARAM_NOISE_LEVEL;
            float maxMag = 1;
            for (var i = 0; i < items.Count; i++)
            {
                if (items[i].mag > maxMag && items[i].mag > minFreqMag && items[i].freq > minFreqReq)
                {
                    maxMag = (float)items[i].mag;
                }
            }

            FreqPoint pt = null;
            FreqPoint lowest = null;
            outFreqMag = null;

            float freqmag = 100000;
            float magThreshold = maxMag / 4;
            float avaFreq = 0;

            int itemCount = 0;
            if (magThreshold < minFreqMag)
            {
                magThreshold = minFreqMag;
            }

            for (var i = 0; i < items.Count; i++)
            {
                pt = items[i];
                if (pt.mag >= magThreshold
                    && pt.freq > minFreqReq)
                {
                    avaFreq += (float)pt.freq;
                    itemCount++;

                    // The threshold is never below minFreqMag, so this magnitude test holds for
                    // every counted point.
                    if (pt.mag >= minFreqMag
                        && pt.freq < freqmag)
                    {
                        freqmag = (float)pt.freq;
                        lowest = pt;
                    }
                    if (itemCount >= maxCount)
                    {
                        break;
                    }
                }
            }

            if (lowest != null)
            {
                outFreqMag = lowest;
            }
            
            return outFreqMag;
        }

        public double GetAverageFreq(FreqPoint p)
        {
            // Averages p with each item within 3 Hz of it; p starts the sum and is matched again
            // if it is among items. Example: p at 30 with items 30, 31 and 40 gives (30 + 30 + 31)
            // / 3 ≈ 30.33.
            double sum = p.freq;
            int count = 1;
            for (int i = 0; i < this.items.Count; i += 1)
            {
                FreqPoint other = this.items[i];
                if (Math.Abs(other.freq - p.freq) < 3)
                {
                    sum += other.freq;
                    count += 1;
                }
            }
            if (count > 0)
            {
                sum = sum / count;
            }
            return sum;
        }

        public double GetRpm(int cylinders)
        {
            return GetRpm(this.freq, cylinders);
        }

        public static double GetRpm(double freq, int cylinders)
        {
            // Same relation as FreqToRpm, since freq × 240 / (2 × cylinders) = freq × 120 /
            // cylinders. Example: 25 Hz with 4 cylinders gives 750 rpm.
            return freq * 60 * 4 / (2.0 * cylinders);
        }

        public static float GetRpm(FreqPoint p, int cylinders)
        {
            return (float)GetRpm(p.freq, cylinders);
        }

        public static float GetRpm(float freq, int cylinders)
        {
            return freq * 60f * 4f / (2f * cylinders);
        }



    }

    /// <summary>
    /// One spectrum peak; CalcRpmHarmonic fills weight and subitems with the count and list of
    /// points judged its harmonics.
    /// </summary>
    public class FreqPoint
    {
        public double freq;
        public double mag;
        public int weight;
        public List<FreqPoint> subitems;

        public FreqPoint()
        {
            this.freq = 0;
            this.mag = 0;
            this.weight = 0;
            this.subitems = null;
        }

        public FreqPoint(double freq, double mag)
        {
            this.freq = freq;
            this.mag = mag;
            this.weight = 0;
            this.subitems = null;
        }

        public double GetAverageFreq()
        {
            // Averages the fractional part of each subitem's ratio to freq and returns freq × (1 +
            // that average). Example: freq 20 with subitems 41 and 62 (ratios 2.05 and 3.1) gives
            // 20 × 1.075 = 21.5; without subitems freq is returned.
            double result = this.freq;
            if (this.subitems != null && this.subitems.Count > 0)
            {
                double avaCrest = 0;
                for (int i = 0; i < this.subitems.Count; i += 1)
                {
                    double div = this.subitems[i].freq / this.freq;
                    double crest = div - (int)div;
                    avaCrest += crest;
                }
                avaCrest = avaCrest / this.subitems.Count;
                result = this.freq * (avaCrest + 1);
            }
            return result;
        }

    }
}
