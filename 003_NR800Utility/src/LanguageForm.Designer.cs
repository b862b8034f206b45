namespace NR800Utility
{
    partial class LanguageForm : System.Windows.Forms.Form
    {
        private UM800LLibrary.UM800L _um800l;

        #region Register Constants
        private const int REGISTER_LANGUAGE_TABLE_ADDRESS = 0x8000; //language table start address
        private const int REGISTER_LANGUAGE_TABLE_SIZE = 512;
        private const int REGISTER_LANGUAGE_ID_ADDRESS = 0x8200;     //language ID
        private const int REGISTER_LANGUAGE_ID_SIZE = 4;            //4 bytes
        #endregion


        //Form overrides dispose to clean up the component list.
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        //Required by the Windows Form Designer
        private System.ComponentModel.IContainer components = null;

        //NOTE: The following procedure is required by the Windows Form Designer
        //It can be modified using the Windows Form Designer.  
        //Do not modify it using the code editor.
        public System.Windows.Forms.TextBox txtView;
        public System.Windows.Forms.Label lblLanguage;
        internal System.Windows.Forms.Panel Panel1;
        public System.Windows.Forms.ComboBox cboLanguages;
        internal System.Windows.Forms.Button btnGet;
        internal System.Windows.Forms.Button btnSet;
        internal System.Windows.Forms.Button btnCancel;

        private void InitializeComponent()
        {
            this.txtView = new System.Windows.Forms.TextBox();
            this.lblLanguage = new System.Windows.Forms.Label();
            this.Panel1 = new System.Windows.Forms.Panel();
            this.cboLanguages = new System.Windows.Forms.ComboBox();
            this.btnGet = new System.Windows.Forms.Button();
            this.btnSet = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.Panel1.SuspendLayout();
            this.SuspendLayout();
            //
            // txtView
            //
            this.txtView.AcceptsReturn = true;
            this.txtView.BackColor = System.Drawing.SystemColors.Window;
            this.txtView.Cursor = System.Windows.Forms.Cursors.IBeam;
            this.txtView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtView.Font = new System.Drawing.Font("細明體", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.txtView.ForeColor = System.Drawing.SystemColors.WindowText;
            this.txtView.Location = new System.Drawing.Point(0, 0);
            this.txtView.MaxLength = 0;
            this.txtView.Multiline = true;
            this.txtView.Name = "txtView";
            this.txtView.ReadOnly = true;
            this.txtView.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.txtView.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtView.Size = new System.Drawing.Size(602, 333);
            this.txtView.TabIndex = 33;
            this.txtView.WordWrap = false;
            //
            // lblLanguage
            //
            this.lblLanguage.BackColor = System.Drawing.SystemColors.Control;
            this.lblLanguage.Cursor = System.Windows.Forms.Cursors.Default;
            this.lblLanguage.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblLanguage.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblLanguage.Location = new System.Drawing.Point(0, 0);
            this.lblLanguage.Name = "lblLanguage";
            this.lblLanguage.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.lblLanguage.Size = new System.Drawing.Size(93, 28);
            this.lblLanguage.TabIndex = 29;
            this.lblLanguage.Text = "Language";
            this.lblLanguage.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            //
            // Panel1
            //
            this.Panel1.Controls.Add(this.cboLanguages);
            this.Panel1.Controls.Add(this.btnGet);
            this.Panel1.Controls.Add(this.btnSet);
            this.Panel1.Controls.Add(this.btnCancel);
            this.Panel1.Controls.Add(this.lblLanguage);
            this.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.Panel1.Location = new System.Drawing.Point(0, 333);
            this.Panel1.Name = "Panel1";
            this.Panel1.Size = new System.Drawing.Size(602, 28);
            this.Panel1.TabIndex = 34;
            //
            // cboLanguages
            //
            this.cboLanguages.BackColor = System.Drawing.SystemColors.Window;
            this.cboLanguages.Cursor = System.Windows.Forms.Cursors.Default;
            this.cboLanguages.Dock = System.Windows.Forms.DockStyle.Fill;
            this.cboLanguages.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboLanguages.ForeColor = System.Drawing.SystemColors.WindowText;
            this.cboLanguages.Location = new System.Drawing.Point(93, 0);
            this.cboLanguages.Name = "cboLanguages";
            this.cboLanguages.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.cboLanguages.Size = new System.Drawing.Size(312, 24);
            this.cboLanguages.TabIndex = 34;
            //
            // btnGet
            //
            this.btnGet.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnGet.Location = new System.Drawing.Point(405, 0);
            this.btnGet.Name = "btnGet";
            this.btnGet.Size = new System.Drawing.Size(59, 28);
            this.btnGet.TabIndex = 33;
            this.btnGet.Text = "Get";
            this.btnGet.UseVisualStyleBackColor = true;
            this.btnGet.Click += new System.EventHandler(this.btnGet_Click);
            //
            // btnSet
            //
            this.btnSet.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnSet.Location = new System.Drawing.Point(464, 0);
            this.btnSet.Name = "btnSet";
            this.btnSet.Size = new System.Drawing.Size(59, 28);
            this.btnSet.TabIndex = 31;
            this.btnSet.Text = "Set";
            this.btnSet.UseVisualStyleBackColor = true;
            this.btnSet.Click += new System.EventHandler(this.btnSet_Click);
            //
            // btnCancel
            //
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnCancel.Location = new System.Drawing.Point(523, 0);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(79, 28);
            this.btnCancel.TabIndex = 32;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            //
            // LanguageForm
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(9F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(602, 361);
            this.Controls.Add(this.txtView);
            this.Controls.Add(this.Panel1);
            this.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Margin = new System.Windows.Forms.Padding(4);
            this.Name = "LanguageForm";
            this.Text = "LanguageForm";
            this.Load += new System.EventHandler(this.LanguageForm_Load);
            this.Panel1.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
