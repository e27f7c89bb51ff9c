/*
 * Keeps a rolling history of readings for one gas field and renders it into three controls: a text
 * PictureBox with title, unit and current/min/max values, an optional limit PictureBox, and a
 * ZedGraph line chart. Callers feed readings through AddPoint, set the active limit with
 * UpdateLimits, then call Refresh to repaint everything from the shared history, field and limit.
 * The AddPoint overload that takes settings can switch the field between smoke and opacity or
 * between the two CO variants, which reloads title, format and unit and empties the history.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ZedGraph;
using AutoGasLib;
using System.Collections.Generic;

namespace AutoGasApp
{
    public class GraphElement
    {
        /// <summary>
        /// History cap shared by every instance: AddPoint drops the oldest reading once the count
        /// exceeds it, so the list holds at most 50 values.
        /// </summary>
        static int MAX_HISTORY = 50;

        /// <summary>
        /// Can be changed by AddPoint(data, settings); assigning it directly does not reload title,
        /// format or unit, because only the constructors and that AddPoint call UpdateText.
        /// </summary>
        public GasFields field;
        public string title;
        public string unit;
        public ZedGraphControl graph;
        public PictureBox text;
        public PictureBox limitbox;
        public Color color;
        /// <summary>
        /// Numeric format string passed to double.ToString for the current, min and max values and
        /// for the limit bounds.
        /// </summary>
        public string format;
        /// <summary>
        /// Set only by UpdateLimits; when null, DrawLimits draws an empty limit string next to the
        /// unit.
        /// </summary>
        public GTLimit limit;

        /// <summary>
        /// Oldest reading first, newest last; getCurValue reads the last entry.
        /// </summary>
        List<double> dataPoints;

        /// <summary>
        /// With this constructor limitbox stays null, so DrawLimits returns false without drawing
        /// anything.
        /// </summary>
        public GraphElement(GasFields field, Color color, ZedGraphControl graph, PictureBox text)
        {
            dataPoints = new List<double>();
            this.field = field;
            this.graph = graph;
            this.text = text;
            this.color = color;
            limitbox = null;
            limit = null;
            UpdateText();
        }

        public GraphElement(GasFields field, Color color, ZedGraphControl graph, PictureBox text, PictureBox limitbox)
        {
            dataPoints = new List<double>();
            this.field = field;
            this.graph = graph;
            this.text = text;
            this.color = color;
            this.limitbox = limitbox;
            limit = null;
            UpdateText();
        }

        /// <summary>
        /// Reloads the display strings from GasTestType for the current field; it must run after
        /// every field change or the labels and number format would belong to the previous field.
        /// </summary>
        void UpdateText()
        {
            title = GasTestType.GetTitle(field);
            format = GasTestType.GetFormat(field);
            unit = GasTestType.GetUnit(field);
        }

        /// <summary>
        /// Example: with 50 stored values, adding a 51st pushes the count to 51, so index 0 is
        /// removed and 50 remain.
        /// </summary>
        public void AddPoint(double v)
        {
            dataPoints.Add(v);
            if (dataPoints.Count > MAX_HISTORY)
                dataPoints.RemoveAt(0);
        }

        /// <summary>
        /// When settings is null no field switching happens and the value is read for the field as
        /// it stands.
        /// </summary>
        public void AddPoint(GasBenchDataType data, GasSettings settings)
        {
            if (settings != null)
            {
                // Absorption units select SMOKE and any other smoke unit selects OPACITY; the
                // history is cleared on a switch so min, max and the chart never mix values of two
                // different fields.
                if (field == GasFields.SMOKE || field == GasFields.OPACITY)
                {
                    if (settings.unitSmoke == SmokeUnit.Absorption)
                    {
                        if (field == GasFields.OPACITY)
                        {
                            field = GasFields.SMOKE;
                            UpdateText();
                            dataPoints.Clear();
                        }
                    }
                    else
                    {
                        if (field == GasFields.SMOKE)
                        {
                            field = GasFields.OPACITY;
                            UpdateText();
                            dataPoints.Clear();
                        }
                    }
                }
                else if (field == GasFields.COCOR || field == GasFields.COASPPM)
                {
                    // coAsPpm selects COASPPM, otherwise COCOR, with the same clear-on-switch rule
                    // as above.
                    if (settings.coAsPpm)
                    {
                        if (field == GasFields.COCOR)
                        {
                            field = GasFields.COASPPM;
                            UpdateText();
                            dataPoints.Clear();
                        }
                    }
                    else
                    {
                        if (field == GasFields.COASPPM)
                        {
                            field = GasFields.COCOR;
                            UpdateText();
                            dataPoints.Clear();
                        }
                    }

                }
            }

            // The value is taken for the field chosen above, so it matches the units of the rest
            // of the history.
            double dat = GasTestType.GetValue(field, data);
            AddPoint(dat);
        }

        /// <summary>
        /// The limit is null when there is no current procedure step. Under the smoke test method, only
        /// opacity, smoke, NOx and PEF get a limit. The listed idle steps use the Idle limits;
        /// every other step uses FastIdle.
        /// </summary>
        public void UpdateLimits(GasTestType test, GasSettings settings)
        {
            GTLimit l = null;

            // Without a procedure manager or a current step, l stays null and the limit is
            // cleared.
            if (test.procedureManager != null && test.procedureManager.Current != null)
            {
                // For methods other than the smoke test every field gets a limit.
                if (test.Method != GTMethod.SmokeTest || field == GasFields.OPACITY || field == GasFields.SMOKE || field == GasFields.NOX || field == GasFields.PEF)
                {
                    GTGasDataLimit gdl;
                    TestStepType step = test.procedureManager.Current.Value;
                    if (step == TestStepType.InitIdleTest ||
                        step == TestStepType.IdleTest ||
                        step == TestStepType.EuSmokeIdleTest ||
                        step == TestStepType.IdleTest2)
                        gdl = test.Limits.Idle;
                    else
                        gdl = test.Limits.FastIdle;
                    l = GasTestType.GetLimit(field, gdl);
                }
            }

            // Always overwritten, so a limit from an earlier step does not survive a call that
            // finds none.
            limit = l;
        }

        /// <summary>
        /// Replaces the image with a blank bitmap when there is none or its size no longer matches
        /// the box, e.g. after a resize; if the bitmap cannot be created (such as a zero width),
        /// the exception is swallowed and the old image, possibly null, is kept.
        /// </summary>
        void PrepareBitmap(PictureBox pb)
        {
            bool prepare = false;

            if (pb.Image == null)
                prepare = true;
            else
            {
                if (pb.Image.Width != pb.Width || pb.Image.Height != pb.Height)
                    prepare = true;
            }

            if (prepare)
            {
                try
                {
                    pb.Image = new Bitmap(pb.Width, pb.Height);
                }
                catch { }
            }
        }

        /// <summary>
        /// Returns the newest reading in the element's format, or "N/A" when no readings exist.
        /// </summary>
        string getCurValue()
        {
            string curval = "N/A";

            if (dataPoints.Count > 0)
                curval = dataPoints[dataPoints.Count - 1].ToString(format);

            return curval;
        }

        string getMinValue()
        {
            string minval = "N/A";

            if (dataPoints.Count > 0)
            {
                // Starts at Double.MaxValue so the first reading always replaces it; the check
                // below only fails if every reading equals Double.MaxValue.
                double minresult = Double.MaxValue;
                for (int i = 0; i < dataPoints.Count; i++)
                {
                    if (dataPoints[i] < minresult)
                        minresult = dataPoints[i];
                }

                // one more check
                if (minresult != Double.MaxValue)
                    minval = minresult.ToString(format);
            }

            return minval;
        }

        string getMaxValue()
        {
            string maxval = "N/A";

            if (dataPoints.Count > 0)
            {
                // Mirror of the minimum search: starts at Double.MinValue and reports "N/A" when
                // nothing exceeded it.
                double maxresult = Double.MinValue;
                for (int i = 0; i < dataPoints.Count; i++)
                {
                    if (dataPoints[i] > maxresult)
                        maxresult = dataPoints[i];
                }

                // one more check
                if (maxresult != Double.MinValue)
                    maxval = maxresult.ToString(format);
            }

            return maxval;
        }

        /// <summary>
        /// Each of the three draws works on its own control, so a false return from DrawText or
        /// DrawLimits does not stop the chart from updating.
        /// </summary>
        public void Refresh()
        {
            DrawText();
            DrawLimits();
            DrawGraph(graph, color, dataPoints);
        }

        /// <summary>
        /// Returns false when no Graphics can be created for the text box image, leaving the box
        /// unchanged.
        /// </summary>
        public bool DrawText()
        {
            float SPACING = 10f;
            String minstr = "Min";
            String maxstr = "Max";
            String curstr = "Cur";

            PictureBox picCur = text;

            // Font sizes scale with the box height: at height 60, gh_max is 24, gh_min 12 and
            // gh_str 9, with gh_str never below 6.
            float gh_max = picCur.Height * 0.4f;
            float gh_min = gh_max / 2f;
            float gh_str = gh_min * 0.75f;
            if (gh_str < 6f)
                gh_str = 6f;
            if (gh_max > 19f)
            {
                // Width / Height is integer division: for 300x60 it gives 5, so 24 / (5.68 / 5) is
                // about 21.1; when the box is narrower than tall it gives 0, the divisor becomes
                // infinite, gh_max drops to 0 and the check below resets it to 19.
                gh_max = (float)((gh_max / (5.68 / (picCur.Width / picCur.Height))));
                if (gh_max < 5f)
                    gh_max = 19f;
            }

            System.Drawing.Brush sb = new SolidBrush(color);
            Font MAX_Font = new Font("Arial", gh_max, FontStyle.Regular);
            Font MIN_Font = new Font("Arial", gh_min, FontStyle.Regular);
            Font STR_Font = new Font("Arial", gh_str, FontStyle.Regular);
            Font BIG_Font = new Font("Arial", gh_max, FontStyle.Bold);
            Font UNIT_Font_L = new Font("Arial", gh_min, FontStyle.Regular);   // left label
            Font UNIT_Font_R = new Font("Arial", gh_min, FontStyle.Regular);    // right label

            // Value strings are built before painting so an empty history shows "N/A" in all three
            // columns.
            string str1 = getCurValue();
            string str2 = getMinValue();
            string str3 = getMaxValue();

            // make sure we have a valid bitmap to paint on
            PrepareBitmap(picCur);

            Graphics g1;

            try
            {
                g1 = Graphics.FromImage(picCur.Image);
            }
            catch
            {
                return false;
            }

            // Painting white first erases the previous frame, since the bitmap is reused between
            // calls.
            g1.FillRectangle(Brushes.White, 0, 0, picCur.Width, picCur.Height);

            SizeF sz_T = g1.MeasureString(title, MAX_Font);
            SizeF sz_U = g1.MeasureString(unit, MIN_Font);
            SizeF sz_V = g1.MeasureString(str1, BIG_Font);
            SizeF sz_MinV = g1.MeasureString(str2, UNIT_Font_L);
            SizeF sz_MaxV = g1.MeasureString(str3, UNIT_Font_R);
            SizeF sz_Minstring = g1.MeasureString(minstr, STR_Font);
            SizeF sz_Curstring = g1.MeasureString(curstr, STR_Font);
            SizeF sz_Maxstring = g1.MeasureString(maxstr, STR_Font);

            float stringw;
            float strx = 0;
            float stry = 0;

            // LEFT SIDE

            // draw gas name
            strx = 0;
            stry = 0;
            g1.DrawString(title, MAX_Font, sb, strx, stry);
            // draw gas unit
            strx = 5f;
            // Centres the unit on the middle of the space below the title: height 60, title height
            // 30 and unit height 14 give 30 + 15 - 7 = 38.
            stry = (sz_T.Height + (picCur.Height - sz_T.Height) / 2f) - sz_U.Height / 2f;   // center to title
            g1.DrawString(unit, MIN_Font, Brushes.Gray, strx, stry);

            // RIGHT SIDE

            // draw max title first
            strx = picCur.Width - sz_MaxV.Width;
            stry = 0;
            // The "Max" label sits 10 pixels plus the measured width of "Cur" in from the right
            // edge, while the max value set above ends flush with the right edge.
            stringw = picCur.Width - sz_Curstring.Width - SPACING;
            g1.DrawString(maxstr, STR_Font, Brushes.Gray, stringw, stry);
            // Each value is drawn 5 pixels below its label.
            stry += (sz_Maxstring.Height + 5);
            // draw max value string
            g1.DrawString(str3, UNIT_Font_R, sb, strx, stry);

            // CENTER

            // draw cur title first
            strx = picCur.Width * 0.55f;
            // The current value column starts at 55% of the width and the min column at 32%; for a
            // 300-pixel box that is x = 165 and x = 96.
            stry = 0;
            stringw = strx;
            g1.DrawString(curstr, STR_Font, Brushes.Gray, stringw, stry);
            stry += (sz_Curstring.Height + 5);
            // draw cur value string
            g1.DrawString(str1, BIG_Font, sb, strx, stry);

            // CENTER/LEFT
            strx = picCur.Width * 0.32f;
            stry = 0;
            stringw = strx;
            g1.DrawString(minstr, STR_Font, Brushes.Gray, stringw, stry);
            stry += (sz_Minstring.Height + 5);
            // draw min value string
            g1.DrawString(str2, UNIT_Font_L, sb, strx, stry);

            // Releases the Graphics; the bitmap stays assigned to the PictureBox.
            g1.Dispose();

            return true;
        }

        /// <summary>
        /// Builds "min - max" from whichever bounds are defined, e.g. 0.5 and 2 with format "0.0"
        /// give "0.5 - 2.0"; one bound alone is shown without the dash, and none gives an empty
        /// string. Returns false when there is no limit box or no Graphics can be created.
        /// </summary>
        public bool DrawLimits()
        {
            String limitval = "";

            // if we have no limits box, exit
            if (limitbox == null)
                return false;

            PictureBox picLimit = limitbox;

            float gh_max = picLimit.Height * 0.4f;
            float gh_min = gh_max / 2f;
            // Capped at 19 without the width ratio used in DrawText; gh_min is taken from the
            // uncapped value.
            if (gh_max > 19f)
                gh_max = 19f;

            // construct limit string from limit
            if (limit != null)
            {
                if (limit.MinLimit != GTLimit.UNDEFINED)
                {
                    limitval = limit.MinLimit.ToString(format);
                }

                if (limit.MaxLimit != GTLimit.UNDEFINED)
                {
                    if (limitval.Length > 0)
                        limitval += " - ";
                    limitval += limit.MaxLimit.ToString(format);
                }
            }

            System.Drawing.Brush sb = new SolidBrush(color);
            Font MAX_Font = new Font("Arial", gh_max, FontStyle.Regular);
            Font MIN_Font = new Font("Arial", gh_min, FontStyle.Regular);

            // make sure we have a valid bitmap to paint on
            PrepareBitmap(picLimit);

            Graphics g1;

            try
            {
                g1 = Graphics.FromImage(picLimit.Image);
            }
            catch
            {
                return false;
            }

            g1.FillRectangle(Brushes.White, 0, 0, picLimit.Width, picLimit.Height);

            SizeF sz_limit = g1.MeasureString(limitval, MAX_Font);
            SizeF sz_unit = g1.MeasureString(unit, MIN_Font);
            float strx = 0;
            float stry = 0;

            // draw limit string
            g1.DrawString(limitval, MAX_Font, sb, strx, stry);

            // draw gas unit
            strx = 5f;
            // Same centring formula as DrawText, measured against the limit string instead of the
            // title.
            stry = (sz_limit.Height + (picLimit.Height - sz_limit.Height) / 2f) - sz_unit.Height / 2f;   // center to title
            g1.DrawString(unit, MIN_Font, Brushes.Gray, strx, stry);

            g1.Dispose();

            return true;
        }

        /// <summary>
        /// Rebuilds the single curve from scratch on every call; x is index / 10, so a full
        /// 50-point history spans 0 to 4.9.
        /// </summary>
        public bool DrawGraph(ZedGraphControl graph, Color lineColor, List<double> datapoints)
        {
            GraphPane myPane = graph.GraphPane;
            PointPairList list = new PointPairList();

            //  Clear the GraphPane
            myPane.CurveList.Clear();
            myPane.XAxis.Title.Text = "";
            myPane.YAxis.Title.Text = "";

            double x = 0;

            for (int i = 0; i < datapoints.Count; i++)
            {
                try
                {
                    x = (i / 10.0);
                }
                catch (Exception)
                {
                    System.Threading.Thread.Sleep(10);
                    x = i;
                }
                list.Add(x, (double)datapoints[i]);
            }

            // No label and no symbols, with legend, axes, grid and border hidden, so only the line
            // is shown.
            LineItem yelseg = myPane.AddCurve("", list, lineColor, SymbolType.None);
            yelseg.Line.Width = 2;
            myPane.YAxis.MajorGrid.IsVisible = false;
            myPane.XAxis.Type = AxisType.Linear;
            myPane.YAxis.Type = AxisType.Linear;
            myPane.Legend.IsVisible = false;
            myPane.YAxis.IsVisible = false;
            myPane.XAxis.IsVisible = false;
            myPane.Border.IsVisible = false;
            myPane.Title.Text = "";
            // AxisChange rescales the axes to the new points before Refresh repaints the control.
            graph.AxisChange();
            graph.Refresh();

            return true;
        }
    }
}
