/*
 * Shows a small progress window. Callers set the bar through Percent. The Cancel button only
 * raises a flag that callers read through Canceled; clicking it does not close the window or stop
 * any work by itself.
 */
using System;
using System.Windows.Forms;

namespace CSSamplePI
{
    /// <summary>
    /// Modeless progress window shown during calibration: a progress bar and a Cancel button.
    /// </summary>
    public class ProgressDialog : Form
    {
        private Button CancelBtn;
        private ProgressBar progressBar;
        private bool m_cancelButtonPressed = false;

        public ProgressDialog()
        {
            InitializeComponent();
        }

        public uint Percent
        {
            get { return Convert.ToUInt32(progressBar.Value); }
            // Values outside the bar's range, 0 to 100 by default, raise ArgumentOutOfRangeException.
            set { progressBar.Value = Convert.ToInt32(value); }
        }

        /// <summary>
        /// True once Cancel was clicked; callers poll it.
        /// </summary>
        public bool Canceled
        {
            get { return m_cancelButtonPressed; }
        }

        private void CancelBtn_Click(object sender, EventArgs e)
        {
            // The flag is never cleared, so once set it stays true for the dialog's life.
            m_cancelButtonPressed = true;
        }

        private void InitializeComponent()
        {
            this.CancelBtn = new System.Windows.Forms.Button();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.SuspendLayout();
            // 
            // CancelBtn
            // 
            this.CancelBtn.Location = new System.Drawing.Point(73, 65);
            this.CancelBtn.Name = "CancelBtn";
            this.CancelBtn.Size = new System.Drawing.Size(75, 23);
            this.CancelBtn.TabIndex = 4;
            this.CancelBtn.Text = "Cancel";
            this.CancelBtn.UseVisualStyleBackColor = true;
            this.CancelBtn.Click += new System.EventHandler(this.CancelBtn_Click);
            // 
            // progressBar
            // 
            this.progressBar.Location = new System.Drawing.Point(33, 23);
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new System.Drawing.Size(154, 23);
            this.progressBar.Step = 1;
            this.progressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.progressBar.TabIndex = 3;
            // 
            // ProgressDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(220, 100);
            this.Controls.Add(this.CancelBtn);
            this.Controls.Add(this.progressBar);
            this.Name = "ProgressDialog";
            this.Text = "Progress";
            this.ResumeLayout(false);
        }
    }
}
