''' <summary>
''' Prefix/suffix editor: records the keys pressed in it as entries and shows them by name, with
''' buttons to remove the last entry, remove all entries and add a delay.
''' Value encoding: every entry is 2 bytes; a first byte of &amp;HFF, or the end of the array,
''' ends the list, so {&amp;HFF} is empty and register padding after it is ignored.
'''   Key entry:   [flags, usage]  flags = KB_FLAG_SHIFT/CTRL/ALT (0 to 7), usage = HID
'''                keyboard-page usage without the page (&amp;H7004 "A" is 4). The key is
'''                pressed with those modifiers held and then released.
'''   Delay entry: [&amp;HFE, n]   wait n x 10 ms (n = 1 to 255).
''' </summary>
<DebuggerNonUserCode()> _
Public Class KeyCodeBox
    Inherits UserControl

    Public Const END_MARK As Byte = &HFF
    Public Const DELAY_MARK As Byte = &HFE
    Public Const DELAY_UNIT_MS As Integer = 10

    ''' <summary>
    ''' Raised once for every change of Value, by assignment or by an edit in the box.
    ''' </summary>
    Public Event OnValueChanged(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised before the delay dialog opens, with its control Name to caption. The captions in
    ''' the dictionary (or in a dictionary put in its place) are applied to the dialog.
    ''' </summary>
    Public Event OnDelayTimeClicked(ByRef ControlTextList As Dictionary(Of String, String))

    Private m_oValue As New List(Of Byte)
    Private WithEvents m_oText As New RichTextBox
    Private WithEvents m_oBackSpace As New Button
    Private WithEvents m_oDeleteAll As New Button
    Private WithEvents m_oDelayTime As New Button

    ''' <summary>
    ''' HID usages &amp;H28 to &amp;H63 in order. None fills the usages with no virtual key, and
    ''' Pause (&amp;H48), which KeyCodes names after its first &amp;H7048 row, "Scroll Lock".
    ''' KeyCodes has no virtual-key table that works without user32.
    ''' </summary>
    Private Shared ReadOnly HID_KEYS_28 As Keys() = { _
        Keys.Enter, Keys.Escape, Keys.Back, Keys.Tab, Keys.Space, Keys.OemMinus, Keys.Oemplus, Keys.OemOpenBrackets, _
        Keys.OemCloseBrackets, Keys.OemPipe, Keys.None, Keys.OemSemicolon, Keys.OemQuotes, Keys.Oemtilde, Keys.Oemcomma, _
        Keys.OemPeriod, Keys.OemQuestion, Keys.CapsLock, Keys.F1, Keys.F2, Keys.F3, Keys.F4, Keys.F5, Keys.F6, Keys.F7, _
        Keys.F8, Keys.F9, Keys.F10, Keys.F11, Keys.F12, Keys.PrintScreen, Keys.Scroll, Keys.None, Keys.Insert, Keys.Home, _
        Keys.PageUp, Keys.Delete, Keys.End, Keys.PageDown, Keys.Right, Keys.Left, Keys.Down, Keys.Up, Keys.NumLock, _
        Keys.Divide, Keys.Multiply, Keys.Subtract, Keys.Add, Keys.None, Keys.NumPad1, Keys.NumPad2, Keys.NumPad3, _
        Keys.NumPad4, Keys.NumPad5, Keys.NumPad6, Keys.NumPad7, Keys.NumPad8, Keys.NumPad9, Keys.NumPad0, Keys.Decimal}

    Public Enum KeyCodeTypeConstants
        HexaDecimalMode
    End Enum

    Public Enum ValueTypeConstants
        IntegerArray
    End Enum

    Public Sub New()
        m_oText.Dock = DockStyle.Fill
        m_oText.BorderStyle = System.Windows.Forms.BorderStyle.None
        m_oText.ReadOnly = True
        m_oText.BackColor = SystemColors.Window
        m_oText.ShortcutsEnabled = False
        m_oText.Multiline = False
        m_oBackSpace.Text = "<"
        m_oDeleteAll.Text = "X"
        m_oDelayTime.Text = "ms"
        ' Docked right: delete all, backspace and delay from left to right.
        For Each oButton As Button In New Button() {m_oDeleteAll, m_oBackSpace, m_oDelayTime}
            oButton.Dock = DockStyle.Right
            oButton.Width = 32
            oButton.Font = New Font("Arial", 8)
            oButton.TabStop = False
            Controls.Add(oButton)
        Next
        Controls.Add(m_oText)
        m_oText.BringToFront()
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Settings the designer writes that do not change how this box works: every entry is a
    ''' full press and release (AutoReleaseKeyDown), the colours are unused, the value is neither
    ''' limited nor padded (MaxLength, IsFixValueLength), the box is one line without tooltips,
    ''' and Enabled = False (not IsLocked) blocks editing.
    ''' </summary>
    Public Property AutoReleaseKeyDown As Boolean
    Public Property KeyDownColor As Color
    Public Property KeyDownBackColor As Color
    Public Property KeyUpColor As Color
    Public Property KeyUpBackColor As Color
    Public Property KeyPressColor As Color
    Public Property KeyPressBackColor As Color
    Public Property ASCIICtrlCodeColor As Color
    Public Property ASCIICtrlCodeBackColor As Color
    Public Property MaxLength As Integer
    Public Property IsFixValueLength As Boolean
    Public Property KeyCodeType As KeyCodeTypeConstants
    Public Property ValueType As ValueTypeConstants
    Public Property TextWithKeyCode As String
    Public Property IsLocked As Boolean
    Public Property MultiLine As Boolean
    Public Property ScrollBars As RichTextBoxScrollBars
    Public Property WordWrap As Boolean
    Public Property BackSpaceToolTipText As String
    Public Property DeleteAllToolTipText As String

    ''' <summary>
    ''' The entries followed by &amp;HFF. Setting takes a whole register slice: reading stops at
    ''' the first &amp;HFF entry, and a half entry at the end is dropped.
    ''' </summary>
    Public Property Bytes As Byte()
        Get
            Return m_oValue.Concat(New Byte() {END_MARK}).ToArray()
        End Get
        Set(ByVal bValue As Byte())
            Dim oNew As New List(Of Byte)
            For iIndex As Integer = 0 To bValue.Length - 2 Step 2
                If END_MARK = bValue(iIndex) Then Exit For
                oNew.Add(bValue(iIndex)) : oNew.Add(bValue(iIndex + 1))
            Next
            If oNew.SequenceEqual(m_oValue) Then Return

            m_oValue = oNew
            ShowEntries()
            RaiseEvent OnValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>
    ''' Bytes as an Object; with ValueType IntegerArray it is a Byte().
    ''' </summary>
    Public Property Value As Object
        Get
            Return Bytes
        End Get
        Set(ByVal value As Object)
            Bytes = CType(value, Byte())
        End Set
    End Property
#End Region

#Region "Display"
    Private Sub ShowEntries()
        Dim szText As String = ""
        For iIndex As Integer = 0 To m_oValue.Count - 2 Step 2
            szText &= "<" & GetEntryName(m_oValue(iIndex), m_oValue(iIndex + 1)) & ">"
        Next
        m_oText.Text = szText
    End Sub

    ''' <summary>
    ''' "Delay 100ms", or the modifiers and the key name from KeyCodes, e.g. "Ctrl+Shift+A".
    ''' A usage without a name is shown in hex.
    ''' </summary>
    Private Shared Function GetEntryName(ByVal bFirst As Byte, ByVal bSecond As Byte) As String
        If DELAY_MARK = bFirst Then Return "Delay " & (bSecond * DELAY_UNIT_MS) & "ms"

        Dim sName As String = KeyCodes.GetKeyName(KeyCodes.HIDToScanCode1(bSecond), False)
        If 0 = Len(sName) Then sName = "0x" & Hex(bSecond).PadLeft(2, "0"c)
        If 0 <> (bFirst And KB_FLAG_ALT) Then sName = "Alt+" & sName
        If 0 <> (bFirst And KB_FLAG_SHIFT) Then sName = "Shift+" & sName
        If 0 <> (bFirst And KB_FLAG_CTRL) Then sName = "Ctrl+" & sName
        Return sName
    End Function
#End Region

#Region "Editing"
    ''' <summary>
    ''' Applies an edit made in the box through Bytes.
    ''' </summary>
    Private Sub EditValue(ByVal oEntries As IEnumerable(Of Byte))
        Bytes = oEntries.Concat(New Byte() {END_MARK}).ToArray()
    End Sub

    Private Sub m_oText_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles m_oText.PreviewKeyDown
        ' Tab, Enter and the arrows are recorded instead of moving the focus.
        e.IsInputKey = True
    End Sub

    ''' <summary>
    ''' Records a key with the modifiers held. Modifiers alone and keys without a HID usage in
    ''' HID_KEYS_28 (or A to Z, 0 to 9) are not recorded.
    ''' </summary>
    Private Sub m_oText_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_oText.KeyDown
        e.Handled = True
        e.SuppressKeyPress = True
        Dim iUsage As Integer = 0
        Select Case e.KeyCode
            Case Keys.A To Keys.Z : iUsage = e.KeyCode - Keys.A + &H4
            Case Keys.D1 To Keys.D9 : iUsage = e.KeyCode - Keys.D1 + &H1E
            Case Keys.D0 : iUsage = &H27
            Case Keys.None ' fills the gaps in HID_KEYS_28
            Case Else
                Dim iIndex As Integer = Array.IndexOf(HID_KEYS_28, e.KeyCode)
                If 0 <= iIndex Then iUsage = &H28 + iIndex
        End Select
        If 0 = iUsage Then Return

        Dim iFlags As Integer = KB_FLAG_NONE
        If e.Shift Then iFlags = iFlags Or KB_FLAG_SHIFT
        If e.Control Then iFlags = iFlags Or KB_FLAG_CTRL
        If e.Alt Then iFlags = iFlags Or KB_FLAG_ALT
        EditValue(m_oValue.Concat(New Byte() {CByte(iFlags), CByte(iUsage)}))
    End Sub

    Private Sub m_oBackSpace_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_oBackSpace.Click
        EditValue(m_oValue.Take(Math.Max(0, m_oValue.Count - 2)))
    End Sub

    Private Sub m_oDeleteAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_oDeleteAll.Click
        EditValue(New Byte() {})
    End Sub

    ''' <summary>
    ''' Asks for a delay in ms (10 to 2550, in steps of 10) and adds it as a delay entry.
    ''' </summary>
    Private Sub m_oDelayTime_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_oDelayTime.Click
        Dim oTime As New NumericUpDown With {.Name = "nudDelayTime", .Location = New Point(130, 12), .Width = 80, _
            .Minimum = DELAY_UNIT_MS, .Maximum = 255 * DELAY_UNIT_MS, .Increment = DELAY_UNIT_MS, .Value = 100}
        Dim btnAdd As New Button With {.Name = "btnAdd", .Text = "Add", .Location = New Point(54, 48), .DialogResult = DialogResult.OK}
        Dim btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Point(135, 48), .DialogResult = DialogResult.Cancel}
        Dim oCaptions As Control() = {New Label With {.Name = "lblDelayTime", .Text = "Delay time (ms):", .Location = New Point(12, 14), .AutoSize = True}, btnAdd, btnCancel}

        Using oDialog As New Form With {.Text = "Delay Time", .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, _
                .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False, .ClientSize = New Size(224, 84), .AcceptButton = btnAdd, .CancelButton = btnCancel}
            oDialog.Controls.AddRange(oCaptions)
            oDialog.Controls.Add(oTime)

            Dim oControlTextList As New Dictionary(Of String, String)
            For Each oControl As Control In oCaptions
                oControlTextList(oControl.Name) = oControl.Text
            Next
            RaiseEvent OnDelayTimeClicked(oControlTextList)
            For Each oControl As Control In oCaptions
                If oControlTextList.ContainsKey(oControl.Name) Then oControl.Text = oControlTextList(oControl.Name)
            Next

            If DialogResult.OK = oDialog.ShowDialog(Me) Then EditValue(m_oValue.Concat(New Byte() {DELAY_MARK, CByte(oTime.Value / DELAY_UNIT_MS)}))
        End Using
    End Sub
#End Region

End Class
