namespace TalsaTix
{
    partial class StartupForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if ( disposing && ( components != null ) )
            {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager( typeof( StartupForm ) );
            System.Windows.Forms.ListViewItem listViewItem1 = new System.Windows.Forms.ListViewItem( new string[] {
            "Start Service"}, 0, System.Drawing.Color.Empty, System.Drawing.Color.Empty, new System.Drawing.Font( "Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ( ( byte )( 0 ) ) ) );
            System.Windows.Forms.ListViewItem listViewItem2 = new System.Windows.Forms.ListViewItem( new string[] {
            "Stop Service"}, 1, System.Drawing.Color.Empty, System.Drawing.Color.Empty, new System.Drawing.Font( "Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ( ( byte )( 0 ) ) ) );
            System.Windows.Forms.ListViewItem listViewItem3 = new System.Windows.Forms.ListViewItem( new string[] {
            "Restart Service"}, 2, System.Drawing.Color.Empty, System.Drawing.Color.Empty, new System.Drawing.Font( "Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ( ( byte )( 0 ) ) ) );
            this.iconSet = new System.Windows.Forms.ImageList( this.components );
            this.StartStopList = new System.Windows.Forms.ListView();
            this.bitmapSet = new System.Windows.Forms.ImageList( this.components );
            this.MainTabControl = new System.Windows.Forms.TabControl();
            this.CheckedOutTab = new System.Windows.Forms.TabPage();
            this.CheckedOutView = new System.Windows.Forms.ListView();
            this.ProductColumn = new System.Windows.Forms.ColumnHeader();
            this.PCColumn = new System.Windows.Forms.ColumnHeader();
            this.UserColumn = new System.Windows.Forms.ColumnHeader();
            this.LicenseTab = new System.Windows.Forms.TabPage();
            this.LicenseList = new System.Windows.Forms.ListView();
            this.NameOfService = new System.Windows.Forms.ColumnHeader();
            this.L_Seats = new System.Windows.Forms.ColumnHeader();
            this.A_Seats = new System.Windows.Forms.ColumnHeader();
            this.LicenseNum = new System.Windows.Forms.ColumnHeader();
            this.AccessCode = new System.Windows.Forms.ColumnHeader();
            this.HistoryTab = new System.Windows.Forms.TabPage();
            this.HistoryView = new System.Windows.Forms.ListView();
            this.ActionColumn = new System.Windows.Forms.ColumnHeader();
            this.ProductColumnH = new System.Windows.Forms.ColumnHeader();
            this.PCColumnH = new System.Windows.Forms.ColumnHeader();
            this.UserColumnH = new System.Windows.Forms.ColumnHeader();
            this.DateTimeColumn = new System.Windows.Forms.ColumnHeader();
            this.TraceLogTab = new System.Windows.Forms.TabPage();
            this.LogBox = new Garvavia.GUI.TextFileBox();
            this.CodesTab = new System.Windows.Forms.TabPage();
            this.ValidateButton = new System.Windows.Forms.Button();
            this.ImportButton = new System.Windows.Forms.Button();
            this.MatchLabel = new System.Windows.Forms.Label();
            this.RegButton = new System.Windows.Forms.Button();
            this.AccLabel = new System.Windows.Forms.Label();
            this.SerLabel = new System.Windows.Forms.Label();
            this.FoundLabel = new System.Windows.Forms.Label();
            this.MustMatchLabel = new System.Windows.Forms.Label();
            this.SecurityTab = new System.Windows.Forms.TabPage();
            this.label1 = new System.Windows.Forms.Label();
            this.IPLabel = new System.Windows.Forms.Label();
            this.PortBox = new System.Windows.Forms.TextBox();
            this.IPBox = new System.Windows.Forms.TextBox();
            this.PortRadio = new System.Windows.Forms.RadioButton();
            this.WGRadio = new System.Windows.Forms.RadioButton();
            this.DomainRadio = new System.Windows.Forms.RadioButton();
            this.GarvaviaFLMBox = new System.Windows.Forms.CheckedListBox();
            this.ConfigApplyButton = new System.Windows.Forms.Button();
            this.UserChecklist = new System.Windows.Forms.CheckedListBox();
            this.COProduct = new System.Windows.Forms.ColumnHeader();
            this.COPC = new System.Windows.Forms.ColumnHeader();
            this.COUser = new System.Windows.Forms.ColumnHeader();
            this.COIP = new System.Windows.Forms.ColumnHeader();
            this.StatusBox = new System.Windows.Forms.PictureBox();
            this.StatusLabel = new System.Windows.Forms.Label();
            this.DaysStatus = new System.Windows.Forms.StatusStrip();
            this.DaysLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.HelpItem = new System.Windows.Forms.ToolStripMenuItem();
            this.aboutGarvaviaFLMToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.traceLogToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.actionsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.refreshDaysRemainingToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.upgradeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.historyFilterToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.last7DaysToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.last30DaysToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.last90DaysToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.axLicenseAPI = new AxLicenseControlLib.AxLicenseActiveXControl();
            this.MainTabControl.SuspendLayout();
            this.CheckedOutTab.SuspendLayout();
            this.LicenseTab.SuspendLayout();
            this.HistoryTab.SuspendLayout();
            this.TraceLogTab.SuspendLayout();
            this.CodesTab.SuspendLayout();
            this.SecurityTab.SuspendLayout();
            ( ( System.ComponentModel.ISupportInitialize )( this.StatusBox ) ).BeginInit();
            this.DaysStatus.SuspendLayout();
            this.menuStrip1.SuspendLayout();
            ( ( System.ComponentModel.ISupportInitialize )( this.axLicenseAPI ) ).BeginInit();
            this.SuspendLayout();
            // 
            // iconSet
            // 
            this.iconSet.ImageStream = ( ( System.Windows.Forms.ImageListStreamer )( resources.GetObject( "iconSet.ImageStream" ) ) );
            this.iconSet.TransparentColor = System.Drawing.Color.Transparent;
            this.iconSet.Images.SetKeyName( 0, "256 DRABEREL Running State 256.ico" );
            this.iconSet.Images.SetKeyName( 1, "256 DRABEREL Stopped State 256.ico" );
            this.iconSet.Images.SetKeyName( 2, "256 DRABEREL Waiting State 256.ico" );
            // 
            // StartStopList
            // 
            this.StartStopList.Activation = System.Windows.Forms.ItemActivation.OneClick;
            this.StartStopList.Alignment = System.Windows.Forms.ListViewAlignment.Default;
            this.StartStopList.AutoArrange = false;
            this.StartStopList.BackColor = System.Drawing.Color.White;
            this.StartStopList.FullRowSelect = true;
            this.StartStopList.HideSelection = false;
            listViewItem1.Tag = "StartService";
            listViewItem2.Tag = "StopService";
            listViewItem3.Tag = "RestartService";
            this.StartStopList.Items.AddRange( new System.Windows.Forms.ListViewItem[] {
            listViewItem1,
            listViewItem2,
            listViewItem3} );
            this.StartStopList.LabelWrap = false;
            this.StartStopList.Location = new System.Drawing.Point( 0, 39 );
            this.StartStopList.MultiSelect = false;
            this.StartStopList.Name = "StartStopList";
            this.StartStopList.OwnerDraw = true;
            this.StartStopList.Size = new System.Drawing.Size( 280, 248 );
            this.StartStopList.SmallImageList = this.bitmapSet;
            this.StartStopList.TabIndex = 0;
            this.StartStopList.TileSize = new System.Drawing.Size( 64, 64 );
            this.StartStopList.UseCompatibleStateImageBehavior = false;
            this.StartStopList.View = System.Windows.Forms.View.SmallIcon;
            this.StartStopList.DrawItem += new System.Windows.Forms.DrawListViewItemEventHandler( this.StartStopList_DrawItem );
            this.StartStopList.Click += new System.EventHandler( this.StartStopList_Click );
            // 
            // bitmapSet
            // 
            this.bitmapSet.ImageStream = ( ( System.Windows.Forms.ImageListStreamer )( resources.GetObject( "bitmapSet.ImageStream" ) ) );
            this.bitmapSet.TransparentColor = System.Drawing.Color.Transparent;
            this.bitmapSet.Images.SetKeyName( 0, "DRABEREL Start 64.bmp" );
            this.bitmapSet.Images.SetKeyName( 1, "DRABEREL Stop 64.bmp" );
            this.bitmapSet.Images.SetKeyName( 2, "DRABEREL Restart 64.bmp" );
            this.bitmapSet.Images.SetKeyName( 3, "DRABEREL Start Grey 64.bmp" );
            this.bitmapSet.Images.SetKeyName( 4, "DRABEREL Stop Grey 64.bmp" );
            this.bitmapSet.Images.SetKeyName( 5, "DRABEREL Restart Grey 64.bmp" );
            // 
            // MainTabControl
            // 
            this.MainTabControl.Anchor = ( ( System.Windows.Forms.AnchorStyles )( ( ( ( System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom )
            | System.Windows.Forms.AnchorStyles.Left )
            | System.Windows.Forms.AnchorStyles.Right ) ) );
            this.MainTabControl.Controls.Add( this.CheckedOutTab );
            this.MainTabControl.Controls.Add( this.LicenseTab );
            this.MainTabControl.Controls.Add( this.HistoryTab );
            this.MainTabControl.Controls.Add( this.TraceLogTab );
            this.MainTabControl.Controls.Add( this.CodesTab );
            this.MainTabControl.Controls.Add( this.SecurityTab );
            this.MainTabControl.Location = new System.Drawing.Point( 281, 39 );
            this.MainTabControl.Name = "MainTabControl";
            this.MainTabControl.SelectedIndex = 0;
            this.MainTabControl.Size = new System.Drawing.Size( 665, 375 );
            this.MainTabControl.TabIndex = 2;
            this.MainTabControl.SelectedIndexChanged += new System.EventHandler( this.MainTabControl_SelectedIndexChanged );
            // 
            // CheckedOutTab
            // 
            this.CheckedOutTab.Controls.Add( this.CheckedOutView );
            this.CheckedOutTab.Location = new System.Drawing.Point( 4, 25 );
            this.CheckedOutTab.Name = "CheckedOutTab";
            this.CheckedOutTab.Padding = new System.Windows.Forms.Padding( 3 );
            this.CheckedOutTab.Size = new System.Drawing.Size( 657, 346 );
            this.CheckedOutTab.TabIndex = 4;
            this.CheckedOutTab.Text = "Checked Out";
            this.CheckedOutTab.UseVisualStyleBackColor = true;
            // 
            // CheckedOutView
            // 
            this.CheckedOutView.Columns.AddRange( new System.Windows.Forms.ColumnHeader[] {
            this.ProductColumn,
            this.PCColumn,
            this.UserColumn} );
            this.CheckedOutView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.CheckedOutView.GridLines = true;
            this.CheckedOutView.HideSelection = false;
            this.CheckedOutView.Location = new System.Drawing.Point( 3, 3 );
            this.CheckedOutView.Name = "CheckedOutView";
            this.CheckedOutView.Size = new System.Drawing.Size( 651, 340 );
            this.CheckedOutView.TabIndex = 2;
            this.CheckedOutView.UseCompatibleStateImageBehavior = false;
            this.CheckedOutView.View = System.Windows.Forms.View.Details;
            // 
            // ProductColumn
            // 
            this.ProductColumn.Text = "Product";
            this.ProductColumn.Width = 120;
            // 
            // PCColumn
            // 
            this.PCColumn.Text = "PC";
            this.PCColumn.Width = 120;
            // 
            // UserColumn
            // 
            this.UserColumn.Text = "User";
            this.UserColumn.Width = 120;
            // 
            // LicenseTab
            // 
            this.LicenseTab.Controls.Add( this.LicenseList );
            this.LicenseTab.Location = new System.Drawing.Point( 4, 25 );
            this.LicenseTab.Name = "LicenseTab";
            this.LicenseTab.Padding = new System.Windows.Forms.Padding( 3 );
            this.LicenseTab.Size = new System.Drawing.Size( 657, 346 );
            this.LicenseTab.TabIndex = 2;
            this.LicenseTab.Text = "Floating Licenses";
            this.LicenseTab.UseVisualStyleBackColor = true;
            // 
            // LicenseList
            // 
            this.LicenseList.Columns.AddRange( new System.Windows.Forms.ColumnHeader[] {
            this.NameOfService,
            this.L_Seats,
            this.A_Seats,
            this.LicenseNum,
            this.AccessCode} );
            this.LicenseList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.LicenseList.GridLines = true;
            this.LicenseList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.LicenseList.HideSelection = false;
            this.LicenseList.Location = new System.Drawing.Point( 3, 3 );
            this.LicenseList.MultiSelect = false;
            this.LicenseList.Name = "LicenseList";
            this.LicenseList.Size = new System.Drawing.Size( 651, 340 );
            this.LicenseList.TabIndex = 1;
            this.LicenseList.UseCompatibleStateImageBehavior = false;
            this.LicenseList.View = System.Windows.Forms.View.Details;
            // 
            // NameOfService
            // 
            this.NameOfService.Text = "Product";
            this.NameOfService.Width = 120;
            // 
            // L_Seats
            // 
            this.L_Seats.Text = "Licensed Seats";
            this.L_Seats.Width = 120;
            // 
            // A_Seats
            // 
            this.A_Seats.Text = "Active Seats";
            this.A_Seats.Width = 120;
            // 
            // LicenseNum
            // 
            this.LicenseNum.Text = "Serial Number";
            this.LicenseNum.Width = 120;
            // 
            // AccessCode
            // 
            this.AccessCode.Text = "Access Code";
            this.AccessCode.Width = 120;
            // 
            // HistoryTab
            // 
            this.HistoryTab.Controls.Add( this.HistoryView );
            this.HistoryTab.Location = new System.Drawing.Point( 4, 25 );
            this.HistoryTab.Name = "HistoryTab";
            this.HistoryTab.Padding = new System.Windows.Forms.Padding( 3 );
            this.HistoryTab.Size = new System.Drawing.Size( 657, 346 );
            this.HistoryTab.TabIndex = 5;
            this.HistoryTab.Text = "History";
            this.HistoryTab.UseVisualStyleBackColor = true;
            // 
            // HistoryView
            // 
            this.HistoryView.Columns.AddRange( new System.Windows.Forms.ColumnHeader[] {
            this.ActionColumn,
            this.ProductColumnH,
            this.PCColumnH,
            this.UserColumnH,
            this.DateTimeColumn} );
            this.HistoryView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.HistoryView.GridLines = true;
            this.HistoryView.HideSelection = false;
            this.HistoryView.Location = new System.Drawing.Point( 3, 3 );
            this.HistoryView.Name = "HistoryView";
            this.HistoryView.Size = new System.Drawing.Size( 651, 340 );
            this.HistoryView.TabIndex = 0;
            this.HistoryView.UseCompatibleStateImageBehavior = false;
            this.HistoryView.View = System.Windows.Forms.View.Details;
            // 
            // ActionColumn
            // 
            this.ActionColumn.Text = "Action Type";
            this.ActionColumn.Width = 120;
            // 
            // ProductColumnH
            // 
            this.ProductColumnH.Text = "Product";
            this.ProductColumnH.Width = 120;
            // 
            // PCColumnH
            // 
            this.PCColumnH.Text = "PC";
            this.PCColumnH.Width = 120;
            // 
            // UserColumnH
            // 
            this.UserColumnH.Text = "User";
            this.UserColumnH.Width = 120;
            // 
            // DateTimeColumn
            // 
            this.DateTimeColumn.Text = "Date/Time";
            this.DateTimeColumn.Width = 120;
            // 
            // TraceLogTab
            // 
            this.TraceLogTab.AutoScroll = true;
            this.TraceLogTab.Controls.Add( this.LogBox );
            this.TraceLogTab.Location = new System.Drawing.Point( 4, 25 );
            this.TraceLogTab.Name = "TraceLogTab";
            this.TraceLogTab.Padding = new System.Windows.Forms.Padding( 3 );
            this.TraceLogTab.Size = new System.Drawing.Size( 657, 346 );
            this.TraceLogTab.TabIndex = 3;
            this.TraceLogTab.Text = "Trace Log";
            this.TraceLogTab.UseVisualStyleBackColor = true;
            // 
            // LogBox
            // 
            this.LogBox.Anchor = ( ( System.Windows.Forms.AnchorStyles )( ( System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left )
            | System.Windows.Forms.AnchorStyles.Right ) );
            this.LogBox.BytesToRead = 8192L;
            this.LogBox.FilePath = "C:\\Garvavia Software\\FLM\\Logs\\FLMLog.log";
            this.LogBox.LiveUpdate = false;
            this.LogBox.Location = new System.Drawing.Point( 3, 3 );
            this.LogBox.Margin = new System.Windows.Forms.Padding( 4 );
            this.LogBox.Name = "LogBox";
            this.LogBox.Size = new System.Drawing.Size( 528, 1700 );
            this.LogBox.TabIndex = 0;
            this.LogBox.UpdateTimeInMilliSecond = 10000;
            // 
            // CodesTab
            // 
            this.CodesTab.BackColor = System.Drawing.SystemColors.ControlLight;
            this.CodesTab.Controls.Add( this.ValidateButton );
            this.CodesTab.Controls.Add( this.ImportButton );
            this.CodesTab.Controls.Add( this.MatchLabel );
            this.CodesTab.Controls.Add( this.RegButton );
            this.CodesTab.Controls.Add( this.AccLabel );
            this.CodesTab.Controls.Add( this.SerLabel );
            this.CodesTab.Controls.Add( this.FoundLabel );
            this.CodesTab.Controls.Add( this.MustMatchLabel );
            this.CodesTab.Location = new System.Drawing.Point( 4, 25 );
            this.CodesTab.Name = "CodesTab";
            this.CodesTab.Padding = new System.Windows.Forms.Padding( 3 );
            this.CodesTab.Size = new System.Drawing.Size( 657, 346 );
            this.CodesTab.TabIndex = 6;
            this.CodesTab.Text = "FLM Registration Codes";
            // 
            // ValidateButton
            // 
            this.ValidateButton.BackColor = System.Drawing.SystemColors.Control;
            this.ValidateButton.Location = new System.Drawing.Point( 10, 166 );
            this.ValidateButton.Name = "ValidateButton";
            this.ValidateButton.Size = new System.Drawing.Size( 163, 29 );
            this.ValidateButton.TabIndex = 7;
            this.ValidateButton.Text = "Validate License File";
            this.ValidateButton.UseVisualStyleBackColor = false;
            this.ValidateButton.Click += new System.EventHandler( this.ValidateButton_Click );
            // 
            // ImportButton
            // 
            this.ImportButton.BackColor = System.Drawing.SystemColors.Control;
            this.ImportButton.Location = new System.Drawing.Point( 10, 131 );
            this.ImportButton.Name = "ImportButton";
            this.ImportButton.Size = new System.Drawing.Size( 163, 29 );
            this.ImportButton.TabIndex = 6;
            this.ImportButton.Text = "Import License File";
            this.ImportButton.UseVisualStyleBackColor = false;
            this.ImportButton.Click += new System.EventHandler( this.ImportButton_Click );
            // 
            // MatchLabel
            // 
            this.MatchLabel.AutoSize = true;
            this.MatchLabel.Location = new System.Drawing.Point( 13, 206 );
            this.MatchLabel.Name = "MatchLabel";
            this.MatchLabel.Size = new System.Drawing.Size( 139, 17 );
            this.MatchLabel.TabIndex = 5;
            this.MatchLabel.Text = "Current Registration:";
            // 
            // RegButton
            // 
            this.RegButton.BackColor = System.Drawing.SystemColors.Control;
            this.RegButton.Location = new System.Drawing.Point( 10, 229 );
            this.RegButton.Name = "RegButton";
            this.RegButton.Size = new System.Drawing.Size( 163, 29 );
            this.RegButton.TabIndex = 4;
            this.RegButton.Text = "Register or Upgrade";
            this.RegButton.UseVisualStyleBackColor = false;
            this.RegButton.Click += new System.EventHandler( this.RegButton_Click );
            // 
            // AccLabel
            // 
            this.AccLabel.AutoSize = true;
            this.AccLabel.Location = new System.Drawing.Point( 54, 97 );
            this.AccLabel.Name = "AccLabel";
            this.AccLabel.Size = new System.Drawing.Size( 98, 17 );
            this.AccLabel.TabIndex = 3;
            this.AccLabel.Text = "Access Code: ";
            // 
            // SerLabel
            // 
            this.SerLabel.AutoSize = true;
            this.SerLabel.Location = new System.Drawing.Point( 54, 71 );
            this.SerLabel.Name = "SerLabel";
            this.SerLabel.Size = new System.Drawing.Size( 106, 17 );
            this.SerLabel.TabIndex = 2;
            this.SerLabel.Text = "Serial Number: ";
            // 
            // FoundLabel
            // 
            this.FoundLabel.AutoSize = true;
            this.FoundLabel.Location = new System.Drawing.Point( 10, 43 );
            this.FoundLabel.Name = "FoundLabel";
            this.FoundLabel.Size = new System.Drawing.Size( 150, 17 );
            this.FoundLabel.TabIndex = 1;
            this.FoundLabel.Text = "License File not found!";
            // 
            // MustMatchLabel
            // 
            this.MustMatchLabel.AutoSize = true;
            this.MustMatchLabel.Location = new System.Drawing.Point( 7, 7 );
            this.MustMatchLabel.Name = "MustMatchLabel";
            this.MustMatchLabel.Size = new System.Drawing.Size( 641, 17 );
            this.MustMatchLabel.TabIndex = 0;
            this.MustMatchLabel.Text = "FLM 12 must be registered with the same Serial Number and Access Code found in you" +
                "r License file.";
            // 
            // SecurityTab
            // 
            this.SecurityTab.BackColor = System.Drawing.SystemColors.ControlLight;
            this.SecurityTab.Controls.Add( this.label1 );
            this.SecurityTab.Controls.Add( this.IPLabel );
            this.SecurityTab.Controls.Add( this.PortBox );
            this.SecurityTab.Controls.Add( this.IPBox );
            this.SecurityTab.Controls.Add( this.PortRadio );
            this.SecurityTab.Controls.Add( this.WGRadio );
            this.SecurityTab.Controls.Add( this.DomainRadio );
            this.SecurityTab.Controls.Add( this.GarvaviaFLMBox );
            this.SecurityTab.Controls.Add( this.ConfigApplyButton );
            this.SecurityTab.Controls.Add( this.UserChecklist );
            this.SecurityTab.Location = new System.Drawing.Point( 4, 25 );
            this.SecurityTab.Name = "SecurityTab";
            this.SecurityTab.Padding = new System.Windows.Forms.Padding( 3 );
            this.SecurityTab.Size = new System.Drawing.Size( 657, 346 );
            this.SecurityTab.TabIndex = 7;
            this.SecurityTab.Text = "Security (Advanced)";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point( 165, 305 );
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size( 34, 17 );
            this.label1.TabIndex = 12;
            this.label1.Text = "Port";
            // 
            // IPLabel
            // 
            this.IPLabel.AutoSize = true;
            this.IPLabel.Location = new System.Drawing.Point( 165, 277 );
            this.IPLabel.Name = "IPLabel";
            this.IPLabel.Size = new System.Drawing.Size( 63, 17 );
            this.IPLabel.TabIndex = 11;
            this.IPLabel.Text = "IP4 Filter";
            // 
            // PortBox
            // 
            this.PortBox.Location = new System.Drawing.Point( 38, 302 );
            this.PortBox.Name = "PortBox";
            this.PortBox.Size = new System.Drawing.Size( 121, 22 );
            this.PortBox.TabIndex = 10;
            this.PortBox.Text = "1024";
            // 
            // IPBox
            // 
            this.IPBox.Location = new System.Drawing.Point( 38, 274 );
            this.IPBox.Name = "IPBox";
            this.IPBox.Size = new System.Drawing.Size( 121, 22 );
            this.IPBox.TabIndex = 9;
            this.IPBox.Text = "0.0.0.0";
            // 
            // PortRadio
            // 
            this.PortRadio.AutoSize = true;
            this.PortRadio.Location = new System.Drawing.Point( 11, 247 );
            this.PortRadio.Name = "PortRadio";
            this.PortRadio.Size = new System.Drawing.Size( 72, 21 );
            this.PortRadio.TabIndex = 8;
            this.PortRadio.TabStop = true;
            this.PortRadio.Text = "TCP/IP";
            this.PortRadio.UseVisualStyleBackColor = true;
            this.PortRadio.CheckedChanged += new System.EventHandler( this.PortRadio_CheckedChanged );
            // 
            // WGRadio
            // 
            this.WGRadio.AutoSize = true;
            this.WGRadio.Location = new System.Drawing.Point( 11, 188 );
            this.WGRadio.Name = "WGRadio";
            this.WGRadio.Size = new System.Drawing.Size( 148, 21 );
            this.WGRadio.TabIndex = 7;
            this.WGRadio.TabStop = true;
            this.WGRadio.Text = "Workgroup - (P2P)";
            this.WGRadio.UseVisualStyleBackColor = true;
            this.WGRadio.CheckedChanged += new System.EventHandler( this.WGRadio_CheckedChanged );
            // 
            // DomainRadio
            // 
            this.DomainRadio.AutoSize = true;
            this.DomainRadio.Location = new System.Drawing.Point( 11, 43 );
            this.DomainRadio.Name = "DomainRadio";
            this.DomainRadio.Size = new System.Drawing.Size( 199, 21 );
            this.DomainRadio.TabIndex = 6;
            this.DomainRadio.TabStop = true;
            this.DomainRadio.Text = "Domain - (Active Directory)";
            this.DomainRadio.UseVisualStyleBackColor = true;
            this.DomainRadio.CheckedChanged += new System.EventHandler( this.DomainRadio_CheckedChanged );
            // 
            // GarvaviaFLMBox
            // 
            this.GarvaviaFLMBox.BackColor = System.Drawing.SystemColors.ControlLight;
            this.GarvaviaFLMBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.GarvaviaFLMBox.CheckOnClick = true;
            this.GarvaviaFLMBox.FormattingEnabled = true;
            this.GarvaviaFLMBox.Items.AddRange( new object[] {
            "GarvaviaFLM"} );
            this.GarvaviaFLMBox.Location = new System.Drawing.Point( 37, 219 );
            this.GarvaviaFLMBox.Name = "GarvaviaFLMBox";
            this.GarvaviaFLMBox.Size = new System.Drawing.Size( 120, 34 );
            this.GarvaviaFLMBox.TabIndex = 5;
            // 
            // ConfigApplyButton
            // 
            this.ConfigApplyButton.BackColor = System.Drawing.SystemColors.Control;
            this.ConfigApplyButton.Location = new System.Drawing.Point( 11, 6 );
            this.ConfigApplyButton.Name = "ConfigApplyButton";
            this.ConfigApplyButton.Size = new System.Drawing.Size( 148, 34 );
            this.ConfigApplyButton.TabIndex = 1;
            this.ConfigApplyButton.Text = "Apply All Changes";
            this.ConfigApplyButton.UseVisualStyleBackColor = false;
            this.ConfigApplyButton.Click += new System.EventHandler( this.ConfigApplyButton_Click );
            // 
            // UserChecklist
            // 
            this.UserChecklist.BackColor = System.Drawing.SystemColors.ControlLight;
            this.UserChecklist.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.UserChecklist.CheckOnClick = true;
            this.UserChecklist.FormattingEnabled = true;
            this.UserChecklist.Items.AddRange( new object[] {
            "Domain Users",
            "Domain Guests",
            "Authenticated Users",
            "This Organization",
            "Other Organization",
            "Everyone"} );
            this.UserChecklist.Location = new System.Drawing.Point( 37, 70 );
            this.UserChecklist.Margin = new System.Windows.Forms.Padding( 10 );
            this.UserChecklist.Name = "UserChecklist";
            this.UserChecklist.Size = new System.Drawing.Size( 187, 153 );
            this.UserChecklist.TabIndex = 0;
            // 
            // StatusBox
            // 
            this.StatusBox.BackColor = System.Drawing.Color.Transparent;
            this.StatusBox.Image = ( ( System.Drawing.Image )( resources.GetObject( "StatusBox.Image" ) ) );
            this.StatusBox.Location = new System.Drawing.Point( 12, 293 );
            this.StatusBox.Name = "StatusBox";
            this.StatusBox.Size = new System.Drawing.Size( 64, 64 );
            this.StatusBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.StatusBox.TabIndex = 3;
            this.StatusBox.TabStop = false;
            // 
            // StatusLabel
            // 
            this.StatusLabel.AutoSize = true;
            this.StatusLabel.Font = new System.Drawing.Font( "Microsoft Sans Serif", 12F );
            this.StatusLabel.Location = new System.Drawing.Point( 82, 311 );
            this.StatusLabel.Name = "StatusLabel";
            this.StatusLabel.Size = new System.Drawing.Size( 171, 25 );
            this.StatusLabel.TabIndex = 4;
            this.StatusLabel.Text = "Checking Status...";
            // 
            // DaysStatus
            // 
            this.DaysStatus.ImageScalingSize = new System.Drawing.Size( 20, 20 );
            this.DaysStatus.Items.AddRange( new System.Windows.Forms.ToolStripItem[] {
            this.DaysLabel} );
            this.DaysStatus.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow;
            this.DaysStatus.Location = new System.Drawing.Point( 0, 412 );
            this.DaysStatus.Name = "DaysStatus";
            this.DaysStatus.Size = new System.Drawing.Size( 958, 26 );
            this.DaysStatus.TabIndex = 5;
            // 
            // DaysLabel
            // 
            this.DaysLabel.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.DaysLabel.BorderStyle = System.Windows.Forms.Border3DStyle.RaisedInner;
            this.DaysLabel.Name = "DaysLabel";
            this.DaysLabel.Size = new System.Drawing.Size( 158, 20 );
            this.DaysLabel.Text = "Searching for License...";
            this.DaysLabel.ToolTipText = "Click to Refresh";
            // 
            // menuStrip1
            // 
            this.menuStrip1.ImageScalingSize = new System.Drawing.Size( 20, 20 );
            this.menuStrip1.Items.AddRange( new System.Windows.Forms.ToolStripItem[] {
            this.HelpItem,
            this.actionsToolStripMenuItem,
            this.historyFilterToolStripMenuItem} );
            this.menuStrip1.Location = new System.Drawing.Point( 0, 0 );
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Size = new System.Drawing.Size( 958, 30 );
            this.menuStrip1.TabIndex = 6;
            this.menuStrip1.Text = "menuStrip1";
            // 
            // HelpItem
            // 
            this.HelpItem.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.HelpItem.DropDownItems.AddRange( new System.Windows.Forms.ToolStripItem[] {
            this.aboutGarvaviaFLMToolStripMenuItem,
            this.traceLogToolStripMenuItem} );
            this.HelpItem.Name = "HelpItem";
            this.HelpItem.Size = new System.Drawing.Size( 55, 26 );
            this.HelpItem.Text = "Help";
            // 
            // aboutGarvaviaFLMToolStripMenuItem
            // 
            this.aboutGarvaviaFLMToolStripMenuItem.Name = "aboutGarvaviaFLMToolStripMenuItem";
            this.aboutGarvaviaFLMToolStripMenuItem.Size = new System.Drawing.Size( 234, 26 );
            this.aboutGarvaviaFLMToolStripMenuItem.Text = "About Garvavia FLM...";
            this.aboutGarvaviaFLMToolStripMenuItem.Click += new System.EventHandler( this.aboutGarvaviaFLMToolStripMenuItem_Click );
            // 
            // traceLogToolStripMenuItem
            // 
            this.traceLogToolStripMenuItem.CheckOnClick = true;
            this.traceLogToolStripMenuItem.Name = "traceLogToolStripMenuItem";
            this.traceLogToolStripMenuItem.Size = new System.Drawing.Size( 234, 26 );
            this.traceLogToolStripMenuItem.Text = "Trace Log";
            this.traceLogToolStripMenuItem.Click += new System.EventHandler( this.traceLogToolStripMenuItem_Click );
            // 
            // actionsToolStripMenuItem
            // 
            this.actionsToolStripMenuItem.DropDownItems.AddRange( new System.Windows.Forms.ToolStripItem[] {
            this.refreshDaysRemainingToolStripMenuItem,
            this.upgradeToolStripMenuItem} );
            this.actionsToolStripMenuItem.Name = "actionsToolStripMenuItem";
            this.actionsToolStripMenuItem.Size = new System.Drawing.Size( 75, 26 );
            this.actionsToolStripMenuItem.Text = "Options";
            // 
            // refreshDaysRemainingToolStripMenuItem
            // 
            this.refreshDaysRemainingToolStripMenuItem.Name = "refreshDaysRemainingToolStripMenuItem";
            this.refreshDaysRemainingToolStripMenuItem.Size = new System.Drawing.Size( 252, 26 );
            this.refreshDaysRemainingToolStripMenuItem.Text = "Refresh Days Remaining";
            this.refreshDaysRemainingToolStripMenuItem.Click += new System.EventHandler( this.refreshDaysRemainingToolStripMenuItem_Click );
            // 
            // upgradeToolStripMenuItem
            // 
            this.upgradeToolStripMenuItem.Name = "upgradeToolStripMenuItem";
            this.upgradeToolStripMenuItem.Size = new System.Drawing.Size( 252, 26 );
            this.upgradeToolStripMenuItem.Text = "Register or Upgrade...";
            this.upgradeToolStripMenuItem.Click += new System.EventHandler( this.upgradeToolStripMenuItem_Click );
            // 
            // historyFilterToolStripMenuItem
            // 
            this.historyFilterToolStripMenuItem.DropDownItems.AddRange( new System.Windows.Forms.ToolStripItem[] {
            this.last7DaysToolStripMenuItem,
            this.last30DaysToolStripMenuItem,
            this.last90DaysToolStripMenuItem} );
            this.historyFilterToolStripMenuItem.Name = "historyFilterToolStripMenuItem";
            this.historyFilterToolStripMenuItem.Size = new System.Drawing.Size( 107, 26 );
            this.historyFilterToolStripMenuItem.Text = "History Filter";
            // 
            // last7DaysToolStripMenuItem
            // 
            this.last7DaysToolStripMenuItem.Checked = true;
            this.last7DaysToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
            this.last7DaysToolStripMenuItem.Name = "last7DaysToolStripMenuItem";
            this.last7DaysToolStripMenuItem.Size = new System.Drawing.Size( 174, 26 );
            this.last7DaysToolStripMenuItem.Text = "Last 7 Days";
            this.last7DaysToolStripMenuItem.Click += new System.EventHandler( this.last7DaysToolStripMenuItem_Click );
            // 
            // last30DaysToolStripMenuItem
            // 
            this.last30DaysToolStripMenuItem.Name = "last30DaysToolStripMenuItem";
            this.last30DaysToolStripMenuItem.Size = new System.Drawing.Size( 174, 26 );
            this.last30DaysToolStripMenuItem.Text = "Last 30 Days";
            this.last30DaysToolStripMenuItem.Click += new System.EventHandler( this.last30DaysToolStripMenuItem_Click );
            // 
            // last90DaysToolStripMenuItem
            // 
            this.last90DaysToolStripMenuItem.Name = "last90DaysToolStripMenuItem";
            this.last90DaysToolStripMenuItem.Size = new System.Drawing.Size( 174, 26 );
            this.last90DaysToolStripMenuItem.Text = "Last 90 Days";
            this.last90DaysToolStripMenuItem.Click += new System.EventHandler( this.last90DaysToolStripMenuItem_Click );
            // 
            // axLicenseAPI
            // 
            this.axLicenseAPI.Enabled = true;
            this.axLicenseAPI.Location = new System.Drawing.Point( 13, 364 );
            this.axLicenseAPI.Name = "axLicenseAPI";
            this.axLicenseAPI.OcxState = ( ( System.Windows.Forms.AxHost.State )( resources.GetObject( "axLicenseAPI.OcxState" ) ) );
            this.axLicenseAPI.Size = new System.Drawing.Size( 100, 50 );
            this.axLicenseAPI.TabIndex = 7;
            this.axLicenseAPI.Visible = false;
            // 
            // StartupForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF( 8F, 16F );
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size( 958, 438 );
            this.Controls.Add( this.axLicenseAPI );
            this.Controls.Add( this.DaysStatus );
            this.Controls.Add( this.menuStrip1 );
            this.Controls.Add( this.StatusLabel );
            this.Controls.Add( this.StatusBox );
            this.Controls.Add( this.MainTabControl );
            this.Controls.Add( this.StartStopList );
            this.Icon = ( ( System.Drawing.Icon )( resources.GetObject( "$this.Icon" ) ) );
            this.MainMenuStrip = this.menuStrip1;
            this.Name = "StartupForm";
            this.Text = "Garvavia FLM Service Manager v12";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler( this.StartupForm_FormClosing );
            this.Load += new System.EventHandler( this.StartupForm_Load );
            this.MainTabControl.ResumeLayout( false );
            this.CheckedOutTab.ResumeLayout( false );
            this.LicenseTab.ResumeLayout( false );
            this.HistoryTab.ResumeLayout( false );
            this.TraceLogTab.ResumeLayout( false );
            this.CodesTab.ResumeLayout( false );
            this.CodesTab.PerformLayout();
            this.SecurityTab.ResumeLayout( false );
            this.SecurityTab.PerformLayout();
            ( ( System.ComponentModel.ISupportInitialize )( this.StatusBox ) ).EndInit();
            this.DaysStatus.ResumeLayout( false );
            this.DaysStatus.PerformLayout();
            this.menuStrip1.ResumeLayout( false );
            this.menuStrip1.PerformLayout();
            ( ( System.ComponentModel.ISupportInitialize )( this.axLicenseAPI ) ).EndInit();
            this.ResumeLayout( false );
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.ImageList iconSet;
        private System.Windows.Forms.ListView StartStopList;
        private System.Windows.Forms.TabControl MainTabControl;
        private System.Windows.Forms.TabPage LicenseTab;
        private System.Windows.Forms.ListView LicenseList;
        private System.Windows.Forms.ColumnHeader NameOfService;
        private System.Windows.Forms.ColumnHeader L_Seats;
        private System.Windows.Forms.ColumnHeader LicenseNum;
        private System.Windows.Forms.ColumnHeader AccessCode;
        private System.Windows.Forms.TabPage TraceLogTab;
        private Garvavia.GUI.TextFileBox LogBox;
        private System.Windows.Forms.PictureBox StatusBox;
        private System.Windows.Forms.Label StatusLabel;
        private System.Windows.Forms.StatusStrip DaysStatus;
        private System.Windows.Forms.ToolStripStatusLabel DaysLabel;
        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem HelpItem;
        private System.Windows.Forms.TabPage CheckedOutTab;
        private System.Windows.Forms.ColumnHeader COProduct;
        private System.Windows.Forms.ColumnHeader COPC;
        private System.Windows.Forms.ColumnHeader COUser;
        private System.Windows.Forms.ColumnHeader COIP;
        private System.Windows.Forms.ListView CheckedOutView;
        private System.Windows.Forms.ColumnHeader ProductColumn;
        private System.Windows.Forms.ColumnHeader PCColumn;
        private System.Windows.Forms.ColumnHeader UserColumn;
        private System.Windows.Forms.ToolStripMenuItem actionsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem refreshDaysRemainingToolStripMenuItem;
        private System.Windows.Forms.TabPage HistoryTab;
        private System.Windows.Forms.ListView HistoryView;
        private System.Windows.Forms.ColumnHeader ActionColumn;
        private System.Windows.Forms.ColumnHeader ProductColumnH;
        private System.Windows.Forms.ColumnHeader PCColumnH;
        private System.Windows.Forms.ColumnHeader UserColumnH;
        private System.Windows.Forms.ColumnHeader DateTimeColumn;
        private System.Windows.Forms.ToolStripMenuItem aboutGarvaviaFLMToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem upgradeToolStripMenuItem;
        private System.Windows.Forms.TabPage CodesTab;
        private System.Windows.Forms.Label MustMatchLabel;
        private System.Windows.Forms.Label FoundLabel;
        private System.Windows.Forms.Label AccLabel;
        private System.Windows.Forms.Label SerLabel;
        private System.Windows.Forms.Button RegButton;
        private System.Windows.Forms.ToolStripMenuItem historyFilterToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem last7DaysToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem last30DaysToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem last90DaysToolStripMenuItem;
        private System.Windows.Forms.Label MatchLabel;
        private System.Windows.Forms.Button ImportButton;
        private System.Windows.Forms.ImageList bitmapSet;
        private System.Windows.Forms.ToolStripMenuItem traceLogToolStripMenuItem;
        private AxLicenseControlLib.AxLicenseActiveXControl axLicenseAPI;
        private System.Windows.Forms.TabPage SecurityTab;
        private System.Windows.Forms.CheckedListBox UserChecklist;
        private System.Windows.Forms.Button ConfigApplyButton;
        private System.Windows.Forms.CheckedListBox GarvaviaFLMBox;
        private System.Windows.Forms.RadioButton PortRadio;
        private System.Windows.Forms.RadioButton WGRadio;
        private System.Windows.Forms.RadioButton DomainRadio;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label IPLabel;
        private System.Windows.Forms.TextBox PortBox;
        private System.Windows.Forms.TextBox IPBox;
        private System.Windows.Forms.Button ValidateButton;
        private System.Windows.Forms.ColumnHeader A_Seats;
    }
}
