// The NR800 Utility's jobs, run as a user runs them: the real MainForm on an STA thread, clicks
// through its own handlers, dialogs answered from a timer while they are modal, and the stand-in
// reader (stubs/NR800Device) reached through TCPClientComm. What the reader holds is checked
// through its log, a fresh UM800L read or a reconnect.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using UM800LLibrary;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace NR800Utility.Tests
{
    public sealed partial class MainFormTests : IDisposable
    {
        /// <summary>
        /// Lets F, Call and Raise reach private and protected members of the form, its controls and
        /// UM800L.
        /// </summary>
        const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;
        // RF power index -15 (12 dBm), 9600 baud, device ID 7, time to remove 3, repeat 2, always
        // scan, a user-defined list 921.0/920.5/920.0 MHz, prefix A Shift+B, suffix Enter and a
        // 100 ms delay, TID delimiter ',', vibrator off, buzzer on, tag interval 25, EPC + TID.
        static readonly byte[] Standard = Image(0x00, "F1", 0x10, "0607", 0x13, "0302", 0x19, "00",
            0x1E, "FE03000A0FA00064FFD80E0DA80E0BB40E09C0", 0x100, "00040105", 0x120, "0028FE0A", 0x140, "2C00FF1905");
        /// <summary>
        /// Fields() for a form connected to Standard. Other tests build their expectations from it
        /// by Replace, for example "|12|" to "|15|" when RF power is set to 15.
        /// </summary>
        const string StandardFields = "True|<A><Shift+B>|<Enter><Delay 100ms>|5|True|,|User Defined (921.00 ~ 920.00)|12|9600|False|True|7|3|2|250";

        Process _dev;
        readonly StringBuilder _log = new StringBuilder();
        /// <summary>
        /// _file holds the EEPROM image as hex text for the device process; Dispose deletes it.
        /// </summary>
        string _port, _file = Path.GetTempFileName();
        MainForm _form;

        /// <summary>
        /// Starts from ReservedLength bytes of 0xFF, which is a blank reader, then applies (offset,
        /// hex) pairs: Image(0x13, "0302") sets byte 0x13 to 3 and 0x14 to 2.
        /// </summary>
        static byte[] Image(params object[] patches)
        {
            var b = Enumerable.Repeat((byte)0xFF, UM800LDeviceSettings.ReservedLength).ToArray();
            for (int i = 0; i < patches.Length; i += 2)
            {
                var s = (string)patches[i + 1];
                // Two hex digits per byte; an odd trailing digit is dropped by s.Length / 2.
                for (int k = 0; k < s.Length / 2; k++) b[(int)patches[i] + k] = Convert.ToByte(s.Substring(2 * k, 2), 16);
            }
            return b;
        }

        /// <summary>
        /// BitConverter gives "0A-FF"; removing the dashes gives "0AFF", the form written to _file
        /// and compared with the Registers= line.
        /// </summary>
        static string Hex(byte[] b) => BitConverter.ToString(b).Replace("-", "");

        void Start(byte[] image = null)
        {
            // Port 0 makes the OS choose a free loopback port. The listener is stopped at once so
            // the device process can bind that number.
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            _port = "127.0.0.1:" + ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            string exe = Path.Combine(Path.GetDirectoryName(GetType().Assembly.Location), "NR800Device.exe");
            File.WriteAllText(_file, Hex(image ?? Image()));
            _dev = Process.Start(new ProcessStartInfo("mono", $"\"{exe}\" --port {_port.Split(':')[1]} --eeprom \"{_file}\"")
                { UseShellExecute = false, RedirectStandardOutput = true });
            // Output arrives on another thread, so appends and Log() share the lock on _log.
            _dev.OutputDataReceived += (s, e) => { lock (_log) _log.AppendLine(e.Data); };
            _dev.BeginOutputReadLine();
            // Waits up to 10 s (200 × 50 ms) for the device to log "listening" before the form may
            // connect.
            for (int i = 0; i < 200 && !Log().Contains("listening"); i++) Thread.Sleep(50);
            // The chooser lists this endpoint afterwards, as Connect_ChooserListsAllPorts checks;
            // Chooser_FollowsPortsThatComeAndGo overwrites it with two entries separated by ';'.
            Environment.SetEnvironmentVariable("UM800L_TCP_PORTS", _port);
        }

        public void Dispose()
        {
            // For a null _dev, _dev?.HasExited is null, which is not false, so Kill is skipped.
            if (_dev?.HasExited == false) _dev.Kill();
            _dev?.Dispose();
            File.Delete(_file);
        }

        string Log()
        {
            // The pause gives output the device has already written time to reach _log.
            Thread.Sleep(100);
            lock (_log) return _log.ToString();
        }

        // Runs body with a shown MainForm on an STA thread; the form is closed afterwards.
        void Ui(Action body)
        {
            Exception error = null;
            // WinForms needs an STA thread with its own message pumping. IsBackground keeps a hung
            // form from holding the test process open after the join gives up.
            var t = new Thread(() =>
            {
                try
                {
                    _form = new MainForm();
                    _form.Show();
                    body();
                }
                catch (Exception ex) { error = ex; }
                finally { _form?.Close(); }
            }) { IsBackground = true };
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            Assert.True(t.Join(60000), "the form hung: a dialog nobody answered?");
            if (error != null) ExceptionDispatchInfo.Capture(error).Throw();
        }

        // Answers the next visible form with this title or type name while it is modal.
        static void When(string name, Action<Form> answer)
        {
            // A WinForms timer ticks on the UI thread even while a modal dialog runs its own loop,
            // which lets answer act on that dialog.
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                // Compares both the caption and the type name, so a dialog can be named either
                // way.
                var f = Application.OpenForms.Cast<Form>().ToList().FirstOrDefault(x => x.Visible && (x.Text == name || x.GetType().Name == name));
                if (f == null) return;
                // Disposed before answer runs, so an answer that pumps messages cannot trigger a
                // second tick.
                timer.Dispose();
                answer(f);
            };
            timer.Start();
        }

        /// <summary>
        /// Depth-first walk over every nested control, the parent before its children.
        /// </summary>
        static IEnumerable<Control> All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));
        static void Click(Control c, string text) => All(c).OfType<Button>().First(b => b.Text == text).PerformClick();
        /// <summary>
        /// Invokes a protected handler such as OnKeyDown, as if the key had arrived from the
        /// keyboard.
        /// </summary>
        static void Raise(Control c, string on, EventArgs e) => typeof(Control).GetMethod(on, Any).Invoke(c, new object[] { e });
        T F<T>(string name) => (T)typeof(MainForm).GetField(name, Any).GetValue(_form);
        /// <summary>
        /// Passes null for both sender and event args; handlers called this way must not read them.
        /// </summary>
        void Call(string name) => typeof(MainForm).GetMethod(name, Any).Invoke(_form, new object[] { null, null });
        /// <summary>
        /// The prefix and suffix editors each hold a RichTextBox that shows the key list.
        /// </summary>
        string Shown(string box) => All(F<Control>(box)).OfType<RichTextBox>().First().Text;

        string Fields() => string.Join("|", F<RadioButton>("uxInventoryAlways").Checked, Shown("uxPrefix"), Shown("uxSuffix"),
            F<ComboBox>("uxTagEventType").SelectedValue, F<CheckBox>("uxEnableTidDelimiter").Checked, F<TextBox>("uxTidDelimiter").Text,
            F<ComboBox>("uxProfile").Text, F<ComboBox>("uxRfPower").SelectedValue, F<ComboBox>("uxBaudrate").SelectedValue,
            F<CheckBox>("uxVibrator").Checked, F<CheckBox>("uxBuzzer").Checked, F<NumericUpDown>("uxDeviceId").Value,
            F<NumericUpDown>("uxTimeToRemove").Value, F<NumericUpDown>("uxRepeatInterval").Value, F<NumericUpDown>("uxTagEventInterval").Value);

        // Connect, answering the chooser with the stand-in; returns the ports it listed.
        List<string> Connect()
        {
            var listed = new List<string>();
            // Armed before the click because the chooser is modal and the click returns only after
            // it closes.
            When("OptionsForm", f => { listed.AddRange(All(f).Select(b => b.Text)); Click(f, _port); });
            F<Button>("uxConnect").PerformClick();
            Assert.Equal("Disconnect", F<Button>("uxConnect").Text);
            return listed;
        }

        void Reconnect()
        {
            // The first click disconnects, so Connect starts again from the disconnected form.
            F<Button>("uxConnect").PerformClick();
            Connect();
        }

        void Update()
        {
            // Update must be enabled before the write and disabled once it has finished.
            Assert.True(F<Button>("uxUpdate").Enabled);
            F<Button>("uxUpdate").PerformClick();
            Assert.False(F<Button>("uxUpdate").Enabled);
        }

        // The reader's EEPROM through a fresh UM800L; the form lets the link go first.
        byte[] Eeprom()
        {
            if (F<UM800L>("_um800l").PortOpen) F<Button>("uxConnect").PerformClick();
            using (var u = new UM800L("HID (Name)"))
            {
                Assert.True(u.Connect(_port, "AUTO"));
                var ds = new DeviceDataSource { RegisterBufferSize = UM800LDeviceSettings.ReservedLength };
                // The EEPROM is read only after the reader is put into Command mode.
                Assert.True(u.SetActiveMode(UM800L.ActiveMode.Command) && u.GetEEPROM(ds));
                u.PortOpen = false;
                return ds.RegisterBuffer;
            }
        }

        /// <summary>
        /// The mode in the last "active mode [NN" log entry; the tests expect 01 after Connect and
        /// 00 after Disconnect.
        /// </summary>
        static string LastMode(string log) => Regex.Matches(log, @"active mode \[(\d\d)").Cast<Match>().Last().Groups[1].Value;

        [Fact]
        public void Connect_ChooserListsAllPorts_FormShowsTheReadersEeprom()
        {
            Start(Standard);
            Ui(() =>
            {
                var listed = Connect();
                // With a single port the expected list is empty: the form connects without showing
                // the chooser, so When never fires.
                var ports = SerialPort.GetPortNames().Concat(new[] { _port }).Distinct().OrderBy(p => p).ToList();
                Assert.Equal(ports.Count > 1 ? ports : new List<string>(), listed.OrderBy(p => p));
                Assert.Equal("01", LastMode(Log()));
                // The profile list holds 15 entries here, against 14 after disconnecting, because
                // Standard holds a user-defined list.
                Assert.Equal(new[] { 15, 10, 7, 5 }, new[] { "uxProfile", "uxRfPower", "uxBaudrate", "uxTagEventType" }.Select(n => F<ComboBox>(n).Items.Count));
                Assert.Equal(StandardFields, Fields());
                Assert.False(F<Button>("uxUpdate").Enabled);
            });
        }

        [Fact]
        public void Connect_BlankReader_ShowsTheDefaultsFor0xFF()
        {
            Start();
            Ui(() =>
            {
                Connect();
                // A reader of all 0xFF bytes leaves the RF power and tag event type boxes empty
                // and shows the fixed fallbacks.
                Assert.Equal("False||||False||User Defined (840.00 ~ 840.00)||115200|True|True|255|5|0|0", Fields());
            });
        }

        [Fact]
        public void PrevSetting_RereadsTheReaderIntoTheForm()
        {
            Start(); // a blank reader: no RF power and no tag event type to show
            Ui(() =>
            {
                Connect();
                string read = Fields();
                F<NumericUpDown>("uxTimeToRemove").Value = 9;
                F<CheckBox>("uxBuzzer").Checked = false;
                F<ComboBox>("uxBaudrate").SelectedValue = 2400;
                F<ComboBox>("uxRfPower").SelectedValue = 15;
                // Five fields now differ from the reader, which is what enables Update.
                F<ComboBox>("uxTagEventType").SelectedValue = 5;
                Assert.True(F<Button>("uxUpdate").Enabled);
                int mark = Log().Length;
                F<Button>("uxReadSettings").PerformClick();
                Assert.Contains("EEPROM read", Log().Substring(mark));
                // Prev. Setting reads the EEPROM again, and the form matches the first read.
                Assert.Equal(read, Fields());
                Assert.False(F<Button>("uxUpdate").Enabled);
            });
        }

        [Fact]
        public void SaveSetting_WritesOnlyTheChangedRegistersBetweenBeeps()
        {
            Start(Standard);
            Ui(() =>
            {
                Connect();
                F<ComboBox>("uxRfPower").SelectedValue = 15;
                F<NumericUpDown>("uxTimeToRemove").Value = 9;
                int mark = Log().Length;
                Update();
                // Keeps each line's text from its 13th character up to the first ']' (for example
                // "B0 buzzer [00 02]"), then only buzzer (B0) and EEPROM write (22) entries.
                var ops = Log().Substring(mark).Split('\n').Where(l => l.Length > 13).Select(l => l.Substring(13).Split(']')[0] + "]")
                    .Where(l => l.StartsWith("B0") || l.StartsWith("22")).ToList();
                Assert.Equal("B0 buzzer [00 02]", ops.First());
                Assert.Equal("B0 buzzer [00 03]", ops.Last());
                // Only the two changed offsets are written: 0x00 with 0F (15) and 0x13 with 09.
                Assert.Equal(new[] { "22 EEPROM write [00 00 0F]", "22 EEPROM write [00 13 09]" }, ops.Where(o => o.StartsWith("22 EEPROM write [00")));
                Assert.Contains("22 EEPROM write [FF FF 00]", ops);
                Reconnect();
                // Reconnecting reads the reader fresh, so both changes must have been stored.
                Assert.Equal(StandardFields.Replace("|12|", "|15|").Replace("|7|3|", "|7|9|"), Fields());
            });
        }

        [Fact]
        public void PrefixAndSuffix_KeysBackspaceDeleteAllAndDelay_AreWritten()
        {
            Start(Standard);
            string lang = Path.GetTempFileName(), captions = null;
            File.WriteAllLines(lang, new[] { "G0009=Hinzufügen", "G0010=Abbrechen" });
            // Loaded before the form is made, so the Delay Time dialog shows the German captions
            // and is answered by clicking "Hinzufügen".
            typeof(MainForm).Assembly.GetType("NR800Utility.MultiLang").GetMethod("BuildDictionary").Invoke(null, new object[] { lang });
            File.Delete(lang);
            Ui(() =>
            {
                Connect();
                Control prefix = F<Control>("uxPrefix"), suffix = F<Control>("uxSuffix");
                Click(prefix, "<");
                Raise(All(prefix).OfType<RichTextBox>().First(), "OnKeyDown", new KeyEventArgs(Keys.Tab));
                // Armed before the "ms" click, which opens the Delay Time dialog modally.
                When("Delay Time", f =>
                {
                    captions = string.Join(",", All(f).OfType<Button>().Select(b => b.Text));
                    All(f).OfType<NumericUpDown>().First().Value = 250;
                    Click(f, "Hinzufügen");
                });
                Click(prefix, "ms");
                Click(suffix, "X");
                // The expected suffix shows that "X" cleared <Enter><Delay 100ms>, and the "<"
                // click above removed <Shift+B> from the prefix.
                Raise(All(suffix).OfType<RichTextBox>().First(), "OnKeyDown", new KeyEventArgs(Keys.F2 | Keys.Alt));
                Assert.Equal("Hinzufügen,Abbrechen", captions);
                Assert.Equal("<A><Tab><Delay 250ms>|<Alt+F2>", Shown("uxPrefix") + "|" + Shown("uxSuffix"));
                Update();
                var e = Eeprom();
                Assert.Equal("0004002BFE19FF|043BFFFF", Hex(e.Skip(0x100).Take(7).ToArray()) + "|" + Hex(e.Skip(0x120).Take(4).ToArray()));
            });
        }

        [Fact]
        public void TidDelimiter_ControlKeyByName_DeleteBackspaceAndUnchecking()
        {
            Start(Standard);
            Ui(() =>
            {
                Connect();
                TextBox box = F<TextBox>("uxTidDelimiter");
                // A Tab key press appears as the name "<TAB>", not as a tab character.
                Raise(box, "OnKeyPress", new KeyPressEventArgs('\t'));
                Assert.Equal("<TAB>", box.Text);
                Update();
                Reconnect();
                Assert.Equal("<TAB>", box.Text);
                // Delete clears the whole named key.
                Raise(box, "OnKeyDown", new KeyEventArgs(Keys.Delete));
                Assert.Equal("", box.Text);
                Raise(box, "OnKeyPress", new KeyPressEventArgs('x'));
                box.SelectionStart = 1;
                // Backspace with the caret after the single character empties the box.
                Raise(box, "OnKeyPress", new KeyPressEventArgs('\b'));
                Assert.Equal("", box.Text);
                Raise(box, "OnKeyPress", new KeyPressEventArgs('x'));
                Assert.Equal("x", box.Text);
                // Unchecking the box empties it, and Update then stores 0xFF at the separator
                // offset.
                F<CheckBox>("uxEnableTidDelimiter").Checked = false;
                Assert.Equal("", box.Text);
                Update();
                Assert.Equal(0xFF, Eeprom()[UM800LDeviceSettings.AsciiTidSeparatorOffset]);
            });
        }

        [Fact]
        public void CtrlAltD_RightPasswordEnablesProfile_UpdateWritesItsFrequencyList()
        {
            Start(Standard);
            Ui(() =>
            {
                Connect();
                F<TabControl>("tabControl1").SelectedIndex = 2;
                // The first password must be refused: each pass asserts the profile is still
                // disabled before trying again.
                foreach (var password in new[] { "12345678", "26954214" })
                {
                    Assert.False(F<ComboBox>("uxProfile").Enabled || F<LinkLabel>("uxSaveSettingAs").Visible);
                    When("Security Protection", f => { All(f).OfType<TextBox>().First().Text = password; Click(f, "OK"); });
                    // Ctrl+Alt+D opens the Security Protection prompt, which the When above
                    // answers.
                    Raise(_form, "OnKeyDown", new KeyEventArgs(Keys.Control | Keys.Alt | Keys.D));
                }
                Assert.True(F<ComboBox>("uxProfile").Enabled && F<LinkLabel>("uxSaveSettingAs").Visible);
                F<ComboBox>("uxProfile").SelectedValue = UHFFrequencyList.FrequencyProfileIDConstants.USA;
                Update();
                var saved = new UM800LDeviceSettings(new DeviceDataSource { RegisterBuffer = Eeprom() });
                var usa = UHFFrequencyList.createFrequencyList(UHFFrequencyList.FrequencyProfileIDConstants.USA);
                var list = saved.FrequencyList;
                Assert.Equal(3, saved.FrequencyProfileID);
                // Both lists are compared as sorted strings, so the order in which they were
                // stored does not matter.
                Assert.Equal(usa.Select(c => c.FrequencyMHz + "/" + c.RSSIThreshHold).OrderBy(c => c), list.Select(c => c.FrequencyMHz + "/" + c.RSSIThreshHold).OrderBy(c => c));
                Assert.Equal(new[] { usa.ListeningTime, usa.MaxAllocationTime, usa.IdleTime }, new[] { list.ListeningTime, list.MaxAllocationTime, list.IdleTime });
            });
        }

        [Fact]
        public void SaveSettingAs_WritesFirmwareVersionAndRegisterImage()
        {
            Start(Standard);
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            Ui(() =>
            {
                Connect();
                // Saves land in a fresh folder, and the dialog's Save keeps the offered name
                // NR800.ini.
                F<SaveFileDialog>("SaveFileDialog1").InitialDirectory = dir;
                When("Save As", f => Click(f, "Save"));
                Call("uxSaveSettingAs_LinkClicked");
            });
            // The firmware version the device logs is the one the file must record.
            string version = Regex.Match(Log(), "firmware \"([^\"]*)\"").Groups[1].Value;
            Assert.Equal(new[] { "[NR800]", "Version=" + version, "Registers=" + Hex(Standard) }, File.ReadAllLines(Path.Combine(dir, "NR800.ini")));
            Directory.Delete(dir, true);
        }

        [Fact]
        public void Restore_FromOlderSectionOfNR800Ini_WritesTheImage()
        {
            Start(Standard);
            var image = (byte[])Standard.Clone();
            // Changes time to remove to 11 and the vibrator byte to 0xFF. The fields expected
            // after restore show both, so the image was applied.
            image[0x13] = 11;
            image[UM800LDeviceSettings.VibratorOffset] = 0xFF;
            string ini = Path.Combine(Application.StartupPath, "NR800.ini");
            File.WriteAllLines(ini, new[] { "[SLR810]", "Registers=" + Hex(image) });
            try
            {
                Ui(() =>
                {
                    Connect();
                    F<TabControl>("tabControl1").SelectedIndex = 2;
                    Assert.True(F<LinkLabel>("uxRestore").Visible);
                    string told = null;
                    // The message box's text is read from its private msgbox_text field before OK
                    // closes it.
                    When("NR800", f => { told = (string)f.GetType().GetField("msgbox_text", Any).GetValue(f); Click(f, "OK"); });
                    Call("uxRestore_LinkClicked");
                    Assert.Equal("Settings Restored", told);
                    Assert.Equal(StandardFields.Replace("|False|True|7|3|", "|True|True|7|11|"), Fields());
                    Assert.Equal(image, Eeprom());
                    // another program holds the file open unshared: the read fails, and so does the restore
                    Connect();
                    // FileShare.None keeps the file locked while the handler runs, so its read
                    // fails and the failure message is shown.
                    using (new FileStream(ini, FileMode.Open, FileAccess.Read, FileShare.None))
                    {
                        When("NR800", f => { told = (string)f.GetType().GetField("msgbox_text", Any).GetValue(f); Click(f, "OK"); });
                        Call("uxRestore_LinkClicked");
                    }
                    Assert.StartsWith("Failed to load settings file:", told);
                });
            }
            finally { File.Delete(ini); }
        }

        [Fact]
        public void Test_OpensFocusedOutputBoxInAutoMode_ThenCommandModeAgain()
        {
            Start(Standard);
            Ui(() =>
            {
                Connect();
                string during = null, typed = null;
                bool focused = false;
                When("TestForm", f =>
                {
                    // The form must open with the multiline output box already focused.
                    focused = f.ActiveControl is TextBox t && t.Multiline;
                    // the stand-in sends its tags while in Auto mode and types them once (xdotool)
                    for (int i = 0; i < 100 && f.ActiveControl.Text.Split('\n').Length < 3; i++) { Application.DoEvents(); Thread.Sleep(100); }
                    typed = f.ActiveControl.Text;
                    during = Log();
                    f.Close();
                });
                F<Button>("uxTestWindow").PerformClick();
                Assert.True(focused);
                // prefix A Shift+B, EPC, ',', TID, suffix Enter (and a delay) for each of its two tags
                Assert.Equal("aBE2E3E4E5E6E7E8E9EAEBECED,E28011052000A1B2C3D4E5F6\naB300833B2DDD9014000000002,E2003412013000000000A002\n", typed);
                // The log during the test shows Auto mode (00); after the form closes it shows 01
                // again.
                Assert.Equal("00", LastMode(during));
                Assert.Equal("01", LastMode(Log()));
                int mark = Log().Length;
                F<Button>("uxReadSettings").PerformClick();
                Assert.Contains("EEPROM read", Log().Substring(mark));
                // After the test window, Prev. Setting rereads the EEPROM unchanged.
                Assert.Equal(StandardFields, Fields());
            });
        }
    }
}
