/*
 * Edits the single setting of a PowerShell step, its script text. SetData must run before the form
 * is shown, because the Load handler reads the step name, number and settings it stores. SetData
 * also parses the incoming XML, and falls back to default settings if that fails. Clicking OK
 * turns the script box into new XML, which GetData then returns; if OK is never clicked, GetData
 * returns null. Both the Help button and F1 open the same built-in help page through the services
 * that SetData passed in.
 */
using System;
using System.Globalization;
using System.Windows.Forms;

using Callerel.DataBatcherModuleItf;

namespace Callerel.PowerShell
{
    //******************************************************************************************************
    /// <summary>
    /// The step configuration dialog: the PowerShell script that the step runs.
    /// </summary>
    internal class ConfigDlg : System.Windows.Forms.Form
    {
        private string m_stepName;
        private int m_stepNumber;
        private IModuleConfigServices m_services;
        private StepConfigSettings m_settings;
        /// <summary>
        /// Stays null until okBtn_Click runs, which is how the caller of GetData tells a confirmed
        /// edit from a cancelled one.
        /// </summary>
        private string m_newConfigXml;
        private System.Windows.Forms.GroupBox configGB;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.TextBox scriptTB;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button okBtn;
        private System.Windows.Forms.Button cancelBtn;
        private System.Windows.Forms.Button helpBtn;

        //**********************************************************************************************************
        // ConfigDlg Constructor
        //
        /// <summary>
        /// Initializes a new instance of the <see cref="ConfigDlg" /> class.
        /// </summary>
        public ConfigDlg()
        {
            // Required for Windows Form Designer support
            InitializeComponent();
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.configGB = new System.Windows.Forms.GroupBox();
            this.label1 = new System.Windows.Forms.Label();
            this.scriptTB = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.okBtn = new System.Windows.Forms.Button();
            this.cancelBtn = new System.Windows.Forms.Button();
            this.helpBtn = new System.Windows.Forms.Button();
            this.configGB.SuspendLayout();
            this.SuspendLayout();
            // 
            // configGB
            // 
            this.configGB.Controls.Add(this.label1);
            this.configGB.Controls.Add(this.scriptTB);
            this.configGB.Controls.Add(this.label2);
            this.configGB.Location = new System.Drawing.Point(8, 8);
            this.configGB.Name = "configGB";
            this.configGB.Size = new System.Drawing.Size(600, 352);
            this.configGB.TabIndex = 0;
            this.configGB.TabStop = false;
            this.configGB.Text = "Configuration";
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(16, 20);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(200, 20);
            this.label1.TabIndex = 0;
            this.label1.Text = "PowerShell &script:";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // scriptTB
            // 
            this.scriptTB.AcceptsReturn = true;
            this.scriptTB.AcceptsTab = true;
            this.scriptTB.Location = new System.Drawing.Point(16, 44);
            this.scriptTB.Multiline = true;
            this.scriptTB.Name = "scriptTB";
            this.scriptTB.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.scriptTB.Size = new System.Drawing.Size(568, 248);
            this.scriptTB.TabIndex = 1;
            this.scriptTB.WordWrap = false;
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(16, 300);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(568, 44);
            this.label2.TabIndex = 2;
            this.label2.Text = "The script can use $DbIncomingFileSet, $DbOutGoingFileSet (the FileSet passed on to the next " +
                "step), $DbWorkFolderPathname, $DbTreatErrorsAsFatal, $DbTreatWarningsAsFatal and $DbRuntimeServices.  " +
                "Without a script, the incoming files are passed on.";
            // 
            // okBtn
            // 
            this.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.okBtn.Location = new System.Drawing.Point(352, 368);
            this.okBtn.Name = "okBtn";
            this.okBtn.Size = new System.Drawing.Size(80, 24);
            this.okBtn.TabIndex = 1;
            this.okBtn.Text = "OK";
            this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
            // 
            // cancelBtn
            // 
            this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelBtn.Location = new System.Drawing.Point(440, 368);
            this.cancelBtn.Name = "cancelBtn";
            this.cancelBtn.Size = new System.Drawing.Size(80, 24);
            this.cancelBtn.TabIndex = 2;
            this.cancelBtn.Text = "Cancel";
            // 
            // helpBtn
            // 
            this.helpBtn.Location = new System.Drawing.Point(528, 368);
            this.helpBtn.Name = "helpBtn";
            this.helpBtn.Size = new System.Drawing.Size(80, 24);
            this.helpBtn.TabIndex = 3;
            this.helpBtn.Text = "Help";
            this.helpBtn.Click += new System.EventHandler(this.helpBtn_Click);
            // 
            // ConfigDlg
            // 
            this.AcceptButton = this.okBtn;
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.CancelButton = this.cancelBtn;
            this.ClientSize = new System.Drawing.Size(618, 401);
            this.Controls.Add(this.configGB);
            this.Controls.Add(this.okBtn);
            this.Controls.Add(this.cancelBtn);
            this.Controls.Add(this.helpBtn);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ConfigDlg";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "PowerShell Module";
            this.Load += new System.EventHandler(this.ConfigDlg_Load);
            this.HelpRequested += new System.Windows.Forms.HelpEventHandler(this.ConfigDlg_HelpRequested);
            this.configGB.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        //**********************************************************************************************************
        // SetData Method
        //
        /// <summary>
        /// Hands the dialog the step's configuration; the module names the dialog.
        /// </summary>
        public void SetData(string configXml, string stepName, int stepNumber, IModuleConfigServices services,
            ModuleConfig module)
        {
            m_stepName = stepName;
            m_stepNumber = stepNumber;
            m_services = services;
            Text = module.Name + " Module";

            // A configuration that can't be read is shown as the default: no script.
            m_settings = new StepConfigSettings();
            try
            {
                m_settings.Load(configXml);
            }
            catch
            {
                // A fresh object replaces the one whose Load threw, so the dialog starts from pure
                // defaults.
                m_settings = new StepConfigSettings();
            }
        }

        //**********************************************************************************************************
        // GetData Method
        //
        /// <summary>
        /// Gives the new configuration, or null unless OK was clicked.
        /// </summary>
        public void GetData(out string configXml)
        {
            configXml = m_newConfigXml;
        }

        private void ConfigDlg_Load(object sender, System.EventArgs e)
        {
            // An empty step name is left out of the title, so an unnamed step 3 reads
            // "Configuration of step number 3".
            if (m_stepName.Length == 0)
                configGB.Text = String.Format(CultureInfo.CurrentCulture, "Configuration of step number {0}", m_stepNumber);
            else
                configGB.Text = String.Format(CultureInfo.CurrentCulture, "Configuration of '{0}', step number {1}", m_stepName, m_stepNumber);

            // The script shown comes from the settings that SetData parsed, or from their default
            // when parsing failed.
            scriptTB.Text = m_settings.ScriptText;
        }

        private void okBtn_Click(object sender, System.EventArgs e)
        {
            // New settings are built here instead of editing m_settings, so the saved XML carries
            // only the script text taken from the box.
            var settings = new StepConfigSettings();
            settings.ScriptText = scriptTB.Text;
            m_newConfigXml = settings.Save();
        }

        private void helpBtn_Click(object sender, System.EventArgs e)
        {
            m_services.ShowBuiltInHelpPage("PowerShellModule_ConfigDlg");
        }

        private void ConfigDlg_HelpRequested(object sender, System.Windows.Forms.HelpEventArgs hlpevent)
        {
            // F1 opens the same page as the Help button.
            hlpevent.Handled = true;
            // Setting Handled stops the request from going on to parent controls, and
            // InvokeOnClick raises the Help button's Click event, which runs helpBtn_Click.
            this.InvokeOnClick(helpBtn, new EventArgs());
        }
    }
}
