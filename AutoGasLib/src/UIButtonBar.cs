/*
 * Lays out a list of UIButton objects inside a PictureBox, either as one centered column or as one
 * or two rows chosen by the box height, then paints them and routes mouse clicks to them. The
 * owner fills the public items list, calls Refresh whenever the list or the box size changes, and
 * forwards the box's Paint and mouse events to Paint and ProcessClick. Positions are written
 * through each button's X, Y, Width and Height setters, which also move its label.
 */
using System.Collections.Generic;
using System.Windows.Forms;

using System.Drawing;

namespace AutoGasLib
{
    /// <summary>
    /// Class to manage Called to UIButtons
    /// </summary>
    public class UIButtonBar
    {
        public List<UIButton> items;
        public PictureBox target;
        public Orientation orient; // horizontal or vertical
        public ContentAlignment align;

        public UIButtonBar( PictureBox pbTarget, 
            Orientation orient, ContentAlignment align )
        {
            items = new List<UIButton>();

            target = pbTarget;
            this.orient = orient;
            this.align = align;
        }

        /// <summary>
        /// Refresh the size of buttons
        /// </summary>
        public void Refresh()
        {
            // Any orientation other than these two leaves the buttons where they are.
            switch (this.orient)
            {

                case Orientation.Horizontal:
                    RefreshHoriz();
                    break;
                // 
                case Orientation.Vertical:
                    RefreshVert();
                    break;
            }
        }

        /// <summary>
        /// Perform vertical arrange
        /// </summary>
        public void RefreshVert()
        {
            int margin = 10;

            int x, y, w, h;

            int tw = target.Width;
            int th = target.Height;
            
            x = margin;
            y = margin;
            w = tw - (margin * 2);
            h = w;


            // Only visible buttons get space in the column; hidden ones keep whatever bounds they
            // had.
            int count_of_valid_button = 0;
            for(int i=0; i<items.Count;i++)
                if( items[i].Visible)
                    count_of_valid_button ++;
            
            // Stops before the division below, which would fail with zero buttons.
            if(count_of_valid_button ==0)     // nothing to adjust;
                return;
            
            if ( (h * count_of_valid_button) > th)
            {
                // Buttons are square and as wide as the box less margins; if they do not fit, each
                // shrinks to an equal share of the height. Example: a 100 by 200 box with 3
                // buttons starts at 80, 240 exceeds 200, so h = (200 - 60) / 3 = 46, x = 50 - 23 =
                // 27, and tops fall at 10, 66 and 122.
                h = (th - (margin * count_of_valid_button * 2) ) / count_of_valid_button;
                w = h;
            }

            // set center
            x = tw / 2 - w / 2;


            // sanity check
            if (w < 10)
                w = 10;
            if (h < 10)
                h = 10;
            // setup
            for (int i = 0; i < items.Count; i++)
                if( items[i].Visible)
                {
                    items[i].X = x;
                    items[i].Y = y;
                    items[i].Width = w;
                    items[i].Height = h;
                    y += h + margin;    
                }
        }

        /// <summary>
        /// Perform horizontal arrange
        /// </summary>
        public void RefreshHoriz()
        {
            int margin = 10;

            int x, y, w, h;

            int tw = target.Width;
            int th = target.Height;
            int xStart, YJMP;

            // A box under 100 pixels tall gets a single row of buttons as tall as the box less
            // margins.
            if (th < 100)
            {
                x = margin;
                y = 5;
                h = th - (margin*2);
                w = h;
                // With a 300-wide, 60-high box and 4 items, h = w = 40 and x = 150 - 50 * 4 / 2 =
                // 50, giving left edges 50, 100, 150 and 200.
                if (align == ContentAlignment.MiddleCenter)
                    x = tw / 2 - (w + margin) * items.Count / 2; // just way to get to the middle
                // No index ever equals int.MaxValue, so the single row never wraps.
                YJMP = int.MaxValue;
            }
            else
            {
                x = margin;
                y = 5;
                h = (th - (margin * 2))/2;
                w = h;
                if (align == ContentAlignment.MiddleCenter)
                    x = tw / 2 - (w + margin)*items.Count/2/2; // just way to get to the middle
                // After the item at index Count / 2 the loop moves down one row, so the first row
                // holds one more item than half: 5 items split 3 and 2.
                YJMP = items.Count / 2;
            }

            // sanity check
            if (h < 10)
                h = 10;
            if (w < 10)
                w = 10;
            xStart = x;
            // setup
            for (int i = 0; i < items.Count; i++)
            {
                // Unlike RefreshVert, every item is placed here, visible or not.
                items[i].X = x;
                items[i].Y = y;
                items[i].Width = w;
                items[i].Height = h;
                x += w + margin;
                if (i == YJMP)
                {
                    y += h+margin;
                    x = xStart;
               }
            }
        }
        
        /// <summary>
        /// Draw all icons on display for all to see
        /// </summary>
        /// <param name="e"></param>
        public void Paint(PaintEventArgs e)
        {
            // iterate over the items
            for (int i = 0; i < items.Count; i++)
                if( items[i] != null )
                    items[i].Redraw(e.Graphics);
        }

        /// <summary>
        /// Process click event
        /// </summary>
        /// <param name="e"></param>
        public void ProcessClick(MouseEventArgs e)
        {
            // The first button in list order that reports a hit takes the click, so earlier items
            // win where bounds overlap.
            for (int i = 0; i < items.Count; i++)
                if( items[i] != null )
                    if ( items[i].ProcessClick(e.X, e.Y) )
                        return; // no need to check other buttons
        }

    }
}
