/*
 * Enlarges a control and all its descendants in proportion to the screen DPI, treating 96 DPI as
 * 100 percent.
 */
using System.Windows.Forms;
using System.Drawing;

namespace NR800Utility
{
    public static class ScaleControls
    {
        public static void ScaleUI(Control ctrl)
        {
            System.Drawing.Graphics gScreen = ctrl.CreateGraphics();
            int dpi = (int)gScreen.DpiX;
            int scale = 100;
            // Only exact steps of 24 DPI from 96 to 216 map to a percentage; e.g. 120 gives 125,
            // so 100x40 becomes 125x50. Other values below 240 leave 100, and 240 or more gives
            // 250.
            switch (dpi)
            {
                case 96: scale = 100; break;
                case 120: scale = 125; break;
                case 144: scale = 150; break;
                case 168: scale = 175; break;
                case 192: scale = 200; break;
                case 216: scale = 225; break;
                default:
                    if (dpi >= 240)
                        scale = 250;
                    break;
                
            }
            // The top control is resized but not moved; integer division truncates, so 75 at 125%
            // becomes 93.
            ctrl.Size = new Size(ctrl.Width * scale / 100, ctrl.Height * scale / 100);
            SetControlSize(ctrl, scale);
            
            gScreen.Dispose();
        }

        private static void SetControlSize(Control ctrl, int ratio)
        {
            TabControl tabControl = ctrl as TabControl;
            if (tabControl != null)
                tabControl.ItemSize = new Size(tabControl.ItemSize.Width * ratio / 100, tabControl.ItemSize.Height * ratio / 100);

            foreach (Control child in ctrl.Controls)
            {
                // Each child's position is scaled along with its size, recursively, so the layout
                // keeps its proportions; tab headers of a TabControl have their ItemSize scaled
                // too.
                child.Location = new Point(child.Location.X * ratio / 100, child.Location.Y * ratio / 100);
                child.Size = new Size(child.Width * ratio / 100, child.Height * ratio / 100);
                if (child.Controls.Count > 0)
                    SetControlSize(child, ratio);
            }
        }
    }
}
