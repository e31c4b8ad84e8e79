using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace Restore.UIControls
{
    public partial class RestoreUIControl
    {


        private void InitializeComponent()
        {
            this.components = new Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RestoreUIControl));
            this.HorzsplitContainer = new SplitContainer();
            this.VersplitContainer = new SplitContainer();
            this.tableLayoutLeft = new TableLayoutPanel();
            this.tableLayoutLeftBottom = new TableLayoutPanel();
            this.lblSearch = new Label();
            this.lblDate = new Label();
            this.lblBackupLocation = new Label();
            this.lblDtFrom = new Label();
            this.lblDtTo = new Label();
            this.txtSearchString = new TextBox();
            this.cmbBackupset = new ComboBox();
            this.cmbBackupLocation = new ComboBox();
            this.cmbDate = new ComboBox();
            this.dtpFrom = new DateTimePicker();
            this.dtpTo = new DateTimePicker();
            this.btnAdd = new Button();
            this.btnSearch = new Button();
            this.chkLatest = new CheckBox();
            this.lblbackupset = new Label();
            this.label1 = new Label();
            this.btnChange = new Button();
            this.txtRedirectLocation = new Label();
            this.chkShowPermission = new CheckBox();
            this.chkRestorePermissionFile = new CheckBox();
            this.label2 = new Label();
            this.tableLayoutRight = new TableLayoutPanel();
            this.txtHaveDiskLocation = new Label();
            this.lblHaveDiskLocation = new Label();
            this.tableLayoutRightBottom = new TableLayoutPanel();
            this.lblDBytesSelected2 = new Label();
            this.lblBytesSelected2 = new Label();
            this.btnRestore = new Button();
            this.btnCancel = new Button();
            this.lblDFilesSelected = new Label();
            this.lblFilesSelected = new Label();
            this.btnList = new Button();
            this.lblDBytesSelected = new Label();
            this.lblBytesSelected = new Label();
            this.tvwSelection = new TreeView();
            this.imlList = new ImageList(this.components);
            this.tabProgress = new TabControl();
            this.tabFileProgress = new TabPage();
            this.ProgressGLList = new GlacialComponents.Controls.GlacialList();
            this.tabRestoreProgress = new TabPage();
            this.RProgressGLList = new GlacialComponents.Controls.GlacialList();
            this.tabErrorProgress = new TabPage();
            this.EProgressGLList = new GlacialComponents.Controls.GlacialList();
            this.statusStrip1 = new StatusStrip();
            this.lblStatus = new ToolStripStatusLabel();
            this.lblRedirect = new ToolStripStatusLabel();
            this.lblRedirectAction = new ToolStripStatusLabel();
            this.tmrRestore = new Timer(this.components);
            this.fldrRestore = new FolderBrowserDialog();
            this.toolTip1 = new ToolTip(this.components);
            this.ftp1 = new Dart.PowerTCP.Ftp.Ftp(this.components);
            this.HorzsplitContainer.Panel1.SuspendLayout();
            this.HorzsplitContainer.Panel2.SuspendLayout();
            this.HorzsplitContainer.SuspendLayout();
            this.VersplitContainer.Panel1.SuspendLayout();
            this.VersplitContainer.Panel2.SuspendLayout();
            this.VersplitContainer.SuspendLayout();
            this.tableLayoutLeft.SuspendLayout();
            this.tableLayoutLeftBottom.SuspendLayout();
            this.tableLayoutRight.SuspendLayout();
            this.tableLayoutRightBottom.SuspendLayout();
            this.tabProgress.SuspendLayout();
            this.tabFileProgress.SuspendLayout();
            this.tabRestoreProgress.SuspendLayout();
            this.tabErrorProgress.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // HorzsplitContainer
            // 
            this.HorzsplitContainer.BackColor = System.Drawing.SystemColors.ControlLight;
            this.HorzsplitContainer.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.HorzsplitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.HorzsplitContainer.Location = new System.Drawing.Point(0, 0);
            this.HorzsplitContainer.Name = "HorzsplitContainer";
            this.HorzsplitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // HorzsplitContainer.Panel1
            // 
            this.HorzsplitContainer.Panel1.Controls.Add(this.VersplitContainer);
            // 
            // HorzsplitContainer.Panel2
            // 
            this.HorzsplitContainer.Panel2.Controls.Add(this.tabProgress);
            this.HorzsplitContainer.Panel2.Controls.Add(this.statusStrip1);
            this.HorzsplitContainer.Size = new System.Drawing.Size(715, 575);
            this.HorzsplitContainer.SplitterDistance = 410;
            this.HorzsplitContainer.TabIndex = 0;
            // 
            // VersplitContainer
            // 
            this.VersplitContainer.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.VersplitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.VersplitContainer.Location = new System.Drawing.Point(0, 0);
            this.VersplitContainer.Name = "VersplitContainer";
            // 
            // VersplitContainer.Panel1
            // 
            this.VersplitContainer.Panel1.Controls.Add(this.tableLayoutLeft);
            // 
            // VersplitContainer.Panel2
            // 
            this.VersplitContainer.Panel2.Controls.Add(this.tableLayoutRight);
            this.VersplitContainer.Size = new System.Drawing.Size(715, 410);
            this.VersplitContainer.SplitterDistance = 298;
            this.VersplitContainer.TabIndex = 0;
            // 
            // tableLayoutLeft
            // 
            this.tableLayoutLeft.BackColor = System.Drawing.SystemColors.ControlLight;
            this.tableLayoutLeft.ColumnCount = 1;
            this.tableLayoutLeft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutLeft.Controls.Add(this.tableLayoutLeftBottom, 0, 1);
            this.tableLayoutLeft.Controls.Add(this.label2, 0, 0);
            this.tableLayoutLeft.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutLeft.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutLeft.Name = "tableLayoutLeft";
            this.tableLayoutLeft.RowCount = 2;
            this.tableLayoutLeft.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.908115F));
            this.tableLayoutLeft.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 93.09189F));
            this.tableLayoutLeft.Size = new System.Drawing.Size(294, 406);
            this.tableLayoutLeft.TabIndex = 0;
            // 
            // tableLayoutLeftBottom
            // 
            this.tableLayoutLeftBottom.ColumnCount = 2;
            this.tableLayoutLeftBottom.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 44.79167F));
            this.tableLayoutLeftBottom.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 55.20833F));
            this.tableLayoutLeftBottom.Controls.Add(this.lblSearch, 0, 0);
            this.tableLayoutLeftBottom.Controls.Add(this.lblDate, 0, 3);
            this.tableLayoutLeftBottom.Controls.Add(this.lblBackupLocation, 0, 2);
            this.tableLayoutLeftBottom.Controls.Add(this.lblDtFrom, 0, 4);
            this.tableLayoutLeftBottom.Controls.Add(this.lblDtTo, 0, 5);
            this.tableLayoutLeftBottom.Controls.Add(this.txtSearchString, 1, 0);
            this.tableLayoutLeftBottom.Controls.Add(this.cmbBackupset, 1, 1);
            this.tableLayoutLeftBottom.Controls.Add(this.cmbBackupLocation, 1, 2);
            this.tableLayoutLeftBottom.Controls.Add(this.cmbDate, 1, 3);
            this.tableLayoutLeftBottom.Controls.Add(this.dtpFrom, 1, 4);
            this.tableLayoutLeftBottom.Controls.Add(this.dtpTo, 1, 5);
            this.tableLayoutLeftBottom.Controls.Add(this.btnAdd, 0, 9);
            this.tableLayoutLeftBottom.Controls.Add(this.btnSearch, 1, 9);
            this.tableLayoutLeftBottom.Controls.Add(this.chkLatest, 1, 6);
            this.tableLayoutLeftBottom.Controls.Add(this.lblbackupset, 0, 1);
            this.tableLayoutLeftBottom.Controls.Add(this.label1, 0, 10);
            this.tableLayoutLeftBottom.Controls.Add(this.btnChange, 1, 11);
            this.tableLayoutLeftBottom.Controls.Add(this.txtRedirectLocation, 1, 10);
            this.tableLayoutLeftBottom.Controls.Add(this.chkShowPermission, 1, 8);
            this.tableLayoutLeftBottom.Controls.Add(this.chkRestorePermissionFile, 1, 7);
            this.tableLayoutLeftBottom.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutLeftBottom.Location = new System.Drawing.Point(3, 31);
            this.tableLayoutLeftBottom.Name = "tableLayoutLeftBottom";
            this.tableLayoutLeftBottom.RowCount = 13;
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 22.05882F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 17.15686F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 31F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 15.68627F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.17647F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 15.10417F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.0625F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28F));
            this.tableLayoutLeftBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutLeftBottom.Size = new System.Drawing.Size(288, 372);
            this.tableLayoutLeftBottom.TabIndex = 3;
            this.tableLayoutLeftBottom.Paint += new System.Windows.Forms.PaintEventHandler(this.tableLayoutLeftBottom_Paint);
            // 
            // lblSearch
            // 
            this.lblSearch.AutoSize = true;
            this.lblSearch.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.lblSearch.Location = new System.Drawing.Point(3, 31);
            this.lblSearch.Name = "lblSearch";
            this.lblSearch.Size = new System.Drawing.Size(123, 13);
            this.lblSearch.TabIndex = 0;
            this.lblSearch.Text = "All or part of filename:";
            this.lblSearch.TextAlign = System.Drawing.ContentAlignment.TopRight;
            this.toolTip1.SetToolTip(this.lblSearch, "Search by file types (.doc;.xls) OR part of filename/foldername OR wildcard charac" +
        "ters (*letter.*). For all files, leave this field blank or type *.*");
            // 
            // lblDate
            // 
            this.lblDate.AutoSize = true;
            this.lblDate.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblDate.Location = new System.Drawing.Point(3, 109);
            this.lblDate.Name = "lblDate";
            this.lblDate.Size = new System.Drawing.Size(123, 31);
            this.lblDate.TabIndex = 2;
            this.lblDate.Text = "Date Search:";
            this.lblDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lblBackupLocation
            // 
            this.lblBackupLocation.AutoSize = true;
            this.lblBackupLocation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblBackupLocation.Location = new System.Drawing.Point(3, 78);
            this.lblBackupLocation.Name = "lblBackupLocation";
            this.lblBackupLocation.Size = new System.Drawing.Size(123, 31);
            this.lblBackupLocation.TabIndex = 3;
            this.lblBackupLocation.Text = "Backup Location:";
            this.lblBackupLocation.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lblDtFrom
            // 
            this.lblDtFrom.AutoSize = true;
            this.lblDtFrom.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblDtFrom.Location = new System.Drawing.Point(3, 140);
            this.lblDtFrom.Name = "lblDtFrom";
            this.lblDtFrom.Size = new System.Drawing.Size(123, 32);
            this.lblDtFrom.TabIndex = 3;
            this.lblDtFrom.Text = "Date From:";
            this.lblDtFrom.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lblDtTo
            // 
            this.lblDtTo.AutoSize = true;
            this.lblDtTo.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblDtTo.Location = new System.Drawing.Point(3, 172);
            this.lblDtTo.Name = "lblDtTo";
            this.lblDtTo.Size = new System.Drawing.Size(123, 30);
            this.lblDtTo.TabIndex = 4;
            this.lblDtTo.Text = "Date To:";
            this.lblDtTo.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // txtSearchString
            // 
            this.txtSearchString.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.txtSearchString.Location = new System.Drawing.Point(132, 21);
            this.txtSearchString.Name = "txtSearchString";
            this.txtSearchString.Size = new System.Drawing.Size(153, 20);
            this.txtSearchString.TabIndex = 1;
            this.txtSearchString.Text = "*.*";
            this.toolTip1.SetToolTip(this.txtSearchString, "Search by file types (.doc;.xls) OR part of filename/foldername OR wildcard charac" +
        "ters (*letter.*). For all files, leave this field blank or type *.*");
            // 
            // cmbBackupset
            // 
            this.cmbBackupset.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
            this.cmbBackupset.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems;
            this.cmbBackupset.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.cmbBackupset.FormattingEnabled = true;
            this.cmbBackupset.Location = new System.Drawing.Point(132, 54);
            this.cmbBackupset.Name = "cmbBackupset";
            this.cmbBackupset.Size = new System.Drawing.Size(153, 21);
            this.cmbBackupset.TabIndex = 2;
            this.toolTip1.SetToolTip(this.cmbBackupset, "Select Backup Set");
            this.cmbBackupset.SelectedIndexChanged += new System.EventHandler(this.cmbBackupset_SelectedIndexChanged);
            // 
            // cmbBackupLocation
            // 
            this.cmbBackupLocation.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
            this.cmbBackupLocation.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems;
            this.cmbBackupLocation.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.cmbBackupLocation.FormattingEnabled = true;
            this.cmbBackupLocation.Location = new System.Drawing.Point(132, 85);
            this.cmbBackupLocation.Name = "cmbBackupLocation";
            this.cmbBackupLocation.Size = new System.Drawing.Size(153, 21);
            this.cmbBackupLocation.TabIndex = 3;
            this.toolTip1.SetToolTip(this.cmbBackupLocation, "Select Backup Location");
            this.cmbBackupLocation.SelectedIndexChanged += new System.EventHandler(this.cmbBackupLocation_SelectedIndexChanged);
            // 
            // cmbDate
            // 
            this.cmbDate.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.cmbDate.FormattingEnabled = true;
            this.cmbDate.Location = new System.Drawing.Point(132, 116);
            this.cmbDate.Name = "cmbDate";
            this.cmbDate.Size = new System.Drawing.Size(153, 21);
            this.cmbDate.TabIndex = 4;
            this.toolTip1.SetToolTip(this.cmbDate, "Search by Date");
            this.cmbDate.SelectedIndexChanged += new System.EventHandler(this.cmbDate_SelectedIndexChanged);
            // 
            // dtpFrom
            // 
            this.dtpFrom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.dtpFrom.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtpFrom.Location = new System.Drawing.Point(132, 149);
            this.dtpFrom.Name = "dtpFrom";
            this.dtpFrom.Size = new System.Drawing.Size(153, 20);
            this.dtpFrom.TabIndex = 5;
            this.dtpFrom.Value = new System.DateTime(2009, 2, 20, 0, 0, 0, 0);
            // 
            // dtpTo
            // 
            this.dtpTo.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.dtpTo.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtpTo.Location = new System.Drawing.Point(132, 179);
            this.dtpTo.Name = "dtpTo";
            this.dtpTo.Size = new System.Drawing.Size(153, 20);
            this.dtpTo.TabIndex = 6;
            this.dtpTo.Value = new System.DateTime(2009, 2, 20, 0, 0, 0, 0);
            // 
            // btnAdd
            // 
            this.btnAdd.BackColor = System.Drawing.SystemColors.Menu;
            this.btnAdd.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.btnAdd.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnAdd.Location = new System.Drawing.Point(3, 281);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(123, 17);
            this.btnAdd.TabIndex = 12;
            this.btnAdd.Text = "Clear Search";
            this.btnAdd.UseVisualStyleBackColor = false;
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // btnSearch
            // 
            this.btnSearch.AutoEllipsis = true;
            this.btnSearch.BackColor = System.Drawing.SystemColors.Menu;
            this.btnSearch.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.btnSearch.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnSearch.Location = new System.Drawing.Point(132, 281);
            this.btnSearch.Name = "btnSearch";
            this.btnSearch.Size = new System.Drawing.Size(153, 17);
            this.btnSearch.TabIndex = 13;
            this.btnSearch.Text = "Search";
            this.btnSearch.UseVisualStyleBackColor = false;
            this.btnSearch.Click += new System.EventHandler(this.btnSearch_Click);
            // 
            // chkLatest
            // 
            this.chkLatest.AutoSize = true;
            this.chkLatest.Checked = true;
            this.chkLatest.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkLatest.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chkLatest.Font = new System.Drawing.Font("Microsoft Sans Serif", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkLatest.Location = new System.Drawing.Point(132, 205);
            this.chkLatest.Name = "chkLatest";
            this.chkLatest.Size = new System.Drawing.Size(153, 22);
            this.chkLatest.TabIndex = 10;
            this.chkLatest.Text = "Only Most Recent Version";
            this.chkLatest.TextAlign = System.Drawing.ContentAlignment.TopLeft;
            this.chkLatest.UseVisualStyleBackColor = true;
            this.chkLatest.CheckedChanged += new System.EventHandler(this.chkLatest_CheckedChanged);
            // 
            // lblbackupset
            // 
            this.lblbackupset.AutoSize = true;
            this.lblbackupset.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblbackupset.Location = new System.Drawing.Point(3, 44);
            this.lblbackupset.Name = "lblbackupset";
            this.lblbackupset.Size = new System.Drawing.Size(123, 34);
            this.lblbackupset.TabIndex = 1;
            this.lblbackupset.Text = "Backup Set:";
            this.lblbackupset.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 7F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(3, 308);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(123, 13);
            this.label1.TabIndex = 14;
            this.label1.Text = "Restore Location:";
            // 
            // btnChange
            // 
            this.btnChange.Dock = System.Windows.Forms.DockStyle.Top;
            this.btnChange.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnChange.Location = new System.Drawing.Point(132, 324);
            this.btnChange.Name = "btnChange";
            this.btnChange.Size = new System.Drawing.Size(153, 16);
            this.btnChange.TabIndex = 16;
            this.btnChange.Text = "Change Location";
            this.btnChange.UseVisualStyleBackColor = true;
            this.btnChange.Click += new System.EventHandler(this.btnChange_Click);
            // 
            // txtRedirectLocation
            // 
            this.txtRedirectLocation.AutoSize = true;
            this.txtRedirectLocation.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.txtRedirectLocation.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtRedirectLocation.Location = new System.Drawing.Point(132, 308);
            this.txtRedirectLocation.Name = "txtRedirectLocation";
            this.txtRedirectLocation.Size = new System.Drawing.Size(153, 13);
            this.txtRedirectLocation.TabIndex = 17;
            // 
            // chkShowPermission
            // 
            this.chkShowPermission.AutoSize = true;
            this.chkShowPermission.Location = new System.Drawing.Point(132, 257);
            this.chkShowPermission.Name = "chkShowPermission";
            this.chkShowPermission.Size = new System.Drawing.Size(136, 17);
            this.chkShowPermission.TabIndex = 19;
            this.chkShowPermission.Text = "Show Permission File(s)";
            this.chkShowPermission.UseVisualStyleBackColor = true;
            this.chkShowPermission.Visible = false;
            // 
            // chkRestorePermissionFile
            // 
            this.chkRestorePermissionFile.AutoSize = true;
            this.chkRestorePermissionFile.Location = new System.Drawing.Point(132, 233);
            this.chkRestorePermissionFile.Name = "chkRestorePermissionFile";
            this.chkRestorePermissionFile.Size = new System.Drawing.Size(152, 17);
            this.chkRestorePermissionFile.TabIndex = 18;
            this.chkRestorePermissionFile.Text = "Restore NTFS Permissions";
            this.chkRestorePermissionFile.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.chkRestorePermissionFile.UseVisualStyleBackColor = true;
            this.chkRestorePermissionFile.CheckedChanged += new System.EventHandler(this.chkRestorePermissionFile_CheckedChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.Location = new System.Drawing.Point(3, 11);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(288, 17);
            this.label2.TabIndex = 4;
            this.label2.Text = "Search for files to Restore";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // tableLayoutRight
            // 
            this.tableLayoutRight.AutoSize = true;
            this.tableLayoutRight.ColumnCount = 1;
            this.tableLayoutRight.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutRight.Controls.Add(this.txtHaveDiskLocation, 0, 3);
            this.tableLayoutRight.Controls.Add(this.lblHaveDiskLocation, 0, 2);
            this.tableLayoutRight.Controls.Add(this.tableLayoutRightBottom, 0, 1);
            this.tableLayoutRight.Controls.Add(this.tvwSelection, 0, 0);
            this.tableLayoutRight.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutRight.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutRight.Name = "tableLayoutRight";
            this.tableLayoutRight.RowCount = 4;
            this.tableLayoutRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 71.9764F));
            this.tableLayoutRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 28.0236F));
            this.tableLayoutRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutRight.Size = new System.Drawing.Size(409, 406);
            this.tableLayoutRight.TabIndex = 0;
            this.tableLayoutRight.Paint += new System.Windows.Forms.PaintEventHandler(this.tableLayoutRight_Paint);
            // 
            // txtHaveDiskLocation
            // 
            this.txtHaveDiskLocation.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.txtHaveDiskLocation.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtHaveDiskLocation.Location = new System.Drawing.Point(3, 385);
            this.txtHaveDiskLocation.Name = "txtHaveDiskLocation";
            this.txtHaveDiskLocation.Size = new System.Drawing.Size(403, 21);
            this.txtHaveDiskLocation.TabIndex = 28;
            this.txtHaveDiskLocation.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // lblHaveDiskLocation
            // 
            this.lblHaveDiskLocation.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblHaveDiskLocation.Font = new System.Drawing.Font("Microsoft Sans Serif", 7F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblHaveDiskLocation.Location = new System.Drawing.Point(3, 365);
            this.lblHaveDiskLocation.Name = "lblHaveDiskLocation";
            this.lblHaveDiskLocation.Size = new System.Drawing.Size(132, 20);
            this.lblHaveDiskLocation.TabIndex = 27;
            this.lblHaveDiskLocation.Text = "Have-a-Disk Location";
            // 
            // tableLayoutRightBottom
            // 
            this.tableLayoutRightBottom.BackColor = System.Drawing.SystemColors.ControlLight;
            this.tableLayoutRightBottom.ColumnCount = 3;
            this.tableLayoutRightBottom.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 41.95251F));
            this.tableLayoutRightBottom.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 24.53826F));
            this.tableLayoutRightBottom.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tableLayoutRightBottom.Controls.Add(this.lblDBytesSelected2, 0, 2);
            this.tableLayoutRightBottom.Controls.Add(this.lblBytesSelected2, 0, 2);
            this.tableLayoutRightBottom.Controls.Add(this.btnRestore, 0, 2);
            this.tableLayoutRightBottom.Controls.Add(this.lblDFilesSelected, 0, 0);
            this.tableLayoutRightBottom.Controls.Add(this.lblFilesSelected, 1, 0);
            this.tableLayoutRightBottom.Controls.Add(this.btnList, 2, 0);
            this.tableLayoutRightBottom.Controls.Add(this.lblDBytesSelected, 0, 1);
            this.tableLayoutRightBottom.Controls.Add(this.lblBytesSelected, 1, 1);
            this.tableLayoutRightBottom.Controls.Add(this.btnCancel, 2, 1);
            this.tableLayoutRightBottom.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutRightBottom.Location = new System.Drawing.Point(3, 266);
            this.tableLayoutRightBottom.Name = "tableLayoutRightBottom";
            this.tableLayoutRightBottom.RowCount = 3;
            this.tableLayoutRightBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 37.07865F));
            this.tableLayoutRightBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.8427F));
            this.tableLayoutRightBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 36.95652F));
            this.tableLayoutRightBottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutRightBottom.Size = new System.Drawing.Size(403, 96);
            this.tableLayoutRightBottom.TabIndex = 26;
            // 
            // lblDBytesSelected2
            // 
            this.lblDBytesSelected2.AutoSize = true;
            this.lblDBytesSelected2.Dock = System.Windows.Forms.DockStyle.Top;
            this.lblDBytesSelected2.Location = new System.Drawing.Point(3, 59);
            this.lblDBytesSelected2.Name = "lblDBytesSelected2";
            this.lblDBytesSelected2.Size = new System.Drawing.Size(163, 13);
            this.lblDBytesSelected2.TabIndex = 32;
            // 
            // lblBytesSelected2
            // 
            this.lblBytesSelected2.AutoSize = true;
            this.lblBytesSelected2.Dock = System.Windows.Forms.DockStyle.Top;
            this.lblBytesSelected2.Location = new System.Drawing.Point(172, 59);
            this.lblBytesSelected2.Name = "lblBytesSelected2";
            this.lblBytesSelected2.Size = new System.Drawing.Size(93, 13);
            this.lblBytesSelected2.TabIndex = 31;
            // 
            // btnRestore
            // 
            this.btnRestore.AutoEllipsis = true;
            this.btnRestore.BackColor = System.Drawing.SystemColors.Menu;
            this.btnRestore.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnRestore.Location = new System.Drawing.Point(271, 62);
            this.btnRestore.Name = "btnRestore";
            this.btnRestore.Size = new System.Drawing.Size(124, 27);
            this.btnRestore.TabIndex = 29;
            this.btnRestore.Text = "Start Restore";
            this.toolTip1.SetToolTip(this.btnRestore, "Click to start restoring files.");
            this.btnRestore.UseVisualStyleBackColor = false;
            this.btnRestore.Click += new System.EventHandler(this.btnRestore_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.BackColor = System.Drawing.SystemColors.Menu;
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(124, 21);
            this.btnCancel.TabIndex = 30;
            this.btnCancel.Text = "Cancel";
            this.toolTip1.SetToolTip(this.btnCancel, "Click to cancel the restore.");
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // lblDFilesSelected
            // 
            this.lblDFilesSelected.AutoSize = true;
            this.lblDFilesSelected.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.lblDFilesSelected.Location = new System.Drawing.Point(3, 22);
            this.lblDFilesSelected.Name = "lblDFilesSelected";
            this.lblDFilesSelected.Size = new System.Drawing.Size(163, 13);
            this.lblDFilesSelected.TabIndex = 21;
            this.lblDFilesSelected.Text = "Files Selected for Restore:";
            // 
            // lblFilesSelected
            // 
            this.lblFilesSelected.AutoSize = true;
            this.lblFilesSelected.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.lblFilesSelected.Location = new System.Drawing.Point(172, 22);
            this.lblFilesSelected.Name = "lblFilesSelected";
            this.lblFilesSelected.Size = new System.Drawing.Size(93, 13);
            this.lblFilesSelected.TabIndex = 22;
            // 
            // btnList
            // 
            this.btnList.AutoEllipsis = true;
            this.btnList.BackColor = System.Drawing.SystemColors.Menu;
            this.btnList.FlatAppearance.BorderColor = System.Drawing.Color.White;
            this.btnList.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White;
            this.btnList.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White;
            this.btnList.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnList.Location = new System.Drawing.Point(271, 3);
            this.btnList.Name = "btnList";
            this.btnList.Size = new System.Drawing.Size(124, 27);
            this.btnList.TabIndex = 8;
            this.btnList.Text = "Clear Search";
            this.btnList.UseVisualStyleBackColor = false;
            this.btnList.Visible = false;
            this.btnList.Click += new System.EventHandler(this.btnList_Click);
            // 
            // lblDBytesSelected
            // 
            this.lblDBytesSelected.AutoSize = true;
            this.lblDBytesSelected.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.lblDBytesSelected.Location = new System.Drawing.Point(3, 46);
            this.lblDBytesSelected.Name = "lblDBytesSelected";
            this.lblDBytesSelected.Size = new System.Drawing.Size(163, 13);
            this.lblDBytesSelected.TabIndex = 24;
            this.lblDBytesSelected.Text = "Bytes Selected for Restore:";
            // 
            // lblBytesSelected
            // 
            this.lblBytesSelected.AutoSize = true;
            this.lblBytesSelected.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.lblBytesSelected.Location = new System.Drawing.Point(172, 46);
            this.lblBytesSelected.Name = "lblBytesSelected";
            this.lblBytesSelected.Size = new System.Drawing.Size(93, 13);
            this.lblBytesSelected.TabIndex = 25;
            // 
            // tvwSelection
            // 
            this.tvwSelection.CheckBoxes = true;
            this.tvwSelection.Dock = System.Windows.Forms.DockStyle.Top;
            this.tvwSelection.ImageIndex = 0;
            this.tvwSelection.ImageList = this.imlList;
            this.tvwSelection.ItemHeight = 16;
            this.tvwSelection.Location = new System.Drawing.Point(3, 3);
            this.tvwSelection.Name = "tvwSelection";
            this.tvwSelection.SelectedImageIndex = 0;
            this.tvwSelection.Size = new System.Drawing.Size(403, 249);
            this.tvwSelection.TabIndex = 0;
            this.tvwSelection.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.tvwSelection_AfterCheck);
            this.tvwSelection.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.tvwSelection_AfterSelect);
            // 
            // imlList
            // 
            for (int i = 0; i < 15; i++)
                this.imlList.Images.Add((System.Drawing.Image)(resources.GetObject("imlList.Image" + i)));
            this.imlList.TransparentColor = System.Drawing.Color.Transparent;
            this.imlList.Images.SetKeyName(0, "");
            this.imlList.Images.SetKeyName(1, "");
            this.imlList.Images.SetKeyName(2, "");
            this.imlList.Images.SetKeyName(3, "");
            this.imlList.Images.SetKeyName(4, "");
            this.imlList.Images.SetKeyName(5, "");
            this.imlList.Images.SetKeyName(6, "");
            this.imlList.Images.SetKeyName(7, "");
            this.imlList.Images.SetKeyName(8, "");
            this.imlList.Images.SetKeyName(9, "");
            this.imlList.Images.SetKeyName(10, "");
            this.imlList.Images.SetKeyName(11, "");
            this.imlList.Images.SetKeyName(12, "file.jpg");
            this.imlList.Images.SetKeyName(13, "rbs.ico");
            this.imlList.Images.SetKeyName(14, "SPOffice16.ico");
            // 
            // tabProgress
            // 
            this.tabProgress.Alignment = System.Windows.Forms.TabAlignment.Bottom;
            this.tabProgress.Controls.Add(this.tabFileProgress);
            this.tabProgress.Controls.Add(this.tabRestoreProgress);
            this.tabProgress.Controls.Add(this.tabErrorProgress);
            this.tabProgress.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabProgress.Location = new System.Drawing.Point(0, 0);
            this.tabProgress.Name = "tabProgress";
            this.tabProgress.SelectedIndex = 0;
            this.tabProgress.Size = new System.Drawing.Size(711, 135);
            this.tabProgress.TabIndex = 1;
            // 
            // tabFileProgress
            // 
            this.tabFileProgress.Controls.Add(this.ProgressGLList);
            this.tabFileProgress.Location = new System.Drawing.Point(4, 4);
            this.tabFileProgress.Name = "tabFileProgress";
            this.tabFileProgress.Padding = new System.Windows.Forms.Padding(3);
            this.tabFileProgress.Size = new System.Drawing.Size(703, 109);
            this.tabFileProgress.TabIndex = 0;
            this.tabFileProgress.Text = "File Progress";
            this.tabFileProgress.UseVisualStyleBackColor = true;
            // 
            // ProgressGLList
            // 
            this.ProgressGLList.AllowColumnResize = true;
            this.ProgressGLList.AllowMultiselect = false;
            this.ProgressGLList.AlternateBackground = System.Drawing.Color.DarkGreen;
            this.ProgressGLList.AlternatingColors = false;
            this.ProgressGLList.AutoHeight = true;
            this.ProgressGLList.BackColor = System.Drawing.SystemColors.ControlLightLight;
            this.ProgressGLList.BackgroundStretchToFit = true;
            this.ProgressGLList.ControlStyle = GlacialComponents.Controls.GLControlStyles.Normal;
            this.ProgressGLList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ProgressGLList.FullRowSelect = true;
            this.ProgressGLList.GridColor = System.Drawing.Color.LightGray;
            this.ProgressGLList.GridLines = GlacialComponents.Controls.GLGridLines.gridBoth;
            this.ProgressGLList.GridLineStyle = GlacialComponents.Controls.GLGridLineStyles.gridSolid;
            this.ProgressGLList.GridTypes = GlacialComponents.Controls.GLGridTypes.gridOnExists;
            this.ProgressGLList.HeaderHeight = 22;
            this.ProgressGLList.HeaderVisible = true;
            this.ProgressGLList.HeaderWordWrap = false;
            this.ProgressGLList.HotColumnTracking = false;
            this.ProgressGLList.HotItemTracking = false;
            this.ProgressGLList.HotTrackingColor = System.Drawing.Color.LightGray;
            this.ProgressGLList.HoverEvents = false;
            this.ProgressGLList.HoverTime = 1;
            this.ProgressGLList.ImageList = null;
            this.ProgressGLList.ItemHeight = 18;
            this.ProgressGLList.ItemWordWrap = false;
            this.ProgressGLList.Location = new System.Drawing.Point(3, 3);
            this.ProgressGLList.Name = "ProgressGLList";
            this.ProgressGLList.Selectable = true;
            this.ProgressGLList.SelectedTextColor = System.Drawing.Color.White;
            this.ProgressGLList.SelectionColor = System.Drawing.Color.DarkBlue;
            this.ProgressGLList.ShowBorder = true;
            this.ProgressGLList.ShowFocusRect = false;
            this.ProgressGLList.Size = new System.Drawing.Size(697, 103);
            this.ProgressGLList.SortType = GlacialComponents.Controls.SortTypes.InsertionSort;
            this.ProgressGLList.SuperFlatHeaderColor = System.Drawing.Color.White;
            this.ProgressGLList.TabIndex = 1;
            this.ProgressGLList.Text = "glacialList1";
            this.ProgressGLList.Click += new System.EventHandler(this.ProgressGLList_Click);
            // 
            // tabRestoreProgress
            // 
            this.tabRestoreProgress.BackColor = System.Drawing.Color.Transparent;
            this.tabRestoreProgress.Controls.Add(this.RProgressGLList);
            this.tabRestoreProgress.Location = new System.Drawing.Point(4, 4);
            this.tabRestoreProgress.Name = "tabRestoreProgress";
            this.tabRestoreProgress.Padding = new System.Windows.Forms.Padding(3);
            this.tabRestoreProgress.Size = new System.Drawing.Size(703, 109);
            this.tabRestoreProgress.TabIndex = 1;
            this.tabRestoreProgress.Text = "Restore Progress";
            this.tabRestoreProgress.UseVisualStyleBackColor = true;
            // 
            // RProgressGLList
            // 
            this.RProgressGLList.AllowColumnResize = true;
            this.RProgressGLList.AllowMultiselect = false;
            this.RProgressGLList.AlternateBackground = System.Drawing.Color.DarkGreen;
            this.RProgressGLList.AlternatingColors = false;
            this.RProgressGLList.AutoHeight = true;
            this.RProgressGLList.BackColor = System.Drawing.SystemColors.ControlLightLight;
            this.RProgressGLList.BackgroundStretchToFit = true;
            this.RProgressGLList.ControlStyle = GlacialComponents.Controls.GLControlStyles.Normal;
            this.RProgressGLList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.RProgressGLList.FullRowSelect = true;
            this.RProgressGLList.GridColor = System.Drawing.Color.LightGray;
            this.RProgressGLList.GridLines = GlacialComponents.Controls.GLGridLines.gridBoth;
            this.RProgressGLList.GridLineStyle = GlacialComponents.Controls.GLGridLineStyles.gridSolid;
            this.RProgressGLList.GridTypes = GlacialComponents.Controls.GLGridTypes.gridOnExists;
            this.RProgressGLList.HeaderHeight = 22;
            this.RProgressGLList.HeaderVisible = true;
            this.RProgressGLList.HeaderWordWrap = false;
            this.RProgressGLList.HotColumnTracking = false;
            this.RProgressGLList.HotItemTracking = false;
            this.RProgressGLList.HotTrackingColor = System.Drawing.Color.LightGray;
            this.RProgressGLList.HoverEvents = false;
            this.RProgressGLList.HoverTime = 1;
            this.RProgressGLList.ImageList = null;
            this.RProgressGLList.ItemHeight = 18;
            this.RProgressGLList.ItemWordWrap = false;
            this.RProgressGLList.Location = new System.Drawing.Point(3, 3);
            this.RProgressGLList.Name = "RProgressGLList";
            this.RProgressGLList.Selectable = true;
            this.RProgressGLList.SelectedTextColor = System.Drawing.Color.White;
            this.RProgressGLList.SelectionColor = System.Drawing.Color.DarkBlue;
            this.RProgressGLList.ShowBorder = true;
            this.RProgressGLList.ShowFocusRect = false;
            this.RProgressGLList.Size = new System.Drawing.Size(697, 103);
            this.RProgressGLList.SortType = GlacialComponents.Controls.SortTypes.InsertionSort;
            this.RProgressGLList.SuperFlatHeaderColor = System.Drawing.Color.White;
            this.RProgressGLList.TabIndex = 2;
            this.RProgressGLList.Text = "glacialList1";
            // 
            // tabErrorProgress
            // 
            this.tabErrorProgress.BackColor = System.Drawing.Color.Transparent;
            this.tabErrorProgress.Controls.Add(this.EProgressGLList);
            this.tabErrorProgress.Location = new System.Drawing.Point(4, 4);
            this.tabErrorProgress.Name = "tabErrorProgress";
            this.tabErrorProgress.Padding = new System.Windows.Forms.Padding(3);
            this.tabErrorProgress.Size = new System.Drawing.Size(703, 109);
            this.tabErrorProgress.TabIndex = 2;
            this.tabErrorProgress.Text = "Errors";
            this.tabErrorProgress.UseVisualStyleBackColor = true;
            // 
            // EProgressGLList
            // 
            this.EProgressGLList.AllowColumnResize = true;
            this.EProgressGLList.AllowMultiselect = false;
            this.EProgressGLList.AlternateBackground = System.Drawing.Color.DarkGreen;
            this.EProgressGLList.AlternatingColors = false;
            this.EProgressGLList.AutoHeight = true;
            this.EProgressGLList.BackColor = System.Drawing.SystemColors.ControlLightLight;
            this.EProgressGLList.BackgroundStretchToFit = true;
            this.EProgressGLList.ControlStyle = GlacialComponents.Controls.GLControlStyles.Normal;
            this.EProgressGLList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.EProgressGLList.FullRowSelect = true;
            this.EProgressGLList.GridColor = System.Drawing.Color.LightGray;
            this.EProgressGLList.GridLines = GlacialComponents.Controls.GLGridLines.gridBoth;
            this.EProgressGLList.GridLineStyle = GlacialComponents.Controls.GLGridLineStyles.gridSolid;
            this.EProgressGLList.GridTypes = GlacialComponents.Controls.GLGridTypes.gridOnExists;
            this.EProgressGLList.HeaderHeight = 22;
            this.EProgressGLList.HeaderVisible = true;
            this.EProgressGLList.HeaderWordWrap = false;
            this.EProgressGLList.HotColumnTracking = false;
            this.EProgressGLList.HotItemTracking = false;
            this.EProgressGLList.HotTrackingColor = System.Drawing.Color.LightGray;
            this.EProgressGLList.HoverEvents = false;
            this.EProgressGLList.HoverTime = 1;
            this.EProgressGLList.ImageList = null;
            this.EProgressGLList.ItemHeight = 18;
            this.EProgressGLList.ItemWordWrap = false;
            this.EProgressGLList.Location = new System.Drawing.Point(3, 3);
            this.EProgressGLList.Name = "EProgressGLList";
            this.EProgressGLList.Selectable = true;
            this.EProgressGLList.SelectedTextColor = System.Drawing.Color.White;
            this.EProgressGLList.SelectionColor = System.Drawing.Color.DarkBlue;
            this.EProgressGLList.ShowBorder = true;
            this.EProgressGLList.ShowFocusRect = false;
            this.EProgressGLList.Size = new System.Drawing.Size(697, 103);
            this.EProgressGLList.SortType = GlacialComponents.Controls.SortTypes.InsertionSort;
            this.EProgressGLList.SuperFlatHeaderColor = System.Drawing.Color.White;
            this.EProgressGLList.TabIndex = 2;
            this.EProgressGLList.Text = "glacialList1";
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.lblStatus,
            this.lblRedirect,
            this.lblRedirectAction});
            this.statusStrip1.Location = new System.Drawing.Point(0, 135);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(711, 22);
            this.statusStrip1.TabIndex = 0;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // lblStatus
            // 
            this.lblStatus.BackColor = System.Drawing.SystemColors.ScrollBar;
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new System.Drawing.Size(677, 17);
            this.lblStatus.Spring = true;
            this.lblStatus.Text = "toolStripStatusLabel1";
            this.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblRedirect
            // 
            this.lblRedirect.BackColor = System.Drawing.SystemColors.ScrollBar;
            this.lblRedirect.Name = "lblRedirect";
            this.lblRedirect.Size = new System.Drawing.Size(0, 17);
            this.lblRedirect.Click += new System.EventHandler(this.lblRedirect_Click);
            // 
            // lblRedirectAction
            // 
            this.lblRedirectAction.BackColor = System.Drawing.SystemColors.ScrollBar;
            this.lblRedirectAction.Name = "lblRedirectAction";
            this.lblRedirectAction.Size = new System.Drawing.Size(19, 17);
            this.lblRedirectAction.Text = "...";
            this.lblRedirectAction.Click += new System.EventHandler(this.lblRedirectAction_Click);
            // 
            // tmrRestore
            // 
            this.tmrRestore.Tick += new System.EventHandler(this.tmrRestore_Tick);
            // 
            // fldrRestore
            // 
            this.fldrRestore.ShowNewFolderButton = false;
            // 
            // ftp1
            // 
            this.ftp1.ClientDataPort = "";
            this.ftp1.Connection.DoEvents = false;
            this.ftp1.Editor = this.ftp1;
            this.ftp1.Password = "";
            this.ftp1.Server = "";
            this.ftp1.Username = "";
            // 
            // RestoreUIControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Controls.Add(this.HorzsplitContainer);
            this.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.Name = "RestoreUIControl";
            this.Size = new System.Drawing.Size(715, 575);
            this.HorzsplitContainer.Panel1.ResumeLayout(false);
            this.HorzsplitContainer.Panel2.ResumeLayout(false);
            this.HorzsplitContainer.Panel2.PerformLayout();
            this.HorzsplitContainer.ResumeLayout(false);
            this.VersplitContainer.Panel1.ResumeLayout(false);
            this.VersplitContainer.Panel2.ResumeLayout(false);
            this.VersplitContainer.Panel2.PerformLayout();
            this.VersplitContainer.ResumeLayout(false);
            this.tableLayoutLeft.ResumeLayout(false);
            this.tableLayoutLeft.PerformLayout();
            this.tableLayoutLeftBottom.ResumeLayout(false);
            this.tableLayoutLeftBottom.PerformLayout();
            this.tableLayoutRight.ResumeLayout(false);
            this.tableLayoutRightBottom.ResumeLayout(false);
            this.tableLayoutRightBottom.PerformLayout();
            this.tabProgress.ResumeLayout(false);
            this.tabFileProgress.ResumeLayout(false);
            this.tabRestoreProgress.ResumeLayout(false);
            this.tabErrorProgress.ResumeLayout(false);
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.ResumeLayout(false);

        }
    }
}
