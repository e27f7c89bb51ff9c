/*
 * Sizes combo box drop-downs by measuring each item's text.
 */
using System;

using System.Windows.Forms;

namespace AutoGasLib
{
    /// <summary>
    /// Generic UI helpers for controls
    /// </summary>
    public class UserInterface
    {
        /// <summary>
        /// Returns the widest item text as a Label lays it out, plus one vertical scroll bar width;
        /// an empty list gives just that width.
        /// </summary>
        public int MaxDropDownWidth(ComboBox cb)
        {
            int maxWidth = 0, temp = 0;
            Label label = new Label();
            foreach (Object obj in cb.Items)
            {
                label.Text = obj.ToString();
                temp = label.PreferredWidth;
                if (temp > maxWidth)
                {
                    maxWidth = temp;
                }
            }
            label.Dispose();
            return maxWidth + SystemInformation.VerticalScrollBarWidth;
        }

    }
}
