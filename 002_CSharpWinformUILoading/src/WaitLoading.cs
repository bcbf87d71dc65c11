using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace CSharp.Winform.UI.Loading
{
    /// <summary>
    /// WaitLoading waiting animation page,Which panel can be bound to a control
    /// </summary>
    [ToolboxBitmap(typeof(WaitLoading))]
    public class WaitLoading : Control
    {
        /// <summary>
        ///  WaitLoading loads the default constructor
        /// </summary>
        public WaitLoading():this(125, true)
        {
            // This runs after the chained constructor, so the picture was already placed using the
            // earlier size.
            this.Size = new Size(60, 60);
        }

        #region Private constructed
        /// <summary>
        /// Binding control
        /// </summary>
        private Control bindControl;
        /// <summary>
        /// Picturebox gif animation
        /// </summary>
        PictureBox pic=new PictureBox();
        ///<summary> 
        /// Background color
        ///</summary> 
        private Color bkColor = Color.WhiteSmoke;
        ///<summary> 
        /// Whether to transparent
        ///</summary> 
        private bool isTransparent = true;
        ///<summary> 
        /// Transparency
        ///</summary> 
        private int alpha = 125;
        ///<summary> 
        /// Required designer variable.
        ///</summary> 
        private System.ComponentModel.Container components = new System.ComponentModel.Container();
        /// <summary>
        /// Picboxed animated pictures
        /// </summary>
        private Bitmap loadingImage;
        #endregion

        #region Construction
        /// <summary>
        /// WaitLoading with the default transparency
        /// </summary>
        /// <param name="showLoadingImage"></param>
        public WaitLoading(bool showLoadingImage)
        {
            // Opaque stops the background from being erased, so the tinted fill in OnPaint is the
            // only thing drawn and lets what lies beneath show through.
            this.SetStyle(ControlStyles.UserPaint | ControlStyles.Opaque | ControlStyles.AllPaintingInWmPaint, true);
            // No handle is made here: one made before the control has a parent never paints under Mono.
            if (showLoadingImage)
            {
                //Animation position
                pic.Size = new Size(60, 60);
                pic.BackColor = Color.AliceBlue;
                // AutoSize fits the box to its image, so the 60x60 size only holds until an image
                // is set.
                pic.SizeMode = PictureBoxSizeMode.AutoSize;
                pic.Location = new Point(this.Location.X + (this.Width - pic.Width) / 2, this.Location.Y + (this.Height - pic.Height) / 2);
                // With no anchor, the picture keeps its relative spot as the overlay resizes, for
                // example under the Fill dock in ShowLoad.
                pic.Anchor = AnchorStyles.None;
                Controls.Add(pic);
            }
            // The overlay starts hidden until ShowLoad is called.
            this.Visible = false;
        }

        /// <summary>
        /// WaitLoading
        /// </summary>
        /// <param name="alpha"></param>
        /// <param name="showLoadingImage"></param>
        public WaitLoading(int alpha, bool showLoadingImage)
        {
            this.SetStyle(ControlStyles.UserPaint | ControlStyles.Opaque | ControlStyles.AllPaintingInWmPaint, true);
            this.Alpha = alpha;
            if (showLoadingImage)
            {
                //Animation position
                pic.Size = new Size(60, 60);
                pic.BackColor = Color.AliceBlue;
                pic.SizeMode = PictureBoxSizeMode.AutoSize;
                pic.Location = new Point(this.Location.X + (this.Width - pic.Width) / 2, this.Location.Y + (this.Height - pic.Height) / 2);
                pic.Anchor = AnchorStyles.None;
                Controls.Add(pic);
            }
            this.Visible = false;
        }
        #endregion

        #region attribute
        /// <summary>
        /// Background color
        /// </summary>
        public Color BkColor
        {
            get { return this.bkColor; }
            set { this.bkColor = value; this.BackColor = this.bkColor; }
        }

        /// <summary>
        /// Make a transparent flag
        /// </summary>
        [Category("WaitLoading")]
        [Description("Transparency is used, the default is true")]
        public bool IsTransparent
        {
            get { return this.isTransparent; }
            set { this.isTransparent = value; }
        }

        /// <summary>
        /// Settings are transparent
        /// </summary>
        [Category("WaitLoading")]
        [Description("Set transparency")]
        public int Alpha
        {
            get { return this.alpha; }
            set { this.alpha = value; this.Invalidate(); }
        }

        /// <summary>
        /// Bindcontrols, which forms need to be masked, default binding forms
        /// </summary>
        [Category("WaitLoading")]
        [Description("Bind controls that need to be masked, and bind forms by default")]
        public Control BindControl
        {
            get { return this.bindControl; }
            set
            {
                this.bindControl = value;
                if (bindControl != null)
                {
                    // A control has only one parent, so binding to another control moves the
                    // overlay there.
                    bindControl.Controls.Add(this);
                }
            }
        }

        /// <summary>
        ///Background image
        /// </summary>
        [Category("WaitLoading")]
        [Description("Background image")]
        public Bitmap LoadingImage
        {
            get { return this.loadingImage; }
            set {
                loadingImage = value;
                if (value != null) 
                {
                    // The box takes the image size so centring uses real dimensions. For example,
                    // a 32x32 image on a 200x100 overlay at (0,0) lands at (84,34).
                    pic.Size = new Size(value.Width, value.Height);
                    pic.BackColor = Color.Transparent;
                    pic.Image = value;
                    pic.Location = new Point(this.Location.X + (this.Width - pic.Width) / 2, this.Location.Y + (this.Height - pic.Height) / 2);
                } 
            }
        }
        #endregion

        #region Other methods
        protected override void OnPaint(PaintEventArgs e)
        {
            Pen p;
            SolidBrush sbrush;
            if (isTransparent)
            {
                // Color.FromArgb throws unless Alpha is 0 to 255, so a bad Alpha only fails at
                // paint time. For example, 125 gives about 49% cover (125/255).
                Color color = Color.FromArgb(Alpha, BkColor);

                p = new Pen(color, 0);

                sbrush = new SolidBrush(color);
            }
            else
            {
                p = new Pen(BkColor, 0);

                sbrush = new SolidBrush(BkColor);
            }
            // The base paint runs first so the fill below lands on top of it.
            base.OnPaint(e);

            e.Graphics.DrawRectangle(p, 0, 0, Width, Height);

            e.Graphics.FillRectangle(sbrush, 0, 0, Width, Height);

            // The pen and brush are made on every paint, so they are freed on every paint.
            p.Dispose();
            sbrush.Dispose();
        }

        /// <summary>
        /// Clean up all used resources。
        /// </summary>
        /// <param name="disposing">True if the managed resource should be disposed; otherwise false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Set the full transparent
        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                // Added to whatever extended styles the base class sets, so those are kept; this
                // is what the region name refers to.
                cp.ExStyle |= 0x20;
                return cp;
            }
        }
        #endregion
        /// <summary>
        /// Show animation
        /// </summary>
        public void ShowLoad()
        {
            // Brought to the front so it sits above siblings, and docked to fill so it covers the
            // whole bound area before it becomes visible.
            this.BringToFront();
            Dock = DockStyle.Fill;
            this.Visible = true;
        }
        /// <summary>
        ///Hide the animation
        /// </summary>
        public void HideLoad()
        {
            this.Visible = false;
        }
    }
}
