using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Updater.My;
using Updater.My.Resources;

namespace Updater
{
    [DesignerGenerated]
    public partial class FrmUpdater : Form
    {
        private IContainer components;

        [AccessedThroughProperty("lblINFO")]
        private Label _lblINFO;

        [AccessedThroughProperty("txtINFO")]
        private TextBox _txtINFO;

        [AccessedThroughProperty("txtLogDuringOperation")]
        private TextBox _txtLogDuringOperation;

        [AccessedThroughProperty("txtErrorResults")]
        private TextBox _txtErrorResults;

        [AccessedThroughProperty("chkAccept")]
        private CheckBox _chkAccept;

        [AccessedThroughProperty("btnExit")]
        private Button _btnExit;

        [AccessedThroughProperty("btnUpdate")]
        private Button _btnUpdate;

        [AccessedThroughProperty("ProgressBar1")]
        private ProgressBar _ProgressBar1;

        [DebuggerNonUserCode]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && this.components != null)
                {
                    this.components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(FrmUpdater));
            this.lblINFO = new Label();
            this.txtINFO = new TextBox();
            this.txtLogDuringOperation = new TextBox();
            this.txtErrorResults = new TextBox();
            this.chkAccept = new CheckBox();
            this.btnExit = new Button();
            this.btnUpdate = new Button();
            this.ProgressBar1 = new ProgressBar();
            base.SuspendLayout();
            this.lblINFO.Anchor = (AnchorStyles.Top | AnchorStyles.Right);
            this.lblINFO.BackColor = Color.Transparent;
            this.lblINFO.Location = new Point(224, 5);
            this.lblINFO.Name = "lblINFO";
            this.lblINFO.Size = new Size(277, 16);
            this.lblINFO.TabIndex = 13;
            this.lblINFO.Text = "قبل از اجرای بروزرسانی نکات زیر را حتمآ بخوانید :";
            this.txtINFO.Anchor = (AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right);
            this.txtINFO.BackColor = SystemColors.Info;
            this.txtINFO.Location = new Point(163, 24);
            this.txtINFO.Multiline = true;
            this.txtINFO.Name = "txtINFO";
            this.txtINFO.ReadOnly = true;
            this.txtINFO.ScrollBars = ScrollBars.Vertical;
            this.txtINFO.Size = new Size(338, 120);
            this.txtINFO.TabIndex = 12;
            this.txtINFO.TabStop = false;
            this.txtLogDuringOperation.Anchor = (AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right);
            this.txtLogDuringOperation.BackColor = SystemColors.Info;
            this.txtLogDuringOperation.Location = new Point(163, 147);
            this.txtLogDuringOperation.Name = "txtLogDuringOperation";
            this.txtLogDuringOperation.ReadOnly = true;
            this.txtLogDuringOperation.ScrollBars = ScrollBars.Vertical;
            this.txtLogDuringOperation.Size = new Size(338, 21);
            this.txtLogDuringOperation.TabIndex = 15;
            this.txtLogDuringOperation.TabStop = false;
            this.txtLogDuringOperation.Visible = false;
            this.txtErrorResults.Anchor = (AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right);
            this.txtErrorResults.BackColor = SystemColors.Info;
            this.txtErrorResults.Location = new Point(163, 172);
            this.txtErrorResults.Multiline = true;
            this.txtErrorResults.Name = "txtErrorResults";
            this.txtErrorResults.ReadOnly = true;
            this.txtErrorResults.ScrollBars = ScrollBars.Vertical;
            this.txtErrorResults.Size = new Size(337, 109);
            this.txtErrorResults.TabIndex = 14;
            this.txtErrorResults.TabStop = false;
            this.txtErrorResults.Visible = false;
            this.chkAccept.AutoSize = true;
            this.chkAccept.BackColor = Color.Transparent;
            this.chkAccept.Location = new Point(337, 288);
            this.chkAccept.Name = "chkAccept";
            this.chkAccept.Size = new Size(166, 17);
            this.chkAccept.TabIndex = 18;
            this.chkAccept.Text = "موارد بالا را خواندم و انجام دادم";
            this.chkAccept.UseVisualStyleBackColor = false;
            this.btnExit.Anchor = (AnchorStyles.Bottom | AnchorStyles.Left);
            this.btnExit.BackColor = Color.Transparent;
            this.btnExit.Location = new Point(163, 286);
            this.btnExit.Name = "btnExit";
            this.btnExit.Size = new Size(74, 23);
            this.btnExit.TabIndex = 17;
            this.btnExit.Text = "خروج";
            this.btnExit.UseVisualStyleBackColor = false;
            this.btnUpdate.BackColor = Color.Transparent;
            this.btnUpdate.Enabled = false;
            this.btnUpdate.Location = new Point(243, 286);
            this.btnUpdate.Name = "btnUpdate";
            this.btnUpdate.Size = new Size(75, 23);
            this.btnUpdate.TabIndex = 16;
            this.btnUpdate.Text = "بروز رسانی";
            this.btnUpdate.UseVisualStyleBackColor = false;
            this.ProgressBar1.Anchor = (AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right);
            this.ProgressBar1.Location = new Point(163, 121);
            this.ProgressBar1.Name = "ProgressBar1";
            this.ProgressBar1.Size = new Size(337, 23);
            this.ProgressBar1.TabIndex = 19;
            this.ProgressBar1.Visible = false;
            base.AutoScaleDimensions = new SizeF(6f, 13f);
            base.AutoScaleMode = AutoScaleMode.Font;
            this.BackgroundImage = Resources.UpdaterPic;
            this.BackgroundImageLayout = ImageLayout.None;
            base.ClientSize = new Size(504, 311);
            base.Controls.Add(this.ProgressBar1);
            base.Controls.Add(this.chkAccept);
            base.Controls.Add(this.btnExit);
            base.Controls.Add(this.btnUpdate);
            base.Controls.Add(this.txtLogDuringOperation);
            base.Controls.Add(this.txtErrorResults);
            base.Controls.Add(this.lblINFO);
            base.Controls.Add(this.txtINFO);
            base.Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 178);
            base.FormBorderStyle = FormBorderStyle.FixedSingle;
            base.Icon = (Icon)resources.GetObject("$this.Icon");
            base.KeyPreview = true;
            base.MaximizeBox = false;
            base.Name = "FrmUpdater";
            base.RightToLeft = RightToLeft.Yes;
            base.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "بروز رسانی پایگاه داده";
            base.ResumeLayout(false);
            base.PerformLayout();
        }

        internal virtual Label lblINFO
        {
            get
            {
                return this._lblINFO;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._lblINFO = value;
            }
        }

        internal virtual TextBox txtINFO
        {
            get
            {
                return this._txtINFO;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._txtINFO = value;
            }
        }

        internal virtual TextBox txtLogDuringOperation
        {
            get
            {
                return this._txtLogDuringOperation;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._txtLogDuringOperation = value;
            }
        }

        internal virtual TextBox txtErrorResults
        {
            get
            {
                return this._txtErrorResults;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._txtErrorResults = value;
            }
        }

        internal virtual CheckBox chkAccept
        {
            get
            {
                return this._chkAccept;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler value2 = this.chkAccept_CheckedChanged;
                CheckBox checkBox = this._chkAccept;
                if (checkBox != null)
                {
                    checkBox.CheckedChanged -= value2;
                }
                this._chkAccept = value;
                checkBox = this._chkAccept;
                if (checkBox != null)
                {
                    checkBox.CheckedChanged += value2;
                }
            }
        }

        internal virtual Button btnExit
        {
            get
            {
                return this._btnExit;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler value2 = this.btnExit_Click;
                Button button = this._btnExit;
                if (button != null)
                {
                    button.Click -= value2;
                }
                this._btnExit = value;
                button = this._btnExit;
                if (button != null)
                {
                    button.Click += value2;
                }
            }
        }

        internal virtual Button btnUpdate
        {
            get
            {
                return this._btnUpdate;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler value2 = this.btnUpdate_Click;
                Button button = this._btnUpdate;
                if (button != null)
                {
                    button.Click -= value2;
                }
                this._btnUpdate = value;
                button = this._btnUpdate;
                if (button != null)
                {
                    button.Click += value2;
                }
            }
        }

        internal virtual ProgressBar ProgressBar1
        {
            get
            {
                return this._ProgressBar1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._ProgressBar1 = value;
            }
        }
    }
}
