namespace Log4View.PelmeFen
{
    using System.Windows.Forms;
    
    public partial class FenraTraMessageDetailView
    {
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.ToolStrip toolStrip1;
        private System.Windows.Forms.ToolStripButton toolStripButtonShowHideXMLData;
        private System.Windows.Forms.ToolStripLabel toolStripLabelMessageID;
        private System.Windows.Forms.SplitContainer splitContainerVertical;
        private System.Windows.Forms.SplitContainer splitContainerMessageAndRest;
        private System.Windows.Forms.SplitContainer splitContainerContextAndRest;

        private System.Windows.Forms.TextBox textBoxMessage;
        private System.Windows.Forms.Label labelContext;
        private System.Windows.Forms.TextBox textBoxContext;
        private System.Windows.Forms.TextBox textBoxLogger;
        private System.Windows.Forms.Label labelLogger;
        private System.Windows.Forms.TextBox textBoxLocation;
        private System.Windows.Forms.Label labelLocation;
        private System.Windows.Forms.TextBox textBoxLevel;
        private System.Windows.Forms.Label labelLevel;
        private System.Windows.Forms.TextBox textBoxTime;
        private System.Windows.Forms.Label labelTime;
        private System.Windows.Forms.TextBox textBoxUser;
        private System.Windows.Forms.Label labelUser;
        private System.Windows.Forms.TextBox textBoxThread;
        private System.Windows.Forms.Label labelThread;
        private System.Windows.Forms.TextBox textBoxHost;
        private System.Windows.Forms.Label labelHost;
        private System.Windows.Forms.Label labelException;
        private System.Windows.Forms.TextBox textBoxXMLData;
        private System.Windows.Forms.Label labelMessage;
        private System.Windows.Forms.RichTextBox richTextBoxException;
        private System.Windows.Forms.TextBox textBoxDataFile;
        private System.Windows.Forms.Label labelDataFile;
        private ToolStripButton toolStripButtonDataFileOpenFolder;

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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FenraTraMessageDetailView));
            this.toolStrip1 = new System.Windows.Forms.ToolStrip();
            this.toolStripButtonShowHideXMLData = new System.Windows.Forms.ToolStripButton();
            this.toolStripLabelMessageID = new System.Windows.Forms.ToolStripLabel();
            this.toolStripButtonDataFileOpenFolder = new System.Windows.Forms.ToolStripButton();
            this.splitContainerVertical = new System.Windows.Forms.SplitContainer();
            this.splitContainerMessageAndRest = new System.Windows.Forms.SplitContainer();
            this.labelMessage = new System.Windows.Forms.Label();
            this.textBoxMessage = new System.Windows.Forms.TextBox();
            this.splitContainerContextAndRest = new System.Windows.Forms.SplitContainer();
            this.textBoxContext = new System.Windows.Forms.TextBox();
            this.labelContext = new System.Windows.Forms.Label();
            this.textBoxDataFile = new System.Windows.Forms.TextBox();
            this.labelDataFile = new System.Windows.Forms.Label();
            this.richTextBoxException = new System.Windows.Forms.RichTextBox();
            this.labelException = new System.Windows.Forms.Label();
            this.textBoxUser = new System.Windows.Forms.TextBox();
            this.labelUser = new System.Windows.Forms.Label();
            this.textBoxThread = new System.Windows.Forms.TextBox();
            this.labelThread = new System.Windows.Forms.Label();
            this.textBoxHost = new System.Windows.Forms.TextBox();
            this.labelHost = new System.Windows.Forms.Label();
            this.textBoxLogger = new System.Windows.Forms.TextBox();
            this.labelLogger = new System.Windows.Forms.Label();
            this.textBoxLocation = new System.Windows.Forms.TextBox();
            this.labelLocation = new System.Windows.Forms.Label();
            this.textBoxLevel = new System.Windows.Forms.TextBox();
            this.labelLevel = new System.Windows.Forms.Label();
            this.textBoxTime = new System.Windows.Forms.TextBox();
            this.labelTime = new System.Windows.Forms.Label();
            this.textBoxXMLData = new System.Windows.Forms.TextBox();
            this.toolStrip1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainerVertical)).BeginInit();
            this.splitContainerVertical.Panel1.SuspendLayout();
            this.splitContainerVertical.Panel2.SuspendLayout();
            this.splitContainerVertical.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainerMessageAndRest)).BeginInit();
            this.splitContainerMessageAndRest.Panel1.SuspendLayout();
            this.splitContainerMessageAndRest.Panel2.SuspendLayout();
            this.splitContainerMessageAndRest.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainerContextAndRest)).BeginInit();
            this.splitContainerContextAndRest.Panel1.SuspendLayout();
            this.splitContainerContextAndRest.Panel2.SuspendLayout();
            this.splitContainerContextAndRest.SuspendLayout();
            this.SuspendLayout();
            // 
            // toolStrip1
            // 
            this.toolStrip1.BackColor = System.Drawing.SystemColors.Window;
            this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripButtonShowHideXMLData,
            this.toolStripLabelMessageID,
            this.toolStripButtonDataFileOpenFolder});
            resources.ApplyResources(this.toolStrip1, "toolStrip1");
            this.toolStrip1.Name = "toolStrip1";
            // 
            // toolStripButtonShowHideXMLData
            // 
            this.toolStripButtonShowHideXMLData.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.toolStripButtonShowHideXMLData.Checked = true;
            this.toolStripButtonShowHideXMLData.CheckOnClick = true;
            this.toolStripButtonShowHideXMLData.CheckState = System.Windows.Forms.CheckState.Checked;
            this.toolStripButtonShowHideXMLData.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            resources.ApplyResources(this.toolStripButtonShowHideXMLData, "toolStripButtonShowHideXMLData");
            this.toolStripButtonShowHideXMLData.Name = "toolStripButtonShowHideXMLData";
            this.toolStripButtonShowHideXMLData.Click += new System.EventHandler(this.toolStripButtonShowHideXMLData_Click);
            // 
            // toolStripLabelMessageID
            // 
            this.toolStripLabelMessageID.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.toolStripLabelMessageID.Name = "toolStripLabelMessageID";
            resources.ApplyResources(this.toolStripLabelMessageID, "toolStripLabelMessageID");
            // 
            // toolStripButtonDataFileOpenFolder
            // 
            this.toolStripButtonDataFileOpenFolder.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            resources.ApplyResources(this.toolStripButtonDataFileOpenFolder, "toolStripButtonDataFileOpenFolder");
            this.toolStripButtonDataFileOpenFolder.Name = "toolStripButtonDataFileOpenFolder";
            this.toolStripButtonDataFileOpenFolder.Click += new System.EventHandler(this.toolStripButtonDataFileOpenFolder_Click);
            // 
            // splitContainerVertical
            // 
            this.splitContainerVertical.DataBindings.Add(new System.Windows.Forms.Binding("SplitterDistance", global::Log4View.PelmeFen.Properties.Settings.Default, "splitContainerVerticalSplitterDist", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            resources.ApplyResources(this.splitContainerVertical, "splitContainerVertical");
            this.splitContainerVertical.Name = "splitContainerVertical";
            // 
            // splitContainerVertical.Panel1
            // 
            this.splitContainerVertical.Panel1.Controls.Add(this.splitContainerMessageAndRest);
            // 
            // splitContainerVertical.Panel2
            // 
            this.splitContainerVertical.Panel2.BackColor = System.Drawing.SystemColors.Window;
            this.splitContainerVertical.Panel2.Controls.Add(this.textBoxXMLData);
            this.splitContainerVertical.SplitterDistance = global::Log4View.PelmeFen.Properties.Settings.Default.splitContainerVerticalSplitterDist;
            // 
            // splitContainerMessageAndRest
            // 
            resources.ApplyResources(this.splitContainerMessageAndRest, "splitContainerMessageAndRest");
            this.splitContainerMessageAndRest.Name = "splitContainerMessageAndRest";
            // 
            // splitContainerMessageAndRest.Panel1
            // 
            this.splitContainerMessageAndRest.Panel1.Controls.Add(this.labelMessage);
            this.splitContainerMessageAndRest.Panel1.Controls.Add(this.textBoxMessage);
            // 
            // splitContainerMessageAndRest.Panel2
            // 
            this.splitContainerMessageAndRest.Panel2.Controls.Add(this.splitContainerContextAndRest);
            // 
            // labelMessage
            // 
            resources.ApplyResources(this.labelMessage, "labelMessage");
            this.labelMessage.Name = "labelMessage";
            // 
            // textBoxMessage
            // 
            this.textBoxMessage.AcceptsReturn = true;
            resources.ApplyResources(this.textBoxMessage, "textBoxMessage");
            this.textBoxMessage.BackColor = System.Drawing.SystemColors.Window;
            this.textBoxMessage.Name = "textBoxMessage";
            this.textBoxMessage.ReadOnly = true;
            this.textBoxMessage.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // splitContainerContextAndRest
            // 
            resources.ApplyResources(this.splitContainerContextAndRest, "splitContainerContextAndRest");
            this.splitContainerContextAndRest.Name = "splitContainerContextAndRest";
            // 
            // splitContainerContextAndRest.Panel1
            // 
            this.splitContainerContextAndRest.Panel1.Controls.Add(this.textBoxContext);
            this.splitContainerContextAndRest.Panel1.Controls.Add(this.labelContext);
            // 
            // splitContainerContextAndRest.Panel2
            // 
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.textBoxDataFile);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.labelDataFile);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.richTextBoxException);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.labelException);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.textBoxUser);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.labelUser);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.textBoxThread);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.labelThread);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.textBoxHost);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.labelHost);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.textBoxLogger);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.labelLogger);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.textBoxLocation);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.labelLocation);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.textBoxLevel);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.labelLevel);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.textBoxTime);
            this.splitContainerContextAndRest.Panel2.Controls.Add(this.labelTime);
            // 
            // textBoxContext
            // 
            this.textBoxContext.AcceptsReturn = true;
            resources.ApplyResources(this.textBoxContext, "textBoxContext");
            this.textBoxContext.BackColor = System.Drawing.SystemColors.Window;
            this.textBoxContext.Name = "textBoxContext";
            this.textBoxContext.ReadOnly = true;
            this.textBoxContext.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // labelContext
            // 
            resources.ApplyResources(this.labelContext, "labelContext");
            this.labelContext.Name = "labelContext";
            // 
            // textBoxDataFile
            // 
            resources.ApplyResources(this.textBoxDataFile, "textBoxDataFile");
            this.textBoxDataFile.BackColor = System.Drawing.SystemColors.Window;
            this.textBoxDataFile.Name = "textBoxDataFile";
            this.textBoxDataFile.ReadOnly = true;
            this.textBoxDataFile.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // labelDataFile
            // 
            resources.ApplyResources(this.labelDataFile, "labelDataFile");
            this.labelDataFile.Name = "labelDataFile";
            // 
            // richTextBoxException
            // 
            resources.ApplyResources(this.richTextBoxException, "richTextBoxException");
            this.richTextBoxException.BackColor = System.Drawing.SystemColors.Window;
            this.richTextBoxException.Name = "richTextBoxException";
            this.richTextBoxException.ReadOnly = true;
            this.richTextBoxException.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // labelException
            // 
            resources.ApplyResources(this.labelException, "labelException");
            this.labelException.Name = "labelException";
            // 
            // textBoxUser
            // 
            this.textBoxUser.BackColor = System.Drawing.SystemColors.Window;
            resources.ApplyResources(this.textBoxUser, "textBoxUser");
            this.textBoxUser.Name = "textBoxUser";
            this.textBoxUser.ReadOnly = true;
            this.textBoxUser.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // labelUser
            // 
            resources.ApplyResources(this.labelUser, "labelUser");
            this.labelUser.Name = "labelUser";
            // 
            // textBoxThread
            // 
            this.textBoxThread.BackColor = System.Drawing.SystemColors.Window;
            resources.ApplyResources(this.textBoxThread, "textBoxThread");
            this.textBoxThread.Name = "textBoxThread";
            this.textBoxThread.ReadOnly = true;
            this.textBoxThread.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // labelThread
            // 
            resources.ApplyResources(this.labelThread, "labelThread");
            this.labelThread.Name = "labelThread";
            // 
            // textBoxHost
            // 
            this.textBoxHost.BackColor = System.Drawing.SystemColors.Window;
            resources.ApplyResources(this.textBoxHost, "textBoxHost");
            this.textBoxHost.Name = "textBoxHost";
            this.textBoxHost.ReadOnly = true;
            this.textBoxHost.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // labelHost
            // 
            resources.ApplyResources(this.labelHost, "labelHost");
            this.labelHost.Name = "labelHost";
            // 
            // textBoxLogger
            // 
            resources.ApplyResources(this.textBoxLogger, "textBoxLogger");
            this.textBoxLogger.BackColor = System.Drawing.SystemColors.Window;
            this.textBoxLogger.Name = "textBoxLogger";
            this.textBoxLogger.ReadOnly = true;
            this.textBoxLogger.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // labelLogger
            // 
            resources.ApplyResources(this.labelLogger, "labelLogger");
            this.labelLogger.Name = "labelLogger";
            // 
            // textBoxLocation
            // 
            this.textBoxLocation.BackColor = System.Drawing.SystemColors.Window;
            resources.ApplyResources(this.textBoxLocation, "textBoxLocation");
            this.textBoxLocation.Name = "textBoxLocation";
            this.textBoxLocation.ReadOnly = true;
            this.textBoxLocation.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // labelLocation
            // 
            resources.ApplyResources(this.labelLocation, "labelLocation");
            this.labelLocation.Name = "labelLocation";
            // 
            // textBoxLevel
            // 
            this.textBoxLevel.BackColor = System.Drawing.SystemColors.Window;
            resources.ApplyResources(this.textBoxLevel, "textBoxLevel");
            this.textBoxLevel.Name = "textBoxLevel";
            this.textBoxLevel.ReadOnly = true;
            this.textBoxLevel.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // labelLevel
            // 
            resources.ApplyResources(this.labelLevel, "labelLevel");
            this.labelLevel.Name = "labelLevel";
            // 
            // textBoxTime
            // 
            this.textBoxTime.BackColor = System.Drawing.SystemColors.Window;
            resources.ApplyResources(this.textBoxTime, "textBoxTime");
            this.textBoxTime.Name = "textBoxTime";
            this.textBoxTime.ReadOnly = true;
            this.textBoxTime.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // labelTime
            // 
            resources.ApplyResources(this.labelTime, "labelTime");
            this.labelTime.Name = "labelTime";
            // 
            // textBoxXMLData
            // 
            this.textBoxXMLData.BackColor = System.Drawing.SystemColors.Window;
            resources.ApplyResources(this.textBoxXMLData, "textBoxXMLData");
            this.textBoxXMLData.Name = "textBoxXMLData";
            this.textBoxXMLData.ReadOnly = true;
            this.textBoxXMLData.KeyUp += new System.Windows.Forms.KeyEventHandler(this.TextBox_KeyUp);
            // 
            // FenraTraMessageDetailView
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.splitContainerVertical);
            this.Controls.Add(this.toolStrip1);
            this.Name = "FenraTraMessageDetailView";
            this.Load += new System.EventHandler(this.FenraTraMessageDetailView_Load);
            this.toolStrip1.ResumeLayout(false);
            this.toolStrip1.PerformLayout();
            this.splitContainerVertical.Panel1.ResumeLayout(false);
            this.splitContainerVertical.Panel2.ResumeLayout(false);
            this.splitContainerVertical.Panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainerVertical)).EndInit();
            this.splitContainerVertical.ResumeLayout(false);
            this.splitContainerMessageAndRest.Panel1.ResumeLayout(false);
            this.splitContainerMessageAndRest.Panel1.PerformLayout();
            this.splitContainerMessageAndRest.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainerMessageAndRest)).EndInit();
            this.splitContainerMessageAndRest.ResumeLayout(false);
            this.splitContainerContextAndRest.Panel1.ResumeLayout(false);
            this.splitContainerContextAndRest.Panel1.PerformLayout();
            this.splitContainerContextAndRest.Panel2.ResumeLayout(false);
            this.splitContainerContextAndRest.Panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainerContextAndRest)).EndInit();
            this.splitContainerContextAndRest.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
