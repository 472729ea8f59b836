namespace PosSync
{
    partial class MainForm
    {
        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.tbcService = new System.Windows.Forms.TabControl();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.rtbLog = new System.Windows.Forms.RichTextBox();
            this.tpSalesforce = new System.Windows.Forms.TabPage();
            this.dgvDown = new System.Windows.Forms.DataGridView();
            this.urlDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.classNameDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tableNameDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.functionNameDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.timerInfoDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.preExcTimeDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.isExcutedDataGridViewCheckBoxColumn = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.flagDataGridViewCheckBoxColumn = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.timerModelBindingSource = new System.Windows.Forms.BindingSource();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.dgvUpload = new System.Windows.Forms.DataGridView();
            this.urlDataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.classNameDataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tableNameDataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.functionNameDataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.timerInfoDataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.preExcTimeDataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.isExcutedDataGridViewCheckBoxColumn1 = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.flagDataGridViewCheckBoxColumn1 = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.panel1 = new System.Windows.Forms.Panel();
            this.btnUpload = new System.Windows.Forms.Button();
            this.btnDown = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.notifyIcon1 = new System.Windows.Forms.NotifyIcon();
            this.timerDate = new System.Windows.Forms.Timer();
            this.timerStep = new System.Windows.Forms.Timer();
            this.timerExc = new System.Windows.Forms.Timer();
            this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.tbcService.SuspendLayout();
            this.tabPage2.SuspendLayout();
            this.tpSalesforce.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvDown)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.timerModelBindingSource)).BeginInit();
            this.tabPage1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvUpload)).BeginInit();
            this.tableLayoutPanel1.SuspendLayout();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // tbcService
            // 
            this.tbcService.Controls.Add(this.tabPage2);
            this.tbcService.Controls.Add(this.tpSalesforce);
            this.tbcService.Controls.Add(this.tabPage1);
            this.tbcService.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tbcService.Location = new System.Drawing.Point(4, 4);
            this.tbcService.Name = "tbcService";
            this.tbcService.SelectedIndex = 0;
            this.tbcService.Size = new System.Drawing.Size(594, 256);
            this.tbcService.TabIndex = 0;
            // 
            // tabPage2
            // 
            this.tabPage2.Controls.Add(this.rtbLog);
            this.tabPage2.Location = new System.Drawing.Point(4, 22);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Size = new System.Drawing.Size(586, 230);
            this.tabPage2.TabIndex = 2;
            this.tabPage2.Text = "日志";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // rtbLog
            // 
            this.rtbLog.Dock = System.Windows.Forms.DockStyle.Fill;
            this.rtbLog.Location = new System.Drawing.Point(0, 0);
            this.rtbLog.Name = "rtbLog";
            this.rtbLog.Size = new System.Drawing.Size(586, 230);
            this.rtbLog.TabIndex = 0;
            this.rtbLog.Text = "";
            this.rtbLog.TextChanged += new System.EventHandler(this.rtbLog_TextChanged);
            // 
            // tpSalesforce
            // 
            this.tpSalesforce.Controls.Add(this.dgvDown);
            this.tpSalesforce.Location = new System.Drawing.Point(4, 22);
            this.tpSalesforce.Name = "tpSalesforce";
            this.tpSalesforce.Padding = new System.Windows.Forms.Padding(2);
            this.tpSalesforce.Size = new System.Drawing.Size(586, 230);
            this.tpSalesforce.TabIndex = 0;
            this.tpSalesforce.Text = "下载";
            this.tpSalesforce.UseVisualStyleBackColor = true;
            // 
            // dgvDown
            // 
            this.dgvDown.AutoGenerateColumns = false;
            this.dgvDown.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvDown.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.urlDataGridViewTextBoxColumn,
            this.classNameDataGridViewTextBoxColumn,
            this.tableNameDataGridViewTextBoxColumn,
            this.functionNameDataGridViewTextBoxColumn,
            this.timerInfoDataGridViewTextBoxColumn,
            this.preExcTimeDataGridViewTextBoxColumn,
            this.isExcutedDataGridViewCheckBoxColumn,
            this.flagDataGridViewCheckBoxColumn});
            this.dgvDown.DataSource = this.timerModelBindingSource;
            this.dgvDown.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgvDown.Location = new System.Drawing.Point(2, 2);
            this.dgvDown.Name = "dgvDown";
            this.dgvDown.RowHeadersVisible = false;
            this.dgvDown.RowTemplate.Height = 23;
            this.dgvDown.Size = new System.Drawing.Size(582, 226);
            this.dgvDown.TabIndex = 0;
            // 
            // urlDataGridViewTextBoxColumn
            // 
            this.urlDataGridViewTextBoxColumn.DataPropertyName = "Url";
            this.urlDataGridViewTextBoxColumn.HeaderText = "Url";
            this.urlDataGridViewTextBoxColumn.Name = "urlDataGridViewTextBoxColumn";
            // 
            // classNameDataGridViewTextBoxColumn
            // 
            this.classNameDataGridViewTextBoxColumn.DataPropertyName = "ClassName";
            this.classNameDataGridViewTextBoxColumn.HeaderText = "ClassName";
            this.classNameDataGridViewTextBoxColumn.Name = "classNameDataGridViewTextBoxColumn";
            // 
            // tableNameDataGridViewTextBoxColumn
            // 
            this.tableNameDataGridViewTextBoxColumn.DataPropertyName = "TableName";
            this.tableNameDataGridViewTextBoxColumn.HeaderText = "TableName";
            this.tableNameDataGridViewTextBoxColumn.Name = "tableNameDataGridViewTextBoxColumn";
            // 
            // functionNameDataGridViewTextBoxColumn
            // 
            this.functionNameDataGridViewTextBoxColumn.DataPropertyName = "FunctionName";
            this.functionNameDataGridViewTextBoxColumn.HeaderText = "FunctionName";
            this.functionNameDataGridViewTextBoxColumn.Name = "functionNameDataGridViewTextBoxColumn";
            // 
            // timerInfoDataGridViewTextBoxColumn
            // 
            this.timerInfoDataGridViewTextBoxColumn.DataPropertyName = "TimerInfo";
            this.timerInfoDataGridViewTextBoxColumn.HeaderText = "TimerInfo";
            this.timerInfoDataGridViewTextBoxColumn.Name = "timerInfoDataGridViewTextBoxColumn";
            // 
            // preExcTimeDataGridViewTextBoxColumn
            // 
            this.preExcTimeDataGridViewTextBoxColumn.DataPropertyName = "PreExcTime";
            this.preExcTimeDataGridViewTextBoxColumn.HeaderText = "PreExcTime";
            this.preExcTimeDataGridViewTextBoxColumn.Name = "preExcTimeDataGridViewTextBoxColumn";
            // 
            // isExcutedDataGridViewCheckBoxColumn
            // 
            this.isExcutedDataGridViewCheckBoxColumn.DataPropertyName = "IsExcuted";
            this.isExcutedDataGridViewCheckBoxColumn.HeaderText = "IsExcuted";
            this.isExcutedDataGridViewCheckBoxColumn.Name = "isExcutedDataGridViewCheckBoxColumn";
            // 
            // flagDataGridViewCheckBoxColumn
            // 
            this.flagDataGridViewCheckBoxColumn.DataPropertyName = "Flag";
            this.flagDataGridViewCheckBoxColumn.HeaderText = "Flag";
            this.flagDataGridViewCheckBoxColumn.Name = "flagDataGridViewCheckBoxColumn";
            // 
            // timerModelBindingSource
            // 
            this.timerModelBindingSource.DataSource = typeof(PosSync.TimerModel);
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.dgvUpload);
            this.tabPage1.Location = new System.Drawing.Point(4, 22);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Size = new System.Drawing.Size(586, 230);
            this.tabPage1.TabIndex = 1;
            this.tabPage1.Text = "上传";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // dgvUpload
            // 
            this.dgvUpload.AutoGenerateColumns = false;
            this.dgvUpload.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvUpload.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.urlDataGridViewTextBoxColumn1,
            this.classNameDataGridViewTextBoxColumn1,
            this.tableNameDataGridViewTextBoxColumn1,
            this.functionNameDataGridViewTextBoxColumn1,
            this.timerInfoDataGridViewTextBoxColumn1,
            this.preExcTimeDataGridViewTextBoxColumn1,
            this.isExcutedDataGridViewCheckBoxColumn1,
            this.flagDataGridViewCheckBoxColumn1});
            this.dgvUpload.DataSource = this.timerModelBindingSource;
            this.dgvUpload.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgvUpload.Location = new System.Drawing.Point(0, 0);
            this.dgvUpload.Name = "dgvUpload";
            this.dgvUpload.RowHeadersVisible = false;
            this.dgvUpload.RowTemplate.Height = 23;
            this.dgvUpload.Size = new System.Drawing.Size(586, 230);
            this.dgvUpload.TabIndex = 1;
            // 
            // urlDataGridViewTextBoxColumn1
            // 
            this.urlDataGridViewTextBoxColumn1.DataPropertyName = "Url";
            this.urlDataGridViewTextBoxColumn1.HeaderText = "Url";
            this.urlDataGridViewTextBoxColumn1.Name = "urlDataGridViewTextBoxColumn1";
            // 
            // classNameDataGridViewTextBoxColumn1
            // 
            this.classNameDataGridViewTextBoxColumn1.DataPropertyName = "ClassName";
            this.classNameDataGridViewTextBoxColumn1.HeaderText = "ClassName";
            this.classNameDataGridViewTextBoxColumn1.Name = "classNameDataGridViewTextBoxColumn1";
            // 
            // tableNameDataGridViewTextBoxColumn1
            // 
            this.tableNameDataGridViewTextBoxColumn1.DataPropertyName = "TableName";
            this.tableNameDataGridViewTextBoxColumn1.HeaderText = "TableName";
            this.tableNameDataGridViewTextBoxColumn1.Name = "tableNameDataGridViewTextBoxColumn1";
            // 
            // functionNameDataGridViewTextBoxColumn1
            // 
            this.functionNameDataGridViewTextBoxColumn1.DataPropertyName = "FunctionName";
            this.functionNameDataGridViewTextBoxColumn1.HeaderText = "FunctionName";
            this.functionNameDataGridViewTextBoxColumn1.Name = "functionNameDataGridViewTextBoxColumn1";
            // 
            // timerInfoDataGridViewTextBoxColumn1
            // 
            this.timerInfoDataGridViewTextBoxColumn1.DataPropertyName = "TimerInfo";
            this.timerInfoDataGridViewTextBoxColumn1.HeaderText = "TimerInfo";
            this.timerInfoDataGridViewTextBoxColumn1.Name = "timerInfoDataGridViewTextBoxColumn1";
            // 
            // preExcTimeDataGridViewTextBoxColumn1
            // 
            this.preExcTimeDataGridViewTextBoxColumn1.DataPropertyName = "PreExcTime";
            this.preExcTimeDataGridViewTextBoxColumn1.HeaderText = "PreExcTime";
            this.preExcTimeDataGridViewTextBoxColumn1.Name = "preExcTimeDataGridViewTextBoxColumn1";
            // 
            // isExcutedDataGridViewCheckBoxColumn1
            // 
            this.isExcutedDataGridViewCheckBoxColumn1.DataPropertyName = "IsExcuted";
            this.isExcutedDataGridViewCheckBoxColumn1.HeaderText = "IsExcuted";
            this.isExcutedDataGridViewCheckBoxColumn1.Name = "isExcutedDataGridViewCheckBoxColumn1";
            // 
            // flagDataGridViewCheckBoxColumn1
            // 
            this.flagDataGridViewCheckBoxColumn1.DataPropertyName = "Flag";
            this.flagDataGridViewCheckBoxColumn1.HeaderText = "Flag";
            this.flagDataGridViewCheckBoxColumn1.Name = "flagDataGridViewCheckBoxColumn1";
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Single;
            this.tableLayoutPanel1.ColumnCount = 1;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.Controls.Add(this.tbcService, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.panel1, 0, 1);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 2;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(602, 315);
            this.tableLayoutPanel1.TabIndex = 1;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.btnUpload);
            this.panel1.Controls.Add(this.btnDown);
            this.panel1.Controls.Add(this.btnOK);
            this.panel1.Controls.Add(this.btnCancel);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel1.Location = new System.Drawing.Point(4, 267);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(594, 44);
            this.panel1.TabIndex = 1;
            // 
            // btnUpload
            // 
            this.btnUpload.Location = new System.Drawing.Point(349, 13);
            this.btnUpload.Name = "btnUpload";
            this.btnUpload.Size = new System.Drawing.Size(75, 23);
            this.btnUpload.TabIndex = 3;
            this.btnUpload.Text = "全部上传";
            this.btnUpload.UseVisualStyleBackColor = true;
            this.btnUpload.Click += new System.EventHandler(this.btnUpload_Click);
            // 
            // btnDown
            // 
            this.btnDown.Location = new System.Drawing.Point(269, 13);
            this.btnDown.Name = "btnDown";
            this.btnDown.Size = new System.Drawing.Size(75, 23);
            this.btnDown.TabIndex = 2;
            this.btnDown.Text = "全部下载";
            this.btnDown.UseVisualStyleBackColor = true;
            this.btnDown.Click += new System.EventHandler(this.btnDown_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(430, 13);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 1;
            this.btnOK.Text = "确定";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(511, 13);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 0;
            this.btnCancel.Text = "取消";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // notifyIcon1
            // 
            this.notifyIcon1.Text = "ZenlelixService";
            this.notifyIcon1.Visible = true;
            this.notifyIcon1.MouseClick += new System.Windows.Forms.MouseEventHandler(this.notifyIcon1_MouseClick);
            // 
            // timerDate
            // 
            this.timerDate.Interval = 60000;
            this.timerDate.Tick += new System.EventHandler(this.timerDate_Tick);
            // 
            // timerStep
            // 
            this.timerStep.Interval = 6000;
            this.timerStep.Tick += new System.EventHandler(this.timerStep_Tick);
            // 
            // timerExc
            // 
            this.timerExc.Interval = 1000;
            this.timerExc.Tick += new System.EventHandler(this.timerExc_Tick);
            // 
            // openFileDialog1
            // 
            this.openFileDialog1.FileName = "openFileDialog1";
            // 
            // MainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(602, 315);
            this.Controls.Add(this.tableLayoutPanel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.Name = "MainForm";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Pos数据同步";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.MainForm_FormClosed);
            this.Load += new System.EventHandler(this.MainForm_Load);
            this.tbcService.ResumeLayout(false);
            this.tabPage2.ResumeLayout(false);
            this.tpSalesforce.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgvDown)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.timerModelBindingSource)).EndInit();
            this.tabPage1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgvUpload)).EndInit();
            this.tableLayoutPanel1.ResumeLayout(false);
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TabControl tbcService;
        private System.Windows.Forms.TabPage tpSalesforce;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.NotifyIcon notifyIcon1;
        private System.Windows.Forms.Timer timerDate;
        private System.Windows.Forms.Timer timerStep;
        private System.Windows.Forms.Timer timerExc;
        private System.Windows.Forms.OpenFileDialog openFileDialog1;
        private System.Windows.Forms.DataGridView dgvDown;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.DataGridView dgvUpload;
        private System.Windows.Forms.DataGridViewTextBoxColumn urlDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn classNameDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn tableNameDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn functionNameDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn timerInfoDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn preExcTimeDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewCheckBoxColumn isExcutedDataGridViewCheckBoxColumn;
        private System.Windows.Forms.DataGridViewCheckBoxColumn flagDataGridViewCheckBoxColumn;
        private System.Windows.Forms.BindingSource timerModelBindingSource;
        private System.Windows.Forms.DataGridViewTextBoxColumn urlDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn classNameDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn tableNameDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn functionNameDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn timerInfoDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn preExcTimeDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewCheckBoxColumn isExcutedDataGridViewCheckBoxColumn1;
        private System.Windows.Forms.DataGridViewCheckBoxColumn flagDataGridViewCheckBoxColumn1;
        private System.Windows.Forms.TabPage tabPage2;
        private System.Windows.Forms.RichTextBox rtbLog;
        private System.Windows.Forms.Button btnUpload;
        private System.Windows.Forms.Button btnDown;
    }
}
