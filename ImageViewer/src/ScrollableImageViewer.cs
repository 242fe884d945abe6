using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace ImageViewer
{
    /// <summary>
    /// The Main Control, which is the PictureBox with scrollbars
    /// </summary>
    public partial class ScrollableImageViewer : UserControl
    {
        /// <summary>
        /// The Image that will be shown
        /// </summary>
        private Image pbImage;

        // initialize the constructors
        #region Constructors
        /// <summary>
        /// Default constructor
        /// </summary>
        public ScrollableImageViewer() : this(string.Empty) { }

        /// <summary>
        /// An empty path or a missing file passes null, so the control starts with no picture
        /// instead of throwing. The image loaded here is the control's own and is disposed with it,
        /// which releases the file.
        /// </summary>
        public ScrollableImageViewer(string imageFilePath) : this(!string.IsNullOrEmpty(imageFilePath) && File.Exists(imageFilePath) ? Image.FromFile(imageFilePath) : null)
        {
            Image loaded = pbImage;
            Disposed += (sender, e) => loaded?.Dispose();
        }

        /// <summary>
        /// Constructor that accepts an image object
        /// </summary>
        /// <param name="imageObjRef">The image to show</param>
        public ScrollableImageViewer(Image imageObjRef)
        {
            // This must run before Picture is set, because the setter writes to pictureBox and
            // reads hsBar and vsBar.
            InitializeComponent();

            Picture = imageObjRef;

            // when the user scroll with the horizontal scrollbar, we have to draw the image
            hsBar.Scroll += new ScrollEventHandler(hsBar_Scroll);
            // when the user scroll with the vertical scrollbar, we have to draw the image
            vsBar.Scroll += new ScrollEventHandler(vsBar_Scroll);
        }
        #endregion

        /// <summary>
        /// Gets or sets the Image that will be shown
        /// </summary>
        [Browsable(false)]
        public Image Picture
        {
            get => pbImage;
            set
            {
                // The field and pictureBox.Image hold the same image. The picture box paints it at
                // 0,0, and DrawImage paints it at the scrolled offset.
                pbImage = pictureBox.Image = value;
                // A new picture always starts scrolled to the top-left.
                UpdateScrollBars(true);
            }
        }

        /// <summary>
        /// Gets or sets whether to show the full image or original size
        /// </summary>
        [Browsable(true)]
        public bool ShowFullImage
        {
            // No separate field: any SizeMode other than StretchImage reads as false.
            get => pictureBox.SizeMode == PictureBoxSizeMode.StretchImage;
            set
            {
                // Stretch mode hides both scrollbars, since UpdateScrollBars shows them only in
                // Normal mode.
                pictureBox.SizeMode = value ? PictureBoxSizeMode.StretchImage : PictureBoxSizeMode.Normal;
                UpdateScrollBars(true);
            }
        }

        #region Form and control events
        private void ScrollableImageViewer_Load(object sender, EventArgs e)
        { }

        /// <summary>
        /// Whenever the control is resized, the scrollbars have to be recalculated to fit exactly...
        /// </summary>
        /// <param name="e">Event Arguments</param>
        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);

            // update the scrollbars
            UpdateScrollBars(false);

            // draw the image at 0,0
            lastXval = 0;
            // The image is redrawn from the origin, but the bars keep any in-range value.
            lastYval = 0;
            DrawImage(0, 0);
        }

        /// <summary>
        /// The horizontal offset last passed to DrawImage.
        /// </summary>
        private int lastXval;
        /// <summary>
        /// Draw the image again based on the horizontal scrollbar value
        /// </summary>
        void hsBar_Scroll(object sender, ScrollEventArgs e)
        {
            // Errors are shown in a message box instead of escaping the scroll event.
            try
            {
                // The offsets are the negated bar values, so a bar value of 120 draws the image
                // 120 px left and shows image column 120 at the left edge. A 1000 px wide image in
                // a 756 px box (754 px inside its frame) gives a range of 0..246.
                lastXval = -e.NewValue;
                lastYval = -vsBar.Value;

                // draw the image in the new location
                DrawImage(-e.NewValue, -vsBar.Value);
            }
            catch (Exception ex)
            { MessageBox.Show(ex.Message); }
        }

        private int lastYval;
        /// <summary>
        /// Draw the image again based on the vertical scrollbar value
        /// </summary>
        void vsBar_Scroll(object sender, ScrollEventArgs e)
        {
            try
            {
                lastYval = -e.NewValue;
                // The other axis keeps the bar's current value.
                lastXval = -hsBar.Value;
                // draw the image in the new location
                DrawImage(-hsBar.Value, -e.NewValue);
            }
            catch (Exception ex)
            { MessageBox.Show(ex.Message); }
        }
        #endregion

        /// <summary>
        /// Set the scrollbars properties to fit the image
        /// </summary>
        internal void UpdateScrollBars(bool reset)
        {
            // show scrollbars only if the image is loaded and it's in Normal Mode (which is the default)
            bool showBars = pbImage != null && pictureBox.SizeMode == PictureBoxSizeMode.Normal;

            // show the scrollbar if the image width is larger than the visible area's width
            bool showH = showBars && pbImage.Width > pictureBox.ClientSize.Width;
            hsBar.Visible = showH;

            // same for the vertical scrollbar
            bool showV = showBars && pbImage.Height > pictureBox.ClientSize.Height;
            vsBar.Visible = showV;

            //------------------------------------------------------------------
            //-----------Horizontal ScrollBar Properties -----------------------

            int imageWidth = pbImage == null ? 0 : pbImage.Width;

            // the bar reaches Maximum - LargeChange + 1: width of image - width of visible area (the
            // bars lie over the picture box)
            int hRange = Math.Max(0, imageWidth - pictureBox.ClientSize.Width + (showV ? vsBar.Width : 0));

            // set the large change to 10 percentage of the total area
            int hLarge = Math.Max(1, hRange / 10);
            hsBar.LargeChange = hLarge;
            hsBar.Maximum = hRange + hLarge - 1;

            //------------------------------------------------------------------
            //-----------Vertical ScrollBar Properties -----------------------

            int imageHeight = pbImage == null ? 0 : pbImage.Height;

            // the bar reaches Maximum - LargeChange + 1: height of image - height of visible area
            int vRange = Math.Max(0, imageHeight - pictureBox.ClientSize.Height + (showH ? hsBar.Height : 0));

            // set the large change to 10 percentage of the total area
            int vLarge = Math.Max(1, vRange / 10);
            vsBar.LargeChange = vLarge;
            vsBar.Maximum = vRange + vLarge - 1;

            // if the current value is outside the range, reset to minimum
            if (hsBar.Value < hsBar.Minimum || hsBar.Value > hsBar.Maximum)
            {
                // A shrunken range can leave the old value outside it, so it snaps back to the
                // minimum.
                hsBar.Value = hsBar.Minimum;
            }
            if (vsBar.Value < vsBar.Minimum || vsBar.Value > vsBar.Maximum)
            {
                vsBar.Value = vsBar.Minimum;
            }

            // With reset false, an in-range position survives a resize.
            if (reset) // set both bars to 0
            {
                hsBar.Value = hsBar.Minimum;
                vsBar.Value = vsBar.Minimum;
            }
        }

        /// <summary>
        /// Draws the private image according to the location parameters
        /// </summary>
        /// <param name="startX">The number of pixels to move the image in x-axis (0 at first)
        /// Positive values will move the image to the right, negative to the left.</param>
        /// <param name="startY">The number of pixels to move the image in y axis (0 at first)
        /// Positive values will move the image down, negative up.</param>
        private void DrawImage(int startX, int startY)
        {
            if (pbImage == null) return; // stop if there is no image

            // The buffer covers only the part of the control the image can fill. Drawing through
            // CreateGraphics is not retained, so the picture box's own repaint can overwrite it.
            using (var g = pictureBox.CreateGraphics()) // continue with the graphics object
            using (var bmg = BufferedGraphicsManager.Current.Allocate(g, new Rectangle(0, 0, Math.Min(pictureBox.DisplayRectangle.Width, pbImage.Width), Math.Min(pictureBox.DisplayRectangle.Height, pbImage.Height)))) // work around flickering
            {
                // write the image with the new location
                Rectangle location = new Rectangle(startX, startY, pbImage.Width, pbImage.Height);
                bmg.Graphics.DrawImageUnscaledAndClipped(pbImage, location);
                // Copying the finished buffer in one step avoids the flicker of drawing directly.
                bmg.Render(); // render the unscaled and clipped image to the current graphics (g) to prevent flickering
            }
        }
    }
}
