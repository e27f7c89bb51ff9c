using System.Linq;

using System.Drawing;
using System.Drawing.Drawing2D;

namespace AutoGasLib
{
    /// <summary>
    /// This class is responsible for drawing/rendering text in a defined rectangle
    /// </summary>
    public class UILabel
    {
        private string text;
        private Font font;
        private Color foreColor;
        private Rectangle rect;
        private bool isVisible;
        private SolidBrush brush;
        private bool isReqRedraw;
        private bool isAutoScale;
        private bool isSelected;

        private bool asCaption;
        private int captionY;

        /// <summary>
        /// Create an empty label
        /// </summary>
        public UILabel()
        {
            text = "";
            font = new Font("Arial",10,FontStyle.Regular);
			foreColor = Color.Black;
            rect = new Rectangle();
            isVisible = true;
            brush = new SolidBrush(foreColor);
            isReqRedraw = true;
            isAutoScale = true;

            asCaption = false;
            captionY = rect.Y;

        }

        /// <summary>
        /// Force the label to redraw in the next tick
        /// </summary>
        private void ForceRedraw()
        {
            // next redraw will require new paint
            isReqRedraw = true;
        }

        /// <summary>
        /// Return true if redraw is required
        /// </summary>
        public bool RedrawRequired
        {
            get
            {
                return isReqRedraw;
            }
        }

        
        /// <summary>
        /// Display text in  a rectangle, centered on the rectangle
        /// if auto scale is true, the font will adjust itself to fit the frame properly
        /// </summary>
        /// <param name="grf"></param>
        public void Redraw(Graphics grf)
        {
            // no more redraw required from here
            isReqRedraw = false;

            if (text == null)
                return; // do nothing
            if (isVisible == false)
                return;
            if (text.Length == 0)
                return; // don't waste cpu if it is going to hide anyway
            if (grf != null)
            {
                RectangleF frame;
                SizeF sz;

                Font drawing_font;
                float drawing_fontsize;

                SizeF boundaryRect = new SizeF();

                boundaryRect.Width = (float)rect.Width;
                boundaryRect.Height = (float)rect.Height;


                // With auto scale, sizing starts at 40 pt and shrinks by 2 pt until the text fits
                // the rectangle, stopping at 6 pt or just under; otherwise the set font size is
                // tried first.
                if (isAutoScale)
                    drawing_fontsize = 40.0F;
                else
                    drawing_fontsize = font.Size;

                while (true)
                {
                    // A new Font is created on every pass of the loop, and each one is disposed once
                    // it is no longer used.
                    drawing_font = new Font(font.Name, (float)drawing_fontsize, font.Style);
                    // center it
                    frame = new RectangleF((float)rect.X, (float)rect.Y, (float)rect.Width, (float)rect.Height);
                    sz = grf.MeasureString(text, drawing_font);

                    // The offsets are first measured relative to the rectangle and the origin is
                    // added after the loop. A negative offset means the text is wider or taller
                    // than the rectangle.
                    frame.X = ((float)frame.Width / 2) - ((float)sz.Width / 2);
                    frame.Y = ((float)frame.Height / 2) - ((float)sz.Height / 2);
                    if (frame.X >= 0 && frame.Y >= 0)
                        break;

                    if (drawing_fontsize <= 6)
                        break;
                    drawing_font.Dispose();
                    drawing_fontsize -= 2;
                }

                // Text that still does not fit at the smallest size is drawn from the top-left
                // corner and clipped by the frame.
                if (frame.X < 0)
                    frame.X = 0;
                if (frame.Y < 0)
                    frame.Y = 0;
                // add the offset
                frame.X += (float)rect.X;
                frame.Y += (float)rect.Y;
                // draw it now
                try
                {
                    grf.DrawString(text, drawing_font, brush, frame);
                }
                catch
                {
                    // http://msdn.microsoft.com/en-us/library/system.overflowexception.aspx
                }
                finally
                {
                    drawing_font.Dispose();
                }
            }
        }

        /// <summary>
        /// Get/Set the text shown by this label
        /// </summary>
        public string Text
        {
            get
            {
                return text;
            }
            set
            {
                text = value;
                ForceRedraw();
            }
        }

        /// <summary>
        /// Get/Set Color of the label text
        /// </summary>
        public Color ForeColor
        {
            get
            {
                return foreColor;
            }
            set
            {
                foreColor = value;
                // refresh brush
                brush = new SolidBrush(foreColor);
                // refresh
                ForceRedraw();
            }
        }

        /// <summary>
        /// Get/Set visibility of the control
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
                ForceRedraw();
            }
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
        /// Get/Set automatic scaling of the text
        /// </summary>
        public bool AutoScale
        {
            get
            {
                return isAutoScale;
            }
            set
            {
                isAutoScale = value;
                ForceRedraw();
            }
        }

        /// <summary>
        /// Renders the label like a caption
        /// </summary>
        public bool AsCaption
        {
            get { return asCaption; }
            set
            {
                asCaption = value;
                ForceRedraw();
            }
        }

        /// <summary>
        /// Get/Set the rectangle assigned to this label
        /// </summary>
        public Rectangle Rect
        {
            get
            {
                return this.rect;
            }
            set
            {
                rect = value;
                // used to update captions
                if (asCaption)
                    this.rect.Y = captionY; // override Y pos

                // refresh
                ForceRedraw();
            }
        }

        public int CaptionY
        {
            get { return this.captionY; }
            set
            { 
                // Sets both the caption row and the current rectangle Y.
                this.rect.Y = this.captionY = value; // update rect
                ForceRedraw();
            }
        }
        /// <summary>
        /// Get/Set, font to use
        /// </summary>
        public Font Font
        {
            get
            {
                return font;
            }
            set
            {
                font = value;
                // refresh
                ForceRedraw();
            }
        }
    }
}
