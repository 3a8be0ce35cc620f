/*
 * Floats a small clickable feedback bubble over a parent form's caption bar, just left of its
 * caption buttons, and raises Feedback when the bubble is clicked. The bubble is its own
 * borderless layered window parented to the desktop. Its background is the active-caption system
 * colour, which is also its transparency key, so only the picture shows. WindowProperties measures
 * the parent's border and caption-button area once, at construction. On every parent Move,
 * SizeChanged or VisibleChanged, the bubble uses those sizes to recompute its height and screen
 * position. Instances come only from CreateInstance, which shows the window at once.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SoltaTo.Properties;
using static SoltaTo.FeedBackControl.NativeAPI;
using static System.Windows.Forms.AutoSizeMode;
using static System.Windows.Forms.FormBorderStyle;
using static System.Windows.Forms.FormWindowState;
using static System.Windows.Forms.SystemInformation;

namespace SoltaTo.FeedBackControl
{
    internal class FeedBackControlInternal : Form, IFeedBackControl
    {
        #region Private Properties

        /// <summary>
        ///     System color index of the active window caption
        /// </summary>
        private const int ColorActiveCaption = 2;

        /// <summary>
        ///     The <see cref="Form" /> that this control is being applied to
        /// </summary>
        private readonly Form _parentForm;

        private ToolTip _toolTip = new ToolTip();

        /// <summary>
        ///     The <see cref="PictureBox" /> that houses the feedback image
        /// </summary>
        private PictureBox PctBxFeedback;

        /// <summary>
        ///     The controlling class for the properties to the window
        /// </summary>
        private readonly WindowProperties _formProperties;

        #endregion

        #region Constructor

        /// <summary>
        /// Reads the caption colour before InitializeComponent, which resets BackColor and
        /// TransparencyKey; both are then overwritten with that colour further down.
        /// </summary>
        private FeedBackControlInternal(Form parentForm)
        {
            var captionBackgroundColor = (int)GetSysColor(ColorActiveCaption);
            // Color.FromArgb(int) takes the high byte as alpha, which the system colour value
            // leaves at zero, so alpha is forced to 255 to get an opaque colour usable as a
            // transparency key.
            CaptionBackgroundColor = Color.FromArgb(255, Color.FromArgb(captionBackgroundColor));
            InitializeComponent();

            _parentForm = parentForm;
            // Border and caption-button sizes are measured only here, so later changes to the
            // parent's border style or caption buttons are not picked up.
            _formProperties = new WindowProperties(parentForm);

            // Calls the base Form.Show(owner) overload, not the Show below, so the window is
            // created and owned by the parent while still at Opacity 0 from InitializeComponent.
            Show(parentForm);

            SubscribeToEvents();

            BackColor = CaptionBackgroundColor;
            TransparencyKey = CaptionBackgroundColor;

            _toolTip.SetToolTip(PctBxFeedback, "Feedback…");
            _toolTip.ShowAlways = true;
        }

        private Color CaptionBackgroundColor { get; set; }

        #endregion

        #region Public Methods

        /// <summary>
        /// The only way to build the control, since the constructor is private; the returned window
        /// is already shown and tracking its parent.
        /// </summary>
        internal static IFeedBackControl CreateInstance(Form parentForm)
        {
            return new FeedBackControlInternal(parentForm);
        }

        protected override CreateParams CreateParams
        {
            get
            {
                var cParams = base.CreateParams;

                // Assigning rather than OR-ing replaces every base style, so caption, border and
                // popup bits are dropped and only WS_CHILD and WS_CLIPSIBLINGS remain.
                cParams.Style = (int)WS_CHILD;

                cParams.Style |= (int)WS_CLIPSIBLINGS;

                // Keep only WS_EX_LAYERED
                cParams.ExStyle &= (int)WS_EX_LAYERED;

                // Parent the window to the desktop
                cParams.Parent = GetDesktopWindow();

                return cParams;
            }
        }

        /// <summary>
        /// Lays out a 17×17 zoomed bubble image at (2,2) inside a 28×21 borderless form that starts
        /// fully transparent and stays out of the taskbar.
        /// </summary>
        private void InitializeComponent()
        {
            PctBxFeedback = new PictureBox();
            ((ISupportInitialize)PctBxFeedback).BeginInit();
            SuspendLayout();
            // 
            // PctBxFeedback
            // 
            PctBxFeedback.Anchor = AnchorStyles.Bottom | AnchorStyles.Left
                                                       | AnchorStyles.Top;
            PctBxFeedback.BackColor = Color.Transparent;
            PctBxFeedback.BackgroundImage = Resources.Bubble;
            PctBxFeedback.BackgroundImageLayout = ImageLayout.Zoom;
            PctBxFeedback.Cursor = Cursors.Hand;
            PctBxFeedback.Location = new Point(2, 2);
            PctBxFeedback.Name = "PctBxFeedback";
            PctBxFeedback.Size = new Size(17, 17);
            PctBxFeedback.SizeMode = PictureBoxSizeMode.Zoom;
            PctBxFeedback.TabIndex = 0;
            PctBxFeedback.TabStop = false;
            PctBxFeedback.Click += PctBxFeedback_Click;
            // 
            // FeedBackControlInternal
            // 
            AutoSizeMode = GrowAndShrink;
            BackColor = SystemColors.Control;
            ClientSize = new Size(28, 21);
            ControlBox = false;
            Controls.Add(PctBxFeedback);
            FormBorderStyle = None;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FeedBackControlInternal";
            Opacity = 0D;
            ShowIcon = false;
            ShowInTaskbar = false;
            SizeGripStyle = SizeGripStyle.Hide;
            TransparencyKey = Color.Transparent;
            ((ISupportInitialize)PctBxFeedback).EndInit();
            ResumeLayout(false);
        }

        /// <summary>
        /// update the location of the indicator based on the parent form location
        /// </summary>
        private void UpdatePosition()
        {
            // Returns early once disposed, so parent events that arrive later change nothing.
            if (IsDisposed)
                return;
            Top = _formProperties.FormBorderSize.Height + _parentForm.Top;
            // Puts the right edge just left of the border and caption buttons: with the parent at
            // Left 100 and Width 800, this Width 28, border width 5 and a 144-wide control box,
            // Left = 100 + 800 - 28 - 5 - 144 = 723.
            Left = _parentForm.Left + _parentForm.Width - Width
                   - _formProperties.FormBorderSize.Width
                   - _formProperties.ControlBoxSize.Width;

            // Follows the parent's visibility, so a hidden parent hides the bubble too.
            Visible = _parentForm.Visible;
        }

        /// <summary>
        /// update the height of the indicator based on the parent form
        /// </summary>
        private void UpdateHeight()
        {
            if (IsDisposed)
                return;
            // A maximized parent gets height 24 and every other state gets 28; ParentRefresh deals
            // with a minimized parent before this is called.
            if (_parentForm.WindowState == Maximized)
            {
                Height = 24;
                return;
            }

            Height = 28;
        }

        /// <summary>
        /// Hides the base method with new rather than overriding it, so calls through a Form-typed
        /// reference run only base.Hide; Opacity is zeroed so a later base Show stays invisible.
        /// </summary>
        public new void Hide()
        {
            base.Hide();
            Opacity = 0;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            BringToFront();
        }

        /// <summary>
        /// The position is refreshed before showing, so the bubble does not appear at a stale spot,
        /// and then it is made opaque.
        /// </summary>
        public new void Show()
        {
            UpdatePosition();
            base.Show();
            Opacity = 100;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Routes every tracked parent change, whether size, visibility or position, through
        /// ParentRefresh.
        /// </summary>
        private void SubscribeToEvents()
        {
            _parentForm.SizeChanged += ParentRefresh;
            _parentForm.VisibleChanged += ParentRefresh;
            _parentForm.Move += ParentRefresh;
        }

        /// <summary>
        /// refreshes the indicator to account for behavior on the parent form
        ///     Required to keep the indicator from showing up below maximized form
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ParentRefresh(object sender, EventArgs e)
        {
            // A minimized parent only hides the bubble; height and position stay as they were
            // until the parent is restored.
            if (_parentForm.WindowState == FormWindowState.Minimized)
            {
                Visible = false;
                return;
            }

            // Height first, then position; UpdatePosition also restores Visible from the parent
            // after a minimize.
            UpdateHeight();
            UpdatePosition();
        }

        #endregion

        #region User Events

        public event EventHandler Feedback;

        private void PctBxFeedback_Click(object sender, EventArgs e)
        {
            // Passes the parent form, not the picture box, as sender, so handlers see which form's
            // bubble was clicked.
            Feedback?.Invoke(_parentForm, e);
        }

        #endregion
    }

    /// <summary>
    /// Gets the associated properties of the respective Window
    /// </summary>
    internal class WindowProperties
    {
        #region Private Backing Properties

        /// <summary>
        /// Returns the border adjustments for the <see cref="_parentForm"/> that is maximized
        /// </summary>
        private Size _maximizedFormBorderSize = Size.Empty;

        /// <summary>
        ///  Returns the border adjustments for the <see cref="_parentForm"/> 
        /// </summary>
        private Size _defaultFormBorderSize = Size.Empty;

        #endregion

        #region Private Scope Properties

        /// <summary>
        /// Gets the owner <see cref="Form"/>
        /// </summary>
        private readonly Form _parentForm;

        #endregion

        #region Constructor

        internal WindowProperties(Form parentForm)
        {
            _parentForm = parentForm;
            // SetSystemButtonSize must run before SetControlBoxSize, which multiplies
            // SystemButtonSize; in the other order the control box would be computed from an empty
            // size and come out too narrow.
            SetFormBorderSize();
            SetSystemButtonSize();
            SetControlBoxSize();
        }

        #endregion

        #region Internal Scope Properties

        /// <summary>
        /// Gets the owner <see cref="Form"/>'s border adjustments
        /// </summary>
        internal Size FormBorderSize
        {
            get
            {
                // Chosen on every read, so switching the parent between maximized and normal takes
                // effect without rebuilding this object.
                if (_parentForm.WindowState != Maximized)
                    return _defaultFormBorderSize;

                return _maximizedFormBorderSize;
            }
        }

        /// <summary>
        /// Gets the owner <see cref="Form"/>'s control box size
        /// </summary>
        internal Size ControlBoxSize { get; set; }

        private Size SystemButtonSize { get; set; }

        #endregion

        #region Private Methods

        private void SetFormBorderSize()
        {
            // Each border style maps to fixed pixel offsets from FrameBorderSize or Border3DSize.
            // The default branch repeats the None and FixedDialog values. Each tool-window style
            // uses one size whether maximized or not.
            switch (_parentForm.FormBorderStyle)
            {
                case None:
                    _maximizedFormBorderSize = new Size(FrameBorderSize.Width - 3, 2);
                    _defaultFormBorderSize = new Size(Border3DSize.Width - 1, -4);
                    break;
                case FixedSingle:
                    _maximizedFormBorderSize = new Size(FrameBorderSize.Width - 3, 2);
                    _defaultFormBorderSize = new Size(Border3DSize.Width - 2, -4);
                    break;
                case Fixed3D:
                    _maximizedFormBorderSize = new Size(FrameBorderSize.Width - 3, 2);
                    _defaultFormBorderSize = new Size(Border3DSize.Width, -4);
                    break;
                case FixedDialog:
                    _maximizedFormBorderSize = new Size(FrameBorderSize.Width - 3, 2);
                    _defaultFormBorderSize = new Size(Border3DSize.Width - 1, -4);
                    break;
                case Sizable:
                    _maximizedFormBorderSize = new Size(FrameBorderSize.Width + 2, 7);
                    _defaultFormBorderSize = new Size(FrameBorderSize.Width - 3, 1);
                    break;
                case FixedToolWindow:
                    _maximizedFormBorderSize = new Size(FrameBorderSize.Width - 8, -1);
                    _defaultFormBorderSize = new Size(FrameBorderSize.Width - 8, -1);
                    break;
                case SizableToolWindow:
                    _maximizedFormBorderSize = new Size(FrameBorderSize.Width - 3, 4);
                    _defaultFormBorderSize = new Size(FrameBorderSize.Width - 3, 4);
                    break;
                default:
                    _maximizedFormBorderSize = new Size(FrameBorderSize.Width - 3, 2);
                    _defaultFormBorderSize = new Size(Border3DSize.Width - 1, -4);
                    break;
            }
        }

        private void SetControlBoxSize()
        {
            // A close-only caption with 48-wide buttons gives 2×48+7 = 103 with a help button,
            // otherwise 48+13 = 61. Any other case reserves three buttons, 144, or 0 when there is
            // no control box.
            if (!_parentForm.MaximizeBox && !_parentForm.MinimizeBox && _parentForm.ControlBox)
            {
                if (_parentForm.HelpButton)
                    ControlBoxSize = new Size(2 * SystemButtonSize.Width + 7, SystemButtonSize.Height);
                else ControlBoxSize = new Size(SystemButtonSize.Width + 13, SystemButtonSize.Height);
            }
            else ControlBoxSize = new Size((_parentForm.ControlBox ? 3 : 0) * SystemButtonSize.Width,
                                           SystemButtonSize.Height);
        }

        private void SetSystemButtonSize()
        {
            // CaptionButtonSize is a Size struct, so this edits a local copy: its height grows by
            // one and its width is fixed at 48 whatever the system metric.
            var captionButtonSize = CaptionButtonSize;
            captionButtonSize.Height += 1;
            captionButtonSize.Width = 48;
            SystemButtonSize = captionButtonSize;
        }

        #endregion
    }
}
