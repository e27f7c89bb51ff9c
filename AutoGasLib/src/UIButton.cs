using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace AutoGasLib
{
    /// <summary>
    /// A self-drawn button: a scaled icon, an overlaid UILabel and an optional selection frame.
    /// Hits are tested against its rectangle by the owning bar.
    /// </summary>
    public class UIButton
    {
        // callback def
        public delegate void EventOnClick(int x, int y, UIButton reference);

        // callback
        public event EventOnClick onClickEvent;

        // label used to show text on top of it
        private UILabel label;
        // detail of the button
        private Rectangle rect;
        private Bitmap icon;
        private bool isVisible;
        private bool isEnabled;

        private bool isReqRedraw;

        private bool isSelected;
        private bool isShowSelected;

        private ContentAlignment textAlign;

        private bool textAsCaption;     // specifies if the button text is like a caption

        /// <summary>
        /// construct a  button with an icon,
        /// specify the location and dimension
        /// </summary>
        /// <param name="source"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="w"></param>
        /// <param name="h"></param>
        public UIButton(Bitmap source, int x, int y, int w, int h)
        {
            rect = new Rectangle(x, y, w, h);
            // A copy of the source bitmap is kept, so the caller can dispose its own; a null
            // source throws here.
            icon = (Bitmap)source.Clone();
            isVisible = true;
            isEnabled = true;

            // create the label
            label = new UILabel();
            // The label shares the button rectangle so its text is centred over the icon.
            label.Rect = rect;
            label.Visible = true;
            isSelected = false;
            isShowSelected = true;
            textAlign = ContentAlignment.MiddleCenter;
            textAsCaption = false;
        }

        /// <summary>
        /// Checker if redraw is required
        /// </summary>
        public bool RedrawRequired
        {
            get
            {
                // A label change alone also asks for a repaint.
                if ( isReqRedraw )
                    return true;

                // check if our label requires redraw
                if( label != null )
                {
                    if (label.RedrawRequired)
                        return true; // update
                }
                return false; 
            }
        }

        /// <summary>
        /// Force redraw
        /// </summary>
        private void ForceRedraw()
        {
            isReqRedraw = true;
        }

        /// <summary>
        /// Redraw control
        /// </summary>
        /// <param name="grf"></param>
        public void Redraw(Graphics grf)
        {
            // no redraw required, we have redrawn
            isReqRedraw = false;

            if (isVisible == false)
                return;
            // With no icon, the label and selection frame are not drawn either.
            if (icon == null)
                return; // skip it
            if (grf != null)
            {
                // draw it 
                try
                {
                    grf.DrawImage(icon,
                        rect,
                        new Rectangle(0, 0, icon.Width, icon.Height),
                        GraphicsUnit.Pixel);
                }
                catch
                {
                }

                // draw the label, if possible
                if (label != null)
                    label.Redraw(grf);

                // draw selection
                if (isSelected && isShowSelected)
                {
                    // draw a bar
                    try
                    {
                        // Each draw creates a Pen that is never disposed.
                        grf.DrawRectangle(new Pen(Brushes.Navy, 2),
                            rect);
                    }
                    catch
                    {
                    }
                }

            }
        }

        /// <summary>
        /// Handle mouse click event
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        public bool ProcessClick(int x, int y)
        {
            if (isVisible == false || isEnabled == false)
                return false;

            // Edges are inclusive, so Right and Bottom, one pixel past the drawn area, still count
            // as hits.
            if (x >= rect.Left && x <= rect.Right)
                if (y >= rect.Top && y <= rect.Bottom)
                {
                    // got hit
                    if (onClickEvent != null)
                        onClickEvent(x - rect.Left, y - rect.Top, this);
                    return true;
                }
            // found nothing
            return false;
        }

        /// <summary>
        /// Get/Set X
        /// </summary>
        public int X
        {
            get
            {
                return rect.X;
            }
            set
            {
                // Rectangle is a struct; the label gets the updated copy so it follows the move or
                // resize.
                rect.X = value;
                if (this.Label != null)
                    this.Label.Rect = this.rect; // refresh label size
            }
        }

        /// <summary>
        /// Get/Set Y
        /// </summary>
        public int Y
        {
            get
            {
                return rect.Y;
            }
            set
            {
                rect.Y = value;
                if (this.Label != null)
                    this.Label.Rect = this.rect; // refresh label size
            }
        }

        /// <summary>
        /// Get/Set Width
        /// </summary>
        public int Width
        {
            get
            {
                return rect.Width;
            }
            set
            {
                rect.Width = value;
                if (this.Label != null)
                    this.Label.Rect = this.rect; // refresh label size
            }
        }

        public ContentAlignment TextAlign
        {
            get { return this.textAlign; }
        }

        /// <summary>
        /// Get/Set Height
        /// </summary>
        public int Height
        {
            get
            {
                return rect.Height;
            }
            set
            {
                rect.Height = value;
                if (this.Label != null)
                    this.Label.Rect = this.rect; // refresh label size
            }
        }

        /// <summary>
        /// Get/Set Label
        /// </summary>
        public UILabel Label
        {
            get
            {
                return label;
            }
            set
            {
                label = value;
            }
        }

        public bool TextAsCaption
        {
            get { return this.textAsCaption; }
            set
            {
                this.textAsCaption = value;
                if (label != null)
                {
                    this.label.AsCaption = value;
                    // Captions keep the label's own font size; a normal label shrinks to fit.
                    this.label.AutoScale = !value;
                    if (value == true)
                    {
                        // Caption text row, relative to the window rather than the button, as it
                        // replaces rect.Y directly.
                        this.label.CaptionY = 52;
                    }
                }
            }
        }

        /// <summary>
        /// Get/Set text of the label
        /// </summary>
        public string Text
        {
            get
            {
                if (label == null)
                    return "";
                return label.Text;
            }
            set
            {
                if (label != null)
                {
                    label.Text = value;
                    // Text set while the label is null is dropped.
                    this.isReqRedraw = true;
                }
            }
        }

        /// <summary>
        /// Get/Set image for this button
        /// </summary>
        public Bitmap Icon
        {
            get
            {
                return icon;
            }
            // refresh
            set
            {
                // deep copy
                if (value != null)
                    icon = (Bitmap)value.Clone();
                else
                    icon = value;

                // refresh the display
                ForceRedraw();
            }
        }

        /// <summary>
        /// Get/Set visibility status of this button
         /// </summary>
        public bool Visible
        {
            get
            {
                return isVisible;
            }
            set
            {
                isVisible = value;

                // refresh
                ForceRedraw();
            }
        }

        public bool ShowSelected
        {
            get { return isShowSelected; }
            // Only decides whether the frame is drawn; unlike Selected it does not ask for a
            // repaint.
            set { isShowSelected = value; }
        }

        public bool Selected
        {
            get { return isSelected; }
            set
            {
                isSelected = value;
                ForceRedraw();
            }
        }
        /// <summary>
        /// Get/Set Enable status of this button
        /// </summary>
        public bool Enabled
        {
            get
            {
                return isEnabled; 
            }
            set
            {
                isEnabled = value;
                ForceRedraw();
            }
        }

        /// <summary>
        /// Get/Set the rect of this button
        /// </summary>
        public Rectangle Rect
        {
            get
            {
                return rect;
            }
            set
            {
                rect = value;
                if (label!=null)
                    label.Rect = value;
                ForceRedraw();
            }
        }
    }
}
