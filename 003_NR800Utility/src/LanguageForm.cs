/*
 * Reads and writes the device's keyboard language through the UM800L GNetPlus register interface
 * and shows it in a combo box. Loading the form and pressing Get both call ReadLanguage, which
 * reads the stored language ID and selects it in the list. Set turns the selected layout into an
 * OEM key table, then writes the table and then the ID. The static methods take the device and
 * combo box as arguments, so they can run without opening this form.
 */
namespace NR800Utility
{
    using KeyboardLib;

    using System;
    using System.Windows.Forms;
    using System.Runtime.CompilerServices;
    using System.Diagnostics;
    using System.ComponentModel;
    



    public partial class LanguageForm : Form
    {
        public LanguageForm(UM800LLibrary.UM800L um800l) : base()
        {
            //This call is required by the Windows Form Designer.
            this.InitializeComponent();
            // Kept for the Load and button handlers; the constructor never touches the device, so
            // nothing is read until Load fires.
            _um800l = um800l;
        }

        private void LanguageForm_Load(object sender, EventArgs e)
        {
            ReadLanguage(_um800l, cboLanguages);
        }

        private void btnGet_Click(object sender, EventArgs e)
        {
            ReadLanguage(_um800l, cboLanguages);
        }

        private void btnSet_Click(object sender, EventArgs e)
        {
            if (SetLanguage(_um800l, cboLanguages))
                MessageBox.Show("Set Language Table OK", "Infomation", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            else
                MessageBox.Show("Set Language Table fail", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);

        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        public static bool SetLanguage(UM800LLibrary.UM800L um800l, ComboBox languageBox)
        {
            bool retval = false;
            // Zero means no layout was resolved from the selection; then nothing is written and
            // false is returned.
            IntPtr languageID = KeyCodes.GetLayoutFromLanguageBox(languageBox);
            if (languageID != IntPtr.Zero)
            {
                // The table is built with the JIS106 code type whichever layout is chosen.
                KeyboardLib.KeyCodes.KBCodeTypeConstants extendID = KeyCodes.KBCodeTypeConstants.TYPE_JIS106;
                KeyboardLib.KeyCodes.KeyboardLayoutTable keyTable = KeyCodes.MakeKeyboardLayoutTable(languageID, extendID, true);
                byte[] key = keyTable.ToBytes(KeyCodes.KeyboardLayoutTable.ToBytesType.OEM);
                retval = SetLanguage(um800l, languageID.ToInt32(), key);
            }
            return retval;
        }

        public static bool SetLanguage(UM800LLibrary.UM800L um800l, int langID, byte[] keyTable)
        {
            // The writes get a 3000 ms timeout; the previous timeout is restored afterwards
            // whether or not they succeeded.
            int bakTimeout = um800l.GNetPlus.Timeout;
            um800l.GNetPlus.Timeout = 3000;

            bool retval = um800l.GNetPlus.SetRegister(REGISTER_LANGUAGE_TABLE_ADDRESS, keyTable.Length, keyTable, 0);
            if (retval)
            {
                // Four bytes in the machine's byte order, matching the 4-byte ID register.
                byte[] langIDBytes = BitConverter.GetBytes(langID);
                // The ID is written only after the table write succeeds, so a failed table write
                // leaves the stored ID untouched.
                retval = um800l.GNetPlus.SetRegister(REGISTER_LANGUAGE_ID_ADDRESS, langIDBytes.Length, langIDBytes, 0);
            }

            um800l.GNetPlus.Timeout = bakTimeout;
            return retval;
        }

        public static bool ReadLanguage(UM800LLibrary.UM800L um800l, ComboBox dest)
        {
            IntPtr curLangID = GetDeviceLanguageID(um800l, 0x04090409);
            if (curLangID == KeyCodes.LANGUAGE_HANDLE_INVALID)
            {
                Debug.Print("Err Lang ID");
                return false;
            }

            // An ID of -1 has no entry in the layout list, so the list is filled normally and a
            // built-in English item is appended and selected.
            if (curLangID.ToInt32() == -1)
            {
                KeyCodes.RefreshLanguageBoxList(dest);
                dest.Items.Add("English (Built-in)");
                dest.SelectedIndex = dest.Items.Count - 1;
            }
            else
            {
                KeyCodes.RefreshLanguageBoxList(dest, curLangID);
            }
            return true;
        }

        public static IntPtr GetDeviceLanguageID(UM800LLibrary.UM800L um800l, int defaultID)
        {
            // If the register read fails, 0 is returned as is rather than the default.
            int currentID = 0;
            if (um800l.GNetPlus.GetRegister(REGISTER_LANGUAGE_ID_ADDRESS, ref currentID))
            {
                // A stored zero is replaced by defaultID; ReadLanguage passes 0x04090409.
                if (currentID == 0)
                {
                    currentID = defaultID;
                }
            }
            return new IntPtr(currentID);
        }
    }
}
