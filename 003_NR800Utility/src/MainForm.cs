/*
 * Reads and writes the stored settings of an RFID reader through the UM800L library, over a COM or
 * HID port. Connecting opens a port, switches the reader to command mode, fills the combo boxes
 * and calls ReadSettings. ReadSettings copies the EEPROM into the shared DeviceDataSource buffer
 * and maps its bytes onto the controls. Edits raise ux_ValueChanged, which enables the Update
 * button unless a lock bit is set. UpdateSettings copies the controls back into the same buffer
 * and WriteToEEPROM stores it. The _inProcessing flag keeps connect, read and update from
 * overlapping, and closing returns the reader to auto mode.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using KeyboardLib;
using UM800LLibrary;

namespace NR800Utility
{
    public class MainForm : Form
    {
        /// <summary>
        /// Application description
        /// </summary>
        private string AppTitle
        {
            get
            {
                AssemblyName asmName = Assembly.GetExecutingAssembly().GetName();
                Version asmVersion = asmName.Version;
                return String.Format("{0}V{1}.{2}R{3}_Beta1", MultiLang.LookUp("U0001", "NR800 Utility"),
                                 asmVersion.Major, asmVersion.Minor, asmVersion.Revision);
            }
        }

        /// <summary>
        /// Language String Directory.
        /// </summary>        
        string LANG_PATH = Application.StartupPath + "\\lang.ini";
        /// <summary>
        /// Compared in MainForm_KeyDown with the text typed into the input box; a match enables the
        /// profile combo and the save-as link.
        /// </summary>
        private const string HOTKEY_PASSWORD = "26954214";

        /// <summary>
        /// Bit flags combined in _lockUpdateButtonState; while any bit is set, ux_ValueChanged does
        /// not enable the Update button. Unlocked is 0 and the other values are distinct bits, so
        /// they can be set and cleared on their own.
        /// </summary>
        enum ELockUpdateButtonState
        {
            Unlocked = 0,
            PrefixLocked = 1,
            SuffixLocked = 2,
            Locked = 4,
        }

        enum ESubstringTextLengthType
        {
            Fixed = 252,
            Minimum = 253,
            Maximum = 254,
            Full = 255,
        }

        /// <summary>
        /// Fallbacks that ReadSettings uses when the matching EEPROM byte reads 0xFF.
        /// </summary>
        struct Default
        {
            public const byte TimeToRemoveConstant = 5;
            public const byte RepeatIntervalConstant = 0;
            public const byte TagEventIntervalConstant = 0;
        }

        /// <summary>
        /// Used as the INI section name, the message box caption and the default save file name.
        /// </summary>
        const string DEVICE_NAME = "NR800";
        //For consistency with UHF_Desktop (Some configuration files are using "SLR810")
        const string DEVICE_SEC_NAME = "SLR810";

        /// <summary>
        /// Runs only inside WaitForConsumingKeystrokes; while it runs, ProcessDialogKey swallows
        /// dialog keys and stops it, which restarts the idle wait.
        /// </summary>
        Stopwatch _keyinIdleWatcher = new Stopwatch();
        /// <summary>
        /// Set by OpenConnection when the port name contains "HID"; InitializeComboBox hides the
        /// baud rate panel when it is true.
        /// </summary>
        bool _isHid = false;
        /// <summary>
        /// Guard against overlapping actions: the connect, read and update handlers return at once
        /// while it is set, and FormClosing cancels the close.
        /// </summary>
        bool _inProcessing = false;
        UM800LLibrary.UM800L _um800l = null;
        UM800LLibrary.DeviceDataSource _deviceDS = null;
        UM800LLibrary.UM800LDeviceSettings _deviceSettings = null;
        ProfileMan _profileMan = null;
        /// <summary>
        /// Has a subscriber only while the OptionsForm dialog is open in SelectConnectionTarget; at
        /// other times it is null and port events skip it.
        /// </summary>
        RefreshDeviceInfoEventHandler OnUpdateComportState = null;
        /// <summary>
        /// TID delimiter byte chosen in uxTidDelimiter; 0xFF means no delimiter and is what
        /// UpdateSettings writes when the box is unchecked.
        /// </summary>
        byte _asciiTidDelimiter = 0xFF;
        ELockUpdateButtonState _lockUpdateButtonState = ELockUpdateButtonState.Unlocked;

        #region [Create Form Object]

        public MainForm()
        {
            InitializeComponent();
        }
        #endregion

        #region [Main Form Events]

        /// <summary>
        /// The UM800L object is created first because SwitchUIState calls HasRestoreFeature, which
        /// reads _um800l.PortOpen. The settings wrapper is built over the data source, so both
        /// share one register buffer.
        /// </summary>
        private void MainForm_Load(object sender, EventArgs e)
        {
            _um800l = new UM800L("HID (Name)");
            _um800l.Timeout = 3000;
            _um800l.OnPort += _um800l_OnPort;

            _deviceDS = new DeviceDataSource();
            _deviceSettings = new UM800LDeviceSettings(_deviceDS);

            if (MultiLang.BuildDictionary(LANG_PATH))//Language Init
                MultiLang.ApplyLanguage(this, null);

            // Centers the "not connected" label in pnlMain; with a 665x600 panel and a 451x46
            // label it lands at (107, 277).
            lblAlert.Location = new Point((pnlMain.Width - lblAlert.Width) / 2, (pnlMain.Height - lblAlert.Height) / 2);

            SwitchUIState(false);
            
            ScaleControls.ScaleUI(this);

            uxPrefix.OnDelayTimeClicked += KeyCodeBox_OnDelayTimeClicked;
            uxSuffix.OnDelayTimeClicked += KeyCodeBox_OnDelayTimeClicked;  

            this.Text = AppTitle; 
        }


        /// <summary>
        /// Localizes the buttons of the delay-time dialog; it replaces only keys that are already
        /// in the dictionary and adds none.
        /// </summary>
        private void KeyCodeBox_OnDelayTimeClicked(ref Dictionary<string, string> ControlTextList)
        {
            if (ControlTextList.ContainsKey("btnAdd"))
                ControlTextList["btnAdd"] = MultiLang.LookUp("G0009", "Add");
            if (ControlTextList.ContainsKey("btnCancel"))
                ControlTextList["btnCancel"] = MultiLang.LookUp("G0010", "Cancel");
        }

        /// <summary>
        /// The restore link is shown only when NR800.ini exists beside the executable and a port is
        /// open.
        /// </summary>
        private bool HasRestoreFeature()
        {
            string iniFile = Application.StartupPath + "\\" + "NR800.ini";
            return File.Exists(iniFile) && _um800l.PortOpen;
        }

        /// <summary>
        /// Cancels the close while an action is running; otherwise CloseConnection tries to put the
        /// reader back into auto mode first.
        /// </summary>
        private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (_inProcessing)
            {
                e.Cancel = true;
            }
            else
            {
                Cursor = Cursors.WaitCursor;
                CloseConnection();
                Cursor = Cursors.Default;
            }
        }

        /// <summary>
        /// While WaitForConsumingKeystrokes is looping, any dialog key such as Tab, Enter or an
        /// arrow is consumed and stops the watcher. The loop then restarts it, so each such key
        /// resets the idle time.
        /// </summary>
        protected override bool ProcessDialogKey(Keys keyData)
        {
            if (_keyinIdleWatcher.IsRunning)//If it is requesting to stop.
            {
                _keyinIdleWatcher.Stop();
                return true;//Stop key in, but the program is still in working.
            }
            else
                return base.ProcessDialogKey(keyData);
        }
        #endregion

        #region [Communication validation.]
        /// <summary>
        /// Removal of the port in use, by either kind of removal event, closes the connection.
        /// Every event is also passed to OnUpdateComportState so an open port dialog can refresh
        /// its list.
        /// </summary>
        void _um800l_OnPort(object sender, IMSComm.CommPortEventConstants iAction, string CommPort)
        {
            if (CommPort == _um800l.CommPort)
            {                
                if (iAction == IMSComm.CommPortEventConstants.pwfRemoved_ImmediateClose)
                {
                    WriteMessage(@"Port removed: " + CommPort);
                    CloseConnection();
                }
                else if (iAction == IMSComm.CommPortEventConstants.pwfRemoved_DelayedClose)
                {                    
                    WriteMessage(@"Port removed and closed: " + CommPort);
                    CloseConnection();
                }
            }

            // Any action other than pwfAdded is reported as a removal.
            if (iAction == IMSComm.CommPortEventConstants.pwfAdded)
            {
                Debug.Print("Port added: " + CommPort);
                if (OnUpdateComportState != null)// Load device info list
                    OnUpdateComportState(EDeviceInfoChangedType.New, CommPort, CommPort);
                
            }
            else
            {
                Debug.Print(@"Port removed: " + CommPort);
                if (OnUpdateComportState != null)// Load device info list
                    OnUpdateComportState(EDeviceInfoChangedType.Remove, CommPort, CommPort);
            }
        }

        /// <summary>
        /// Messages go only to the debug output; the user never sees them.
        /// </summary>
        private void WriteMessage(string msg)
        {
            Debug.Print(msg);
        }

        #endregion

        #region [Initialization.]
        
        /// <summary>
        /// Rebuilds the profile list. A user-defined entry is added only when both bounds are
        /// non-empty; for example "902.00" and "928.00" give "User Defined (902.00 ~ 928.00)". With
        /// no bounds, that entry is dropped and Europe is selected.
        /// </summary>
        private void InitProfileList(string userDefinedFrequencyStart="", string userDefinedFrequencyEnd="")
        {
            bool isValidUserDefinedFrequency = userDefinedFrequencyStart!="" && userDefinedFrequencyEnd!="";

            string userDefinedString="User Defined";

            if (isValidUserDefinedFrequency)
                userDefinedString += (" (" + userDefinedFrequencyStart + " ~ " + userDefinedFrequencyEnd + ")");

            var ProfileDictionary = new Dictionary<UHFFrequencyList.FrequencyProfileIDConstants, string> 
            { 
                 {UHFFrequencyList.FrequencyProfileIDConstants.Brazil, "Brazil (902.27 ~ 927.92)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.China902, "China (840.125 ~ 844.875)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.China920, "China (920.625 ~ 924.375)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.Europe, "Europe (865.7 ~ 867.5)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.Israel, "Israel (915.7 ~ 916.1)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.Japan, "Japan (916.8 ~ 920.4)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.JapanExpand1, "Japan (916.8 ~ 922.2)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.JapanExpand2, "Japan (916.8 ~ 923.2)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.JapanExpand3, "Japan (920.4 ~ 923.4)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.Korea, "Korea (917.3 ~ 920.3)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.Taiwan920, "Taiwan (920.25 ~ 927.75)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.Taiwan922, "Taiwan (922.25 ~ 927.75)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.Uruguay, "Uruguay (916.25 ~ 927.25)"}
                ,{UHFFrequencyList.FrequencyProfileIDConstants.USA, "USA (902.75 ~ 927.25)"}
                
            };

            if (isValidUserDefinedFrequency)
                ProfileDictionary.Add(UHFFrequencyList.FrequencyProfileIDConstants.UserDefinedBand, userDefinedString);

            // Rebinding fires SelectedValueChanged; the Locked bit keeps that from enabling the
            // Update button. Other lock bits already set stay as they are.
            LockUpdateButtonState(ELockUpdateButtonState.Locked);

            uxProfile.DropDownStyle = ComboBoxStyle.DropDownList;
            uxProfile.DisplayMember = "Value";
            uxProfile.ValueMember = "Key";
            // Binding a dictionary yields KeyValuePair items, so "Key" makes SelectedValue the
            // profile ID and "Value" is the text shown.
            uxProfile.DataSource = new BindingSource(ProfileDictionary, null);

            uxProfile.SelectedValue = UHFFrequencyList.FrequencyProfileIDConstants.Europe;

            UnlockUpdateButtonState(ELockUpdateButtonState.Locked);        
        }
        
        /// <summary>
        /// The keys are the tag event type codes that UpdateSettings writes as an int; a device
        /// code missing from this list leaves no item selected.
        /// </summary>
        private void InitFormatDataGroup()
        {
            var TagEventTypeDictionary = new Dictionary<int, string>
            { 
                {1, "Text: EPC"}
           ,{2, "Text: PC + EPC"}
           ,{4, "Text: TID"}
           ,{5, "Text: EPC + TID"}           
           ,{6, "Text: PC + EPC + TID"}
            };

            uxTagEventType.DropDownStyle = ComboBoxStyle.DropDownList;
            uxTagEventType.DisplayMember = "Value";
            uxTagEventType.ValueMember = "Key";
            uxTagEventType.DataSource = new BindingSource(TagEventTypeDictionary, null);

            uxTagEventType.SelectedValue = 1;
        }

        /// <summary>
        /// Must run before ReadSettings, which selects items by key in these lists.
        /// </summary>
        private void InitializeComboBox()
        {
            Dictionary<int, string> rfPowerDictionary = new Dictionary<int, string>();

            InitFormatDataGroup();
            //update profile lists
            InitProfileList();

            // Ten entries, keyed 11 to 20, so SelectedValue is the power level itself.
            for (int i = 11; i <= 20; i++)
            {
                rfPowerDictionary.Add(i, String.Format("{0} dbm", i));
            }

            uxRfPower.DisplayMember = "Value";
            uxRfPower.ValueMember = "Key";
            uxRfPower.DataSource = new BindingSource(rfPowerDictionary, null);
            

            uxRfPower.SelectedIndex = 0;

            //Not all of devices can use uart to communicate.
            int[] availableBaudrate = new int[] { 2400, 4800, 9600, 19200, 38400, 57600, 115200 };
            Dictionary<int, string> baudrateList = new Dictionary<int, string>();
            foreach (int srcBaudrate in availableBaudrate)
            {
                baudrateList.Add(srcBaudrate, srcBaudrate.ToString());
            }

            uxBaudrate.DisplayMember = "Value";
            uxBaudrate.ValueMember = "Key";
            uxBaudrate.DataSource = new BindingSource(baudrateList, null);
            // Index 6 of the seven rates selects 115200 as the default.
            uxBaudrate.SelectedIndex = availableBaudrate.Count() - 1;

            pnlHardwareBottom.Visible = false;
            // Baud rate applies only to non-HID links; _isHid was set by OpenConnection just
            // before.
            pnlBaudrate.Visible = !_isHid;
            pnlHardwareBottom.Visible = true;
        }
        #endregion       

        #region [Common Method]
        /// <summary>
        /// Moving focus to the tab control makes the focused editor lose focus, so its Validating
        /// handler runs. An example is the rounding in uxTagEventInterval_Validating, which then
        /// applies before values are read or written.
        /// </summary>
        private void RemoveFocus()
        {
            tabControl1.Select();
        }

        /// <summary>
        /// The restore link's visibility is checked again on every call, so it follows the port
        /// state; the reminder label shows only while the UI is disabled.
        /// </summary>
        private void SwitchUIState(bool state)
        {   
            uxReadSettings.Enabled = state;
            uxTestWindow.Enabled = state;
            uxPrefix.Enabled = state;
            uxSuffix.Enabled = state;

            uxRestore.Visible = HasRestoreFeature();

            ShowConnectReminder(!state);
        }

        /// <summary>
        /// Disabling resets the background to the visual style; ForeColor is changed only when
        /// enabling.
        /// </summary>
        private void EnableUpdatingButton(bool enabled)
        {
            uxUpdate.Enabled = enabled;
            if (enabled)
            {
                uxUpdate.ForeColor = Color.Blue;
            }
            else
            {
                uxUpdate.BackColor = SystemColors.Control;
                uxUpdate.UseVisualStyleBackColor = true;
            }
        }

        /// <summary>
        /// A failure is only logged; callers go on regardless of the result.
        /// </summary>
        private bool GotoCommandMode()
        {
            bool IsSucceeded = _um800l.SetActiveMode(UM800L.ActiveMode.Command);
            if (!IsSucceeded) Debug.Print("set Command=false");
            return IsSucceeded;
        }

        private bool GotoAutoMode()
        {
            return _um800l.SetActiveMode(UM800L.ActiveMode.Auto);
        }

        private void ShowConnectReminder(bool visible)
        {
            lblAlert.BackColor = Color.SteelBlue;
            lblAlert.Visible = visible;
        }

        /// <summary>
        /// Spins in 10 ms steps while pumping window messages, so pending keystrokes are handled by
        /// this form. It ends once timeout milliseconds pass with no dialog key, since
        /// ProcessDialogKey stops the watcher and the loop restarts it. The reminder label is then
        /// hidden.
        /// </summary>
        private void WaitForConsumingKeystrokes(int timeout=500)
        {
            _keyinIdleWatcher.Restart();

            while (_keyinIdleWatcher.ElapsedMilliseconds < timeout)
            {
                SpinWait.SpinUntil(() => false, 10);
                Application.DoEvents();
                if (!_keyinIdleWatcher.IsRunning) _keyinIdleWatcher.Restart();
            }
            Debug.Print("[T] WaitTimeout END");

            lblAlert.Visible = false;
        }

        #endregion

        #region [Main functions; 'Connect', 'Query', 'Update', 'Test', 'Exit']

        /// <summary>
        /// ~Groupping Code~ About connect and disconnect device.
        /// Open exist port.
        /// If the current port didn't open, it will pop up a window remainding you to select one from the current available ports.
        /// </summary>
        /// <returns></returns>
        private bool OpenConnection()
        {
            // An open port is reused without showing the port dialog.
            if (_um800l.PortOpen) return true;
            //List available port(s)
            bool state;
            string commPort = SelectConnectionTarget();
            // An empty string means no port was found, or the dialog returned nothing.
            if (commPort == "")
            {
                WriteMessage("Missing COM ports.");
                return false;
            }
            else
            {
                state = _um800l.Connect(commPort, "AUTO");
                if (state)
                {
                     //Open port Result
                    _isHid = commPort.IndexOf("HID") >= 0;
                    uxConnect.Text = MultiLang.LookUp("U0007", "Disconnect");
                    // The reader stays in command mode while connected; ReadSettings and
                    // WriteToEEPROM run in that mode.
                    GotoCommandMode();
                    SwitchUIState(true);
                }
                else
                {
                    WriteMessage(String.Format("Fail to connect to [{0}]: {1}", commPort, _um800l.LastErrorCode));
                }
                return state;
            }            
        }

        /// <summary>
        /// ~Groupping Code~ About connect and disconnect device.
        /// Close connection.
        /// </summary>
        /// <returns></returns>
        private bool CloseConnection()
        {
            // The port is closed only if switching to auto mode succeeds. If the switch fails, the
            // port stays open, hasClosed is false and the UI is left unchanged.
            if (_um800l.PortOpen)
            {
                if (GotoAutoMode())
                {
                    _um800l.PortOpen = false;//restore to Auto mode
                }
            }

            bool hasClosed = !_um800l.PortOpen;
            if (hasClosed)
            {
                // Resets the list, which drops any user-defined entry added by ReadSettings.
                InitProfileList();//init the profile list.

                uxConnect.Text = MultiLang.LookUp("U0003", "Connect");
                SwitchUIState(false);
                EnableUpdatingButton(false);
                // Unsubscribes the change handlers, so the next connect can register them again
                // without adding them twice.
                UnregisterEventForUpdateButton();
            }

            return hasClosed;
        }

        /// <summary>
        /// ~Groupping Code~ About connect and disconnect device.
        /// If there are more then one available COM port, prompt the dialog for users to select one.
        /// </summary>
        /// <returns></returns>
        private string SelectConnectionTarget()
        {
            //list available port(s)
            string srcPort;
            Dictionary<String, String> comPortDictionary = new Dictionary<string, string>();

            for(int i=0; i < _um800l.NumberOfCommPorts();i++)
            {
                srcPort = _um800l.EnumCommPort(i);
                Debug.Print(String.Format("EnumPort[{0}] = {1}", i, srcPort));
                if (!comPortDictionary.ContainsKey(srcPort))
                    comPortDictionary.Add(srcPort, srcPort);
            }
            
            if (comPortDictionary.Count > 1)
            {
                OptionsForm fmOptions = new OptionsForm(comPortDictionary);
                // The dialog gets live port changes only while it is shown, and the handler is
                // removed before the dialog is disposed.
                OnUpdateComportState += fmOptions.OptionsForm_OnRefreshDeviceList;
                fmOptions.ShowDialog();
                OnUpdateComportState -= fmOptions.OptionsForm_OnRefreshDeviceList;
                srcPort = fmOptions.SelectedString;
                fmOptions.Dispose();
                return srcPort;
            }
            else
                return comPortDictionary.Count == 0 ? "" : comPortDictionary.Values.First();
        }

        private void ReadSettings()
        {
            SuspendLayout();

            // The buffer size is set before GetEEPROM so the whole reserved area is read.
            _deviceDS.RegisterBufferSize = UM800LDeviceSettings.ReservedLength;
            _um800l.GetEEPROM(_deviceDS);
            _deviceDS.TakeSnapshot();
            
            //GP0
            if (_deviceSettings.ScanTagMode == UM800LDeviceSettings.TAG_AUTO_SCAN)
                uxInventoryAlways.Checked = true;
            else
                uxInventoryWhenButtonPressed.Checked = true;

            // While PrefixLocked is set, the box's change event cannot enable Update.
            // KeyCodeBox_ValueChanged clears the bit on that event, and the later unlock sees it
            // clear and does nothing.
            LockUpdateButtonState(ELockUpdateButtonState.PrefixLocked);
            uxPrefix.Value = _deviceDS.get_RegisterBytes(UM800LDeviceSettings.PrefixOffset, UM800LDeviceSettings.PrefixLength);
            UnlockUpdateButtonState(ELockUpdateButtonState.PrefixLocked);

            LockUpdateButtonState(ELockUpdateButtonState.SuffixLocked);
            uxSuffix.Value = _deviceDS.get_RegisterBytes(UM800LDeviceSettings.SuffixOffset, UM800LDeviceSettings.SuffixLength);
            UnlockUpdateButtonState(ELockUpdateButtonState.SuffixLocked);
            
            // From the first item, Mono clears the selection for a value no item holds; from
            // another item it would select the first one.
            uxTagEventType.SelectedIndex = 0;
            uxTagEventType.SelectedValue = _deviceSettings.TagEventType;
            byte tidSeparator =  _deviceDS.get_RegisterByte(UM800LDeviceSettings.AsciiTidSeparatorOffset);
            // 0xFF marks no delimiter. Any other byte, such as 0x2C, checks the box and shows the
            // name from GetTidDelimiter.
            uxEnableTidDelimiter.Checked = tidSeparator !=  0xFF;
            // Setting Checked runs uxEnableTidDelimiter_CheckedChanged, which clears the text when
            // unchecked; the text is then set here explicitly.
            uxTidDelimiter.Text = uxEnableTidDelimiter.Checked ? GetTidDelimiter(tidSeparator) : "";
            _asciiTidDelimiter =uxEnableTidDelimiter.Checked ? tidSeparator : (byte)0xFF;

            bool IsSelectUserDefined = true;

            // IDs that are not defined take the user-defined path, which derives the range from
            // the device's frequency list.
            if (Enum.IsDefined(typeof(UHFFrequencyList.FrequencyProfileIDConstants), (byte)_deviceSettings.FrequencyProfileID))
            {
                uxProfile.SelectedValue = (UHFFrequencyList.FrequencyProfileIDConstants)_deviceSettings.FrequencyProfileID;
                // If the ID is defined in the enum but has no entry in the dictionary
                // (UserDefinedBand before it is added), no item holds it and the user-defined
                // path is taken. (Mono then selects the first item instead of none.)
                IsSelectUserDefined = !Equals(uxProfile.SelectedValue, (UHFFrequencyList.FrequencyProfileIDConstants)_deviceSettings.FrequencyProfileID);
            }

            if (IsSelectUserDefined)
            {
                // Kept in the field because UpdateSettings passes it to TryToGetFrequencyList when
                // the profile changes.
                _profileMan = new ProfileMan(_deviceSettings.FrequencyList);
                
                InitProfileList(_profileMan.StartFrequencyMHzStr, _profileMan.EndFrequencyMHzStr);      
                uxProfile.SelectedValue = UHFFrequencyList.FrequencyProfileIDConstants.UserDefinedBand;
            }
            // Power index -> Power level
            int tmpRFPower = _deviceSettings.RFPower;                    
            uxRfPower.SelectedIndex = 0; // see uxTagEventType above
            // Values of zero or less are shifted by 27: -10 gives 17 dbm and 0 gives 27, which no
            // item holds. Positive values such as 15 are used as they are.
            uxRfPower.SelectedValue = (tmpRFPower <= 0) ? (tmpRFPower + 27) : tmpRFPower;
            
            uxBaudrate.SelectedValue = _deviceSettings.Baudrate;                    
            uxVibrator.Checked = _deviceDS.get_RegisterByte(UM800LDeviceSettings.VibratorOffset) != 0;
            uxBuzzer.Checked = _deviceDS.get_RegisterByte(UM800LDeviceSettings.BuzzerOffset) != 0;

            uxDeviceId.Value = _deviceSettings.DeviceAddress.ToSafeRange(0, 255);

            byte tmpValue = (byte)_deviceSettings.TimeToRemove;
            // An erased byte of 0xFF shows the default of 5.
            uxTimeToRemove.Value = tmpValue == 0xFF ? Default.TimeToRemoveConstant : tmpValue;
            tmpValue = (byte)_deviceSettings.RepeatInterval;
            uxRepeatInterval.Value = tmpValue == 0xFF ? Default.RepeatIntervalConstant : tmpValue;

            tmpValue = _deviceDS.get_RegisterByte(UM800LDeviceSettings.TagEventIntervalOffset);
            // The register holds tens of milliseconds: byte 12 shows 120, and 0xFF shows 0. The
            // control's maximum of 2540 is 254 times 10.
            uxTagEventInterval.Value = (tmpValue == 0xFF ? Default.TagEventIntervalConstant : tmpValue) * 10;
            
            ResumeLayout();
        }
        


        /// <summary>
        /// ~Groupping Code~ About on/off connect, read and update.
        /// </summary>
        private bool UpdateSettings()
        {
            // Every control value is copied into the register buffer even when RF power is
            // missing; only the EEPROM write is skipped then.
            bool IsSucceeded = true;
            _deviceSettings.ScanTagMode = uxInventoryAlways.Checked ? UM800LDeviceSettings.TAG_AUTO_SCAN : UM800LDeviceSettings.TAG_TRIGGERED_SCAN;
            _deviceDS.set_RegisterBytes(UM800LDeviceSettings.PrefixOffset, UM800LDeviceSettings.PrefixLength, (byte[])uxPrefix.Value); // Prefix 
            _deviceDS.set_RegisterBytes(UM800LDeviceSettings.SuffixOffset, UM800LDeviceSettings.SuffixLength, (byte[])uxSuffix.Value); // Suffix 

            if (uxTagEventType.SelectedValue != null)
                _deviceSettings.TagEventType = (int)uxTagEventType.SelectedValue;  

            if (uxEnableTidDelimiter.Checked )
                _deviceDS.set_RegisterByte(UM800LDeviceSettings.AsciiTidSeparatorOffset, _asciiTidDelimiter);
            else
                _deviceDS.set_RegisterByte(UM800LDeviceSettings.AsciiTidSeparatorOffset, 0xFF); 

            // The profile is written only when the combo has been enabled through the hotkey. The
            // frequency list is rebuilt only when the chosen ID differs from the device's.
            if (uxProfile.Enabled)
            {
                int tmpProfileValue = (int)(UHFFrequencyList.FrequencyProfileIDConstants)uxProfile.SelectedValue;
                if (tmpProfileValue != _deviceSettings.FrequencyProfileID)
                {
                    _deviceSettings.FrequencyProfileID = tmpProfileValue;
                    _deviceSettings.FrequencyList = ProfileMan.TryToGetFrequencyList((UHFFrequencyList.FrequencyProfileIDConstants)tmpProfileValue, _profileMan);
                }
            }

            if (uxRfPower.SelectedValue != null)
                _deviceSettings.RFPower = (int)uxRfPower.SelectedValue;
            else
            {
                ShowErrorMsg(MultiLang.LookUp("A0009", "Invalid RF Power."));
                IsSucceeded = false;
            }
            
            _deviceSettings.Baudrate = (int)uxBaudrate.SelectedValue;
            // Writes 255 for on and 0 for off; ReadSettings treats any nonzero byte as on.
            _deviceDS.set_RegisterByte(UM800LDeviceSettings.VibratorOffset, (byte)(uxVibrator.Checked ? 255 : 0));
            _deviceDS.set_RegisterByte(UM800LDeviceSettings.BuzzerOffset, (byte)(uxBuzzer.Checked ? 255 : 0));
            
            _deviceSettings.DeviceAddress = (int)uxDeviceId.Value;

            _deviceSettings.TimeToRemove = (byte)uxTimeToRemove.Value;
            _deviceSettings.RepeatInterval = (byte)uxRepeatInterval.Value;
            // Divides by 10 to match the read side: 120 ms is stored as 12. The Validating handler
            // has already rounded the value down to a multiple of 10.
            _deviceDS.set_RegisterByte(UM800LDeviceSettings.TagEventIntervalOffset, (byte)(uxTagEventInterval.Value / 10));

            if (IsSucceeded)
                IsSucceeded = WriteToEEPROM();
            return IsSucceeded;
        }

        private bool WriteToEEPROM()
        {
            // The buzzer is on during the write and turned off afterward whatever the result.
            // UpdateEEPRomToRegister runs only if SetEEPROM succeeds, and the snapshot is taken
            // only on full success.
            _um800l.BuzzerControl(UM800L.DefaultBeepActionConstants.On);

            bool isSucceeded = _um800l.SetEEPROM(_deviceDS, true) && _um800l.UpdateEEPRomToRegister();
            GotoCommandMode();
            if (isSucceeded)
                _deviceDS.TakeSnapshot();
            _um800l.BuzzerControl(UM800L.DefaultBeepActionConstants.Off);
            return isSucceeded;
        }

        /// <summary>
        /// Called in uxConnect_Click after ReadSettings, so loading values does not enable Update.
        /// Prefix and suffix are wired separately through OnValueChanged. Each call must be paired
        /// with UnregisterEventForUpdateButton, or the handlers would be added twice.
        /// </summary>
        private void RegisterEventForUpdateButton()
        {
            uxInventoryAlways.CheckedChanged += ux_ValueChanged;
            uxTagEventType.SelectedValueChanged += ux_ValueChanged;
            uxEnableTidDelimiter.CheckedChanged += ux_ValueChanged;
            uxTidDelimiter.TextChanged += ux_ValueChanged;

            uxProfile.SelectedValueChanged += ux_ValueChanged;
            uxRfPower.SelectedValueChanged += ux_ValueChanged;
            uxBaudrate.SelectedValueChanged +=ux_ValueChanged;
            uxVibrator.CheckedChanged += ux_ValueChanged;
            uxBuzzer.CheckedChanged += ux_ValueChanged;
            uxDeviceId.ValueChanged += ux_ValueChanged;            
            uxTimeToRemove.ValueChanged += ux_ValueChanged;
            uxRepeatInterval.ValueChanged += ux_ValueChanged;
            uxTagEventInterval.ValueChanged += ux_ValueChanged;
        }

        private void UnregisterEventForUpdateButton()
        {
            uxInventoryAlways.CheckedChanged -= ux_ValueChanged;
            uxTagEventType.SelectedValueChanged -= ux_ValueChanged;
            uxEnableTidDelimiter.CheckedChanged -= ux_ValueChanged;
            uxTidDelimiter.TextChanged -= ux_ValueChanged;

            uxProfile.SelectedValueChanged -= ux_ValueChanged;
            uxRfPower.SelectedValueChanged -= ux_ValueChanged;
            uxBaudrate.SelectedValueChanged -= ux_ValueChanged;
            uxVibrator.CheckedChanged -= ux_ValueChanged;
            uxBuzzer.CheckedChanged -= ux_ValueChanged;
            uxDeviceId.ValueChanged -= ux_ValueChanged;
            uxTimeToRemove.ValueChanged -= ux_ValueChanged;
            uxRepeatInterval.ValueChanged -= ux_ValueChanged;
            uxTagEventInterval.ValueChanged -= ux_ValueChanged;
        }

        /// <summary>
        /// ORs the bit in: Unlocked with PrefixLocked gives 1, and adding Locked then gives 5.
        /// </summary>
        private void LockUpdateButtonState(ELockUpdateButtonState state)
        {
            _lockUpdateButtonState |= state;
        }

        /// <summary>
        /// Clears the bit only if it is set. From 5, unlocking Locked gives 1; unlocking
        /// SuffixLocked from 1 does nothing, while a plain XOR would set it and give 3.
        /// </summary>
        private void UnlockUpdateButtonState(ELockUpdateButtonState state)
        {
            if ((_lockUpdateButtonState & state) > 0)
                _lockUpdateButtonState ^= state;
        }
        #endregion

        #region [Events Handlers]

        private void ux_ValueChanged(object sender, EventArgs e)
        {
            // The button is enabled only when no lock bit is set.
            if (_lockUpdateButtonState == ELockUpdateButtonState.Unlocked)
                EnableUpdatingButton(true);        
            
        }

        /// <summary>
        /// ux_ValueChanged runs before the bit is cleared, so the change caused by ReadSettings
        /// loading the box is ignored and later edits enable Update.
        /// </summary>
        private void KeyCodeBox_ValueChanged(object sender, EventArgs e)
        {
            ux_ValueChanged(sender, e);
            
            if (sender == uxPrefix)
                UnlockUpdateButtonState(ELockUpdateButtonState.PrefixLocked);
            else if (sender == uxSuffix)
                UnlockUpdateButtonState(ELockUpdateButtonState.SuffixLocked);
        }

        /// <summary>
        /// Writes the current settings before testing; the Update button is disabled only if the
        /// write succeeds. The test form shares the same UM800L object. After it closes, the reader
        /// goes back to command mode and keystrokes are drained.
        /// </summary>
        private void uxTest_Click(object sender, EventArgs e)
        {
            RemoveFocus();

            if (UpdateSettings())
                EnableUpdatingButton(false);

            using (TestForm fmTestWindow = new TestForm(_um800l))
            {
                fmTestWindow.ShowDialog();
                GotoCommandMode();
                WaitForConsumingKeystrokes();
            }
        }

        private void uxExit_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void uxConnect_Click(object sender, EventArgs e)
        {
            if (_inProcessing) return;
            _inProcessing = true;
            Cursor = Cursors.WaitCursor;
            RemoveFocus();            

            // Acts as a toggle. On connect, the combo boxes are filled and the key box handlers
            // attached before ReadSettings, whose changes the lock bits absorb. The remaining
            // handlers are registered only afterward.
            if (_um800l.PortOpen)
            {
                CloseConnection();
                //add for detatching
                uxPrefix.OnValueChanged -= KeyCodeBox_ValueChanged;
                uxSuffix.OnValueChanged -= KeyCodeBox_ValueChanged;
            }
            else
            {
                if (OpenConnection())
                {                   
                    InitializeComboBox();
                    //add for attaching 
                    uxPrefix.OnValueChanged += KeyCodeBox_ValueChanged;
                    uxSuffix.OnValueChanged += KeyCodeBox_ValueChanged;
                    ReadSettings();
                    RegisterEventForUpdateButton();
                    EnableUpdatingButton(false);

                }
            }
            Cursor = Cursors.Default;
            _inProcessing = false;
        }

        /// <summary>
        /// Re-reads the device and drops unsaved edits. The change handlers are still attached and
        /// enable Update while values load, so the button is disabled again afterward.
        /// </summary>
        private void uxReadSettings_Click(object sender, EventArgs e)
        {
            if (_inProcessing) return;
            _inProcessing = true;
            Cursor = Cursors.WaitCursor;
            RemoveFocus();

            ReadSettings();
            EnableUpdatingButton(false);

            Cursor = Cursors.Default;
            _inProcessing = false;
        }

        private void uxUpdate_Click(object sender, EventArgs e)
        {
            if (_inProcessing) return;
            _inProcessing = true;
            Cursor = Cursors.WaitCursor;

            
            //A result represented a result of eeprom writting.
            if (UpdateSettings())
            {
                RemoveFocus();
                EnableUpdatingButton(false);
            }

            Cursor = Cursors.Default;
            _inProcessing = false;
        }

        #endregion

        private void MainForm_KeyDown(object sender, KeyEventArgs e)
        {
            // KeyPreview is set, so Ctrl+Alt+D reaches the form from any control. The hotkey
            // disables the profile combo if it is enabled and otherwise asks for the password.
            // Disabling does not hide the save-as link again.
            if (e.Alt && e.Control && e.KeyCode == Keys.D)
            {
                if (uxProfile.Enabled) uxProfile.Enabled = false;
                else
                {
                    string password = "";
                    Extra.InputBox("Enter password", "Security Protection", ref password);
                    if (password == HOTKEY_PASSWORD)
                    {
                        uxProfile.Enabled = true;
                        uxSaveSettingAs.Visible = true;
                    }
                }
            }
        }        

        private void uxTagEventInterval_Validating(object sender, CancelEventArgs e)
        {
            // Integer division rounds down to a multiple of 10; 125 becomes 120.
            uxTagEventInterval.Value = ((int)uxTagEventInterval.Value / 10) * 10;            
        }

        private void uxEnableTidDelimiter_CheckedChanged(object sender, EventArgs e)
        {
            uxTidDelimiter.Enabled = uxEnableTidDelimiter.Checked;
            if (!uxEnableTidDelimiter.Checked)
            {
                // Clearing the text makes uxTidDelimiter_TextChanged reset _asciiTidDelimiter to
                // 0xFF.
                uxTidDelimiter.Text = "";
            }
        }

        private void uxRestore_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // Looks for the Registers key in NR800.ini under the DEVICE_NAME section, then under
            // DEVICE_SEC_NAME. It loads that hex into the buffer and writes it to the EEPROM. Any
            // exception becomes the error message.
            string iniFile = Application.StartupPath + "\\" + "NR800.ini";
            string msg = "";
            string regHex = "";
            INIFile iniObj = null;
            bool isOK = true;

            Cursor = Cursors.WaitCursor;
            try
            {
                if (File.Exists(iniFile))
                    iniObj = new INIFile(iniFile);
                else
                {
                    msg = "The configuration file doesn't exist.";
                    isOK = false;
                }
                if (isOK)
                {
                    isOK = iniObj.GetKeyValue("Registers", ref regHex, null, DEVICE_NAME);
                    if (!isOK)
                        isOK = iniObj.GetKeyValue("Registers", ref regHex, null, DEVICE_SEC_NAME); 
                    if (!isOK)
                        msg = "Not a valid configuration file.";
                }
                if (isOK)
                {
                    _deviceDS.RegisterBufferHex = regHex;
                    isOK = WriteToEEPROM();
                    if (!isOK)
                        msg = "Fail to restore settings.";
                }
            }
            catch (Exception ex)
            {
                msg = "Failed to load settings file:" + ex.Message;
                isOK = false;
            }

            Cursor = Cursors.Default;

            if (isOK)
            {
                // On success, the device is read back so the controls show the restored values.
                uxReadSettings_Click(sender, e);
                ShowInfoMsg(MultiLang.LookUp("A0008", "Settings Restored"));
            }
            else
                ShowErrorMsg(msg);
        }

        private void ShowErrorMsg(string msg)
        {
            MessageBox.Show(msg, DEVICE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        private void ShowInfoMsg(string msg)
        {
            MessageBox.Show(msg, DEVICE_NAME, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        private void uxSaveSettingAs_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            try
            {
                Cursor = Cursors.WaitCursor;
                
                // Saves the register buffer as it stands after the last read or write; the device
                // is not read again here.
                SaveFileDialog1.FileName = DEVICE_NAME;
                DialogResult result = SaveFileDialog1.ShowDialog();
                if (result == DialogResult.OK)
                {
                    INIFile iniObj = new INIFile(SaveFileDialog1.FileName);
                    DeviceInfo devinfo = _um800l.GetDeviceInfo();
                    string verStr = devinfo.ROMFullVersion;
                    string regHex = _deviceDS.RegisterBufferHex;

                    iniObj.SetKeyValue("Version", ref verStr, DEVICE_NAME, INIFile.iniFileKeyOption.Force);
                    iniObj.SetKeyValue("Registers", ref regHex, DEVICE_NAME, INIFile.iniFileKeyOption.Update);
                }
            }
            catch (Exception ex)
            {
                ShowErrorMsg("Fail to save settings: " + ex.Message);
            }
            finally
            {
                Cursor = Cursors.Default;
            }
        }

        private void uxTidDelimiter_KeyDown(object sender, KeyEventArgs e)
        {
            // Delete empties the box; TextChanged then sets the delimiter to 0xFF.
            if (e.KeyCode == Keys.Delete )
            {
                uxTidDelimiter.Text = "";
            }
        }

        private void uxTidDelimiter_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Each accepted key replaces the whole text with the key's name and stores its code.
            // For example, ',' (44) stores 44, and Tab (9) shows its name in angle brackets.
            int keyCode = e.KeyChar;
            // Control characters, space included, and codes of 127 to 255 are shown by name
            // inside angle brackets. Printable characters are shown by name alone. Codes above
            // 255 do not fit the one-byte delimiter and are ignored.
            if ((keyCode <= 32) || (keyCode >= 127))
            {
                if (keyCode == 8)//[BS] allow to clear the cotent.
                {
                    // Backspace clears only when the caret is past the start; e.Handled stays
                    // false here.
                    if (uxTidDelimiter.SelectionStart > 0)
                    {
                        uxTidDelimiter.Text = "";
                    }
                }
                else if (keyCode > 255)
                {
                    e.Handled = true;
                }
                else
                {
                    uxTidDelimiter.Text = GetTidDelimiter((byte)keyCode);
                    _asciiTidDelimiter = (byte)keyCode;
                    e.Handled = true;
                }

            }
            else
            {
                uxTidDelimiter.Text = GetTidDelimiter((byte)keyCode);           
                _asciiTidDelimiter = (byte)keyCode;
                e.Handled = true;
            }            
        }

        /// <summary>
        /// Uses the same ranges as uxTidDelimiter_KeyPress, so a delimiter read from the device
        /// looks the same as one typed.
        /// </summary>
        private string GetTidDelimiter(byte ascii)
        {
            if ((ascii <= 32) || (ascii >= 127))
            {
                return "<" + KeyCodes.GetASCIIName(ascii) + ">";
            }
            else
            {
                return KeyCodes.GetASCIIName(ascii);
            }
        }

        private void uxTidDelimiter_TextChanged(object sender, EventArgs e)
        {
            // Keeps the stored byte in step with Delete, Backspace and unchecking: an empty box
            // always means 0xFF.
            if (uxTidDelimiter.Text == "") _asciiTidDelimiter = 0xFF;
        }

        private void tabControl1_SelectedIndexChanged(object sender, EventArgs e)
        {
            Cursor = Cursors.Default;
        }

        /// <summary>
        /// The wait cursor covers the time between leaving one tab and showing the next;
        /// tabControl1_SelectedIndexChanged restores it.
        /// </summary>
        private void tabControl1_Deselecting(object sender, TabControlCancelEventArgs e)
        {
            Cursor = Cursors.WaitCursor;
        }

        #region Windows Form Designer generated code

        private TabControl tabControl1;
        private TabPage tabPage1;

        private TabPage tabPage2;
        internal ComboBox uxRfPower;
        internal CheckBox uxBuzzer;
        internal CheckBox uxVibrator;
        internal Label Label14;
        internal Label Label1;
        internal ComboBox uxProfile;
        internal Label Label4;
        internal Label Label5;

        private TabPage tabPage3;
        private Panel panel1;
        private Panel pnlMain;
        internal ComboBox uxBaudrate;
        internal Label lblBaudrate;
        internal Panel pnlInventoryRule;
        private Panel pnlOutput;
        internal GroupBox grpAdvOutput;
        internal Panel panel2;
        internal ComboBox uxTagEventType;
        internal Label label9;

        private Panel pnlInventoryTags;
        internal GroupBox grpInventoryTags;
        internal Panel pnlRepeatInterval;
        internal Label lblRepeatInterval;
        internal Panel pnlTimeToRemove;
        internal Label Label6;
        private Panel pnlIdentify;
        /// <summary>
        /// Maximum 255 matches the device address range used in ReadSettings.
        /// </summary>
        private NumericUpDown uxDeviceId;
        internal Label label3;

        private GroupBox groupBox1;
        private RadioButton uxInventoryAlways;
        private RadioButton uxInventoryWhenButtonPressed;
        private Panel pnlFormatData;
        private GroupBox groupBox2;
        internal Panel pnlPrefix;
        private KeyCodeBox uxSuffix;
        internal Label label12;
        private KeyCodeBox uxPrefix;
        internal Label label11;

        internal Button uxConnect;
        internal Button uxUpdate;
        internal Button uxExit;
        internal Button uxReadSettings;
        internal Button uxTestWindow;
        internal Label lblAlert;
        private Panel panel5;
        internal Label label19;
        /// <summary>
        /// Increment 10 and maximum 2540 fit the one-byte register holding tens of milliseconds.
        /// </summary>
        internal NumericUpDown uxTagEventInterval;
        internal Label label20;
        private TextBox uxTidDelimiter;
        private CheckBox uxEnableTidDelimiter;
        private LinkLabel uxRestore;
        private LinkLabel uxSaveSettingAs;
        internal SaveFileDialog SaveFileDialog1;
        internal Label label7;
        /// <summary>
        /// Maximum 254 means the cast in UpdateSettings never writes 0xFF, the byte ReadSettings
        /// replaces with a default.
        /// </summary>
        internal NumericUpDown uxRepeatInterval;
        internal NumericUpDown uxTimeToRemove;
        private Panel panel3;
        private Panel pnlHardwareBottom;
        private Panel pnlBaudrate;

        private IContainer components = null;

        /// <summary>
        /// Disposes the UM800L object with the form's components; the port is closed earlier, in
        /// FormClosing.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_um800l != null)
                    _um800l.Dispose();
                if (components != null)
                    components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. Tag strings hold keys in the same form as those given to
        /// MultiLang.LookUp, and uxProfile and uxSaveSettingAs start disabled or hidden until the
        /// hotkey is used.
        /// </summary>
        private void InitializeComponent()
        {
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.pnlFormatData = new System.Windows.Forms.Panel();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.panel2 = new System.Windows.Forms.Panel();
            this.uxTidDelimiter = new System.Windows.Forms.TextBox();
            this.uxTagEventType = new System.Windows.Forms.ComboBox();
            this.uxEnableTidDelimiter = new System.Windows.Forms.CheckBox();
            this.label9 = new System.Windows.Forms.Label();
            this.pnlPrefix = new System.Windows.Forms.Panel();
            this.uxSuffix = new KeyboardLib.KeyCodeBox();
            this.label12 = new System.Windows.Forms.Label();
            this.uxPrefix = new KeyboardLib.KeyCodeBox();
            this.label11 = new System.Windows.Forms.Label();
            this.pnlInventoryRule = new System.Windows.Forms.Panel();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.uxInventoryAlways = new System.Windows.Forms.RadioButton();
            this.uxInventoryWhenButtonPressed = new System.Windows.Forms.RadioButton();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.pnlHardwareBottom = new System.Windows.Forms.Panel();
            this.Label14 = new System.Windows.Forms.Label();
            this.Label1 = new System.Windows.Forms.Label();
            this.uxVibrator = new System.Windows.Forms.CheckBox();
            this.uxBuzzer = new System.Windows.Forms.CheckBox();
            this.pnlBaudrate = new System.Windows.Forms.Panel();
            this.lblBaudrate = new System.Windows.Forms.Label();
            this.uxBaudrate = new System.Windows.Forms.ComboBox();
            this.panel3 = new System.Windows.Forms.Panel();
            this.Label5 = new System.Windows.Forms.Label();
            this.Label4 = new System.Windows.Forms.Label();
            this.uxProfile = new System.Windows.Forms.ComboBox();
            this.uxRfPower = new System.Windows.Forms.ComboBox();
            this.tabPage3 = new System.Windows.Forms.TabPage();
            this.uxSaveSettingAs = new System.Windows.Forms.LinkLabel();
            this.uxRestore = new System.Windows.Forms.LinkLabel();
            this.pnlOutput = new System.Windows.Forms.Panel();
            this.grpAdvOutput = new System.Windows.Forms.GroupBox();
            this.panel5 = new System.Windows.Forms.Panel();
            this.label20 = new System.Windows.Forms.Label();
            this.label19 = new System.Windows.Forms.Label();
            this.uxTagEventInterval = new System.Windows.Forms.NumericUpDown();
            this.pnlInventoryTags = new System.Windows.Forms.Panel();
            this.grpInventoryTags = new System.Windows.Forms.GroupBox();
            this.pnlRepeatInterval = new System.Windows.Forms.Panel();
            this.label7 = new System.Windows.Forms.Label();
            this.uxRepeatInterval = new System.Windows.Forms.NumericUpDown();
            this.lblRepeatInterval = new System.Windows.Forms.Label();
            this.pnlTimeToRemove = new System.Windows.Forms.Panel();
            this.uxTimeToRemove = new System.Windows.Forms.NumericUpDown();
            this.Label6 = new System.Windows.Forms.Label();
            this.pnlIdentify = new System.Windows.Forms.Panel();
            this.uxDeviceId = new System.Windows.Forms.NumericUpDown();
            this.label3 = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.uxTestWindow = new System.Windows.Forms.Button();
            this.uxConnect = new System.Windows.Forms.Button();
            this.uxUpdate = new System.Windows.Forms.Button();
            this.uxExit = new System.Windows.Forms.Button();
            this.uxReadSettings = new System.Windows.Forms.Button();
            this.pnlMain = new System.Windows.Forms.Panel();
            this.lblAlert = new System.Windows.Forms.Label();
            this.SaveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
            this.tabControl1.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.pnlFormatData.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.panel2.SuspendLayout();
            this.pnlPrefix.SuspendLayout();
            this.pnlInventoryRule.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.tabPage2.SuspendLayout();
            this.pnlHardwareBottom.SuspendLayout();
            this.pnlBaudrate.SuspendLayout();
            this.panel3.SuspendLayout();
            this.tabPage3.SuspendLayout();
            this.pnlOutput.SuspendLayout();
            this.grpAdvOutput.SuspendLayout();
            this.panel5.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.uxTagEventInterval)).BeginInit();
            this.pnlInventoryTags.SuspendLayout();
            this.grpInventoryTags.SuspendLayout();
            this.pnlRepeatInterval.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.uxRepeatInterval)).BeginInit();
            this.pnlTimeToRemove.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.uxTimeToRemove)).BeginInit();
            this.pnlIdentify.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.uxDeviceId)).BeginInit();
            this.panel1.SuspendLayout();
            this.pnlMain.SuspendLayout();
            this.SuspendLayout();
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabPage1);
            this.tabControl1.Controls.Add(this.tabPage2);
            this.tabControl1.Controls.Add(this.tabPage3);
            this.tabControl1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabControl1.ItemSize = new System.Drawing.Size(98, 35);
            this.tabControl1.Location = new System.Drawing.Point(10, 11);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(645, 578);
            this.tabControl1.SizeMode = System.Windows.Forms.TabSizeMode.Fixed;
            this.tabControl1.TabIndex = 0;
            this.tabControl1.SelectedIndexChanged += new System.EventHandler(this.tabControl1_SelectedIndexChanged);
            this.tabControl1.Deselecting += new System.Windows.Forms.TabControlCancelEventHandler(this.tabControl1_Deselecting);
            // 
            // tabPage1
            // 
            this.tabPage1.AutoScroll = true;
            this.tabPage1.BackColor = System.Drawing.SystemColors.Window;
            this.tabPage1.Controls.Add(this.pnlFormatData);
            this.tabPage1.Controls.Add(this.pnlInventoryRule);
            this.tabPage1.Location = new System.Drawing.Point(4, 39);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(25, 20, 20, 0);
            this.tabPage1.Size = new System.Drawing.Size(637, 535);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Tag = "U0004";
            this.tabPage1.Text = "General";
            // 
            // pnlFormatData
            // 
            this.pnlFormatData.Controls.Add(this.groupBox2);
            this.pnlFormatData.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlFormatData.Location = new System.Drawing.Point(25, 121);
            this.pnlFormatData.Name = "pnlFormatData";
            this.pnlFormatData.Padding = new System.Windows.Forms.Padding(0, 12, 0, 0);
            this.pnlFormatData.Size = new System.Drawing.Size(592, 266);
            this.pnlFormatData.TabIndex = 2318;
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.panel2);
            this.groupBox2.Controls.Add(this.pnlPrefix);
            this.groupBox2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.groupBox2.Location = new System.Drawing.Point(0, 12);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(592, 254);
            this.groupBox2.TabIndex = 2317;
            this.groupBox2.TabStop = false;
            this.groupBox2.Tag = "G0004";
            this.groupBox2.Text = "Format Data";
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.uxTidDelimiter);
            this.panel2.Controls.Add(this.uxTagEventType);
            this.panel2.Controls.Add(this.uxEnableTidDelimiter);
            this.panel2.Controls.Add(this.label9);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel2.Location = new System.Drawing.Point(3, 170);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(586, 78);
            this.panel2.TabIndex = 2311;
            // 
            // uxTidDelimiter
            // 
            this.uxTidDelimiter.AcceptsReturn = true;
            this.uxTidDelimiter.AcceptsTab = true;
            this.uxTidDelimiter.Enabled = false;
            this.uxTidDelimiter.Location = new System.Drawing.Point(243, 47);
            this.uxTidDelimiter.MaxLength = 32;
            this.uxTidDelimiter.Multiline = true;
            this.uxTidDelimiter.Name = "uxTidDelimiter";
            this.uxTidDelimiter.Size = new System.Drawing.Size(67, 24);
            this.uxTidDelimiter.TabIndex = 2310;
            this.uxTidDelimiter.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.uxTidDelimiter.TextChanged += new System.EventHandler(this.uxTidDelimiter_TextChanged);
            this.uxTidDelimiter.KeyDown += new System.Windows.Forms.KeyEventHandler(this.uxTidDelimiter_KeyDown);
            this.uxTidDelimiter.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.uxTidDelimiter_KeyPress);
            // 
            // uxTagEventType
            // 
            this.uxTagEventType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.uxTagEventType.FormattingEnabled = true;
            this.uxTagEventType.Location = new System.Drawing.Point(243, 9);
            this.uxTagEventType.Name = "uxTagEventType";
            this.uxTagEventType.Size = new System.Drawing.Size(229, 26);
            this.uxTagEventType.TabIndex = 2306;
            // 
            // uxEnableTidDelimiter
            // 
            this.uxEnableTidDelimiter.AutoSize = true;
            this.uxEnableTidDelimiter.Location = new System.Drawing.Point(20, 47);
            this.uxEnableTidDelimiter.Name = "uxEnableTidDelimiter";
            this.uxEnableTidDelimiter.Size = new System.Drawing.Size(122, 22);
            this.uxEnableTidDelimiter.TabIndex = 2309;
            this.uxEnableTidDelimiter.Tag = "G0008";
            this.uxEnableTidDelimiter.Text = "TID Delimiter:";
            this.uxEnableTidDelimiter.UseVisualStyleBackColor = true;
            this.uxEnableTidDelimiter.CheckedChanged += new System.EventHandler(this.uxEnableTidDelimiter_CheckedChanged);
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(15, 12);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(95, 18);
            this.label9.TabIndex = 19;
            this.label9.Tag = "G0007";
            this.label9.Text = "Output Data:";
            // 
            // pnlPrefix
            // 
            this.pnlPrefix.Controls.Add(this.uxSuffix);
            this.pnlPrefix.Controls.Add(this.label12);
            this.pnlPrefix.Controls.Add(this.uxPrefix);
            this.pnlPrefix.Controls.Add(this.label11);
            this.pnlPrefix.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlPrefix.Location = new System.Drawing.Point(3, 22);
            this.pnlPrefix.Name = "pnlPrefix";
            this.pnlPrefix.Size = new System.Drawing.Size(586, 148);
            this.pnlPrefix.TabIndex = 2310;
            // 
            // uxSuffix
            // 
            this.uxSuffix.ASCIICtrlCodeBackColor = System.Drawing.Color.White;
            this.uxSuffix.ASCIICtrlCodeColor = System.Drawing.Color.Blue;
            this.uxSuffix.AutoReleaseKeyDown = true;
            this.uxSuffix.BackSpaceToolTipText = "";
            this.uxSuffix.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.uxSuffix.Bytes = new byte[] {
        byte.MaxValue};
            this.uxSuffix.DeleteAllToolTipText = "";
            this.uxSuffix.IsFixValueLength = false;
            this.uxSuffix.IsLocked = false;
            this.uxSuffix.KeyCodeType = KeyboardLib.KeyCodeBox.KeyCodeTypeConstants.HexaDecimalMode;
            this.uxSuffix.KeyDownBackColor = System.Drawing.Color.White;
            this.uxSuffix.KeyDownColor = System.Drawing.Color.Red;
            this.uxSuffix.KeyPressBackColor = System.Drawing.Color.White;
            this.uxSuffix.KeyPressColor = System.Drawing.Color.Blue;
            this.uxSuffix.KeyUpBackColor = System.Drawing.Color.White;
            this.uxSuffix.KeyUpColor = System.Drawing.Color.Red;
            this.uxSuffix.Location = new System.Drawing.Point(18, 97);
            this.uxSuffix.MaxLength = 0;
            this.uxSuffix.MultiLine = false;
            this.uxSuffix.Name = "uxSuffix";
            this.uxSuffix.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical;
            this.uxSuffix.Size = new System.Drawing.Size(533, 34);
            this.uxSuffix.TabIndex = 22;
            this.uxSuffix.TextWithKeyCode = "";
            this.uxSuffix.Value = ((object)(new byte[] {
            byte.MaxValue}));
            this.uxSuffix.ValueType = KeyboardLib.KeyCodeBox.ValueTypeConstants.IntegerArray;
            this.uxSuffix.WordWrap = true;
            // 
            // label12
            // 
            this.label12.AutoSize = true;
            this.label12.Location = new System.Drawing.Point(15, 73);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(50, 18);
            this.label12.TabIndex = 21;
            this.label12.Tag = "G0006";
            this.label12.Text = "Suffix:";
            // 
            // uxPrefix
            // 
            this.uxPrefix.ASCIICtrlCodeBackColor = System.Drawing.Color.White;
            this.uxPrefix.ASCIICtrlCodeColor = System.Drawing.Color.Blue;
            this.uxPrefix.AutoReleaseKeyDown = true;
            this.uxPrefix.BackSpaceToolTipText = "";
            this.uxPrefix.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.uxPrefix.Bytes = new byte[] {
        byte.MaxValue};
            this.uxPrefix.DeleteAllToolTipText = "";
            this.uxPrefix.IsFixValueLength = false;
            this.uxPrefix.IsLocked = false;
            this.uxPrefix.KeyCodeType = KeyboardLib.KeyCodeBox.KeyCodeTypeConstants.HexaDecimalMode;
            this.uxPrefix.KeyDownBackColor = System.Drawing.Color.White;
            this.uxPrefix.KeyDownColor = System.Drawing.Color.Red;
            this.uxPrefix.KeyPressBackColor = System.Drawing.Color.White;
            this.uxPrefix.KeyPressColor = System.Drawing.Color.Blue;
            this.uxPrefix.KeyUpBackColor = System.Drawing.Color.White;
            this.uxPrefix.KeyUpColor = System.Drawing.Color.Red;
            this.uxPrefix.Location = new System.Drawing.Point(18, 32);
            this.uxPrefix.MaxLength = 0;
            this.uxPrefix.MultiLine = false;
            this.uxPrefix.Name = "uxPrefix";
            this.uxPrefix.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical;
            this.uxPrefix.Size = new System.Drawing.Size(533, 34);
            this.uxPrefix.TabIndex = 20;
            this.uxPrefix.TextWithKeyCode = "";
            this.uxPrefix.Value = ((object)(new byte[] {
            byte.MaxValue}));
            this.uxPrefix.ValueType = KeyboardLib.KeyCodeBox.ValueTypeConstants.IntegerArray;
            this.uxPrefix.WordWrap = true;
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(15, 9);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(52, 18);
            this.label11.TabIndex = 19;
            this.label11.Tag = "G0005";
            this.label11.Text = "Prefix:";
            // 
            // pnlInventoryRule
            // 
            this.pnlInventoryRule.Controls.Add(this.groupBox1);
            this.pnlInventoryRule.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlInventoryRule.Location = new System.Drawing.Point(25, 20);
            this.pnlInventoryRule.Name = "pnlInventoryRule";
            this.pnlInventoryRule.Size = new System.Drawing.Size(592, 101);
            this.pnlInventoryRule.TabIndex = 2316;
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.uxInventoryAlways);
            this.groupBox1.Controls.Add(this.uxInventoryWhenButtonPressed);
            this.groupBox1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.groupBox1.Location = new System.Drawing.Point(0, 0);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(592, 101);
            this.groupBox1.TabIndex = 2310;
            this.groupBox1.TabStop = false;
            this.groupBox1.Tag = "G0001";
            this.groupBox1.Text = "Start Inventory";
            // 
            // uxInventoryAlways
            // 
            this.uxInventoryAlways.AutoSize = true;
            this.uxInventoryAlways.Location = new System.Drawing.Point(21, 27);
            this.uxInventoryAlways.Name = "uxInventoryAlways";
            this.uxInventoryAlways.Size = new System.Drawing.Size(178, 22);
            this.uxInventoryAlways.TabIndex = 2308;
            this.uxInventoryAlways.Tag = "G0002";
            this.uxInventoryAlways.Text = "Always inventory tags.";
            this.uxInventoryAlways.UseVisualStyleBackColor = true;
            // 
            // uxInventoryWhenButtonPressed
            // 
            this.uxInventoryWhenButtonPressed.AutoSize = true;
            this.uxInventoryWhenButtonPressed.Checked = true;
            this.uxInventoryWhenButtonPressed.Location = new System.Drawing.Point(21, 62);
            this.uxInventoryWhenButtonPressed.Name = "uxInventoryWhenButtonPressed";
            this.uxInventoryWhenButtonPressed.Size = new System.Drawing.Size(218, 22);
            this.uxInventoryWhenButtonPressed.TabIndex = 2307;
            this.uxInventoryWhenButtonPressed.TabStop = true;
            this.uxInventoryWhenButtonPressed.Tag = "G0003";
            this.uxInventoryWhenButtonPressed.Text = "When the button is pressed.";
            this.uxInventoryWhenButtonPressed.UseVisualStyleBackColor = true;
            // 
            // tabPage2
            // 
            this.tabPage2.Controls.Add(this.pnlHardwareBottom);
            this.tabPage2.Controls.Add(this.pnlBaudrate);
            this.tabPage2.Controls.Add(this.panel3);
            this.tabPage2.Location = new System.Drawing.Point(4, 39);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage2.Size = new System.Drawing.Size(637, 535);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Tag = "U0005";
            this.tabPage2.Text = "Hardware";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // pnlHardwareBottom
            // 
            this.pnlHardwareBottom.Controls.Add(this.Label14);
            this.pnlHardwareBottom.Controls.Add(this.Label1);
            this.pnlHardwareBottom.Controls.Add(this.uxVibrator);
            this.pnlHardwareBottom.Controls.Add(this.uxBuzzer);
            this.pnlHardwareBottom.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlHardwareBottom.Location = new System.Drawing.Point(3, 178);
            this.pnlHardwareBottom.Name = "pnlHardwareBottom";
            this.pnlHardwareBottom.Size = new System.Drawing.Size(631, 100);
            this.pnlHardwareBottom.TabIndex = 2322;
            // 
            // Label14
            // 
            this.Label14.AutoSize = true;
            this.Label14.Location = new System.Drawing.Point(25, 65);
            this.Label14.Name = "Label14";
            this.Label14.Size = new System.Drawing.Size(59, 18);
            this.Label14.TabIndex = 2310;
            this.Label14.Tag = "H0005";
            this.Label14.Text = "Buzzer:";
            // 
            // Label1
            // 
            this.Label1.AutoSize = true;
            this.Label1.Location = new System.Drawing.Point(25, 10);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(68, 18);
            this.Label1.TabIndex = 2308;
            this.Label1.Tag = "H0004";
            this.Label1.Text = "Vibrator:";
            // 
            // uxVibrator
            // 
            this.uxVibrator.AutoSize = true;
            this.uxVibrator.Checked = true;
            this.uxVibrator.CheckState = System.Windows.Forms.CheckState.Checked;
            this.uxVibrator.Location = new System.Drawing.Point(153, 9);
            this.uxVibrator.Name = "uxVibrator";
            this.uxVibrator.Size = new System.Drawing.Size(85, 22);
            this.uxVibrator.TabIndex = 2318;
            this.uxVibrator.Tag = "H0006";
            this.uxVibrator.Text = "Enabled";
            this.uxVibrator.UseVisualStyleBackColor = true;
            // 
            // uxBuzzer
            // 
            this.uxBuzzer.AutoSize = true;
            this.uxBuzzer.Checked = true;
            this.uxBuzzer.CheckState = System.Windows.Forms.CheckState.Checked;
            this.uxBuzzer.Location = new System.Drawing.Point(153, 64);
            this.uxBuzzer.Name = "uxBuzzer";
            this.uxBuzzer.Size = new System.Drawing.Size(85, 22);
            this.uxBuzzer.TabIndex = 2319;
            this.uxBuzzer.Tag = "H0006";
            this.uxBuzzer.Text = "Enabled";
            this.uxBuzzer.UseVisualStyleBackColor = true;
            // 
            // pnlBaudrate
            // 
            this.pnlBaudrate.Controls.Add(this.lblBaudrate);
            this.pnlBaudrate.Controls.Add(this.uxBaudrate);
            this.pnlBaudrate.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlBaudrate.Location = new System.Drawing.Point(3, 123);
            this.pnlBaudrate.Name = "pnlBaudrate";
            this.pnlBaudrate.Size = new System.Drawing.Size(631, 55);
            this.pnlBaudrate.TabIndex = 2321;
            // 
            // lblBaudrate
            // 
            this.lblBaudrate.AutoSize = true;
            this.lblBaudrate.Location = new System.Drawing.Point(25, 13);
            this.lblBaudrate.Name = "lblBaudrate";
            this.lblBaudrate.Size = new System.Drawing.Size(76, 18);
            this.lblBaudrate.TabIndex = 2316;
            this.lblBaudrate.Tag = "H0003";
            this.lblBaudrate.Text = "Baudrate:";
            // 
            // uxBaudrate
            // 
            this.uxBaudrate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.uxBaudrate.FormattingEnabled = true;
            this.uxBaudrate.Location = new System.Drawing.Point(153, 9);
            this.uxBaudrate.Name = "uxBaudrate";
            this.uxBaudrate.Size = new System.Drawing.Size(280, 26);
            this.uxBaudrate.TabIndex = 2317;
            // 
            // panel3
            // 
            this.panel3.Controls.Add(this.Label5);
            this.panel3.Controls.Add(this.Label4);
            this.panel3.Controls.Add(this.uxProfile);
            this.panel3.Controls.Add(this.uxRfPower);
            this.panel3.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel3.Location = new System.Drawing.Point(3, 3);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(631, 120);
            this.panel3.TabIndex = 2320;
            // 
            // Label5
            // 
            this.Label5.AutoSize = true;
            this.Label5.Location = new System.Drawing.Point(25, 26);
            this.Label5.Name = "Label5";
            this.Label5.Size = new System.Drawing.Size(57, 18);
            this.Label5.TabIndex = 2304;
            this.Label5.Tag = "H0001";
            this.Label5.Text = "Profile:";
            // 
            // Label4
            // 
            this.Label4.AutoSize = true;
            this.Label4.Location = new System.Drawing.Point(25, 81);
            this.Label4.Name = "Label4";
            this.Label4.Size = new System.Drawing.Size(82, 18);
            this.Label4.TabIndex = 2305;
            this.Label4.Tag = "H0002";
            this.Label4.Text = "RF Power:";
            // 
            // uxProfile
            // 
            this.uxProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.uxProfile.Enabled = false;
            this.uxProfile.FormattingEnabled = true;
            this.uxProfile.Location = new System.Drawing.Point(153, 22);
            this.uxProfile.Name = "uxProfile";
            this.uxProfile.Size = new System.Drawing.Size(280, 26);
            this.uxProfile.TabIndex = 2307;
            // 
            // uxRfPower
            // 
            this.uxRfPower.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.uxRfPower.FormattingEnabled = true;
            this.uxRfPower.Location = new System.Drawing.Point(153, 78);
            this.uxRfPower.Name = "uxRfPower";
            this.uxRfPower.Size = new System.Drawing.Size(280, 26);
            this.uxRfPower.TabIndex = 2315;
            // 
            // tabPage3
            // 
            this.tabPage3.AutoScroll = true;
            this.tabPage3.Controls.Add(this.uxSaveSettingAs);
            this.tabPage3.Controls.Add(this.uxRestore);
            this.tabPage3.Controls.Add(this.pnlOutput);
            this.tabPage3.Controls.Add(this.pnlInventoryTags);
            this.tabPage3.Controls.Add(this.pnlIdentify);
            this.tabPage3.Location = new System.Drawing.Point(4, 39);
            this.tabPage3.Name = "tabPage3";
            this.tabPage3.Padding = new System.Windows.Forms.Padding(25, 20, 20, 0);
            this.tabPage3.Size = new System.Drawing.Size(637, 535);
            this.tabPage3.TabIndex = 2;
            this.tabPage3.Tag = "U0006";
            this.tabPage3.Text = "Advanced";
            this.tabPage3.UseVisualStyleBackColor = true;
            // 
            // uxSaveSettingAs
            // 
            this.uxSaveSettingAs.AutoSize = true;
            this.uxSaveSettingAs.Location = new System.Drawing.Point(350, 500);
            this.uxSaveSettingAs.Name = "uxSaveSettingAs";
            this.uxSaveSettingAs.Size = new System.Drawing.Size(127, 18);
            this.uxSaveSettingAs.TabIndex = 2317;
            this.uxSaveSettingAs.TabStop = true;
            this.uxSaveSettingAs.Text = "Save setting as...";
            this.uxSaveSettingAs.Visible = false;
            this.uxSaveSettingAs.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.uxSaveSettingAs_LinkClicked);
            // 
            // uxRestore
            // 
            this.uxRestore.AutoSize = true;
            this.uxRestore.Location = new System.Drawing.Point(501, 500);
            this.uxRestore.Name = "uxRestore";
            this.uxRestore.Size = new System.Drawing.Size(116, 18);
            this.uxRestore.TabIndex = 2316;
            this.uxRestore.TabStop = true;
            this.uxRestore.Tag = "A0007";
            this.uxRestore.Text = "Restore Device";
            this.uxRestore.Visible = false;
            this.uxRestore.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.uxRestore_LinkClicked);
            // 
            // pnlOutput
            // 
            this.pnlOutput.Controls.Add(this.grpAdvOutput);
            this.pnlOutput.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlOutput.Location = new System.Drawing.Point(25, 231);
            this.pnlOutput.Name = "pnlOutput";
            this.pnlOutput.Padding = new System.Windows.Forms.Padding(0, 11, 0, 0);
            this.pnlOutput.Size = new System.Drawing.Size(592, 94);
            this.pnlOutput.TabIndex = 2315;
            // 
            // grpAdvOutput
            // 
            this.grpAdvOutput.Controls.Add(this.panel5);
            this.grpAdvOutput.Dock = System.Windows.Forms.DockStyle.Fill;
            this.grpAdvOutput.Location = new System.Drawing.Point(0, 11);
            this.grpAdvOutput.Name = "grpAdvOutput";
            this.grpAdvOutput.Padding = new System.Windows.Forms.Padding(15, 3, 3, 3);
            this.grpAdvOutput.Size = new System.Drawing.Size(592, 83);
            this.grpAdvOutput.TabIndex = 2307;
            this.grpAdvOutput.TabStop = false;
            this.grpAdvOutput.Tag = "A0005";
            this.grpAdvOutput.Text = "Output";
            // 
            // panel5
            // 
            this.panel5.Controls.Add(this.label20);
            this.panel5.Controls.Add(this.label19);
            this.panel5.Controls.Add(this.uxTagEventInterval);
            this.panel5.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel5.Location = new System.Drawing.Point(15, 22);
            this.panel5.Name = "panel5";
            this.panel5.Size = new System.Drawing.Size(574, 55);
            this.panel5.TabIndex = 2311;
            // 
            // label20
            // 
            this.label20.AutoSize = true;
            this.label20.Location = new System.Drawing.Point(322, 17);
            this.label20.Name = "label20";
            this.label20.Size = new System.Drawing.Size(29, 18);
            this.label20.TabIndex = 2311;
            this.label20.Text = "ms";
            // 
            // label19
            // 
            this.label19.AutoSize = true;
            this.label19.Location = new System.Drawing.Point(3, 17);
            this.label19.Name = "label19";
            this.label19.Size = new System.Drawing.Size(89, 18);
            this.label19.TabIndex = 2310;
            this.label19.Tag = "A0006";
            this.label19.Text = "Tag Interval:";
            // 
            // uxTagEventInterval
            // 
            this.uxTagEventInterval.Increment = new decimal(new int[] {
            10,
            0,
            0,
            0});
            this.uxTagEventInterval.Location = new System.Drawing.Point(210, 15);
            this.uxTagEventInterval.Maximum = new decimal(new int[] {
            2540,
            0,
            0,
            0});
            this.uxTagEventInterval.Name = "uxTagEventInterval";
            this.uxTagEventInterval.Size = new System.Drawing.Size(92, 26);
            this.uxTagEventInterval.TabIndex = 2309;
            this.uxTagEventInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.uxTagEventInterval.Validating += new System.ComponentModel.CancelEventHandler(this.uxTagEventInterval_Validating);
            // 
            // pnlInventoryTags
            // 
            this.pnlInventoryTags.Controls.Add(this.grpInventoryTags);
            this.pnlInventoryTags.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlInventoryTags.Location = new System.Drawing.Point(25, 59);
            this.pnlInventoryTags.Name = "pnlInventoryTags";
            this.pnlInventoryTags.Padding = new System.Windows.Forms.Padding(0, 11, 0, 0);
            this.pnlInventoryTags.Size = new System.Drawing.Size(592, 172);
            this.pnlInventoryTags.TabIndex = 2314;
            // 
            // grpInventoryTags
            // 
            this.grpInventoryTags.Controls.Add(this.pnlRepeatInterval);
            this.grpInventoryTags.Controls.Add(this.pnlTimeToRemove);
            this.grpInventoryTags.Dock = System.Windows.Forms.DockStyle.Fill;
            this.grpInventoryTags.Location = new System.Drawing.Point(0, 11);
            this.grpInventoryTags.Name = "grpInventoryTags";
            this.grpInventoryTags.Padding = new System.Windows.Forms.Padding(15, 3, 3, 3);
            this.grpInventoryTags.Size = new System.Drawing.Size(592, 161);
            this.grpInventoryTags.TabIndex = 2306;
            this.grpInventoryTags.TabStop = false;
            this.grpInventoryTags.Tag = "A0002";
            this.grpInventoryTags.Text = "Inventory Tags";
            // 
            // pnlRepeatInterval
            // 
            this.pnlRepeatInterval.Controls.Add(this.label7);
            this.pnlRepeatInterval.Controls.Add(this.uxRepeatInterval);
            this.pnlRepeatInterval.Controls.Add(this.lblRepeatInterval);
            this.pnlRepeatInterval.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlRepeatInterval.Location = new System.Drawing.Point(15, 87);
            this.pnlRepeatInterval.Name = "pnlRepeatInterval";
            this.pnlRepeatInterval.Size = new System.Drawing.Size(574, 65);
            this.pnlRepeatInterval.TabIndex = 2307;
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(322, 20);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(70, 18);
            this.label7.TabIndex = 2313;
            this.label7.Text = "* 100 ms";
            // 
            // uxRepeatInterval
            // 
            this.uxRepeatInterval.Location = new System.Drawing.Point(210, 18);
            this.uxRepeatInterval.Maximum = new decimal(new int[] {
            254,
            0,
            0,
            0});
            this.uxRepeatInterval.Name = "uxRepeatInterval";
            this.uxRepeatInterval.Size = new System.Drawing.Size(92, 26);
            this.uxRepeatInterval.TabIndex = 2312;
            this.uxRepeatInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // lblRepeatInterval
            // 
            this.lblRepeatInterval.AutoSize = true;
            this.lblRepeatInterval.Location = new System.Drawing.Point(3, 20);
            this.lblRepeatInterval.Name = "lblRepeatInterval";
            this.lblRepeatInterval.Size = new System.Drawing.Size(115, 18);
            this.lblRepeatInterval.TabIndex = 2307;
            this.lblRepeatInterval.Tag = "A0004";
            this.lblRepeatInterval.Text = "Repeat Interval:";
            // 
            // pnlTimeToRemove
            // 
            this.pnlTimeToRemove.Controls.Add(this.uxTimeToRemove);
            this.pnlTimeToRemove.Controls.Add(this.Label6);
            this.pnlTimeToRemove.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlTimeToRemove.Location = new System.Drawing.Point(15, 22);
            this.pnlTimeToRemove.Name = "pnlTimeToRemove";
            this.pnlTimeToRemove.Size = new System.Drawing.Size(574, 65);
            this.pnlTimeToRemove.TabIndex = 2306;
            // 
            // uxTimeToRemove
            // 
            this.uxTimeToRemove.Location = new System.Drawing.Point(210, 21);
            this.uxTimeToRemove.Maximum = new decimal(new int[] {
            254,
            0,
            0,
            0});
            this.uxTimeToRemove.Name = "uxTimeToRemove";
            this.uxTimeToRemove.Size = new System.Drawing.Size(92, 26);
            this.uxTimeToRemove.TabIndex = 2313;
            this.uxTimeToRemove.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // Label6
            // 
            this.Label6.AutoSize = true;
            this.Label6.Location = new System.Drawing.Point(3, 21);
            this.Label6.Name = "Label6";
            this.Label6.Size = new System.Drawing.Size(119, 18);
            this.Label6.TabIndex = 2304;
            this.Label6.Tag = "A0003";
            this.Label6.Text = "Time to remove:";
            // 
            // pnlIdentify
            // 
            this.pnlIdentify.Controls.Add(this.uxDeviceId);
            this.pnlIdentify.Controls.Add(this.label3);
            this.pnlIdentify.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlIdentify.Location = new System.Drawing.Point(25, 20);
            this.pnlIdentify.Name = "pnlIdentify";
            this.pnlIdentify.Size = new System.Drawing.Size(592, 39);
            this.pnlIdentify.TabIndex = 2305;
            // 
            // uxDeviceId
            // 
            this.uxDeviceId.Location = new System.Drawing.Point(137, 6);
            this.uxDeviceId.Maximum = new decimal(new int[] {
            255,
            0,
            0,
            0});
            this.uxDeviceId.Name = "uxDeviceId";
            this.uxDeviceId.Size = new System.Drawing.Size(120, 26);
            this.uxDeviceId.TabIndex = 20;
            this.uxDeviceId.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(3, 8);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(80, 18);
            this.label3.TabIndex = 19;
            this.label3.Tag = "A0001";
            this.label3.Text = "Device ID:";
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.uxTestWindow);
            this.panel1.Controls.Add(this.uxConnect);
            this.panel1.Controls.Add(this.uxUpdate);
            this.panel1.Controls.Add(this.uxExit);
            this.panel1.Controls.Add(this.uxReadSettings);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 600);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(665, 110);
            this.panel1.TabIndex = 1;
            // 
            // uxTestWindow
            // 
            this.uxTestWindow.Enabled = false;
            this.uxTestWindow.ForeColor = System.Drawing.SystemColors.ControlText;
            this.uxTestWindow.Location = new System.Drawing.Point(501, 3);
            this.uxTestWindow.Name = "uxTestWindow";
            this.uxTestWindow.Size = new System.Drawing.Size(150, 46);
            this.uxTestWindow.TabIndex = 19;
            this.uxTestWindow.Tag = "U0010";
            this.uxTestWindow.Text = "Test";
            this.uxTestWindow.UseVisualStyleBackColor = true;
            this.uxTestWindow.Click += new System.EventHandler(this.uxTest_Click);
            // 
            // uxConnect
            // 
            this.uxConnect.Location = new System.Drawing.Point(14, 56);
            this.uxConnect.Name = "uxConnect";
            this.uxConnect.Size = new System.Drawing.Size(150, 46);
            this.uxConnect.TabIndex = 16;
            this.uxConnect.Tag = "U0003";
            this.uxConnect.Text = "Connect";
            this.uxConnect.UseVisualStyleBackColor = true;
            this.uxConnect.Click += new System.EventHandler(this.uxConnect_Click);
            // 
            // uxUpdate
            // 
            this.uxUpdate.Enabled = false;
            this.uxUpdate.ForeColor = System.Drawing.Color.Blue;
            this.uxUpdate.Location = new System.Drawing.Point(338, 56);
            this.uxUpdate.Name = "uxUpdate";
            this.uxUpdate.Size = new System.Drawing.Size(150, 46);
            this.uxUpdate.TabIndex = 15;
            this.uxUpdate.Tag = "U0009";
            this.uxUpdate.Text = "Save Setting";
            this.uxUpdate.UseVisualStyleBackColor = true;
            this.uxUpdate.Click += new System.EventHandler(this.uxUpdate_Click);
            // 
            // uxExit
            // 
            this.uxExit.Location = new System.Drawing.Point(501, 56);
            this.uxExit.Name = "uxExit";
            this.uxExit.Size = new System.Drawing.Size(150, 46);
            this.uxExit.TabIndex = 18;
            this.uxExit.Tag = "U0011";
            this.uxExit.Text = "Exit";
            this.uxExit.UseVisualStyleBackColor = true;
            this.uxExit.Click += new System.EventHandler(this.uxExit_Click);
            // 
            // uxReadSettings
            // 
            this.uxReadSettings.Enabled = false;
            this.uxReadSettings.Location = new System.Drawing.Point(176, 56);
            this.uxReadSettings.Name = "uxReadSettings";
            this.uxReadSettings.Size = new System.Drawing.Size(150, 46);
            this.uxReadSettings.TabIndex = 17;
            this.uxReadSettings.Tag = "U0008";
            this.uxReadSettings.Text = "Prev. Setting";
            this.uxReadSettings.UseVisualStyleBackColor = true;
            this.uxReadSettings.Click += new System.EventHandler(this.uxReadSettings_Click);
            // 
            // pnlMain
            // 
            this.pnlMain.Controls.Add(this.lblAlert);
            this.pnlMain.Controls.Add(this.tabControl1);
            this.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlMain.Location = new System.Drawing.Point(0, 0);
            this.pnlMain.Name = "pnlMain";
            this.pnlMain.Padding = new System.Windows.Forms.Padding(10, 11, 10, 11);
            this.pnlMain.Size = new System.Drawing.Size(665, 600);
            this.pnlMain.TabIndex = 2;
            // 
            // lblAlert
            // 
            this.lblAlert.BackColor = System.Drawing.Color.SteelBlue;
            this.lblAlert.Font = new System.Drawing.Font("Arial", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblAlert.ForeColor = System.Drawing.SystemColors.Info;
            this.lblAlert.Location = new System.Drawing.Point(67, 550);
            this.lblAlert.Name = "lblAlert";
            this.lblAlert.Size = new System.Drawing.Size(451, 46);
            this.lblAlert.TabIndex = 2309;
            this.lblAlert.Tag = "U0002";
            this.lblAlert.Text = "Not connected yet.";
            this.lblAlert.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.lblAlert.Visible = false;
            // 
            // SaveFileDialog1
            // 
            this.SaveFileDialog1.Filter = "Ini File|*.ini";
            // 
            // MainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(9F, 18F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(665, 710);
            this.Controls.Add(this.pnlMain);
            this.Controls.Add(this.panel1);
            this.Font = new System.Drawing.Font("Arial", 12F);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.KeyPreview = true;
            this.Margin = new System.Windows.Forms.Padding(4);
            this.MaximizeBox = false;
            this.Name = "MainForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Tag = "U0001";
            this.Text = "NR800 Utility";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MainForm_FormClosing);
            this.Load += new System.EventHandler(this.MainForm_Load);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.MainForm_KeyDown);
            this.tabControl1.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.pnlFormatData.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.pnlPrefix.ResumeLayout(false);
            this.pnlPrefix.PerformLayout();
            this.pnlInventoryRule.ResumeLayout(false);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.tabPage2.ResumeLayout(false);
            this.pnlHardwareBottom.ResumeLayout(false);
            this.pnlHardwareBottom.PerformLayout();
            this.pnlBaudrate.ResumeLayout(false);
            this.pnlBaudrate.PerformLayout();
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            this.tabPage3.ResumeLayout(false);
            this.tabPage3.PerformLayout();
            this.pnlOutput.ResumeLayout(false);
            this.grpAdvOutput.ResumeLayout(false);
            this.panel5.ResumeLayout(false);
            this.panel5.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.uxTagEventInterval)).EndInit();
            this.pnlInventoryTags.ResumeLayout(false);
            this.grpInventoryTags.ResumeLayout(false);
            this.pnlRepeatInterval.ResumeLayout(false);
            this.pnlRepeatInterval.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.uxRepeatInterval)).EndInit();
            this.pnlTimeToRemove.ResumeLayout(false);
            this.pnlTimeToRemove.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.uxTimeToRemove)).EndInit();
            this.pnlIdentify.ResumeLayout(false);
            this.pnlIdentify.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.uxDeviceId)).EndInit();
            this.panel1.ResumeLayout(false);
            this.pnlMain.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
