/*
 * Holds two small helpers, a modal text prompt built in code and an integer clamp extension.
 * InputBox lays out its own form, blocks on ShowDialog and writes the answer back through the ref
 * parameter, so the caller's variable both fills the box and receives the result.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace NR800Utility
{
    static class Extra
    {
        /// <summary>
        /// Modal prompt with a text box. OK returns the text in value; Cancel or closing the window
        /// returns "" in value.
        /// </summary>
        public static void InputBox(string prompt, string title, ref string value)
        {
            using (Form form = new Form())
            {
                Label uxPrompt = new Label();
                TextBox uxValue = new TextBox();
                Button uxOK = new Button();
                Button uxCancel = new Button();

                uxPrompt.Location = new Point(12, 12);
                uxPrompt.Size = new Size(360, 20);
                uxPrompt.Text = prompt;
                uxValue.Location = new Point(12, 36);
                uxValue.Size = new Size(360, 20);
                uxValue.Text = value;
                uxOK.DialogResult = DialogResult.OK;
                uxOK.Location = new Point(216, 68);
                uxOK.Text = "OK";
                uxCancel.DialogResult = DialogResult.Cancel;
                uxCancel.Location = new Point(297, 68);
                uxCancel.Text = "Cancel";

                // These make Enter press OK and Esc press Cancel, and each button's DialogResult
                // ends ShowDialog with that result.
                form.AcceptButton = uxOK;
                form.CancelButton = uxCancel;
                form.ClientSize = new Size(384, 103);
                form.Controls.AddRange(new Control[] { uxPrompt, uxValue, uxOK, uxCancel });
                form.FormBorderStyle = FormBorderStyle.FixedDialog;
                form.MaximizeBox = false;
                form.MinimizeBox = false;
                form.ShowInTaskbar = false;
                form.StartPosition = FormStartPosition.CenterParent;
                form.Text = title;

                // Any result other than OK, the title-bar close box included, gives "", the same
                // value an empty OK gives.
                value = form.ShowDialog() == DialogResult.OK ? uxValue.Text : "";
            }
        }

        /// <summary>
        /// Clamps value to min..max.
        /// </summary>
        public static int ToSafeRange(this int value, int min, int max)
        {
            // Max lifts value to min, then Min lowers it to max: 5.ToSafeRange(0, 3) gives 3 and
            // -2.ToSafeRange(0, 3) gives 0. When min exceeds max, the result is max.
            return Math.Min(Math.Max(value, min), max);
        }
    }
}
