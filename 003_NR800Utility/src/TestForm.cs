using System;
using System.Windows.Forms;
using UM800LLibrary;

namespace NR800Utility
{
    /// <summary>
    /// Test window. It puts the reader into Auto mode, and the reader's keyboard output lands in
    /// the focused text box. Enter, Tab and Esc become text: the form has no Accept/Cancel button
    /// and no mnemonics. It closes with the title-bar close box. The UM800L belongs to MainForm,
    /// which returns the reader to Command mode afterwards, so it is never disposed here.
    /// </summary>
    class TestForm : Form
    {
        private UM800L _um800l;

        public TestForm(UM800L um800l)
            : base()
        {
            //This call is required by the Windows Form Designer.
            this.InitializeComponent();
            _um800l = um800l;
        }

        private void TestForm_Load(object sender, EventArgs e)
        {
            MultiLang.ApplyLanguage(this, null);
            ScaleControls.ScaleUI(this);
            _um800l.SetActiveMode(UM800L.ActiveMode.Auto);
        }

        //Form overrides dispose to clean up the component list.
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        //Required by the Windows Form Designer
        private System.ComponentModel.IContainer components = null;
        private TextBox uxOutput;

        //NOTE: The following procedure is required by the Windows Form Designer
        //It can be modified using the Windows Form Designer.  
        //Do not modify it using the code editor.
        private void InitializeComponent()
        {
            this.uxOutput = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            // 
            // uxOutput
            // 
            this.uxOutput.AcceptsReturn = true;
            this.uxOutput.AcceptsTab = true;
            this.uxOutput.Dock = System.Windows.Forms.DockStyle.Fill;
            this.uxOutput.Location = new System.Drawing.Point(0, 0);
            this.uxOutput.Multiline = true;
            this.uxOutput.Name = "uxOutput";
            this.uxOutput.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.uxOutput.Size = new System.Drawing.Size(600, 400);
            this.uxOutput.TabIndex = 0;
            // 
            // TestForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(9F, 18F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(600, 400);
            this.Controls.Add(this.uxOutput);
            this.ActiveControl = this.uxOutput;
            this.Font = new System.Drawing.Font("Arial", 12F);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "TestForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Tag = "U0010";
            this.Text = "Test";
            this.Load += new System.EventHandler(this.TestForm_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
