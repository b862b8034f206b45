// With MainFormTests' helpers: the program's start, disconnecting and closing, a reader that goes
// away, the chooser following ports, LanguageForm's static calls, the rules the jobs rest on, and
// INIFile.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using UM800LLibrary;
using Xunit;

namespace NR800Utility.Tests
{
    public sealed partial class MainFormTests
    {
        /// <summary>
        /// Expected Disconnected() result: Connect caption, alert shown, the alert text, and none
        /// of the five connection-only controls enabled.
        /// </summary>
        const string DisconnectedState = "Connect|True|Not connected yet.|0";

        /// <summary>
        /// Joins the connect caption, the alert's visibility and text, and how many of the five
        /// controls are enabled, so one string compare checks the whole disconnected look.
        /// </summary>
        string Disconnected() => string.Join("|", F<Button>("uxConnect").Text, F<Label>("lblAlert").Visible, F<Label>("lblAlert").Text,
            new[] { "uxReadSettings", "uxTestWindow", "uxUpdate", "uxPrefix", "uxSuffix" }.Count(n => F<Control>(n).Enabled));

        [Fact]
        public void Program_OpensTheMainWindowDisconnected_WithLangIniTranslations()
        {
            // MultiLang keeps these for the whole run: keys no other test reads.
            string lang = Path.Combine(Application.StartupPath, "lang.ini"), state = null;
            // The assertion on "Allgemein" shows the program reads lang.ini from its start-up
            // folder. The file must exist before the entry point runs and is deleted only after
            // the thread ends.
            File.WriteAllLines(lang, new[] { "U0004=Allgemein", "G0005=Präfix:" });
            Exception error = null;
            // The entry point runs its own message loop, so it gets its own STA thread. When is
            // armed there first, and its timer ticks once that loop pumps; the tick captures state
            // and closes the main window, which lets EntryPoint.Invoke return.
            var t = new Thread(() =>
            {
                When("MainForm", f =>
                {
                    try
                    {
                        _form = (MainForm)f;
                        state = string.Join("|", Disconnected(), F<Button>("uxConnect").Enabled, f.Text,
                            F<TabControl>("tabControl1").TabPages[0].Text, All(f).OfType<Label>().First(l => (string)l.Tag == "G0005").Text);
                    }
                    catch (Exception ex) { error = ex; }
                    // The window closes even when capturing failed, so the thread still ends and
                    // the error is rethrown below instead of the join timing out.
                    f.Close();
                });
                typeof(MainForm).Assembly.EntryPoint.Invoke(null, null);
            });
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            // Join gives false after 30 s without the thread ending, which means the window never
            // closed.
            bool ended = t.Join(30000);
            File.Delete(lang);
            Assert.True(ended, "the main window did not close");
            // ExceptionDispatchInfo rethrows the UI thread's error on the test thread and keeps
            // its original stack trace.
            if (error != null) ExceptionDispatchInfo.Capture(error).Throw();
            var v = typeof(MainForm).Assembly.GetName().Version;
            // The title comes from the assembly version: for version 1.2 with revision 5 the
            // expected title is "NR800 UtilityV1.2R5_Beta1".
            Assert.Equal($"{DisconnectedState}|True|NR800 UtilityV{v.Major}.{v.Minor}R{v.Revision}_Beta1|Allgemein|Präfix:", state);
        }

        [Fact]
        public void MultiLang_MenuStripWithTextBoxAndSeparatorOnTop_TranslatesItsMenuItems()
        {
            // keys no other test reads
            string lang = Path.GetTempFileName();
            File.WriteAllLines(lang, new[] { "M0001=Datei", "M0002=Öffnen" });
            var multiLang = typeof(MainForm).Assembly.GetType("NR800Utility.MultiLang");
            // BuildDictionary loads the file before it is deleted, so the translations stay
            // available to ApplyLanguage afterwards.
            multiLang.GetMethod("BuildDictionary").Invoke(null, new object[] { lang });
            File.Delete(lang);
            var open = new ToolStripMenuItem("Open") { Tag = "M0002" };
            var file = new ToolStripMenuItem("File", null, open) { Tag = "M0001" };
            using (var form = new Form())
            {
                var menu = new MenuStrip();
                // A text box and a separator come before the menu item, so ApplyLanguage must get
                // past items that are not menu items to reach the tagged item and its drop-down
                // child.
                menu.Items.AddRange(new ToolStripItem[] { new ToolStripTextBox(), new ToolStripSeparator(), file });
                form.Controls.Add(menu);
                multiLang.GetMethod("ApplyLanguage", new[] { typeof(Control), typeof(ToolTip) }).Invoke(null, new object[] { form, null });
            }
            Assert.Equal("Datei|Öffnen", file.Text + "|" + open.Text);
        }

        [Fact]
        public void Disconnect_ReaderBackToAutoMode_PortClosed_FormDisconnected()
        {
            Start(Standard);
            Ui(() =>
            {
                Connect();
                // A click while connected disconnects; the device's log must then show active mode
                // 00 as the last one set, and the port must be closed.
                F<Button>("uxConnect").PerformClick();
                Assert.Equal("00", LastMode(Log()));
                Assert.Contains("connection closed", Log());
                Assert.False(F<UM800L>("_um800l").PortOpen);
                Assert.Equal(DisconnectedState, Disconnected());
                Assert.Equal("Europe (865.7 ~ 867.5)|14", F<ComboBox>("uxProfile").Text + "|" + F<ComboBox>("uxProfile").Items.Count);
                // A change made after disconnecting must still leave Update disabled.
                F<NumericUpDown>("uxTimeToRemove").Value = 9;
                Assert.False(F<Button>("uxUpdate").Enabled);
            });
        }

        [Fact]
        public void Close_RefusedWhileAHandlerRuns_OtherwiseReaderBackToAutoMode()
        {
            Start(Standard);
            Ui(() =>
            {
                Connect();
                var um800l = F<UM800L>("_um800l");
                bool? refused = null;
                // Setting 9 makes the form differ from the reader's 3, so Prev. Setting has a
                // value to put back and raises ValueChanged while its handler runs.
                F<NumericUpDown>("uxTimeToRemove").Value = 9;
                // Prev. Setting puts back 3 while its handler runs; the close request comes then.
                F<NumericUpDown>("uxTimeToRemove").ValueChanged += (s, e) =>
                {
                    // The null check makes only the first ValueChanged ask to close. A form that
                    // is not yet disposed right after uxExit's click means the close was refused.
                    if (refused == null) { F<Button>("uxExit").PerformClick(); refused = !_form.IsDisposed; }
                };
                F<Button>("uxReadSettings").PerformClick();
                Assert.True(refused);
                // Once the handler has finished, the same click closes the form, closes the port
                // and leaves the reader in mode 00.
                F<Button>("uxExit").PerformClick();
                Assert.True(_form.IsDisposed);
                Assert.False(um800l.PortOpen);
                Assert.Equal("00", LastMode(Log()));
            });
        }

        [Fact]
        public void ReaderGone_TheFormDisconnects()
        {
            Start(Standard);
            Ui(() =>
            {
                Connect();
                // Killing the device process drops the TCP link. The loop pumps messages for up to
                // 5 s (100 × 50 ms) while the form notices and resets.
                _dev.Kill();
                _dev.WaitForExit();
                for (int i = 0; i < 100 && F<Button>("uxConnect").Text != "Connect"; i++) { Application.DoEvents(); Thread.Sleep(50); }
                Assert.Equal(DisconnectedState, Disconnected());
                Assert.False(F<UM800L>("_um800l").PortOpen);
            });
        }

        // No transport reports a port added, and TCPClientComm reports only its open port gone, so
        // the chooser (open only while no port is) gets these notices here as UM800L raises them.
        [Fact]
        public void Chooser_FollowsPortsThatComeAndGo()
        {
            Start();
            // Adds a second endpoint to the port list; it is the one later reported as removed.
            Environment.SetEnvironmentVariable("UM800L_TCP_PORTS", _port + ";127.0.0.1:9");
            string listed = null;
            Ui(() =>
            {
                When("OptionsForm", f =>
                {
                    // UM800L's private OnPortEvent delegate is invoked directly, with the null
                    // sender, event code and port name a transport would pass.
                    var onPort = (Delegate)typeof(UM800L).GetField("OnPortEvent", Any).GetValue(F<UM800L>("_um800l"));
                    onPort.DynamicInvoke(null, IMSComm.CommPortEventConstants.pwfAdded, "127.0.0.1:7");
                    onPort.DynamicInvoke(null, IMSComm.CommPortEventConstants.pwfRemoved_DelayedClose, "127.0.0.1:9");
                    listed = string.Join(",", All(f).OfType<Button>().Where(b => b.Text.StartsWith("127.0.0.1:") && b.Text != _port)
                        .OrderBy(b => b.Text).Select(b => b.Text + (b.Enabled ? "" : " off")));
                    // Picking the device's own port closes the chooser, so the connect click below
                    // returns.
                    Click(f, _port);
                });
                F<Button>("uxConnect").PerformClick();
                Assert.Equal("Disconnect", F<Button>("uxConnect").Text);
            });
            Assert.Equal("127.0.0.1:7,127.0.0.1:9 off", listed);
        }

        [Fact]
        public void LanguageForm_SetLanguageWritesTableThenId_IdReadsBack()
        {
            Start();
            // 512 bytes of i*7 wrapped to a byte: 0, 7, 14 … 252, then 37*7 = 259 gives 3.
            var table = Enumerable.Range(0, 512).Select(i => (byte)(i * 7)).ToArray();
            using (var u = new UM800L("HID (Name)"))
            {
                Assert.True(u.Connect(_port, "AUTO"));
                Assert.Equal(-1, LanguageForm.GetDeviceLanguageID(u, 0x04090409).ToInt32()); // blank: built-in English
                int mark = Log().Length;
                Assert.True(LanguageForm.SetLanguage(u, 0x0411, table));
                // Each match keeps the address and byte count. The expected list is the 512-byte
                // table in chunks at 0x8000, 0x80FD and 0x81FA (253 + 253 + 6 = 512), followed by
                // 4 bytes at 0x8200.
                var writes = Regex.Matches(Log().Substring(mark), @"register write .*0x(8\w+)\+(\d+)").Cast<Match>().Select(m => m.Groups[1].Value + "+" + m.Groups[2].Value);
                Assert.Equal("8000+253,80FD+253,81FA+6,8200+4", string.Join(",", writes));
                byte[] read = null;
                // Reads the 512 bytes at 0x8000 back to compare with what was sent.
                Assert.True(u.GNetPlus.GetRegister(0x8000, 512, ref read, 0));
                Assert.Equal(table, read);
                Assert.Equal(0x0411, LanguageForm.GetDeviceLanguageID(u, 0x04090409).ToInt32());
                Assert.True(LanguageForm.SetLanguage(u, 0, table));
                Assert.Equal(0x04090409, LanguageForm.GetDeviceLanguageID(u, 0x04090409).ToInt32()); // 0: the default
                // With the port closed the ID read fails, so ReadLanguage returns false.
                u.PortOpen = false;
                Assert.False(LanguageForm.ReadLanguage(u, null)); // no ID read: the box is left alone
            }
        }

        [Fact]
        public void TagInterval_TypedValueRoundsDownTo10ms_WrittenIn10msUnits()
        {
            Start(Standard);
            Ui(() =>
            {
                Connect();
                F<TabControl>("tabControl1").SelectedIndex = 2;
                var box = F<NumericUpDown>("uxTagEventInterval");
                box.Focus();
                box.Value = 1237;
                // Moving focus away commits the typed value, and 1237 becomes 1230; Update then
                // stores 1230 / 10 = 123 at the tag-interval offset.
                F<Button>("uxUpdate").Focus(); // as the click on Update takes the focus
                Assert.Equal(1230, box.Value);
                Update();
                Assert.Equal(123, Eeprom()[UM800LDeviceSettings.TagEventIntervalOffset]);
            });
        }

        [Fact]
        public void Loading_ConnectAndDisconnect_NeverEnableUpdate()
        {
            Start(Standard);
            Ui(() =>
            {
                var enabled = new List<bool>();
                // Records every change of Enabled, so a brief true during the loading done by
                // Connect or Disconnect is caught even if it is reset afterwards.
                F<Button>("uxUpdate").EnabledChanged += (s, e) => enabled.Add(((Button)s).Enabled);
                Connect();
                F<Button>("uxConnect").PerformClick();
                Assert.DoesNotContain(true, enabled);
            });
        }

        [Fact]
        public void Profile_BuiltInIdSelectsItsEntry_NoUserDefinedEntry()
        {
            // Only the profile byte at 0x1E is set, so the reader holds a built-in profile and no
            // user-defined list.
            Start(Image(0x1E, "03"));
            Ui(() =>
            {
                Connect();
                // 14 items, one fewer than the 15 shown for Standard's user-defined list, so a
                // built-in ID adds no user-defined entry.
                Assert.Equal("USA (902.75 ~ 927.25)|14", F<ComboBox>("uxProfile").Text + "|" + F<ComboBox>("uxProfile").Items.Count);
            });
        }
    }

    public class INIFileTests
    {
        [Fact]
        public void INIFile_RoundTripsAKey_MissingKeyOrSectionIsFalse()
        {
            string path = Path.GetTempFileName();
            File.WriteAllLines(path, new[] { "[A]", "k=1", "", "[B]", "x=2" });
            var t = typeof(MainForm).Assembly.GetType("NR800Utility.INIFile");
            Func<string, string, string> get = (key, section) =>
            {
                // args[1] starts as "unset". Reflection copies the ref result back into the array,
                // so a found key replaces it, while a missing one leaves it alone and the method
                // returns false.
                var args = new object[] { key, "unset", null, section };
                return (bool)t.GetMethod("GetKeyValue").Invoke(Activator.CreateInstance(t, path), args) ? (string)args[1] : "false";
            };
            // Enum value 1 is Update. Section "b" matches [B] without regard to case, and k is not
            // in it, so k=5 is inserted after x=2 and [A]'s k=1 stays.
            t.GetMethod("SetKeyValue").Invoke(Activator.CreateInstance(t, path), new object[] { "k", "5", "b", Enum.ToObject(t.GetNestedType("iniFileKeyOption"), 1) });
            // Expected: K found in [B] despite its case, [A] keeps 1, x is not in [A], and section
            // C does not exist.
            Assert.Equal("5|1|false|false", string.Join("|", get("K", "B"), get("k", "A"), get("x", "A"), get("k", "C")));
            File.Delete(path);
        }
    }
}
