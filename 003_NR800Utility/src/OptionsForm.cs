/*
 * Shows one full-width button per entry of an id-to-name dictionary, closes when one is clicked,
 * and exposes that button's text as SelectedString. Device-change notifications may arrive on
 * other threads, so OptionsForm_OnRefreshDeviceList passes them through Invoke to UpdateList.
 * UpdateList adds, renames, enables or disables the button whose Tag equals the id. InitializeList
 * clears the collection first, so the form holds only these buttons, and UpdateList's query treats
 * every control as a Button.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace NR800Utility
{
    class OptionsForm : Form
    {
        #region    // for TagForm

        private string _selectedString;
        public string SelectedString
        {
            get { return _selectedString; }
        }

        //List the Init Device from MainForm.
        public OptionsForm(Dictionary<string, string> options)
            : base()
        {
            //This call is required by the Windows Form Designer.
            this.InitializeComponent();
            //Add any initialization after the InitializeComponent() call
            InitializeList(options);
            // Stays empty if the form is closed without a device being clicked.
            _selectedString = "";
        }

        //Monitors the Change of Device, only for Tag section.
        public void OptionsForm_OnRefreshDeviceList(EDeviceInfoChangedType type,
                string id, string name)
        {
            //Use Invoke function to keep thread safety
            try
            {
                // Invoke runs UpdateList on the UI thread and waits for it; if the window handle
                // does not exist yet or is already gone, the exception is caught and only printed,
                // so that change is lost.
                this.Invoke(
                    new RefreshDeviceInfoEventHandler(UpdateList),
                    new object[] { type, id, name });
            }
            catch (Exception err)
            {
                System.Diagnostics.Debug.Print("Options ERR: " + err.Message);
            }
        }

        private void InitializeList(Dictionary<string, string> options)
        {
            this.SuspendLayout();   // suspend layout

            // Removes anything the designer added, so the collection holds buttons only.
            this.Controls.Clear();
            foreach ( var option in options )
            {
                AddDevice( option.Key, option.Value );
            }

            this.ResumeLayout();    // resume layout
        }

        private void AddDevice(string id, string name)
        {
            Button btn = new Button();
            btn.Tag = id;
            btn.Text = name;
            // Counted before the add, so names run uxButton_0, uxButton_1, and so on.
            btn.Name = string.Format("uxButton_{0}", Controls.Count);
            btn.Size = new System.Drawing.Size(400, 70);
            btn.Dock = DockStyle.Top;
            btn.Click += Button_Click;

            this.Controls.Add(btn);
            // Docked controls are laid out from the end of the collection, so moving each new
            // button to index 0 stacks it below the earlier ones and keeps insertion order from
            // top to bottom.
            this.Controls.SetChildIndex(btn, 0);
        }
        
        private void UpdateList(EDeviceInfoChangedType type,
                string id, string name)
        {
            // Matches on Tag (the id), not on the shown name; null when no button has that id.
            Button curBtn = (from Button btn in Controls where (btn.Tag as string).Equals(id) select btn).FirstOrDefault();

            switch (type)
            {
                case EDeviceInfoChangedType.New:
                    if (curBtn != null)
                    {
                        curBtn.Enabled = true;
                    }
                    else
                    {
                        AddDevice(id, name);
                    }
                    break;
                case EDeviceInfoChangedType.Update:
                    if (curBtn == null)
                    {
                        AddDevice(id, name);
                    }
                    else
                    {
                        curBtn.Text = name;
                    }
                    break;
                case EDeviceInfoChangedType.Remove:
                    if (curBtn != null)
                    {
                        // Removed devices are only disabled, so a later New for the same id
                        // re-enables the same button instead of adding another.
                        curBtn.Enabled = false;
                    }
                    break;
                default:
                    break;
            }
        }

        private void Button_Click(object sender, EventArgs e)
        {
            // Returns the device name from Text, not the id held in Tag.
            _selectedString = (sender as Button).Text;
            this.Close();
        }
        #endregion // for TagForm
 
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

        //NOTE: The following procedure is required by the Windows Form Designer
        //It can be modified using the Windows Form Designer.  
        //Do not modify it using the code editor.
        private void InitializeComponent()
        {
            this.SuspendLayout();
            //
            // OptionForm
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(10F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(429, 350);
            this.DoubleBuffered = true;
            this.Font = new System.Drawing.Font("新細明體", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Margin = new System.Windows.Forms.Padding(4);
            this.MinimizeBox = false;
            this.Name = "OptionsForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "選擇連線目標";
            this.ResumeLayout(false);

        }

    }
}
