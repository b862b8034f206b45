/*
 * Holds one process-wide table of display strings loaded from key=value text lines, and applies it
 * to Windows Forms controls and menu items whose Tag holds a key. BuildDictionary fills the table,
 * LookUp returns one entry, and ApplyLanguage walks a control tree, replacing each tagged
 * control's Text or tooltip. Keys are lower-cased on load and on lookup, so tags match regardless
 * of case. ApplyLanguage only changes text after BuildDictionary has filled the table.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Diagnostics;


namespace NR800Utility
{
    class MultiLang
    {
        public static bool BuildDictionary(string filePath)
        {
            // Reloading the file already loaded, or naming a missing file, returns false without
            // reading.
            if (m_filePath == filePath || !System.IO.File.Exists(filePath))
                return false;

            try
            {
                using (System.IO.StreamReader sr = new System.IO.StreamReader(filePath))
                {
                    while (sr.Peek() >= 0)
                    {
                        string key, value;
                        int eqpos = 0;
                        string readline = sr.ReadLine();

                        // Only the first '=' splits, so "msg=a=b" gives key "msg" and value "a=b";
                        // lines without '=' are skipped and values are not trimmed.
                        eqpos = readline.IndexOf("=");
                        if (eqpos > -1)
                        {
                            key = readline.Substring(0, eqpos).ToLower();
                            value = readline.Substring(eqpos + 1);

                            // The table is not cleared first, so a repeated key or a later file
                            // overwrites earlier values, while keys absent from the new file keep
                            // their old text.
                            if(m_dicLang.ContainsKey(key))
                                m_dicLang[key] = value;
                            else
                                m_dicLang.Add(key, value);
                        }
                    }
                    // Set only once the whole file has been read; if reading throws, the path is
                    // not recorded and the method still returns true.
                    m_filePath = filePath;
                }
            }
            catch (Exception ex)
            {
                Debug.Print("[ERR]" + ex.Message);
            }
            return true;
        }

        public static string LookUp(string key, string def = "???")
        {
            string skey = key.ToLower();
            if (m_dicLang.ContainsKey(skey))
                return m_dicLang[skey];
            else
                return def;
        }

        public static void ApplyLanguage(Control container, ToolTip toolTip = null)
        {
            string key;
            bool tip;
            string value;

            // if form has a main menu
            if (container is MenuStrip)
            {
                MenuStrip menuStrip = (MenuStrip)container;
                foreach (ToolStripItem item in menuStrip.Items)
                {
                    if (item is ToolStripMenuItem)
                        ApplyLanguage(item as ToolStripMenuItem);
                }
            }
            // for each inside control
            else
            {
                // Children are translated before the container itself, depth first.
                foreach (Control ctrl in container.Controls)
                {
                    ApplyLanguage(ctrl, toolTip);
                }
            }
            
            key = container.Tag as string;
            if (key == null || key == "")
                return;

            key = key.ToLower();
            // Tooltip keys are recognised only when a ToolTip is supplied; otherwise a "tip..."
            // tag is looked up as an ordinary key.
            tip = false;
            if (toolTip != null)
            {
                if (key.StartsWith("tip"))
                {
                    // Drops four characters, so tag "tip_save" is looked up as "save".
                    key = key.Substring(4);
                    tip = true;
                }
            }

            if (m_dicLang.TryGetValue(key, out value))
            {
                if (tip)
                    toolTip.SetToolTip(container, value);
                else
                    container.Text = value;
            }
        }

        public static void ApplyLanguage(ToolStripMenuItem menuItem)
        {
            string key = menuItem.Tag as string;
            string value;

            // Menu items have no tooltip handling; sub-items are visited even when this item has
            // no tag or no match.
            if (key != null && m_dicLang.TryGetValue(key.ToLower(), out value))
            {
                menuItem.Text = value;
            }
            foreach (ToolStripItem item in menuItem.DropDownItems)
            {
                if (item is ToolStripMenuItem)
                {
                    ApplyLanguage(item as ToolStripMenuItem);
                }
            }
        }

        private static Dictionary<string, string> m_dicLang = new Dictionary<string, string>();

        private static string m_filePath = "";
    }
}
