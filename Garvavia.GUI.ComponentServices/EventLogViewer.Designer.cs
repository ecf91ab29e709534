namespace Garvavia.GUI.ComponentServices
{
    partial class EventLogViewer
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            if (disposing)
                m_WatchedEventLog.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.EventDetailsRichTextBox = new System.Windows.Forms.RichTextBox();
            this.EventInfoListView = new System.Windows.Forms.ListView();
            this.MessageColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.DateColumnHeader = new System.Windows.Forms.ColumnHeader();
            this.EventLogBackgroundWorker = new System.ComponentModel.BackgroundWorker();
            this.SuspendLayout();
            // 
            // EventDetailsRichTextBox
            // 
            this.EventDetailsRichTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.EventDetailsRichTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.EventDetailsRichTextBox.Location = new System.Drawing.Point(217, 0);
            this.EventDetailsRichTextBox.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
            this.EventDetailsRichTextBox.Name = "EventDetailsRichTextBox";
            this.EventDetailsRichTextBox.ReadOnly = true;
            this.EventDetailsRichTextBox.Size = new System.Drawing.Size(157, 238);
            this.EventDetailsRichTextBox.TabIndex = 6;
            this.EventDetailsRichTextBox.Text = "";
            // 
            // EventInfoListView
            // 
            this.EventInfoListView.Alignment = System.Windows.Forms.ListViewAlignment.Left;
            this.EventInfoListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.MessageColumnHeader,
            this.DateColumnHeader});
            this.EventInfoListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.EventInfoListView.FullRowSelect = true;
            this.EventInfoListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.EventInfoListView.HideSelection = false;
            this.EventInfoListView.LabelWrap = false;
            this.EventInfoListView.Location = new System.Drawing.Point(0, 0);
            this.EventInfoListView.Margin = new System.Windows.Forms.Padding(0, 0, 5, 0);
            this.EventInfoListView.MultiSelect = false;
            this.EventInfoListView.Name = "EventInfoListView";
            this.EventInfoListView.Size = new System.Drawing.Size(374, 238);
            this.EventInfoListView.TabIndex = 5;
            this.EventInfoListView.UseCompatibleStateImageBehavior = false;
            this.EventInfoListView.View = System.Windows.Forms.View.Details;
            this.EventInfoListView.ItemSelectionChanged += new System.Windows.Forms.ListViewItemSelectionChangedEventHandler(this.EventInfoListView_ItemSelectionChanged);
            // 
            // MessageColumnHeader
            // 
            this.MessageColumnHeader.Text = "Message";
            this.MessageColumnHeader.Width = 116;
            // 
            // DateColumnHeader
            // 
            this.DateColumnHeader.Text = "Date";
            this.DateColumnHeader.Width = 87;
            // 
            // EventLogBackgroundWorker
            // 
            this.EventLogBackgroundWorker.DoWork += new System.ComponentModel.DoWorkEventHandler(this.EventLogBackgroundWorker_DoWork);
            // 
            // EventLogViewer
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Controls.Add(this.EventDetailsRichTextBox);
            this.Controls.Add(this.EventInfoListView);
            this.Name = "EventLogViewer";
            this.Size = new System.Drawing.Size(374, 238);
            this.Load += new System.EventHandler(this.EventLogViewer_Load);
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.RichTextBox EventDetailsRichTextBox;
        private System.Windows.Forms.ListView EventInfoListView;
        private System.Windows.Forms.ColumnHeader MessageColumnHeader;
        private System.ComponentModel.BackgroundWorker EventLogBackgroundWorker;
        private System.Windows.Forms.ColumnHeader DateColumnHeader;
    }
}
