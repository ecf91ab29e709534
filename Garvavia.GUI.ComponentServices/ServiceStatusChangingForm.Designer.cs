namespace Garvavia.GUI.ComponentServices
{
    partial class ServiceStatusChangingForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.MessageLabel = new System.Windows.Forms.Label();
            this.DummyProgressBar = new System.Windows.Forms.ProgressBar();
            this.ProgressDummyTimer = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // MessageLabel
            // 
            this.MessageLabel.AutoSize = true;
            this.MessageLabel.Location = new System.Drawing.Point(141, 9);
            this.MessageLabel.Name = "MessageLabel";
            this.MessageLabel.Size = new System.Drawing.Size(0, 13);
            this.MessageLabel.TabIndex = 0;
            this.MessageLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // DummyProgressBar
            // 
            this.DummyProgressBar.Location = new System.Drawing.Point(12, 42);
            this.DummyProgressBar.Name = "DummyProgressBar";
            this.DummyProgressBar.Size = new System.Drawing.Size(260, 23);
            this.DummyProgressBar.Step = 1;
            this.DummyProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.DummyProgressBar.TabIndex = 1;
            // 
            // ProgressDummyTimer
            // 
            this.ProgressDummyTimer.Tick += new System.EventHandler(this.ProgressDummyTimer_Tick);
            // 
            // ServiceStatusChangingForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(284, 73);
            this.ControlBox = false;
            this.Controls.Add(this.DummyProgressBar);
            this.Controls.Add(this.MessageLabel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ServiceStatusChangingForm";
            this.ShowIcon = false;
            this.TopMost = true;
            this.Load += new System.EventHandler(this.ServiceStatusChangingForm_Load);
            this.Shown += new System.EventHandler(this.ServiceStatusChangingForm_Shown);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Label MessageLabel;
        private System.Windows.Forms.ProgressBar DummyProgressBar;
        private System.Windows.Forms.Timer ProgressDummyTimer;
    }
}
