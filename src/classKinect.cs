/*
 * A Windows Forms dialog that finds a connected Kinect sensor, starts it, enables its depth stream
 * and turns each depth frame into 640 range readings in the shared scan vectors. A timer that
 * fires every 5000 ms drives the watchdog, which calls ftnKinectInitializeTop whenever the shared
 * connected flag is false and no initialization or shutdown is under way. That method runs
 * subConnectSensor (stop, then pick a sensor), ftnKinectRun (start) and subEnableDepthStream,
 * which subscribes subGetKinectDepthData to the sensor's depth frames. The sensor, the connected
 * and shutdown flags, the calibration coefficients and the scan vectors all live in
 * modPublicDeclarations and are shared with other forms. Private boolean fields stop timer ticks
 * and frame events from re-entering work that is still running, and a checkbox can run repeated
 * scans in a loop on the UI thread.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.Kinect;
using TorreRio;

namespace TorreRio
{
    [Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public partial class classKinect : Form
    {

        /// <summary>
        /// Hooks the form's Load and FormClosed handlers, clears the three re-entry flags, then
        /// builds the controls. Because InitializeComponent assigns the controls through the
        /// property setters below, that call is also what attaches every control event handler and
        /// starts the watchdog timer.
        /// </summary>
        public classKinect()
        {
            FormClosed += me_exit;
            Load += frmKinectConfigure_Load;
            // Clearing these flags before InitializeComponent means the flags are already false
            // when the timer and the other handlers are attached.
            boolWatchdogInProgress = false;
            boolKinectInitializationInProgress = false;
            boolGetKinectDataRunning = false;
            InitializeComponent();
        }

        //Form overrides dispose to clean up the component list
        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                // The designer container is only created inside InitializeComponent, so it can be
                // null if construction failed before that point.
                if (disposing && components is object)
                {
                    components.Dispose();
                }
            }
            finally
            {
                // Runs in a finally block so the base form is disposed even if disposing the
                // container throws.
                base.Dispose(disposing);
            }
        }

        //Required by the Windows Form Designer
        private System.ComponentModel.IContainer components;

        //NOTE: The following procedure is required by the Windows Form Designer
        //It can be modified using the Windows Form Designer.  
        //Do not modify it using the code editor.
        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            var resources = new System.ComponentModel.ComponentResourceManager(typeof(classKinect));
            OK_Button = new Button();
            Cancel_Button = new Button();
            updnOffsetY = new NumericUpDown();
            updnOffsetX = new NumericUpDown();
            Panel1 = new Panel();
            Label3 = new Label();
            Label4 = new Label();
            Label5 = new Label();
            sliderKinectRangeCalibrate = new TrackBar();
            chkContinuous = new CheckBox();
            sliderKinectDepthCurveAdjust = new TrackBar();
            Label6 = new Label();
            StatusStrip1 = new StatusStrip();
            tsslKinectStatus = new ToolStripStatusLabel();
            Label1 = new Label();
            proSndDirection = new ProgressBar();
            Label7 = new Label();
            Label8 = new Label();
            Label9 = new Label();
            Label10 = new Label();
            proY = new ProgressBar();
            proZ = new ProgressBar();
            proX = new ProgressBar();
            chkShowData = new CheckBox();
            MenuStrip1 = new MenuStrip();
            SettingsToolStripMenuItem = new ToolStripMenuItem();
            mnuBeams = new ToolStripMenuItem();
            mnuComboBoxBeams = new ToolStripComboBox();
            mnuDefaultElevation = new ToolStripMenuItem();
            picRF_XY_Offset = new PictureBox();
            timerKinectWatchdog = new System.Windows.Forms.Timer(components);
            ((ISupportInitialize)updnOffsetY).BeginInit();
            ((ISupportInitialize)updnOffsetX).BeginInit();
            Panel1.SuspendLayout();
            ((ISupportInitialize)sliderKinectRangeCalibrate).BeginInit();
            ((ISupportInitialize)sliderKinectDepthCurveAdjust).BeginInit();
            StatusStrip1.SuspendLayout();
            MenuStrip1.SuspendLayout();
            ((ISupportInitialize)picRF_XY_Offset).BeginInit();
            SuspendLayout();
            // 
            // OK_Button
            // 
            OK_Button.Anchor = (AnchorStyles)(AnchorStyles.Bottom | AnchorStyles.Right);
            OK_Button.BackColor = SystemColors.ControlLightLight;
            OK_Button.FlatAppearance.BorderColor = Color.Black;
            OK_Button.FlatAppearance.BorderSize = 3;
            OK_Button.FlatAppearance.MouseDownBackColor = Color.Red;
            OK_Button.Location = new Point(451, 245);
            OK_Button.Name = "OK_Button";
            OK_Button.Size = new Size(67, 23);
            OK_Button.TabIndex = 88;
            OK_Button.Text = "OK";
            OK_Button.UseVisualStyleBackColor = false;
            // 
            // Cancel_Button
            // 
            Cancel_Button.Anchor = (AnchorStyles)(AnchorStyles.Bottom | AnchorStyles.Right);
            Cancel_Button.BackColor = SystemColors.ControlLightLight;
            Cancel_Button.FlatAppearance.BorderColor = Color.Black;
            Cancel_Button.FlatAppearance.BorderSize = 3;
            Cancel_Button.FlatAppearance.MouseDownBackColor = Color.Red;
            Cancel_Button.Location = new Point(372, 245);
            Cancel_Button.Name = "Cancel_Button";
            Cancel_Button.Size = new Size(67, 23);
            Cancel_Button.TabIndex = 89;
            Cancel_Button.Text = "Cancel";
            Cancel_Button.UseVisualStyleBackColor = false;
            // 
            // updnOffsetY
            // 
            updnOffsetY.Location = new Point(89, 38);
            updnOffsetY.Minimum = new decimal(new int[] { 100000, 0, 0, (int)-2147483648L });
            updnOffsetY.Name = "updnOffsetY";
            updnOffsetY.Size = new Size(49, 20);
            updnOffsetY.TabIndex = 92;
            // 
            // updnOffsetX
            // 
            updnOffsetX.Location = new Point(25, 38);
            updnOffsetX.Minimum = new decimal(new int[] { 100000, 0, 0, (int)-2147483648L });
            updnOffsetX.Name = "updnOffsetX";
            updnOffsetX.Size = new Size(49, 20);
            updnOffsetX.TabIndex = 91;
            // 
            // Panel1
            // 
            Panel1.BackColor = SystemColors.ControlDark;
            Panel1.Controls.Add(updnOffsetY);
            Panel1.Controls.Add(Label3);
            Panel1.Controls.Add(updnOffsetX);
            Panel1.Controls.Add(Label4);
            Panel1.Location = new Point(42, 28);
            Panel1.Name = "Panel1";
            Panel1.Size = new Size(164, 71);
            Panel1.TabIndex = 93;
            // 
            // Label3
            // 
            Label3.AutoSize = true;
            Label3.BackColor = SystemColors.ControlDark;
            Label3.Location = new Point(22, 15);
            Label3.Name = "Label3";
            Label3.Size = new Size(45, 13);
            Label3.TabIndex = 2;
            Label3.Text = "Offset X";
            // 
            // Label4
            // 
            Label4.AutoSize = true;
            Label4.BackColor = SystemColors.ControlDark;
            Label4.Location = new Point(85, 15);
            Label4.Name = "Label4";
            Label4.Size = new Size(45, 13);
            Label4.TabIndex = 3;
            Label4.Text = "Offset Y";
            // 
            // Label5
            // 
            Label5.AutoSize = true;
            Label5.Location = new Point(78, 137);
            Label5.Name = "Label5";
            Label5.Size = new Size(83, 13);
            Label5.TabIndex = 95;
            Label5.Text = "Range Calibrate";
            // 
            // sliderKinectRangeCalibrate
            // 
            sliderKinectRangeCalibrate.LargeChange = 1;
            sliderKinectRangeCalibrate.Location = new Point(33, 105);
            sliderKinectRangeCalibrate.Maximum = 110;
            sliderKinectRangeCalibrate.Minimum = 90;
            sliderKinectRangeCalibrate.Name = "sliderKinectRangeCalibrate";
            sliderKinectRangeCalibrate.Size = new Size(185, 45);
            sliderKinectRangeCalibrate.TabIndex = 94;
            sliderKinectRangeCalibrate.Value = 100;
            // 
            // chkContinuous
            // 
            chkContinuous.AutoSize = true;
            chkContinuous.Location = new Point(14, 248);
            chkContinuous.Name = "chkContinuous";
            chkContinuous.Size = new Size(107, 17);
            chkContinuous.TabIndex = 100;
            chkContinuous.Text = "Continuous Scan";
            chkContinuous.UseVisualStyleBackColor = true;
            // 
            // sliderKinectDepthCurveAdjust
            // 
            sliderKinectDepthCurveAdjust.LargeChange = 1;
            sliderKinectDepthCurveAdjust.Location = new Point(40, 173);
            sliderKinectDepthCurveAdjust.Maximum = 140;
            sliderKinectDepthCurveAdjust.Minimum = 60;
            sliderKinectDepthCurveAdjust.Name = "sliderKinectDepthCurveAdjust";
            sliderKinectDepthCurveAdjust.Size = new Size(164, 45);
            sliderKinectDepthCurveAdjust.TabIndex = 101;
            sliderKinectDepthCurveAdjust.Value = 100;
            // 
            // Label6
            // 
            Label6.AutoSize = true;
            Label6.Location = new Point(78, 205);
            Label6.Name = "Label6";
            Label6.Size = new Size(67, 13);
            Label6.TabIndex = 102;
            Label6.Text = "Curve Adjust";
            // 
            // StatusStrip1
            // 
            StatusStrip1.Items.AddRange(new ToolStripItem[] { tsslKinectStatus });
            StatusStrip1.Location = new Point(0, 275);
            StatusStrip1.Name = "StatusStrip1";
            StatusStrip1.Size = new Size(552, 22);
            StatusStrip1.TabIndex = 105;
            StatusStrip1.Text = "StatusStrip1";
            // 
            // tsslKinectStatus
            // 
            tsslKinectStatus.AutoSize = false;
            tsslKinectStatus.ImageScaling = ToolStripItemImageScaling.None;
            tsslKinectStatus.Name = "tsslKinectStatus";
            tsslKinectStatus.Size = new Size(122, 17);
            tsslKinectStatus.Text = "Status";
            // 
            // Label1
            // 
            Label1.AutoSize = true;
            Label1.Location = new Point(209, 47);
            Label1.Name = "Label1";
            Label1.Size = new Size(83, 13);
            Label1.TabIndex = 114;
            Label1.Text = "Sound Direction";
            Label1.Visible = false;
            // 
            // proSndDirection
            // 
            proSndDirection.Location = new Point(212, 63);
            proSndDirection.Name = "proSndDirection";
            proSndDirection.Size = new Size(100, 23);
            proSndDirection.TabIndex = 113;
            proSndDirection.Visible = false;
            // 
            // Label7
            // 
            Label7.AutoSize = true;
            Label7.Location = new Point(222, 93);
            Label7.Name = "Label7";
            Label7.Size = new Size(80, 13);
            Label7.TabIndex = 112;
            Label7.Text = "Accelerometers";
            Label7.Visible = false;
            // 
            // Label8
            // 
            Label8.AutoSize = true;
            Label8.Location = new Point(192, 187);
            Label8.Name = "Label8";
            Label8.Size = new Size(17, 13);
            Label8.TabIndex = 111;
            Label8.Text = " Z";
            Label8.Visible = false;
            // 
            // Label9
            // 
            Label9.AutoSize = true;
            Label9.Location = new Point(192, 151);
            Label9.Name = "Label9";
            Label9.Size = new Size(14, 13);
            Label9.TabIndex = 110;
            Label9.Text = "Y";
            Label9.Visible = false;
            // 
            // Label10
            // 
            Label10.AutoSize = true;
            Label10.Location = new Point(192, 120);
            Label10.Name = "Label10";
            Label10.Size = new Size(14, 13);
            Label10.TabIndex = 109;
            Label10.Text = "X";
            Label10.Visible = false;
            // 
            // proY
            // 
            proY.Location = new Point(212, 141);
            proY.Maximum = 200;
            proY.Name = "proY";
            proY.Size = new Size(100, 23);
            proY.TabIndex = 108;
            proY.Visible = false;
            // 
            // proZ
            // 
            proZ.Location = new Point(212, 177);
            proZ.Maximum = 200;
            proZ.Name = "proZ";
            proZ.Size = new Size(100, 23);
            proZ.TabIndex = 107;
            proZ.Visible = false;
            // 
            // proX
            // 
            proX.Location = new Point(212, 109);
            proX.Maximum = 200;
            proX.Name = "proX";
            proX.Size = new Size(100, 23);
            proX.TabIndex = 106;
            proX.Visible = false;
            // 
            // chkShowData
            // 
            chkShowData.AutoSize = true;
            chkShowData.Location = new Point(12, 225);
            chkShowData.Name = "chkShowData";
            chkShowData.Size = new Size(79, 17);
            chkShowData.TabIndex = 115;
            chkShowData.Text = "Show Data";
            chkShowData.UseVisualStyleBackColor = true;
            chkShowData.Visible = false;
            // 
            // MenuStrip1
            // 
            MenuStrip1.Items.AddRange(new ToolStripItem[] { SettingsToolStripMenuItem });
            MenuStrip1.Location = new Point(0, 0);
            MenuStrip1.Name = "MenuStrip1";
            MenuStrip1.Size = new Size(552, 24);
            MenuStrip1.TabIndex = 119;
            MenuStrip1.Text = "MenuStrip1";
            // 
            // SettingsToolStripMenuItem
            // 
            SettingsToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { mnuBeams, mnuDefaultElevation });
            SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem";
            SettingsToolStripMenuItem.Size = new Size(61, 20);
            SettingsToolStripMenuItem.Text = "Settings";
            // 
            // mnuBeams
            // 
            mnuBeams.DropDownItems.AddRange(new ToolStripItem[] { mnuComboBoxBeams });
            mnuBeams.Name = "mnuBeams";
            mnuBeams.Size = new Size(163, 22);
            mnuBeams.Text = "Beams";
            // 
            // mnuComboBoxBeams
            // 
            mnuComboBoxBeams.Items.AddRange(new object[] { "16", "32", "40", "64", "80", "160", "320" });
            mnuComboBoxBeams.Name = "mnuComboBoxBeams";
            mnuComboBoxBeams.Size = new Size(121, 23);
            // 
            // mnuDefaultElevation
            // 
            mnuDefaultElevation.Name = "mnuDefaultElevation";
            mnuDefaultElevation.Size = new Size(163, 22);
            mnuDefaultElevation.Text = "Default Elevation";
            // 
            // picRF_XY_Offset
            // 
            picRF_XY_Offset.BackgroundImageLayout = ImageLayout.Stretch;
            picRF_XY_Offset.Image = (Image)resources.GetObject("picRF_XY_Offset.Image");
            picRF_XY_Offset.InitialImage = (Image)resources.GetObject("picRF_XY_Offset.InitialImage");
            picRF_XY_Offset.Location = new Point(319, 28);
            picRF_XY_Offset.Name = "picRF_XY_Offset";
            picRF_XY_Offset.Size = new Size(199, 195);
            picRF_XY_Offset.SizeMode = PictureBoxSizeMode.Zoom;
            picRF_XY_Offset.TabIndex = 120;
            picRF_XY_Offset.TabStop = false;
            // 
            // timerKinectWatchdog
            // 
            timerKinectWatchdog.Enabled = true;
            timerKinectWatchdog.Interval = 5000;
            // 
            // classKinect
            // 
            AutoScaleDimensions = new SizeF(6f, 13f);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(552, 297);
            Controls.Add(picRF_XY_Offset);
            Controls.Add(Label5);
            Controls.Add(chkShowData);
            Controls.Add(Label1);
            Controls.Add(proSndDirection);
            Controls.Add(Label7);
            Controls.Add(Label8);
            Controls.Add(Label9);
            Controls.Add(Label10);
            Controls.Add(proY);
            Controls.Add(proZ);
            Controls.Add(proX);
            Controls.Add(StatusStrip1);
            Controls.Add(MenuStrip1);
            Controls.Add(Label6);
            Controls.Add(sliderKinectDepthCurveAdjust);
            Controls.Add(chkContinuous);
            Controls.Add(sliderKinectRangeCalibrate);
            Controls.Add(Panel1);
            Controls.Add(Cancel_Button);
            Controls.Add(OK_Button);
            Icon = (Icon)resources.GetObject("$this.Icon");
            MainMenuStrip = MenuStrip1;
            Name = "classKinect";
            ShowInTaskbar = false;
            Text = "Kinect Configuration";
            ((ISupportInitialize)updnOffsetY).EndInit();
            ((ISupportInitialize)updnOffsetX).EndInit();
            Panel1.ResumeLayout(false);
            Panel1.PerformLayout();
            ((ISupportInitialize)sliderKinectRangeCalibrate).EndInit();
            ((ISupportInitialize)sliderKinectDepthCurveAdjust).EndInit();
            StatusStrip1.ResumeLayout(false);
            StatusStrip1.PerformLayout();
            MenuStrip1.ResumeLayout(false);
            MenuStrip1.PerformLayout();
            ((ISupportInitialize)picRF_XY_Offset).EndInit();
            ResumeLayout(false);
            PerformLayout();
        }

        /// <summary>
        /// Each control that has a handler is stored in a backing field behind a property. The
        /// property's setter removes the handler from the old control and adds it to the new one,
        /// so replacing a control never leaves a stale subscription or a double subscription.
        /// </summary>
        private Button _OK_Button;
        internal virtual Button OK_Button
        {
            [DebuggerNonUserCode()]
            get
            {
                return _OK_Button;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // The same delegate instance is used for both the removal and the addition, so the
                // -= matches the += made by an earlier assignment.
                EventHandler val = OK_Button_Click;
                if (_OK_Button != null)
                {
                    _OK_Button.Click -= val;
                }

                // Assigning null only unhooks the handler and attaches nothing, because of the
                // null check that follows.
                _OK_Button = value;
                if (_OK_Button != null)
                {
                    _OK_Button.Click += val;
                }
            }
        }

        private Button _Cancel_Button;
        internal virtual Button Cancel_Button
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Cancel_Button;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler val = Cancel_Button_Click;
                if (_Cancel_Button != null)
                {
                    _Cancel_Button.Click -= val;
                }

                _Cancel_Button = value;
                if (_Cancel_Button != null)
                {
                    _Cancel_Button.Click += val;
                }
            }
        }

        private NumericUpDown _updnOffsetY;
        internal virtual NumericUpDown updnOffsetY
        {
            [DebuggerNonUserCode()]
            get
            {
                return _updnOffsetY;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler val = updnOffsetY_ValueChanged;
                if (_updnOffsetY != null)
                {
                    _updnOffsetY.ValueChanged -= val;
                }

                _updnOffsetY = value;
                if (_updnOffsetY != null)
                {
                    _updnOffsetY.ValueChanged += val;
                }
            }
        }

        private NumericUpDown _updnOffsetX;
        internal virtual NumericUpDown updnOffsetX
        {
            [DebuggerNonUserCode()]
            get
            {
                return _updnOffsetX;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler val = updnOffsetX_ValueChanged;
                if (_updnOffsetX != null)
                {
                    _updnOffsetX.ValueChanged -= val;
                }

                _updnOffsetX = value;
                if (_updnOffsetX != null)
                {
                    _updnOffsetX.ValueChanged += val;
                }
            }
        }

        private Panel _Panel1;
        internal virtual Panel Panel1
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Panel1;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Panel1 = value;
            }
        }

        private Label _Label3;
        internal virtual Label Label3
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Label3;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Label3 = value;
            }
        }

        private Label _Label4;
        internal virtual Label Label4
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Label4;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Label4 = value;
            }
        }

        private Label _Label5;
        internal virtual Label Label5
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Label5;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Label5 = value;
            }
        }

        private TrackBar _sliderKinectRangeCalibrate;
        internal virtual TrackBar sliderKinectRangeCalibrate
        {
            [DebuggerNonUserCode()]
            get
            {
                return _sliderKinectRangeCalibrate;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler val = trbRangeCalibrate_Scroll;
                if (_sliderKinectRangeCalibrate != null)
                {
                    _sliderKinectRangeCalibrate.Scroll -= val;
                }

                _sliderKinectRangeCalibrate = value;
                if (_sliderKinectRangeCalibrate != null)
                {
                    _sliderKinectRangeCalibrate.Scroll += val;
                }
            }
        }

        private CheckBox _chkContinuous;
        internal virtual CheckBox chkContinuous
        {
            [DebuggerNonUserCode()]
            get
            {
                return _chkContinuous;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // This handler is bound to the checkbox's Click event, not to CheckedChanged, so
                // setting Checked from code does not run it.
                EventHandler val = chkContinuous_CheckedChanged;
                if (_chkContinuous != null)
                {
                    _chkContinuous.Click -= val;
                }

                _chkContinuous = value;
                if (_chkContinuous != null)
                {
                    _chkContinuous.Click += val;
                }
            }
        }

        private TrackBar _sliderKinectDepthCurveAdjust;
        internal virtual TrackBar sliderKinectDepthCurveAdjust
        {
            [DebuggerNonUserCode()]
            get
            {
                return _sliderKinectDepthCurveAdjust;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler val = sliderKinectDepthCurveAdjust_Scroll;
                if (_sliderKinectDepthCurveAdjust != null)
                {
                    _sliderKinectDepthCurveAdjust.Scroll -= val;
                }

                _sliderKinectDepthCurveAdjust = value;
                if (_sliderKinectDepthCurveAdjust != null)
                {
                    _sliderKinectDepthCurveAdjust.Scroll += val;
                }
            }
        }

        private Label _Label6;
        internal virtual Label Label6
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Label6;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Label6 = value;
            }
        }

        private StatusStrip _StatusStrip1;
        internal virtual StatusStrip StatusStrip1
        {
            [DebuggerNonUserCode()]
            get
            {
                return _StatusStrip1;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _StatusStrip1 = value;
            }
        }

        private ToolStripStatusLabel _tsslKinectStatus;
        internal virtual ToolStripStatusLabel tsslKinectStatus
        {
            [DebuggerNonUserCode()]
            get
            {
                return _tsslKinectStatus;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _tsslKinectStatus = value;
            }
        }

        private Label _Label1;
        internal virtual Label Label1
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Label1;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Label1 = value;
            }
        }

        private ProgressBar _proSndDirection;
        internal virtual ProgressBar proSndDirection
        {
            [DebuggerNonUserCode()]
            get
            {
                return _proSndDirection;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _proSndDirection = value;
            }
        }

        private Label _Label7;
        internal virtual Label Label7
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Label7;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Label7 = value;
            }
        }

        private Label _Label8;
        internal virtual Label Label8
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Label8;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Label8 = value;
            }
        }

        private Label _Label9;
        internal virtual Label Label9
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Label9;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Label9 = value;
            }
        }

        private Label _Label10;
        internal virtual Label Label10
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Label10;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _Label10 = value;
            }
        }

        private ProgressBar _proY;
        internal virtual ProgressBar proY
        {
            [DebuggerNonUserCode()]
            get
            {
                return _proY;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _proY = value;
            }
        }

        private ProgressBar _proZ;
        internal virtual ProgressBar proZ
        {
            [DebuggerNonUserCode()]
            get
            {
                return _proZ;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _proZ = value;
            }
        }

        private ProgressBar _proX;
        internal virtual ProgressBar proX
        {
            [DebuggerNonUserCode()]
            get
            {
                return _proX;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _proX = value;
            }
        }

        private CheckBox _chkShowData;
        internal virtual CheckBox chkShowData
        {
            [DebuggerNonUserCode()]
            get
            {
                return _chkShowData;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _chkShowData = value;
            }
        }

        private MenuStrip _MenuStrip1;
        internal virtual MenuStrip MenuStrip1
        {
            [DebuggerNonUserCode()]
            get
            {
                return _MenuStrip1;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _MenuStrip1 = value;
            }
        }

        private ToolStripMenuItem _SettingsToolStripMenuItem;
        internal virtual ToolStripMenuItem SettingsToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _SettingsToolStripMenuItem;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler val = SettingsToolStripMenuItem_Click;
                if (_SettingsToolStripMenuItem != null)
                {
                    _SettingsToolStripMenuItem.Click -= val;
                }

                _SettingsToolStripMenuItem = value;
                if (_SettingsToolStripMenuItem != null)
                {
                    _SettingsToolStripMenuItem.Click += val;
                }
            }
        }

        private ToolStripMenuItem _mnuBeams;
        internal virtual ToolStripMenuItem mnuBeams
        {
            [DebuggerNonUserCode()]
            get
            {
                return _mnuBeams;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _mnuBeams = value;
            }
        }

        private ToolStripMenuItem _mnuDefaultElevation;
        internal virtual ToolStripMenuItem mnuDefaultElevation
        {
            [DebuggerNonUserCode()]
            get
            {
                return _mnuDefaultElevation;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler val = mnuDefaultElevation_Click;
                if (_mnuDefaultElevation != null)
                {
                    _mnuDefaultElevation.Click -= val;
                }

                _mnuDefaultElevation = value;
                if (_mnuDefaultElevation != null)
                {
                    _mnuDefaultElevation.Click += val;
                }
            }
        }

        private ToolStripComboBox _mnuComboBoxBeams;
        internal virtual ToolStripComboBox mnuComboBoxBeams
        {
            [DebuggerNonUserCode()]
            get
            {
                return _mnuComboBoxBeams;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // The beams combo box (items 16 to 320) runs this handler whenever its text
                // changes, whether the user types it or picks it from the list.
                EventHandler val = mnuComboBoxBeams_Click;
                if (_mnuComboBoxBeams != null)
                {
                    _mnuComboBoxBeams.TextChanged -= val;
                }

                _mnuComboBoxBeams = value;
                if (_mnuComboBoxBeams != null)
                {
                    _mnuComboBoxBeams.TextChanged += val;
                }
            }
        }

        private PictureBox _picRF_XY_Offset;
        internal virtual PictureBox picRF_XY_Offset
        {
            [DebuggerNonUserCode()]
            get
            {
                return _picRF_XY_Offset;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _picRF_XY_Offset = value;
            }
        }

        private System.Windows.Forms.Timer _timerKinectWatchdog;
        internal virtual System.Windows.Forms.Timer timerKinectWatchdog
        {
            [DebuggerNonUserCode()]
            get
            {
                return _timerKinectWatchdog;
            }

            [DebuggerNonUserCode()]
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // The timer is created with Enabled set and a 5000 ms interval, so this
                // subscription starts the watchdog about five seconds after the form's message
                // loop runs.
                EventHandler val = timerKinectWatchdog_Tick;
                if (_timerKinectWatchdog != null)
                {
                    _timerKinectWatchdog.Tick -= val;
                }

                _timerKinectWatchdog = value;
                if (_timerKinectWatchdog != null)
                {
                    _timerKinectWatchdog.Tick += val;
                }
            }
        }


        /// <summary>
        /// Runs a continuous scan loop on the UI thread while the box is checked. Each pass marks
        /// the range readings stale, asks the range-finder form for new readings, gets the scan
        /// vectors for the shared robot pose and then waits 200 ms.
        /// </summary>
        private void chkContinuous_CheckedChanged(object sender, EventArgs e)
        {
            try
            {
                // Only acts when the checkbox holds focus, so a Click that is raised while focus
                // is on another control does nothing.
                if (chkContinuous.ContainsFocus)
                {
                    Refresh();
                    // The condition is checked again on every pass, so unchecking the box, hiding
                    // the form or setting the global shutdown flag ends the loop after at most one
                    // 200 ms wait and one reading.
                    while (chkContinuous.Checked && Visible && !modPublicDeclarations.boolShutDown)
                    {
                        modUtilities.subDoEventsIfMainThread();
                        // The flag is cleared before the readings are requested, so code that
                        // checks it can tell that a new set has not yet arrived.
                        modPublicDeclarations.boolRangeReadingsAreFresh = false;
                        TorreRio.My.MyProject.Forms.frmRangeFinder.subGetRangerReadings();
                        bool boolFlag = true;
                        // boolFlag is reset to true on every pass because it is passed by ref and
                        // the callee may change it.
                        modUtilities.ftnGetScanVectors(ref modPublicDeclarations.tbpBotPose, ref boolFlag);
                        modUtilities.subWait(200);
                    }

                    // If the loop ended because the form was hidden, the box is unchecked so that
                    // it does not show a scan still running when the form is shown again.
                    if (!Visible)
                    {
                        chkContinuous.Checked = false;
                    }

                    // One redraw after the loop ends shows the last readings, whatever made the
                    // loop stop.
                    TorreRio.My.MyProject.Forms.TorreRioClass.subRedraw(ref modPublicDeclarations.tbpBotPose);
                }
            }
            catch (Exception ex)
            {
                // Exceptions are only logged in red to the debug form, and the loop is not
                // restarted.
                Color colLog = Color.Red;
                string strLog = " EXCEPTION in chkContinuous_CheckedChanged";
                TorreRio.My.MyProject.Forms.frmDebug.subWriteLogs(ref colLog, ref strLog);
            }
        }


        /// <summary>
        /// Set while a tick is being handled, so a tick that arrives during a slow reconnect
        /// returns at once instead of starting a second connect.
        /// </summary>
        private bool boolWatchdogInProgress;
        /// <summary>
        /// Set when the accelerometer distance is zeroed during initialization. It is not read in
        /// the code shown here.
        /// </summary>
        private DateTime timeAccelerometerDistanceUpdated;

        /// <summary>
        /// On each tick it reports the sensor status, then starts initialization only when none is
        /// running, no shutdown is in progress and the sensor is not marked connected. Example: if
        /// the sensor is unplugged and the connected flag goes false, the next tick, within 5 s,
        /// calls ftnKinectInitializeTop.
        /// </summary>
        public void timerKinectWatchdog_Tick(object sender, EventArgs e)
        {
            try
            {
                if (!boolWatchdogInProgress)
                {
                    boolWatchdogInProgress = true;
                    subReportSensorStatus();
                    // The non-short-circuit | is used on three bools, so all three are read, and
                    // the result is the same as with ||.
                    if (!(boolKinectInitializationInProgress | modPublicDeclarations.boolShutDown | modPublicDeclarations.boolKinectConnected))
                    {
                        modPublicDeclarations.boolKinectConnected = false;
                        ftnKinectInitializeTop();                            
                    }
                    // The guard is released only after the whole connect sequence returns, because
                    // all of it runs on the timer's UI-thread tick.
                    boolWatchdogInProgress = false;
                }
            }
            catch (Exception ex)
            {
                // The guard must be released here as well; otherwise one exception would make
                // every later tick skip its work for good.
                boolWatchdogInProgress = false;
                // Sets the timer enabled again so that the watchdog keeps ticking after an
                // exception.
                timerKinectWatchdog.Enabled = true;
                Color colLog = Color.Red;
                string strLog = " EXCEPTION in timerKinectWatchdog_Tick";
                TorreRio.My.MyProject.Forms.frmDebug.subWriteLogs(ref colLog, ref strLog);
            }
        }

        private Stream audioStream;
        /// <summary>
        /// True while ftnKinectInitializeTop runs. Both the watchdog and ftnKinectInitializeTop
        /// check it, so only one connect sequence runs at a time.
        /// </summary>
        private bool boolKinectInitializationInProgress;
        /// <summary>
        /// Returns false at once when an initialization is already running or shutdown has begun.
        /// Otherwise, if the sensor is not connected, it connects, starts the sensor, enables
        /// depth, zeroes the accelerometer distance and takes the current average as the new
        /// offset. It returns the shared connected flag, not the start result, so a sensor that
        /// connects but fails to start still returns true. If an exception escapes, the guard is
        /// cleared and whatever value has been set so far is returned.
        /// </summary>
        public bool ftnKinectInitializeTop()
        {
            bool functionReturnValue = false;
            try
            {
                functionReturnValue = false;
                if (!(boolKinectInitializationInProgress | modPublicDeclarations.boolShutDown))
                {
                    boolKinectInitializationInProgress = true;
                    subReportSensorStatus();
                    // When the sensor is already connected, no connect step runs, and the call
                    // only reports status, returns true and may redraw.
                    if (!modPublicDeclarations.boolKinectConnected)
                    {
                        subConnectSensor();                            
                        // The sensor is started before subEnableDepthStream subscribes the frame
                        // handler and enables the depth stream.
                        functionReturnValue = ftnKinectRun();
                        subEnableDepthStream();
                        // The accumulated accelerometer distance is zeroed, and the current
                        // average becomes the new zero offset, so later readings are measured from
                        // the moment the sensor connected.
                        modPublicDeclarations.tv4AccelerometerDistance.W = 0;
                        modPublicDeclarations.tv4AccelerometerDistance.X = 0;
                        modPublicDeclarations.tv4AccelerometerDistance.Y = 0;
                        modPublicDeclarations.tv4AccelerometerDistance.Z = 0;
                        modPublicDeclarations.tv4AccelerometerOffset = modPublicDeclarations.tv4AccelerometerAverage;
                        timeAccelerometerDistanceUpdated = DateAndTime.Now;
                        subReportSensorStatus();
                    }
                    functionReturnValue = modPublicDeclarations.boolKinectConnected;
                    // The redraw is skipped while localization is running.
                    if (!modPublicDeclarations.boolLocalizationInProgress)
                    {
                        TorreRio.My.MyProject.Forms.TorreRioClass.subRedraw(ref modPublicDeclarations.tbpBotPose);
                    }
                }
                // Released outside the if block, so a call that was rejected because shutdown had
                // begun also leaves the flag false.
                boolKinectInitializationInProgress = false;
            }
            catch (Exception ex)
            {
                Color colLog = Color.Red;
                // Released in the handler too; otherwise a single exception would stop every later
                // watchdog tick from starting initialization.
                boolKinectInitializationInProgress = false;
                string strLog = " EXCEPTION in ftnKinectInitializeTop";
                TorreRio.My.MyProject.Forms.frmDebug.subWriteLogs(ref colLog, ref strLog);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Stops any current sensor and then selects the first sensor in the SDK's list whose
        /// status is Connected. After waiting for initialization to finish, it sets the shared
        /// connected flag from that sensor's status and shows "Operating." in green when it is
        /// connected.
        /// </summary>
        public void subConnectSensor()
        {
            try
            {
                // Stopping first also removes the depth-frame subscription from a running sensor
                // before a sensor is chosen again.
                ftnKinectStop();
                // If the sensor list is empty the loop body never runs, and K_Sensor keeps
                // whatever it held before this call.
                foreach (KinectSensor sensor in KinectSensor.KinectSensors)
                {
                    if (sensor.Status == KinectStatus.Connected)
                    {
                        modPublicDeclarations.K_Sensor = sensor;
                        break;
                    }
                    // Runs only for a sensor that is not connected. K_Sensor is cleared, and a
                    // later connected sensor in the list can still replace the null. Example: with
                    // two sensors, the first initializing and the second connected, K_Sensor ends
                    // as the second.
                    modPublicDeclarations.K_Sensor = null;
                }

                ftnKinectWaitInitializing();
                if (modPublicDeclarations.K_Sensor is object)
                {
                    // The status is read again after the wait, so a sensor that has dropped out
                    // during the wait leaves the flag false.
                    modPublicDeclarations.boolKinectConnected = modPublicDeclarations.K_Sensor.Status == KinectStatus.Connected;

                    if (modPublicDeclarations.boolKinectConnected)
                        subUpdateStatusLabel1("Operating.", Color.Green);
                }
                else
                {
                    modPublicDeclarations.boolKinectConnected = false;
                }
            }
            catch (Exception ex)
            {
                Color colLog = Color.Red;
                string strLog = " EXCEPTION in subConnectSensor";
                TorreRio.My.MyProject.Forms.frmDebug.subWriteLogs(ref colLog, ref strLog);
            }
        }

        /// <summary>
        /// Returns true when there is no sensor or the sensor was already stopped, and false when a
        /// running sensor had to be stopped. The result is taken before Stop is called, so it
        /// reflects the state on entry.
        /// </summary>
        public bool ftnKinectStop()
        {
            bool functionReturnValue = false;
            try
            {
                functionReturnValue = true;
                if (modPublicDeclarations.K_Sensor is object)
                {
                    functionReturnValue = !modPublicDeclarations.K_Sensor.IsRunning;

                    if (modPublicDeclarations.K_Sensor.IsRunning)
                    {
                        subUpdateStatusLabel1("Stopping!", Color.Red);
                        // Pumps pending messages so that the "Stopping!" label can repaint before
                        // Stop runs on this thread.
                        Application.DoEvents();
                        modPublicDeclarations.K_Sensor.Stop();
                        // The only place where the frame handler is unsubscribed, and it runs only
                        // when the sensor was running.
                        modPublicDeclarations.K_Sensor.DepthFrameReady -= subGetKinectDepthData;
                    }
                }
            }
            catch (Exception ex)
            {
                Color colLog = Color.Red;
                string strLog = " EXCEPTION in ftnKinectStop";
                TorreRio.My.MyProject.Forms.frmDebug.subWriteLogs(ref colLog, ref strLog);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Turns the infrared emitter on and calls Start repeatedly until the sensor reports
        /// running, shutdown begins or one second has passed. It returns IsRunning at the end, so
        /// it is false when there is no sensor or the start timed out.
        /// </summary>
        public bool ftnKinectRun()
        {
            bool functionReturnValue = false;
            try
            {
                functionReturnValue = false;
                if (modPublicDeclarations.K_Sensor is object)
                {
                    modPublicDeclarations.K_Sensor.ForceInfraredEmitterOff = false;
                    subUpdateStatusLabel1("Kinect Starting!", Color.Red);
                    TorreRio.My.MyProject.Forms.TorreRioClass.subRedraw(ref modPublicDeclarations.tbpBotPose);
                    // The deadline is fixed at entry. With the 50 ms sleep this gives roughly
                    // twenty Start attempts before the loop gives up.
                    DateTime timeKinectStarting = DateAndTime.Now.AddMilliseconds(1000);
                    // The loop pumps messages and sleeps on the calling thread, so the UI stays
                    // responsive during the wait and the shutdown flag can still end the loop.
                    while (!(modPublicDeclarations.K_Sensor.IsRunning | modPublicDeclarations.boolShutDown | (DateTime.Compare(DateAndTime.Now, timeKinectStarting) > 0)))
                    {
                        modPublicDeclarations.K_Sensor.Start();
                        Application.DoEvents();
                        System.Threading.Thread.Sleep(50);
                    }

                    functionReturnValue = modPublicDeclarations.K_Sensor.IsRunning;
                    TorreRio.My.MyProject.Forms.TorreRioClass.subRedraw(ref modPublicDeclarations.tbpBotPose);
                }
            }
            catch (Exception ex)
            {
                Color colLog = Color.Red;
                string strLog = " EXCEPTION in ftnKinectRun";
                TorreRio.My.MyProject.Forms.frmDebug.subWriteLogs(ref colLog, ref strLog);
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Configures a sensor that has already been chosen: turns the emitter on, disables the
        /// colour stream, subscribes the depth handler, enables 640x480 depth at 30 fps with the
        /// default range and tilts to the default elevation.
        /// </summary>
        public void subEnableDepthStream()
        {
            try
            {
                if (modPublicDeclarations.K_Sensor is object)
                {
                    modPublicDeclarations.K_Sensor.ForceInfraredEmitterOff = false;
                    modPublicDeclarations.K_Sensor.ColorStream.Disable();
                    // Clears the busy flag before subscribing, so a flag left set by an earlier
                    // interrupted pass cannot block every new frame.
                    boolGetKinectDataRunning = false;                        
                    // Each call adds one more subscription, and the only removal is in
                    // ftnKinectStop when the sensor was running.
                    modPublicDeclarations.K_Sensor.DepthFrameReady += subGetKinectDepthData;
                    // 640x480 matches the 307200-element depthPixels buffer, which must hold a
                    // whole frame.
                    modPublicDeclarations.K_Sensor.DepthStream.Enable(DepthImageFormat.Resolution640x480Fps30);
                    modPublicDeclarations.K_Sensor.DepthStream.Range = DepthRange.Default;
                    // intDefaultElevation is cast to int, so any fractional part is dropped before
                    // the tilt angle is sent.
                    modPublicDeclarations.K_Sensor.ElevationAngle = (int)modPublicDeclarations.intDefaultElevation;
                }
            }
            catch (Exception ex)
            {
                Color colLog = Color.Red;
                string strLog = " EXCEPTION in subEnableDepthStream";
                TorreRio.My.MyProject.Forms.frmDebug.subWriteLogs(ref colLog, ref strLog);
            }
        }

        /// <summary>
        /// Raw depth per beam. Indexes 0 to 639 are written, so the last of the 641 entries is left
        /// at zero.
        /// </summary>
        private int[] intScanVectors = new int[641];
        /// <summary>
        /// The first pixel read. With a step of 1, the 640 samples read pixel indexes 205438 down
        /// to 204799.
        /// </summary>
        private const int intMiddleDepthSample = 205438;
        /// <summary>
        /// The stride between samples. The pixel offset is this factor times the sample index, so
        /// with 2 the samples 0, 2, ..., 638 would read down to index 205438 - 1276 = 204162.
        /// </summary>
        private const short constBeamsFactor = 1;
        /// <summary>
        /// 640 × 480 = 307200 pixels, one full frame at the resolution enabled in
        /// subEnableDepthStream.
        /// </summary>
        private DepthImagePixel[] depthPixels = new DepthImagePixel[307200];
        /// <summary>
        /// True while a frame is being converted. A frame that arrives meanwhile is dropped, not
        /// queued.
        /// </summary>
        private bool boolGetKinectDataRunning;

        /// <summary>
        /// Converts one depth frame into range readings. It copies the frame's pixels, takes 640
        /// depths from consecutive pixel indexes, multiplies each by its own calibration
        /// coefficient, converts the result to map units in trvScanVectors and then signals
        /// evntVectorsAreFresh.
        /// </summary>
        public void subGetKinectDepthData(object sender, DepthImageFrameReadyEventArgs e)
        {
            try
            {
                // The event is reset before the busy check, so code waiting on it blocks until a
                // pass that is not skipped sets it again.
                modPublicDeclarations.evntVectorsAreFresh.Reset();
                if (!boolGetKinectDataRunning)
                {
                    boolGetKinectDataRunning = true;
                    using (DepthImageFrame imageFrame = e.OpenDepthImageFrame())
                    {
                        if (imageFrame is object)
                        {
                            // Copying into the preallocated buffer avoids allocating 307200 pixels
                            // for every frame.
                            imageFrame.CopyDepthImagePixelDataTo(depthPixels);
                            short sample = 0;
                            do
                            {
                                // Depth is the SDK's per-pixel distance in millimetres, and 0 is
                                // stored unchanged when the sensor has no reading for that pixel.
                                intScanVectors[sample] = depthPixels[intMiddleDepthSample - constBeamsFactor * sample].Depth;
                                // Each beam has its own coefficient. Example: a raw depth of 1500
                                // with a coefficient of 0.1 gives sngRangeCm = 150.
                                float sngRangeCm = intScanVectors[sample] * modPublicDeclarations.sngKinectCalCoefficients[sample];
                                modPublicDeclarations.trvScanVectors[sample].sngRange = modUtilities.ftnCmToMapUnits(ref sngRangeCm);
                                // With a step of 1 the loop runs for samples 0 to 639. sample is a
                                // short and never goes past 639, so it cannot overflow.
                                sample += constBeamsFactor;
                            }
                            while (sample <= 639);
                            ((ImageFrame)imageFrame).Dispose();
                        }
                    }

                    // Set even when the frame has already been disposed and OpenDepthImageFrame
                    // returns null; in that case the vectors keep their previous values.
                    modPublicDeclarations.evntVectorsAreFresh.Set();
                    modUtilities.subDoEventsOnMainThread();
                    // The busy flag is released only after messages have been pumped, so a frame
                    // event raised during that pumping is dropped.
                    boolGetKinectDataRunning = false;
                }
            }
            catch (Exception ex)
            {
                // After an exception the busy flag is cleared but the freshness event is not set,
                // so waiters stay blocked until a later frame completes.
                boolGetKinectDataRunning = false;
                Color colLog = Color.Red;
                string strLog = " EXCEPTION in subGetKinectDepthData";
                TorreRio.My.MyProject.Forms.frmDebug.subWriteLogs(ref colLog, ref strLog);
            }
        }

        /// <summary>
        /// Delegate type for a status update that takes a text and a colour, the same arguments
        /// that are passed to subUpdateStatusLabel1.
        /// </summary>
        public delegate void DelegateUpdateLabel(string strNewText, Color colText);
    }
}
