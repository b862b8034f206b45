' Converts between characters, keys and key codes for Windows keyboard layouts, and writes
' per-layout key tables as C, assembler or plain text. The static m_tKeyTable links HID usage IDs
' to PS/2 set 1 and set 2 make and break codes and to fallback key names, and every lookup scans
' it from the top and takes the first match. MakeKeyboardLayoutTable asks the layout, through
' user32, which key and modifiers type each character code from 0 to 255, and packs each answer as
' a flag byte above a code byte. GetKeyTableDescription turns one such table, or the entries where
' two tables differ, into text. Name lookups go through Win32API, which is chosen once for the
' Unicode or ANSI entry points, and GetKeyName remembers the names it finds in m_oScanCodeNames so
' FindKeyNameScanCode1 can map names back to codes. The ComboBox helpers list the installed
' layouts as KeybaordLayoutInfo items and select one by handle.
Option Explicit On
Option Infer On

Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' DebuggerNonUserCode makes the debugger step over this module's code by default.
''' </summary>
<Diagnostics.DebuggerNonUserCode()> _
Public Module KeyCodes
    Public Const KB_IS_DISPLAY_ENGLISH_NAME As Boolean = True
    ''' <summary>
    ''' Selects the upper 16 bits of a layout handle. KB_PRIMARY_LANGUAGE_ID_MASK selects the lower
    ''' 16 bits: GetPrimaryLanguageId returns them, and KeyboardLayoutTable.KeyCode uses the same
    ''' mask to read a stored Short as an unsigned 16-bit value.
    ''' </summary>
    Private Const KB_SUB_LANGUAGE_ID_MASK As Integer = &HFFFF0000
    Private Const KB_PRIMARY_LANGUAGE_ID_MASK As Integer = &HFFFF
    Public Const LANGUAGE_ID_JAPANESE As Integer = &H411

    ''' <summary>
    ''' A table entry of 0 means no key types the character; MakeKeyboardLayoutTable stores it when
    ''' VkKeyScanEx returns -1.
    ''' </summary>
    Public Const KEY_UNDEFINE As Integer = 0
    ''' <summary>
    ''' The ScanCode and HID converters return -1 when no row of m_tKeyTable matches. An entry
    ''' stored as -1 reads back as &amp;HFFFF through KeyCode, and GetKeyTableDescription lists it
    ''' as an error.
    ''' </summary>
    Public Const KEY_ERROR_DEFINE As Integer = -1
    Private Const ASCII_UNDEFINE As Integer = -1
    Private Const ASCII_ERROR_UNDEFINE As Integer = -2
    Public Const INVALID_VALUE As Integer = -1
    ''' <summary>
    ''' INVALID_VALUE narrowed to Short, which is -1.
    ''' </summary>
    Private Const INVALID_SHORT_VALUE As Short = INVALID_VALUE

    Public Const LANGUAGE_ID_INVALID As Integer = 0
    '0x0409   English (United States)
    Public Const LANGUAGE_ID_DEFAULT As Integer = &H4090409

    ''' <summary>
    ''' These bits keep the left and right modifiers apart. Their low four bits follow the
    ''' shift-state byte returned by VkKeyScanEx, and MakeKeyboardLayoutTable tests that byte with
    ''' these names.
    ''' </summary>
    Public Const KB_STATE_FLAG_NONE As Integer = 0
    Public Const KB_STATE_FLAG_SHIFT As Integer = &H1
    Public Const KB_STATE_FLAG_CTRL As Integer = &H2
    Public Const KB_STATE_FLAG_ALT As Integer = &H4
    Public Const KB_STATE_FLAG_WIN As Integer = &H8
    Public Const KB_STATE_FLAG_RSHIFT As Integer = &H10
    Public Const KB_STATE_FLAG_RCTRL As Integer = &H20
    Public Const KB_STATE_FLAG_RALT As Integer = &H40
    Public Const KB_STATE_FLAG_RWIN As Integer = &H80
    ''' <summary>
    ''' Clears both Shift bits and keeps every other bit. For example, &amp;H1F And
    ''' KB_STATE_FLAG_NO_SHIFT_MASK gives &amp;H0E.
    ''' </summary>
    Public Const KB_STATE_FLAG_NO_SHIFT_MASK As Integer = Not (KB_STATE_FLAG_SHIFT Or KB_STATE_FLAG_RSHIFT)
    ''' <summary>
    ''' Clears both Shift bits and both Ctrl bits (&amp;H33). For example, &amp;HFF And this mask
    ''' gives &amp;HCC.
    ''' </summary>
    Public Const KB_STATE_FLAG_NO_CTRL_SHIFT_MASK As Integer = Not (KB_STATE_FLAG_SHIFT Or KB_STATE_FLAG_CTRL Or KB_STATE_FLAG_RSHIFT Or KB_STATE_FLAG_RCTRL)

#Region "Constant Flag Bit"
    ''' <summary>
    ''' The KB_FLAG_* values are the bits of the flag byte stored above the code byte of each table
    ''' entry. Bits 0 to 2 are the modifiers, bit 3 means Alt plus the numeric code, bit 4 means
    ''' Space follows, bits 5 and 6 hold the Caps Lock rule and bit 7 marks an extended code. The
    ''' KB_LIB_FLAG_* values from &amp;H100 up are never stored in an entry; they only steer
    ''' GetKeyTableDescription through KBFlagConstants.
    ''' </summary>
    Public Const KB_FLAG_NONE As Integer = 0
    Public Const KB_FLAG_SHIFT As Integer = &H1
    Public Const KB_FLAG_CTRL As Integer = &H2
    Public Const KB_FLAG_ALT As Integer = &H4
    ''' <summary>
    ''' Covers the three modifier bits only.
    ''' </summary>
    Public Const KB_FLAG_STATE_MASK As Integer = &H7
    Public Const KB_FLAG_ALT_ASCII As Integer = &H8
    Public Const KB_FLAG_SPACE As Integer = &H10
    Public Const KB_FLAG_SET_CAPSLOCK As Integer = &H20
    Public Const KB_FLAG_CAPSLOCK As Integer = &H40
    Public Const KB_FLAG_EXPAND_KEY As Integer = &H80
    Public Const KB_LIB_FLAG_ENGLISH_LAYOUT_NAME As Integer = &H100
    Public Const KB_LIB_FLAG_KEY_PRESS_INFO As Integer = &H200
    Public Const KB_LIB_FLAG_USE_WORD As Integer = &H400
    Public Const KB_LIB_FLAG_CURLY_BRACKETS As Integer = &H800
    Public Const KB_LIB_FLAG_SHOW_ERROR_MESSAGE_BOX As Integer = &H1000
    Public Const KB_FLAG_ALL As Integer = -1
#End Region

    ''' <summary>
    ''' These are GetLocaleInfo info types: the English language name and the localized language
    ''' name.
    ''' </summary>
    Private Const LOCALE_SENGLANGUAGE As Integer = &H1001
    Private Const LOCALE_SLANGUAGE As Integer = &H2

    ''' <summary>
    ''' Windows virtual-key codes. MakeKeyboardLayoutTable uses them as indexes into the 256-byte
    ''' key-state array it passes to ToAsciiEx.
    ''' </summary>
    Public Const VK_SHIFT As Integer = &H10
    Public Const VK_CONTROL As Integer = &H11
    Public Const VK_PAUSE As Integer = &H13
    Public Const VK_MENU As Integer = &H12
    Public Const VK_CAPITAL As Integer = &H14
    Public Const VK_SPACE As Integer = &H20
    Public Const VK_SNAPSHOT As Integer = &H2C
    Public Const VK_GUI_LWIN As Integer = &H5B
    Public Const VK_GUI_RWIN As Integer = &H5C
    Public Const VK_NUMLOCK As Integer = &H90
    Public Const VK_SCROLL As Integer = &H91
    Public Const VK_LSHIFT As Integer = &HA0
    Public Const VK_RSHIFT As Integer = &HA1
    Public Const VK_LCONTROL As Integer = &HA2
    Public Const VK_RCONTROL As Integer = &HA3
    Public Const VK_LMENU As Integer = &HA4
    Public Const VK_RMENU As Integer = &HA5
    ''' <summary>
    ''' VK_GUI_WIN, VK_HANKAKU and VK_OEM_AUTO share the value &amp;HF3. MakeKeyboardLayoutTable
    ''' presses VK_GUI_WIN together with VK_GUI_LWIN when bit 3 of the shift-state byte is set.
    ''' </summary>
    Public Const VK_GUI_WIN As Integer = &HF3
    Public Const VK_HANKAKU As Integer = &HF3
    Public Const VK_OEM_ATTN As Integer = &HF0
    Public Const VK_OEM_FINNISH As Integer = &HF1
    Public Const VK_OEM_COPY As Integer = &HF2
    Public Const VK_OEM_AUTO As Integer = &HF3
    Public Const VK_OEM_ENLW As Integer = &HF4
    Public Const VK_OEM_BACKTAB As Integer = &HF5
    Public Const VK_ATTN As Integer = &HF6
    Public Const VK_CRSEL As Integer = &HF7
    Public Const VK_EXSEL As Integer = &HF8
    Public Const VK_EREOF As Integer = &HF9
    Public Const VK_PLAY As Integer = &HFA
    Public Const VK_ZOOM As Integer = &HFB
    Public Const VK_NONAME As Integer = &HFC
    Public Const VK_PA1 As Integer = &HFD
    Public Const VK_OEM_CLEAR As Integer = &HFE

    ''' <summary>
    ''' GetKeyboardLayout reads thread id 0 as the calling thread.
    ''' </summary>
    Private Const THREAD_CURRENT_THREAD_ID As Integer = 0
    ''' <summary>
    ''' GetKeyName returns this name for SCAN_CODE1_SNAPSHOT on every plain call, in place of
    ''' whatever the API names that key.
    ''' </summary>
    Private Const PRINT_SCREEN_NAME As String = "Print Screen"
    ''' <summary>
    ''' Set 1 codes in this module carry SCAN_CODE1_EXTENDED_KEY_FLAG (&amp;H100) for extended keys.
    ''' So &amp;H137 is &amp;H37 with the flag, and &amp;H145 is &amp;H45 with it. GetKeyName looks
    ''' up SCAN_CODE1_NUM_LOCK as SCAN_CODE1_SYS_NUM_LOCK.
    ''' </summary>
    Private Const SCAN_CODE1_SNAPSHOT As Short = &H137
    Private Const SCAN_CODE1_NUM_LOCK As Short = &H45
    Private Const SCAN_CODE1_SYS_NUM_LOCK As Short = &H145

    ''' <summary>
    ''' These are the bounds of a 256-entry array indexed by virtual key or by character code.
    ''' KEYBD_STATE_UBOUND (255) also serves as the byte mask throughout the module.
    ''' </summary>
    Private Const KEYBD_STATE_LBOUND As Integer = 0
    Private Const KEYBD_STATE_UBOUND As Integer = 255
    ''' <summary>
    ''' ToAsciiEx treats a key-state byte with its high bit set as a key held down. The low bit is
    ''' the toggle state, which MakeKeyboardLayoutTable uses for Caps Lock.
    ''' </summary>
    Private Const KEYBD_STATE_KEY_DOWN_FLAG As Byte = &H80
    Private Const SCAN_CODE1_MASK As Short = &HFF
    Private Const SCAN_CODE1_EXTENDED_KEY_FLAG As Short = &H100

    ''' <summary>
    ''' These are ANSI entry points. VkKeyScanEx takes the character as a single byte and returns
    ''' the virtual key in the low byte and the shift state in the high byte. It returns -1 when no
    ''' key types the character.
    ''' </summary>
    Private Declare Function VkKeyScanEx Lib "user32" Alias "VkKeyScanExA" (ByVal ch As Byte, ByVal dwhkl As IntPtr) As Short
    Private Declare Function MapVirtualKeyEx Lib "user32" Alias "MapVirtualKeyExA" (ByVal uCode As Integer, ByVal uMapType As Integer, ByVal dwhkl As IntPtr) As Integer
    ''' <summary>
    ''' ToAsciiEx returns 0 when no character results, 1 or 2 when characters are written to lpChar,
    ''' and -1 for a dead key. A dead key's pending state stays in the layout until another key is
    ''' translated.
    ''' </summary>
    Private Declare Function ToAsciiEx Lib "user32" Alias "ToAsciiEx" (ByVal uVirtKey As Integer, ByVal uScanCode As Integer, ByVal pbKeyState() As Byte, ByRef lpChar As Short, ByVal uFlags As Integer, ByVal dwhkl As IntPtr) As Integer
    Private Declare Function Win32API_ImmIsIME Lib "imm32.dll" Alias "ImmIsIME" (ByVal HKL As IntPtr) As Boolean
    Private Declare Function Win32API_GetKeyboardLayout Lib "user32" Alias "GetKeyboardLayout" (ByVal idThread As Integer) As System.IntPtr
    Private Declare Function Win32API_ActivateKeyboardLayout Lib "user32" Alias "ActivateKeyboardLayout" (ByVal HKL As IntPtr, ByVal flags As Integer) As System.IntPtr
    ''' <summary>
    ''' KeybaordLayoutInfoList calls this twice: first with 0 and Nothing to get the count, then
    ''' with a buffer of that size.
    ''' </summary>
    Private Declare Function Win32API_GetKeyboardLayoutList Lib "user32" Alias "GetKeyboardLayoutList" (ByVal nBuff As Integer, ByVal lpList() As System.IntPtr) As Integer

    ''' <summary>
    ''' Both handles are built from the integer ids. LANGUAGE_HANDLE_INVALID equals IntPtr.Zero, and
    ''' GetKeyTableDescription compares against it to decide whether to build a second table.
    ''' </summary>
    Public ReadOnly LANGUAGE_HANDLE_INVALID As System.IntPtr = New System.IntPtr(LANGUAGE_ID_INVALID)
    Public ReadOnly LANGUAGE_HANDLE_DEFAULT As System.IntPtr = New System.IntPtr(LANGUAGE_ID_DEFAULT)

    ''' <summary>
    ''' Hides whether text comes back through the Unicode (W) or ANSI (A) API entry points. Each
    ''' method returns Nothing when the API reports zero characters, and callers use Nothing to fall
    ''' back. GetKeyNameEx then searches m_tKeyTable, GetLCIDName builds an "{Unknown: 0x...}"
    ''' string, and GetLayoutName keeps the plain language name.
    ''' </summary>
    Private Interface IWin32API
        Function GetKeyNameText(ByVal iScanCode As Integer) As String
        Function ImmGetDescription(ByVal HKL As System.IntPtr) As String
        Function GetLocaleInfo(ByVal Locale As Integer, ByVal LCType As Integer) As String
    End Interface

    ''' <summary>
    ''' Unicode implementation. LoadWin32API chooses it on Win32NT platforms.
    ''' </summary>
    Private Class Win32NTAPI
        Implements KeyCodes.IWin32API

        Public Function GetKeyNameText(ByVal iScanCode As Integer) As String Implements KeyCodes.IWin32API.GetKeyNameText
            Dim Name As String = Nothing
            Dim nSize As Integer = 256
            ' GetKeyNameText reads the scan code from bits 16 to 23 of lParam and the extended-key
            ' flag from bit 24. The shift therefore also moves SCAN_CODE1_EXTENDED_KEY_FLAG into
            ' place: &H145 becomes &H01450000.
            Dim lScanCode As Integer = iScanCode << 16
            Dim pszName As New StringBuilder(nSize)

            ' The return value is the number of characters copied, not counting the terminator. A
            ' result of 0 means the key has no name, and Nothing is returned.
            nSize = Win32API_GetKeyNameText(lScanCode, pszName, nSize)
            If 0 < nSize Then Name = pszName.ToString()

            Return Name
        End Function

        Public Function ImmGetDescription(ByVal HKL As System.IntPtr) As String Implements KeyCodes.IWin32API.ImmGetDescription
            Dim Result As String = Nothing
            Dim nBuff As Integer = 256
            Dim pszResult As New StringBuilder(nBuff)

            ' ImmGetDescription returns the characters copied, or 0 when the layout has no IME
            ' description.
            nBuff = Win32API_ImmGetDescription(HKL, pszResult, nBuff)
            If 0 < nBuff Then Result = pszResult.ToString

            Return Result
        End Function

        Public Function GetLocaleInfo(ByVal Locale As Integer, ByVal LCType As Integer) As String Implements KeyCodes.IWin32API.GetLocaleInfo
            Dim Result As String = Nothing
            Dim nBuff As Integer = 256
            Dim pszResult As New StringBuilder(nBuff)

            ' A result of 0 means the locale or info type is unknown, and Nothing is returned.
            nBuff = Win32API_GetLocaleInfo(Locale, LCType, pszResult, nBuff)
            If 0 < nBuff Then Result = pszResult.ToString

            Return Result
        End Function

        Private Declare Function Win32API_GetKeyNameText Lib "user32" _
            Alias "GetKeyNameTextW" _
            (ByVal lParam As Integer, _
            <MarshalAs(UnmanagedType.LPWStr)> ByVal lpBuffer As StringBuilder, _
            ByVal nSize As Integer) As Integer
        Private Declare Function Win32API_ImmGetDescription Lib "imm32.dll" _
            Alias "ImmGetDescriptionW" _
            (ByVal HKL As System.IntPtr, _
             <MarshalAs(UnmanagedType.LPWStr)> ByVal lpsz As StringBuilder, _
              ByVal uBufLen As Integer) As Integer
        Private Declare Function Win32API_GetLocaleInfo Lib "kernel32" _
            Alias "GetLocaleInfoW" (ByVal Locale As Integer, _
            ByVal LCType As Integer, _
            <MarshalAs(UnmanagedType.LPWStr)> ByVal lpLCData As StringBuilder, _
            ByVal cchData As Integer) As Integer
    End Class

    ''' <summary>
    ''' ANSI implementation, used on any platform other than Win32NT.
    ''' </summary>
    Private Class Windows32API
        Implements KeyCodes.IWin32API

        Public Function GetKeyNameText(ByVal iScanCode As Integer) As String Implements KeyCodes.IWin32API.GetKeyNameText
            Dim Name As String = Nothing
            Dim nSize As Integer = 256
            Dim pszName As New StringBuilder(nSize)

            Try
                nSize = Win32API_GetKeyNameText(iScanCode, pszName, nSize)
            Catch ex As TypeLoadException
                ' Without user32 (not Windows) there is no Windows name, so GetKeyNameEx uses its table.
                nSize = 0
            End Try
            If 0 < nSize Then Name = pszName.ToString()

            Return Name
        End Function

        Public Function ImmGetDescription(ByVal HKL As System.IntPtr) As String Implements KeyCodes.IWin32API.ImmGetDescription
            Dim Result As String = Nothing
            Dim nBuff As Integer = 256
            Dim pszResult As New StringBuilder(nBuff)

            nBuff = Win32API_ImmGetDescription(HKL, pszResult, nBuff)
            If 0 < nBuff Then Result = pszResult.ToString

            Return Result
        End Function

        Public Function GetLocaleInfo(ByVal Locale As Integer, ByVal LCType As Integer) As String Implements KeyCodes.IWin32API.GetLocaleInfo
            Dim Result As String = Nothing
            Dim nBuff As Integer = 256
            Dim pszResult As New StringBuilder(nBuff)

            nBuff = Win32API_GetLocaleInfo(Locale, LCType, pszResult, nBuff)
            If 0 < nBuff Then Result = pszResult.ToString

            Return Result
        End Function

        Private Declare Function Win32API_GetKeyNameText Lib "user32" _
            Alias "GetKeyNameTextA" _
            (ByVal lParam As Integer, _
            <MarshalAs(UnmanagedType.LPStr)> ByVal lpBuffer As StringBuilder, _
            ByVal nSize As Integer) As Integer
        Private Declare Function Win32API_ImmGetDescription Lib "imm32.dll" _
            Alias "ImmGetDescriptionA" _
            (ByVal HKL As System.IntPtr, _
             <MarshalAs(UnmanagedType.LPStr)> ByVal lpsz As StringBuilder, _
              ByVal uBufLen As Integer) As Integer
        Private Declare Function Win32API_GetLocaleInfo Lib "kernel32" _
            Alias "GetLocaleInfoA" (ByVal Locale As Integer, _
            ByVal LCType As Integer, _
            <MarshalAs(UnmanagedType.LPStr)> ByVal lpLCData As StringBuilder, _
            ByVal cchData As Integer) As Integer
    End Class

    ''' <summary>
    ''' Win32NT gets the Unicode entry points, and every other platform gets the ANSI ones.
    ''' </summary>
    Private Function LoadWin32API() As IWin32API
        If PlatformID.Win32NT = Environment.OSVersion.Platform Then
            Return New Win32NTAPI
        Else
            Return New Windows32API
        End If
    End Function
    ''' <summary>
    ''' Set when the module is initialized, before any of its methods run, so the choice holds for
    ''' the whole process.
    ''' </summary>
    Private Win32API As IWin32API = LoadWin32API()

#Region "Define Key Table"
    ''' <summary>
    ''' Describes one key: its HID usage ID, its PS/2 set 1 and set 2 make and break codes, and a
    ''' fallback name. A -1 in any code column means the key has no such code. A Nothing name makes
    ''' GetKeyNameEx return Nothing for the key when the API has no name either.
    ''' </summary>
    Private Structure KeyCodeRow
        Dim HIDUsageID As Short
        Dim PS2Set1Make As Short
        Dim PS2Set1Break As Short
        Dim PS2Set2Make As Short
        Dim PS2Set2Break As Short
        Dim KeyName As String

        Public Sub New(ByVal iHIDUsageID As Short, ByVal iPS2Set1Make As Short, ByVal iPS2Set1Break As Short, ByVal iPS2Set2Make As Short, ByVal iPS2Set2Break As Short, ByVal szKeyName As String)
            HIDUsageID = iHIDUsageID
            PS2Set1Make = iPS2Set1Make
            PS2Set1Break = iPS2Set1Break
            PS2Set2Make = iPS2Set2Make
            PS2Set2Break = iPS2Set2Break
            KeyName = szKeyName
        End Sub
    End Structure
    ''' <summary>
    ''' Each conversion and name lookup searches from the top, and the first matching row wins, so
    ''' row order settles duplicates. For example, set 1 code &amp;H2B appears on both &amp;H7031
    ''' and &amp;H7032, and ScanCode1ToHID returns &amp;H7031. Rows with HID -1 serve only scan-code
    ''' conversion and naming. Usages written with the S suffix are stored as negative Short values.
    ''' </summary>
    Private m_tKeyTable() As KeyCodeRow = _
        New KeyCodeRow() { _
        New KeyCodeRow(&H1081, &H15E, &H1DE, &H137, &H337, Nothing), _
        New KeyCodeRow(&H1082, &H15F, &H1DF, &H13F, &H33F, Nothing), _
        New KeyCodeRow(&H1083, &H163, &H1E3, &H15E, &H35E, Nothing), _
        New KeyCodeRow(&H7000, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7001, &HFF, -1, &H0, -1, Nothing), _
        New KeyCodeRow(&H7002, &HFC, -1, &HFC, -1, Nothing), _
        New KeyCodeRow(&H7003, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7004, &H1E, &H9E, &H1C, &H21C, "A"), _
        New KeyCodeRow(&H7005, &H30, &HB0, &H32, &H232, "B"), _
        New KeyCodeRow(&H7006, &H2E, &HAE, &H21, &H221, "C"), _
        New KeyCodeRow(&H7007, &H20, &HA0, &H23, &H223, "D"), _
        New KeyCodeRow(&H7008, &H12, &H92, &H24, &H224, "E"), _
        New KeyCodeRow(&H7009, &H21, &HA1, &H2B, &H22B, "F"), _
        New KeyCodeRow(&H700A, &H22, &HA2, &H34, &H234, "G"), _
        New KeyCodeRow(&H700B, &H23, &HA3, &H33, &H233, "H"), _
        New KeyCodeRow(&H700C, &H17, &H97, &H43, &H243, "I"), _
        New KeyCodeRow(&H700D, &H24, &HA4, &H3B, &H23B, "J"), _
        New KeyCodeRow(&H700E, &H25, &HA5, &H42, &H242, "K"), _
        New KeyCodeRow(&H700F, &H26, &HA6, &H4B, &H24B, "L"), _
        New KeyCodeRow(&H7010, &H32, &HB2, &H3A, &H23A, "M"), _
        New KeyCodeRow(&H7011, &H31, &HB1, &H31, &H231, "N"), _
        New KeyCodeRow(&H7012, &H18, &H98, &H44, &H244, "O"), _
        New KeyCodeRow(&H7013, &H19, &H99, &H4D, &H24D, "P"), _
        New KeyCodeRow(&H7014, &H10, &H90, &H15, &H215, "Q"), _
        New KeyCodeRow(&H7015, &H13, &H93, &H2D, &H22D, "R"), _
        New KeyCodeRow(&H7016, &H1F, &H9F, &H1B, &H21B, "S"), _
        New KeyCodeRow(&H7017, &H14, &H94, &H2C, &H22C, "T"), _
        New KeyCodeRow(&H7018, &H16, &H96, &H3C, &H23C, "U"), _
        New KeyCodeRow(&H7019, &H2F, &HAF, &H2A, &H22A, "V"), _
        New KeyCodeRow(&H701A, &H11, &H91, &H1D, &H21D, "W"), _
        New KeyCodeRow(&H701B, &H2D, &HAD, &H22, &H222, "X"), _
        New KeyCodeRow(&H701C, &H15, &H95, &H35, &H235, "Y"), _
        New KeyCodeRow(&H701D, &H2C, &HAC, &H1A, &H21A, "Z"), _
        New KeyCodeRow(&H701E, &H2, &H82, &H16, &H216, "1"), _
        New KeyCodeRow(&H701F, &H3, &H83, &H1E, &H21E, "2"), _
        New KeyCodeRow(&H7020, &H4, &H84, &H26, &H226, "3"), _
        New KeyCodeRow(&H7021, &H5, &H85, &H25, &H225, "4"), _
        New KeyCodeRow(&H7022, &H6, &H86, &H2E, &H22E, "5"), _
        New KeyCodeRow(&H7023, &H7, &H87, &H36, &H236, "6"), _
        New KeyCodeRow(&H7024, &H8, &H88, &H3D, &H23D, "7"), _
        New KeyCodeRow(&H7025, &H9, &H89, &H3E, &H23E, "8"), _
        New KeyCodeRow(&H7026, &HA, &H8A, &H46, &H246, "9"), _
        New KeyCodeRow(&H7027, &HB, &H8B, &H45, &H245, "0"), _
        New KeyCodeRow(&H7028, &H1C, &H9C, &H5A, &H25A, "Enter"), _
        New KeyCodeRow(&H7029, &H1, &H81, &H76, &H276, "Esc"), _
        New KeyCodeRow(&H702A, &HE, &H8E, &H66, &H266, "Backspace"), _
        New KeyCodeRow(&H702B, &HF, &H8F, &HD, &H20D, "Tab"), _
        New KeyCodeRow(&H702C, &H39, &HB9, &H29, &H229, "Space"), _
        New KeyCodeRow(&H702D, &HC, &H8C, &H4E, &H24E, "-"), _
        New KeyCodeRow(&H702E, &HD, &H8D, &H55, &H255, "="), _
        New KeyCodeRow(&H702F, &H1A, &H9A, &H54, &H254, "["), _
        New KeyCodeRow(&H7030, &H1B, &H9B, &H5B, &H25B, "]"), _
        New KeyCodeRow(&H7031, &H2B, &HAB, &H5D, &H25D, "\"), _
        New KeyCodeRow(&H7032, &H2B, &HAB, &H5D, &H25D, "\"), _
        New KeyCodeRow(&H7033, &H27, &HA7, &H4C, &H24C, ";"), _
        New KeyCodeRow(&H7034, &H28, &HA8, &H52, &H252, "'"), _
        New KeyCodeRow(&H7035, &H29, &HA9, &HE, &H20E, "`"), _
        New KeyCodeRow(&H7036, &H33, &HB3, &H41, &H241, ","), _
        New KeyCodeRow(&H7037, &H34, &HB4, &H49, &H249, "."), _
        New KeyCodeRow(&H7038, &H35, &HB5, &H4A, &H24A, "/"), _
        New KeyCodeRow(&H7039, &H3A, &HBA, &H58, &H258, "Caps Lock"), _
        New KeyCodeRow(&H703A, &H3B, &HBB, &H5, &H205, "F1"), _
        New KeyCodeRow(&H703B, &H3C, &HBC, &H6, &H206, "F2"), _
        New KeyCodeRow(&H703C, &H3D, &HBD, &H4, &H204, "F3"), _
        New KeyCodeRow(&H703D, &H3E, &HBE, &HC, &H20C, "F4"), _
        New KeyCodeRow(&H703E, &H3F, &HBF, &H3, &H203, "F5"), _
        New KeyCodeRow(&H703F, &H40, &HC0, &HB, &H20B, "F6"), _
        New KeyCodeRow(&H7040, &H41, &HC1, &H83, &H283, "F7"), _
        New KeyCodeRow(&H7041, &H42, &HC2, &HA, &H20A, "F8"), _
        New KeyCodeRow(&H7042, &H43, &HC3, &H1, &H201, "F9"), _
        New KeyCodeRow(&H7043, &H44, &HC4, &H9, &H209, "F10"), _
        New KeyCodeRow(&H7044, &H57, &HD7, &H78, &H278, "F11"), _
        New KeyCodeRow(&H7045, &H58, &HD8, &H7, &H207, "F12"), _
        New KeyCodeRow(&H7046, &H137, &H1B7, &H17C, &H37C, "Prnt Scrn"), _
        New KeyCodeRow(&H7047, &H46, &HC6, &H7E, &H27E, "Scroll Lock"), _
        New KeyCodeRow(&H7048, &H4046, -1, &H407E, -1, "Scroll Lock"), _
        New KeyCodeRow(&H7048, &H8045S, -1, &H8077S, -1, "Pause"), _
        New KeyCodeRow(&H7049, &H152, &H1D2, &H170, &H370, "Insert"), _
        New KeyCodeRow(&H704A, &H147, &H1C7, &H16C, &H36C, "Home"), _
        New KeyCodeRow(&H704B, &H149, &H1C9, &H17D, &H37D, "Page Up"), _
        New KeyCodeRow(&H704C, &H153, &H1D3, &H171, &H371, "Delete"), _
        New KeyCodeRow(&H704D, &H14F, &H1CF, &H169, &H369, "End"), _
        New KeyCodeRow(&H704E, &H151, &H1D1, &H17A, &H37A, "Page Down"), _
        New KeyCodeRow(&H704F, &H14D, &H1CD, &H174, &H374, "Right"), _
        New KeyCodeRow(&H7050, &H14B, &H1CB, &H16B, &H36B, "Left"), _
        New KeyCodeRow(&H7051, &H150, &H1D0, &H172, &H372, "Down"), _
        New KeyCodeRow(&H7052, &H148, &H1C8, &H175, &H375, "Up"), _
        New KeyCodeRow(&H7053, &H45, &HC5, &H77, &H277, "Pause"), _
        New KeyCodeRow(&H7054, &H135, &H1B5, &H14A, &H34A, "Num /"), _
        New KeyCodeRow(&H7055, &H37, &HB7, &H7C, &H27C, "Num *"), _
        New KeyCodeRow(&H7056, &H4A, &HCA, &H7B, &H27B, "Num -"), _
        New KeyCodeRow(&H7057, &H4E, &HCE, &H79, &H279, "Num +"), _
        New KeyCodeRow(&H7058, &H11C, &H19C, &H15A, &H35A, "Num Enter"), _
        New KeyCodeRow(&H7059, &H4F, &HCF, &H69, &H269, "Num 1"), _
        New KeyCodeRow(&H705A, &H50, &HD0, &H72, &H272, "Num 2"), _
        New KeyCodeRow(&H705B, &H51, &HD1, &H7A, &H27A, "Num 3"), _
        New KeyCodeRow(&H705C, &H4B, &HCB, &H6B, &H26B, "Num 4"), _
        New KeyCodeRow(&H705D, &H4C, &HCC, &H73, &H273, "Num 5"), _
        New KeyCodeRow(&H705E, &H4D, &HCD, &H74, &H274, "Num 6"), _
        New KeyCodeRow(&H705F, &H47, &HC7, &H6C, &H26C, "Num 7"), _
        New KeyCodeRow(&H7060, &H48, &HC8, &H75, &H275, "Num 8"), _
        New KeyCodeRow(&H7061, &H49, &HC9, &H7D, &H27D, "Num 9"), _
        New KeyCodeRow(&H7062, &H52, &HD2, &H70, &H270, "Num 0"), _
        New KeyCodeRow(&H7063, &H53, &HD3, &H71, &H271, "Num Del"), _
        New KeyCodeRow(&H7064, &H56, &HD6, &H61, &H261, "\"), _
        New KeyCodeRow(&H7065, &H15D, &H1DD, &H12F, &H32F, "Application"), _
        New KeyCodeRow(&H7066, &H15E, &H1DE, &H137, &H337, Nothing), _
        New KeyCodeRow(&H7067, &H59, &HD9, &HF, &H20F, Nothing), _
        New KeyCodeRow(&H7068, &H64, &HE4, &H8, &H208, Nothing), _
        New KeyCodeRow(&H7069, &H65, &HE5, &H10, &H210, Nothing), _
        New KeyCodeRow(&H706A, &H66, &HE6, &H18, &H218, Nothing), _
        New KeyCodeRow(&H706B, &H67, &HE7, &H20, &H220, Nothing), _
        New KeyCodeRow(&H706C, &H68, &HE8, &H28, &H228, Nothing), _
        New KeyCodeRow(&H706D, &H69, &HE9, &H30, &H230, Nothing), _
        New KeyCodeRow(&H706E, &H6A, &HEA, &H38, &H238, Nothing), _
        New KeyCodeRow(&H706F, &H6B, &HEB, &H40, &H240, Nothing), _
        New KeyCodeRow(&H7070, &H6C, &HEC, &H48, &H248, Nothing), _
        New KeyCodeRow(&H7071, &H6D, -1, &H50, &H250, Nothing), _
        New KeyCodeRow(&H7072, &H6E, &HEE, &H57, &H257, Nothing), _
        New KeyCodeRow(&H7073, &H76, &HF6, &H5F, &H25F, Nothing), _
        New KeyCodeRow(&H7074, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7075, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7076, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7077, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7078, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7079, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H707A, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H707B, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H707C, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H707D, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H707E, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H707F, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7080, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7081, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7082, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7083, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7084, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7085, &H7E, &HFE, &H6D, &H26D, "F15"), _
        New KeyCodeRow(&H7086, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7087, &H73, &HF3, &H51, &H251, Nothing), _
        New KeyCodeRow(&H7088, &H70, &HF0, &H13, &H213, "ひらがな"), _
        New KeyCodeRow(&H7089, &H7D, &HFD, &H6A, &H26A, "F14"), _
        New KeyCodeRow(&H708A, &H79, &HF9, &H64, &H264, "変換"), _
        New KeyCodeRow(&H708B, &H7B, &HFB, &H67, &H267, "無変換"), _
        New KeyCodeRow(&H708C, &H5C, &HDC, &H27, &H227, Nothing), _
        New KeyCodeRow(&H708D, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H708E, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H708F, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7090, &HF2, -1, &HF2, -1, Nothing), _
        New KeyCodeRow(&H7091, &HF1, -1, &HF1, -1, Nothing), _
        New KeyCodeRow(&H7092, &H78, &HF8, &H63, &H263, Nothing), _
        New KeyCodeRow(&H7093, &H77, &HF7, &H62, &H262, Nothing), _
        New KeyCodeRow(&H7094, &H76, &HF6, &H5F, &H25F, Nothing), _
        New KeyCodeRow(&H7095, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7096, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7097, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7098, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H7099, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H709A, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H709B, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H709C, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H709D, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H709E, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H709F, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H70A0, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H70A1, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H70A2, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H70A3, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H70A4, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&H70E0, &H1D, &H9D, &H14, &H214, "Ctrl"), _
        New KeyCodeRow(&H70E1, &H2A, &HAA, &H12, &H212, "Shift"), _
        New KeyCodeRow(&H70E2, &H38, &HB8, &H11, &H211, "Alt"), _
        New KeyCodeRow(&H70E3, &H15B, &H1DB, &H11F, &H31F, "Left Windows"), _
        New KeyCodeRow(&H70E4, &H11D, &H19D, &H114, &H314, "Right Ctrl"), _
        New KeyCodeRow(&H70E5, &H36, &HB6, &H59, &H259, "Right Shift"), _
        New KeyCodeRow(&H70E6, &H138, &H1B8, &H111, &H311, "Right Alt"), _
        New KeyCodeRow(&H70E7, &H15C, &H1DC, &H127, &H327, "Right Windows"), _
        New KeyCodeRow(&HC0B5S, &H119, &H199, &H14D, &H34D, "P"), _
        New KeyCodeRow(&HC0B6S, &H110, &H190, &H115, &H315, "Q"), _
        New KeyCodeRow(&HC0B7S, &H124, &H1A4, &H13B, &H33B, "J"), _
        New KeyCodeRow(&HC0CDS, &H122, &H1A2, &H134, &H334, "G"), _
        New KeyCodeRow(&HC0E2S, &H120, &H1A0, &H123, &H323, "D"), _
        New KeyCodeRow(&HC0E5S, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&HC0E7S, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&HC0E9S, &H130, &H1B0, &H132, &H332, "B"), _
        New KeyCodeRow(&HC0EAS, &H12E, &H1AE, &H121, &H321, "C"), _
        New KeyCodeRow(&HC152S, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&HC153S, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&HC154S, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&HC155S, -1, -1, -1, -1, Nothing), _
        New KeyCodeRow(&HC183S, &H16D, &H1ED, &H150, &H350, Nothing), _
        New KeyCodeRow(&HC18AS, &H16C, &H1EC, &H148, &H348, Nothing), _
        New KeyCodeRow(&HC192S, &H121, &H1A1, &H12B, &H32B, "F"), _
        New KeyCodeRow(&HC194S, &H16B, &H1EB, &H140, &H340, Nothing), _
        New KeyCodeRow(&HC221S, &H165, &H1E5, &H110, &H310, Nothing), _
        New KeyCodeRow(&HC223S, &H132, &H1B2, &H13A, &H33A, "M"), _
        New KeyCodeRow(&HC224S, &H16A, &H1EA, &H138, &H338, Nothing), _
        New KeyCodeRow(&HC225S, &H169, &H1E9, &H130, &H330, Nothing), _
        New KeyCodeRow(&HC226S, &H168, &H1E8, &H128, &H328, Nothing), _
        New KeyCodeRow(&HC227S, &H167, &H1E7, &H120, &H320, Nothing), _
        New KeyCodeRow(&HC22AS, &H166, &H1E6, &H118, &H318, Nothing), _
        New KeyCodeRow(-1, &H0, &H80, -1, -1, Nothing), _
        New KeyCodeRow(-1, &H60, &H100, &H47, &H247, Nothing), _
        New KeyCodeRow(-1, &H61, &HE1, &H4F, &H24F, Nothing), _
        New KeyCodeRow(-1, &H7A, &HFA, &H65, &H265, Nothing), _
        New KeyCodeRow(-1, &H7C, &HFC, &H68, &H268, "F13"), _
        New KeyCodeRow(-1, &H7F, &HFF, &H6E, &H26E, "F16"), _
        New KeyCodeRow(-1, &H160, &H100, &H147, &H347, Nothing), _
        New KeyCodeRow(-1, &H161, &H1E1, &H14F, &H34F, Nothing), _
        New KeyCodeRow(-1, &H17A, &H1FA, &H165, &H365, Nothing), _
        New KeyCodeRow(-1, &H17B, &H1FB, &H167, &H367, Nothing), _
        New KeyCodeRow(-1, &H17C, &H1FC, &H168, &H368, "  "), _
        New KeyCodeRow(-1, &H17D, &H1FD, &H16A, &H36A, Nothing), _
        New KeyCodeRow(-1, &H17E, &H1FE, &H16D, &H36D, Nothing), _
        New KeyCodeRow(-1, &H17F, &H1FF, &H16E, &H36E, Nothing), _
        New KeyCodeRow(-1, &H54, &HD4, &H7F, &H27F, "Sys Req"), _
        New KeyCodeRow(-1, &H54, &HD4, &H84, &H284, "Sys Req"), _
        New KeyCodeRow(-1, &H55, &HD5, &H60, &H260, Nothing), _
        New KeyCodeRow(-1, &H5A, &HDA, &H17, &H217, Nothing), _
        New KeyCodeRow(-1, &H5B, &HDB, &H1F, &H21F, Nothing), _
        New KeyCodeRow(-1, &H62, &HE2, &H56, &H256, Nothing), _
        New KeyCodeRow(-1, &H63, &HE3, &H5E, &H25E, Nothing), _
        New KeyCodeRow(-1, &H64, &HE4, &H8, &H208, Nothing), _
        New KeyCodeRow(-1, &H65, &HE5, &H10, &H210, Nothing), _
        New KeyCodeRow(-1, &H66, &HE6, &H18, &H218, Nothing), _
        New KeyCodeRow(-1, &H67, &HE7, &H20, &H220, Nothing), _
        New KeyCodeRow(-1, &H68, &HE8, &H28, &H228, Nothing), _
        New KeyCodeRow(-1, &H69, &HE9, &H30, &H230, Nothing), _
        New KeyCodeRow(-1, &H6A, &HEA, &H38, &H238, Nothing), _
        New KeyCodeRow(-1, &H6B, &HEB, &H40, &H240, Nothing), _
        New KeyCodeRow(-1, &H6C, &HEC, &H48, &H248, Nothing), _
        New KeyCodeRow(-1, &H6D, -1, &H50, &H250, Nothing), _
        New KeyCodeRow(-1, &H6E, &HEE, &H57, &H257, Nothing), _
        New KeyCodeRow(-1, &H6F, &HEF, &H6F, &H26F, Nothing), _
        New KeyCodeRow(-1, &H71, &HF1, &H19, &H219, Nothing), _
        New KeyCodeRow(-1, &H72, &HF2, &H39, &H239, Nothing), _
        New KeyCodeRow(-1, &H74, &HF4, &H53, &H253, Nothing), _
        New KeyCodeRow(-1, &H75, &HF5, &H5C, &H25C, Nothing), _
        New KeyCodeRow(-1, &H101, &H181, &H176, &H376, ChrW(27)), _
        New KeyCodeRow(-1, &H102, &H182, &H116, &H316, "1"), _
        New KeyCodeRow(-1, &H103, &H183, &H11E, &H31E, "2"), _
        New KeyCodeRow(-1, &H104, &H184, &H126, &H326, "3"), _
        New KeyCodeRow(-1, &H105, &H185, &H125, &H325, "4"), _
        New KeyCodeRow(-1, &H106, &H186, &H12E, &H32E, "5"), _
        New KeyCodeRow(-1, &H107, &H187, &H136, &H336, "6"), _
        New KeyCodeRow(-1, &H108, &H188, &H13D, &H33D, "7"), _
        New KeyCodeRow(-1, &H109, &H189, &H13E, &H33E, "8"), _
        New KeyCodeRow(-1, &H10A, &H10A, &H146, &H346, "9"), _
        New KeyCodeRow(-1, &H10B, &H10B, &H145, &H345, "0"), _
        New KeyCodeRow(-1, &H10C, &H10C, &H14E, &H34E, "-"), _
        New KeyCodeRow(-1, &H10D, &H10D, &H155, &H355, "="), _
        New KeyCodeRow(-1, &H10E, &H10E, &H166, &H366, ChrW(8)), _
        New KeyCodeRow(-1, &H10F, &H10F, &H10D, &H30D, "  "), _
        New KeyCodeRow(-1, &H111, &H191, &H11D, &H31D, "W"), _
        New KeyCodeRow(-1, &H112, &H192, &H124, &H324, "E"), _
        New KeyCodeRow(-1, &H113, &H193, &H12D, &H32D, "R"), _
        New KeyCodeRow(-1, &H114, &H194, &H12C, &H32C, "T"), _
        New KeyCodeRow(-1, &H115, &H195, &H135, &H335, "Y"), _
        New KeyCodeRow(-1, &H116, &H196, &H13C, &H33C, "U"), _
        New KeyCodeRow(-1, &H117, &H197, &H143, &H343, "I"), _
        New KeyCodeRow(-1, &H118, &H198, &H144, &H344, "O"), _
        New KeyCodeRow(-1, &H11A, &H19A, &H154, &H354, "["), _
        New KeyCodeRow(-1, &H11B, &H19B, &H15B, &H35B, "]"), _
        New KeyCodeRow(-1, &H11E, &H19E, &H11C, &H31C, "A"), _
        New KeyCodeRow(-1, &H11F, &H19F, &H11B, &H31B, "S"), _
        New KeyCodeRow(-1, &H123, &H1A3, &H133, &H333, "H"), _
        New KeyCodeRow(-1, &H125, &H1A5, &H142, &H342, "K"), _
        New KeyCodeRow(-1, &H126, &H1A6, &H14B, &H34B, "L"), _
        New KeyCodeRow(-1, &H127, &H1A7, &H14C, &H34C, ";"), _
        New KeyCodeRow(-1, &H128, &H1A8, &H152, &H352, "'"), _
        New KeyCodeRow(-1, &H129, &H1A9, &H10E, &H30E, "`"), _
        New KeyCodeRow(-1, &H12A, &H1AA, &H112, &H312, Nothing), _
        New KeyCodeRow(-1, &H12B, &H1AB, &H15D, &H35D, "\"), _
        New KeyCodeRow(-1, &H12C, &H1AC, &H11A, &H31A, "Z"), _
        New KeyCodeRow(-1, &H12D, &H1AD, &H122, &H322, "X"), _
        New KeyCodeRow(-1, &H12F, &H1AF, &H12A, &H32A, "V"), _
        New KeyCodeRow(-1, &H131, &H1B1, &H131, &H331, "N"), _
        New KeyCodeRow(-1, &H133, &H1B3, &H141, &H341, ","), _
        New KeyCodeRow(-1, &H134, &H1B4, &H149, &H349, "."), _
        New KeyCodeRow(-1, &H136, &H1B6, &H159, &H359, Nothing), _
        New KeyCodeRow(-1, &H139, &H1B9, &H129, &H329, " "), _
        New KeyCodeRow(-1, &H13A, &H1BA, &H158, &H358, Nothing), _
        New KeyCodeRow(-1, &H13B, &H1BB, &H105, &H305, Nothing), _
        New KeyCodeRow(-1, &H13C, &H1BC, &H106, &H306, Nothing), _
        New KeyCodeRow(-1, &H13D, &H1BD, &H104, &H304, Nothing), _
        New KeyCodeRow(-1, &H13E, &H1BE, &H10C, &H30C, Nothing), _
        New KeyCodeRow(-1, &H13F, &H1BF, &H103, &H303, Nothing), _
        New KeyCodeRow(-1, &H140, &H1C0, &H10B, &H30B, Nothing), _
        New KeyCodeRow(-1, &H141, &H1C1, &H102, &H302, Nothing), _
        New KeyCodeRow(-1, &H142, &H1C2, &H183, &H383, Nothing), _
        New KeyCodeRow(-1, &H143, &H1C3, &H10A, &H30A, Nothing), _
        New KeyCodeRow(-1, &H144, &H1C4, &H101, &H301, Nothing), _
        New KeyCodeRow(-1, &H145, &H1C5, &H109, &H309, "Num Lock"), _
        New KeyCodeRow(-1, &H14A, &H1CA, &H17B, &H37B, "-"), _
        New KeyCodeRow(-1, &H14C, &H1CC, &H173, &H373, Nothing), _
        New KeyCodeRow(-1, &H14E, &H1CE, &H179, &H379, "+"), _
        New KeyCodeRow(-1, &H154, &H1D4, &H17F, &H37F, "<00>"), _
        New KeyCodeRow(-1, &H154, &H1D4, &H184, &H384, "<00>"), _
        New KeyCodeRow(-1, &H155, &H1D5, &H160, &H360, Nothing), _
        New KeyCodeRow(-1, &H156, &H1D6, &H161, &H361, "Help"), _
        New KeyCodeRow(-1, &H157, &H1D7, &H178, &H378, Nothing), _
        New KeyCodeRow(-1, &H158, &H1D8, &H107, &H307, Nothing), _
        New KeyCodeRow(-1, &H159, &H1D9, &H10F, &H30F, Nothing), _
        New KeyCodeRow(-1, &H15A, &H1DA, &H117, &H317, Nothing), _
        New KeyCodeRow(-1, &H162, &H1E2, &H156, &H356, Nothing), _
        New KeyCodeRow(-1, &H164, &H1E4, &H108, &H308, Nothing), _
        New KeyCodeRow(-1, &H16E, &H1EE, &H157, &H357, Nothing), _
        New KeyCodeRow(-1, &H16F, &H1EF, &H16F, &H36F, Nothing), _
        New KeyCodeRow(-1, &H170, &H1F0, &H113, &H313, Nothing), _
        New KeyCodeRow(-1, &H171, &H1F1, &H119, &H319, Nothing), _
        New KeyCodeRow(-1, &H172, &H1F2, &H139, &H339, Nothing), _
        New KeyCodeRow(-1, &H173, &H1F3, &H151, &H351, Nothing), _
        New KeyCodeRow(-1, &H174, &H1F4, &H153, &H353, Nothing), _
        New KeyCodeRow(-1, &H175, &H1F5, &H15C, &H35C, Nothing), _
        New KeyCodeRow(-1, &H176, &H1F6, &H15F, &H35F, Nothing), _
        New KeyCodeRow(-1, &H177, &H1F7, &H162, &H362, Nothing), _
        New KeyCodeRow(-1, &H178, &H1F8, &H163, &H363, Nothing), _
        New KeyCodeRow(-1, &H179, &H1F9, &H164, &H364, Nothing) _
    }
#End Region

    ''' <summary>
    ''' A name that GetKeyName has remembered for a set 1 scan code.
    ''' </summary>
    <Diagnostics.DebuggerNonUserCode()> _
    <Diagnostics.DebuggerDisplay("ScanCode: {ScanCode}, Name: {KeyName}")> _
    Private Class ScanCodeNameItem
        Public ReadOnly ScanCode As Short
        Public ReadOnly KeyName As String

        Public Sub New(ByVal iScanCode As Short, ByVal szKeyName As String)
            ScanCode = iScanCode
            KeyName = szKeyName
        End Sub
    End Class
    ''' <summary>
    ''' Only GetKeyName adds to this list; FindKeyNameScanCode1 and the two FindScanCodeItemIndex
    ''' overloads read it. Entries are never removed. A code is added only if it is not already
    ''' present, but SCAN_CODE1_SNAPSHOT gets two entries in that one call: PRINT_SCREEN_NAME and
    ''' the API name.
    ''' </summary>
    Private m_oScanCodeNames As New List(Of ScanCodeNameItem)

    ''' <summary>
    ''' Searches the set 1 make column and returns that row's set 2 make code, or -1 when no row
    ''' matches. For example, &amp;H1E (the row named "A") gives &amp;H1C.
    ''' </summary>
    Public Function ScanCode1To2(ByVal iScanCode As Integer) As Short
        Dim iNewScanCode As Short = -1
        For iIndex As Integer = 0 To m_tKeyTable.Length - 1
            With m_tKeyTable(iIndex)
                If .PS2Set1Make = iScanCode Then
                    iNewScanCode = .PS2Set2Make
                    Exit For
                End If
            End With
        Next

        Return iNewScanCode
    End Function

    ''' <summary>
    ''' Reverse search on the set 2 make column. For example, &amp;H1C gives back &amp;H1E.
    ''' </summary>
    Public Function ScanCode2To1(ByVal iScanCode As Integer) As Short
        Dim iNewScanCode As Short = -1
        For iIndex As Integer = 0 To m_tKeyTable.Length - 1
            With m_tKeyTable(iIndex)
                If .PS2Set2Make = iScanCode Then
                    iNewScanCode = .PS2Set1Make
                    Exit For
                End If
            End With
        Next

        Return iNewScanCode
    End Function

    ''' <summary>
    ''' MakeKeyboardLayoutTable uses this for HID tables. For example, &amp;H1E gives &amp;H7004.
    ''' </summary>
    Public Function ScanCode1ToHID(ByVal iScanCode As Integer) As Short
        Dim iNewScanCode As Short = -1
        For iIndex As Integer = 0 To m_tKeyTable.Length - 1
            With m_tKeyTable(iIndex)
                If .PS2Set1Make = iScanCode Then
                    iNewScanCode = .HIDUsageID
                    Exit For
                End If
            End With
        Next

        Return iNewScanCode
    End Function

    ''' <summary>
    ''' Usage IDs up to &amp;H100 get &amp;H7000 OR-ed in, and larger values are compared as given.
    ''' So 4 and &amp;H7004 both find the row named "A" and return &amp;H1E.
    ''' </summary>
    Public Function HIDToScanCode1(ByVal iHID As Integer) As Short
        Dim iNewScanCode As Short = -1
        If Not (&H100 < iHID) Then iHID = iHID Or &H7000
        For iIndex As Integer = 0 To m_tKeyTable.Length - 1
            With m_tKeyTable(iIndex)
                If .HIDUsageID = iHID Then
                    iNewScanCode = .PS2Set1Make
                    Exit For
                End If
            End With
        Next

        Return iNewScanCode
    End Function

    ''' <summary>
    ''' Same search as ScanCode1ToHID but on the set 2 make column. For example, &amp;H1C gives
    ''' &amp;H7004.
    ''' </summary>
    Public Function ScanCode2ToHID(ByVal iScanCode As Integer) As Short
        Dim iNewScanCode As Short = -1
        For iIndex As Integer = 0 To m_tKeyTable.Length - 1
            With m_tKeyTable(iIndex)
                If .PS2Set2Make = iScanCode Then
                    iNewScanCode = .HIDUsageID
                    Exit For
                End If
            End With
        Next

        Return iNewScanCode
    End Function

    ''' <summary>
    ''' Uses the same &amp;H7000 rule as HIDToScanCode1. For example, 4 gives the set 2 code
    ''' &amp;H1C.
    ''' </summary>
    Public Function HIDToScanCode2(ByVal iHID As Integer) As Short
        Dim iNewScanCode As Short = -1
        If Not (&H100 < iHID) Then iHID = iHID Or &H7000
        For iIndex As Integer = 0 To m_tKeyTable.Length - 1
            With m_tKeyTable(iIndex)
                If .HIDUsageID = iHID Then
                    iNewScanCode = .PS2Set2Make
                    Exit For
                End If
            End With
        Next

        Return iNewScanCode
    End Function

    ''' <summary>
    ''' MapVirtualKeyEx with map type 1 turns a scan code into a virtual key under the calling
    ''' thread's layout. It returns 0 when there is no mapping.
    ''' </summary>
    Public Function ScanCode1ToVirktualKey(ByVal iScanCode1 As Integer) As Integer
        Return MapVirtualKeyEx(iScanCode1, 1, GetCurrentKeyboardLayout)
    End Function

    Public Function GetCurrentKeyboardLayout() As System.IntPtr
        Return Win32API_GetKeyboardLayout(THREAD_CURRENT_THREAD_ID)
    End Function

    ''' <summary>
    ''' ActivateKeyboardLayout with flags 0 returns the previously active layout handle, or zero on
    ''' failure.
    ''' </summary>
    Public Function SetCurrentKeyboardLayout(ByVal hKeyboardLayout As System.IntPtr) As System.IntPtr
        Return Win32API_ActivateKeyboardLayout(hKeyboardLayout, 0)
    End Function

    ''' <summary>
    ''' Keeps the low 16 bits of the calling thread's layout handle. A handle of &amp;H04090409
    ''' gives &amp;H0409.
    ''' </summary>
    Public Function GetPrimaryLanguageId() As Integer
        Return Win32API_GetKeyboardLayout(THREAD_CURRENT_THREAD_ID).ToInt32() And KB_PRIMARY_LANGUAGE_ID_MASK
    End Function

    ''' <summary>
    ''' Asks Win32API first and searches m_tKeyTable only when that returns Nothing. The table
    ''' search matches the set 1 make column, so extended codes must carry the &amp;H100 flag. The
    ''' result is still Nothing when the matching row has no name, or when no row matches.
    ''' </summary>
    Public Function GetKeyNameEx(ByVal iScanCode As Integer) As String
        Dim Name As String = Win32API.GetKeyNameText(iScanCode)
        If Name Is Nothing Then
            For iIndex As Integer = 0 To m_tKeyTable.Length - 1
                With m_tKeyTable(iIndex)
                    If .PS2Set1Make = iScanCode Then
                        Name = .KeyName
                        Exit For
                    End If
                End With
            Next
        End If

        Return Name
    End Function

    ''' <summary>
    ''' Returns the index of the first cached entry for the code, or INVALID_VALUE.
    ''' </summary>
    Private Function FindScanCodeItemIndex(ByVal iScanCode As Short) As Integer
        Dim iIndex As Integer = INVALID_VALUE
        For iCnt As Integer = 0 To m_oScanCodeNames.Count - 1
            With m_oScanCodeNames.Item(iCnt)
                If iScanCode = .ScanCode Then iIndex = iCnt : Exit For
            End With
        Next

        Return iIndex
    End Function

    ''' <summary>
    ''' Matches cached names without regard to case. Nothing matches nothing.
    ''' </summary>
    Private Function FindScanCodeItemIndex(ByVal szKeyName As String) As Integer
        Dim iIndex As Integer = INVALID_VALUE
        If Not szKeyName Is Nothing Then
            For iCnt As Integer = 0 To m_oScanCodeNames.Count - 1
                With m_oScanCodeNames.Item(iCnt)
                    If 0 = String.Compare(szKeyName, .KeyName, True) Then iIndex = iCnt : Exit For
                End With
            Next
        End If

        Return iIndex
    End Function

    ''' <summary>
    ''' Names a set 1 code. With bIsTryUseExpandKey the same code with &amp;H100 added is also
    ''' looked up, and the two names are joined as "plain / extended". For example, from m_tKeyTable
    ''' alone, &amp;H4F gives "Num 1 / End". The extended name is dropped when it equals the plain
    ''' one or starts with a character of code 32 or less. Only calls without bIsTryUseExpandKey add
    ''' to m_oScanCodeNames.
    ''' </summary>
    Public Function GetKeyName(ByVal iScanCode As Short, ByVal bIsTryUseExpandKey As Boolean) As String
        Dim Name As String = Nothing
        Select Case iScanCode
            ' Num Lock is looked up as &H145, which m_tKeyTable names "Num Lock". The plain &H45
            ' row there is named "Pause".
            Case SCAN_CODE1_NUM_LOCK
                iScanCode = SCAN_CODE1_SYS_NUM_LOCK
        End Select

        Dim sNameEx As String = KeyCodes.GetKeyNameEx(iScanCode)
        Dim sExpandKey As String = Nothing
        If bIsTryUseExpandKey Then sExpandKey = KeyCodes.GetKeyNameEx(SCAN_CODE1_EXTENDED_KEY_FLAG Or iScanCode)
        ' Len counts Nothing as 0, so a missing name and an empty name take the same branch.
        If 0 = Len(sExpandKey) Then
            Name = sNameEx
        ElseIf 0 = Len(sNameEx) Then
            Name = sExpandKey
        Else
            ' Asc reads only the first character. So the "  " and ChrW(27) names in m_tKeyTable
            ' give 32 and 27, and they are dropped.
            If (sNameEx = sExpandKey) OrElse Not (32 < Asc(sExpandKey)) Then
                Name = sNameEx
            Else
                Name = sNameEx & " / " & sExpandKey
            End If
        End If
        ' Caching only in plain mode keeps joined "X / Y" names out of m_oScanCodeNames, so
        ' FindKeyNameScanCode1 finds single key names only.
        If Not bIsTryUseExpandKey Then
            If INVALID_VALUE = FindScanCodeItemIndex(iScanCode) Then
                ' Print Screen is cached under PRINT_SCREEN_NAME first, so a search by that name
                ' finds the key even when the API calls it something else. The API name is cached
                ' after it, for the same code.
                If SCAN_CODE1_SNAPSHOT = iScanCode Then m_oScanCodeNames.Add(New ScanCodeNameItem(iScanCode, PRINT_SCREEN_NAME))
                If Not Name Is Nothing AndAlso 0 < Name.Length Then m_oScanCodeNames.Add(New ScanCodeNameItem(iScanCode, Name))
            End If
            ' Replaces the API name for Print Screen on every plain call, whether or not the name
            ' was already cached.
            If SCAN_CODE1_SNAPSHOT = iScanCode Then Name = PRINT_SCREEN_NAME
        End If

        Return Name
    End Function

    ''' <summary>
    ''' Searches the cache first and m_tKeyTable only when no cached name matches. A table hit
    ''' returns the set 1 make code, so "Num Lock" gives &amp;H145. Nothing, or a name found in
    ''' neither place, gives INVALID_VALUE.
    ''' </summary>
    Public Function FindKeyNameScanCode1(ByVal szKeyName As String) As Integer
        Dim iScanCode As Integer = INVALID_VALUE
        If Not szKeyName Is Nothing Then
            Dim iIndex As Integer = FindScanCodeItemIndex(szKeyName)
            If INVALID_VALUE <> iIndex Then
                With m_oScanCodeNames.Item(iIndex)
                    If 0 = String.Compare(.KeyName, szKeyName, True) Then iScanCode = .ScanCode
                End With
            Else
                For iIndex = 0 To m_tKeyTable.Length - 1
                    With m_tKeyTable(iIndex)
                        If Not .KeyName Is Nothing Then
                            If 0 = String.Compare(.KeyName, szKeyName, True) Then iScanCode = .PS2Set1Make : Exit For
                        End If
                    End With
                Next
            End If
        End If

        Return iScanCode
    End Function

    ''' <summary>
    ''' Names for codes 0 to 32, indexed by code. "SPC" at index 32 is the only entry above the
    ''' control range.
    ''' </summary>
    Private ReadOnly ASCII_TABLE As String() = {"NUL", "SOH", "STX", "ETX", "EOT", "ENQ", "ACK", "BEL", "BS", "TAB", "LF", "VT", "FF", "CR", "SO", "SI", "DLE", "DC1", "DC2", "DC3", "DC4", "NAK", "SYN", "ETB", "CAN", "EM", "SUB", "ESC", "FS", "GS", "RS", "US", "SPC"}
    ''' <summary>
    ''' Codes 0 to 32 get the table name, 33 to 127 get the character itself, and 128 to 255 give
    ''' Nothing.
    ''' </summary>
    Public Function GetASCIIName(ByVal bChar As Byte) As String
        Dim Name As String = Nothing
        If bChar < ASCII_TABLE.Length Then
            Name = ASCII_TABLE(bChar)
        ElseIf Not 128 <= bChar Then
            Name = CStr(Chr(bChar))
        End If

        Return Name
    End Function

    ''' <summary>
    ''' Upper-cases and trims the name before an ordinal, case-sensitive compare, so " spc " gives
    ''' 32. A name that matches nothing gives -1.
    ''' </summary>
    Public Function ASCIICtrlNameToCode(ByVal szName As String) As Integer
        Dim iKeyCode As Integer = -1
        szName = Trim(UCase(szName))
        For iCnt As Integer = 0 To ASCII_TABLE.Length - 1
            If 0 = String.Compare(ASCII_TABLE(iCnt), szName) Then iKeyCode = iCnt : Exit For
        Next

        Return iKeyCode
    End Function

    ''' <summary>
    ''' Unlike GetASCIIName, this sends 32 and every code from 128 through Chr. So 32 gives a space
    ''' rather than "SPC", and high codes depend on the ANSI code page.
    ''' </summary>
    Public Function ToASCIIName(ByVal bChar As Byte) As String
        Select Case bChar
            Case 0 To &H1F
                Return ASCII_TABLE(bChar)
            Case Else
                Return Chr(bChar)
        End Select
    End Function

    ''' <summary>
    ''' A string longer than one character is treated as a table name, made case-insensitive by
    ''' UCase. A single character is taken literally through Asc. Nothing and unknown names both
    ''' give 0, the same result as "NUL".
    ''' </summary>
    Public Function ToASCIICode(ByVal szASCIIName As String) As Byte
        Dim biCode As Byte = 0
        If Not szASCIIName Is Nothing Then
            If 1 < szASCIIName.Length Then
                szASCIIName = UCase(szASCIIName)
                For iCnt As Integer = 0 To ASCII_TABLE.Length - 1
                    If szASCIIName = ASCII_TABLE(iCnt) Then biCode = CByte(iCnt)
                Next
            Else
                biCode = CByte(Asc(szASCIIName))
            End If
        End If

        Return biCode
    End Function

    ''' <summary>
    ''' Looks up the localized language name for the masked id. When the API has none, it returns
    ''' all eight hex digits of the unmasked id: &amp;H12345678 gives "{Unknown: 0x12345678}".
    ''' </summary>
    Private Function GetLCIDName(ByVal iLCID As Integer, ByVal iMask As Integer) As String
        Dim Name As String = Win32API.GetLocaleInfo(iLCID And iMask, LOCALE_SLANGUAGE)
        If Name Is Nothing Then Name = "{Unknown: 0x" & iLCID.ToString("X").PadLeft(8, "0"c) & "}"

        Return Name
    End Function

    ''' <summary>
    ''' Returns Nothing when the API has no English name. Callers join the result with &amp;, which
    ''' treats Nothing as an empty string.
    ''' </summary>
    Private Function GetLCIDEnglishName(ByVal iLCID As Integer, ByVal iMask As Integer) As String
        Return Win32API.GetLocaleInfo(iLCID And iMask, LOCALE_SENGLANGUAGE)
    End Function

    ''' <summary>
    ''' Only the low 16 bits of the handle select the language, so layouts that share a language get
    ''' the same English name.
    ''' </summary>
    Private Function GetLayoutEnglishName(ByVal hKeyboardLayout As System.IntPtr) As String
        Return GetLCIDEnglishName(hKeyboardLayout.ToInt32(), KB_PRIMARY_LANGUAGE_ID_MASK)
    End Function

    ''' <summary>
    ''' For an IME layout, the IME description is appended after " - ". If the description cannot be
    ''' read, the language name stands alone.
    ''' </summary>
    Private Function GetLayoutName(ByVal hKeyboardLayout As System.IntPtr) As String
        Dim Name As String = GetLCIDName(hKeyboardLayout.ToInt32(), KB_PRIMARY_LANGUAGE_ID_MASK)
        If Win32API_ImmIsIME(hKeyboardLayout) Then
            Dim ImeDesc As String = Win32API.ImmGetDescription(hKeyboardLayout)
            If Not ImeDesc Is Nothing Then Name = Name & " - " & ImeDesc
        End If

        Return Name
    End Function

    ''' <summary>
    ''' Each call enumerates the installed layouts again and queries all their names.
    ''' </summary>
    Public Function GetKeyboardLayoutList() As KeybaordLayoutInfoList
        Return New KeybaordLayoutInfoList()
    End Function

    Public Function GetKeyboardLayoutList(ByVal bIsWithEnglsihName As Boolean) As KeybaordLayoutInfoList
        Return New KeybaordLayoutInfoList(bIsWithEnglsihName)
    End Function

    ''' <summary>
    ''' With bIsWithEnglsihName, the English name comes first, then " - ", then the GetLayoutName
    ''' text, which may already include an IME description.
    ''' </summary>
    Private Function GetKeyboardLayoutName(ByVal hKeyboardLayout As System.IntPtr, ByVal bIsWithEnglsihName As Boolean) As String
        Dim Name As String = GetLayoutName(hKeyboardLayout)
        If bIsWithEnglsihName Then
            Return GetLayoutEnglishName(hKeyboardLayout) & " - " & Name
        Else
            Return Name
        End If
    End Function

    ''' <summary>
    ''' Shows English names and passes IntPtr.Zero, which SelectLanguageBoxItem replaces with the
    ''' calling thread's layout.
    ''' </summary>
    Public Function RefreshLanguageBoxList(ByVal oLanguageBox As ComboBox) As Boolean
        Return RefreshLanguageBoxList(oLanguageBox, True, System.IntPtr.Zero)
    End Function

    Public Function RefreshLanguageBoxList(ByVal oLanguageBox As ComboBox, ByVal hKeyboardLayout As System.IntPtr) As Boolean
        Return RefreshLanguageBoxList(oLanguageBox, True, hKeyboardLayout)
    End Function

    ''' <summary>
    ''' Enumerates the layouts, then clears the box whatever the result. With no layouts the box
    ''' stays empty and False is returned. Otherwise the box is refilled, hKeyboardLayout is
    ''' selected (and added if it is absent), and True is returned. A Nothing box returns False and
    ''' nothing changes.
    ''' </summary>
    Public Function RefreshLanguageBoxList(ByVal oLanguageBox As ComboBox, ByVal bIsWithEnglsihName As Boolean, ByVal hKeyboardLayout As System.IntPtr) As Boolean
        Dim bIsRefreshed As Boolean = False
        If Not oLanguageBox Is Nothing Then
            Dim oLayouts As KeybaordLayoutInfoList = KeyCodes.GetKeyboardLayoutList(bIsWithEnglsihName)
            With oLanguageBox
                Dim oItems As ComboBox.ObjectCollection = .Items
                oItems.Clear()
                If 0 < oLayouts.Count() Then
                    oItems.AddRange(oLayouts.ToArray)
                    KeyCodes.SelectLanguageBoxItem(oLanguageBox, hKeyboardLayout)
                    bIsRefreshed = True
                End If
            End With
        End If

        Return bIsRefreshed
    End Function

    ''' <summary>
    ''' Selects the calling thread's layout, adding it to the box if no item has its handle.
    ''' </summary>
    Public Sub SelectLanguageBoxItem(ByVal oLanguageBox As ComboBox)
        SelectLanguageBoxItem(oLanguageBox, System.IntPtr.Zero, True)
    End Sub

    Public Sub SelectLanguageBoxItem(ByVal oLanguageBox As ComboBox, ByVal hKeyboardLayout As System.IntPtr)
        SelectLanguageBoxItem(oLanguageBox, hKeyboardLayout, True)
    End Sub

    ''' <summary>
    ''' Does nothing to an empty box. IntPtr.Zero stands for the calling thread's layout. Items are
    ''' matched by Handle. When no item matches and bIsAddNew is True, a new KeybaordLayoutInfo that
    ''' shows English names is appended and selected, so a handle missing from the list can still be
    ''' shown.
    ''' </summary>
    Public Sub SelectLanguageBoxItem(ByVal oLanguageBox As ComboBox, ByVal hKeyboardLayout As System.IntPtr, ByVal bIsAddNew As Boolean)
        If Not oLanguageBox Is Nothing Then
            With oLanguageBox
                If 0 < .Items.Count() Then
                    If System.IntPtr.Zero = hKeyboardLayout Then
                        hKeyboardLayout = KeyCodes.GetCurrentKeyboardLayout()
                    ElseIf LANGUAGE_HANDLE_INVALID = hKeyboardLayout Then
                        hKeyboardLayout = LANGUAGE_HANDLE_DEFAULT
                    End If

                    Dim oBoxItem As Object
                    Dim oItem As KeybaordLayoutInfo
                    ' Items that are not KeybaordLayoutInfo are skipped.
                    For Each oBoxItem In .Items
                        oItem = TryCast(oBoxItem, KeybaordLayoutInfo)
                        If Not oItem Is Nothing Then
                            If oItem.Handle = hKeyboardLayout Then
                                .SelectedItem = oItem
                                bIsAddNew = False
                                Exit For
                            End If
                        End If
                    Next

                    If bIsAddNew Then
                        oItem = New KeybaordLayoutInfo(hKeyboardLayout)
                        .Items.Add(oItem)
                        .SelectedItem = oItem
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Nothing stands for the calling thread's layout. The two-argument overload adds the layout
    ''' when no item has its handle.
    ''' </summary>
    Public Sub SelectLanguageBoxItem(ByVal oLanguageBox As ComboBox, ByVal oSelectLayout As KeybaordLayoutInfo)
        Dim hKeyboardLayout As System.IntPtr
        If oSelectLayout Is Nothing Then
            hKeyboardLayout = KeyCodes.GetCurrentKeyboardLayout
        Else
            hKeyboardLayout = oSelectLayout.Handle
        End If
        SelectLanguageBoxItem(oLanguageBox, hKeyboardLayout)
    End Sub

    ''' <summary>
    ''' An empty box gives IntPtr.Zero. Otherwise the selected item is read as a KeybaordLayoutInfo,
    ''' so the box must not be Nothing and must hold a selection of that type.
    ''' </summary>
    Public Function GetLayoutFromLanguageBox(ByVal oLanguageBox As ComboBox) As System.IntPtr
        Dim hKeyboardLayout As System.IntPtr = System.IntPtr.Zero
        With oLanguageBox
            If 0 <> .Items.Count() Then
                Dim oItem As KeybaordLayoutInfo = TryCast(.SelectedItem, KeybaordLayoutInfo)
                hKeyboardLayout = oItem.Handle
            End If
        End With

        Return hKeyboardLayout
    End Function

    ''' <summary>
    ''' For each character code from 0 to 255, asks the layout which key and shift state type the
    ''' character. Up to three ToAsciiEx translations then test Caps Lock and dead-key behaviour.
    ''' The entry is stored as (flags &lt;&lt; 8) Or code. Codes start as set 1 scan codes from
    ''' MapVirtualKeyEx and are converted through m_tKeyTable for HID or set 2 tables. DefineCount
    ''' counts the entries that were packed with flags.
    ''' </summary>
    Public Function MakeKeyboardLayoutTable(ByVal hKeyboardLayout As System.IntPtr, ByVal iCodeType As KBCodeTypeConstants, Optional ByVal bIsErrorToAltAndASCII As Boolean = True) As KeyboardLayoutTable
        ' The low bit of a key-state byte marks a toggled key; only Caps Lock uses it here.
        Const CAPS_LOCK_FLAG As Byte = 1

        Dim Result As Integer
        Dim Result2 As Integer
        ' pbReleasedKeyState is never written, so it stays an all-released key state for the flush calls.
        Dim pbReleasedKeyState(KEYBD_STATE_UBOUND) As Byte
        Dim bIsNotHasALTCombination As Boolean
        Dim iChar1 As Integer
        Dim iSpaceScanCode As Integer
        Dim iResult3 As Integer
        Dim iDefineCount As Integer
        Dim iChar2 As Integer
        Dim pbKeyState(KEYBD_STATE_UBOUND) As Byte
        Dim iKeyCode As Integer
        Dim sKeyCodes(KEYBD_STATE_UBOUND) As Short
        iDefineCount = 0
        ' MapVirtualKeyEx with map type 0 gives a virtual key's scan code. The Space scan code
        ' feeds the dead-key flush translations below.
        iSpaceScanCode = MapVirtualKeyEx(VK_SPACE, 0, hKeyboardLayout)
        Dim iFlagASCIICode As Integer
        Dim iVkKeyScan As Integer
        Dim iVirtualKey As Integer
        Dim iKeyFlags As Integer
        For iAsciiCode As Integer = KEYBD_STATE_LBOUND To KEYBD_STATE_UBOUND
            bIsNotHasALTCombination = False
            '-1 = No Scan Code equivalent to a key.
            iVkKeyScan = VkKeyScanEx(CByte(iAsciiCode), hKeyboardLayout)
            ' Set when no key types the character. Such characters skip the translations and are
            ' stored as 0.
            If -1 = iVkKeyScan Then bIsNotHasALTCombination = True

            ' The high byte is the shift state (1 Shift, 2 Ctrl, 4 Alt, 8 the &HF3 key) and
            ' the low byte is the virtual key. For example, &H0141 gives iKeyFlags = 1 and iVirtualKey
            ' = &H41. A result of -1 gives 255 in both.
            iKeyFlags = (iVkKeyScan >> 8) And KEYBD_STATE_UBOUND
            iVirtualKey = iVkKeyScan And KEYBD_STATE_UBOUND
            ' A low byte of 3 is recorded as Ctrl with virtual key &H43. GetASCIIKeyModifierFlag
            ' applies the same rule.
            If 3 = iVirtualKey Then
                iKeyFlags = KB_STATE_FLAG_CTRL
                iVirtualKey = &H43
            End If
            ' The key's scan code under this layout. MapVirtualKeyEx returns 0 when there is none,
            ' and the entry is then stored as 0 below.
            iKeyCode = MapVirtualKeyEx(iVirtualKey, 0, hKeyboardLayout)

            ' The state array is reused for every character, so it is cleared before this
            ' character's modifiers are pressed.
            Array.Clear(pbKeyState, KEYBD_STATE_LBOUND, pbKeyState.Length)
            ' When Ctrl is in the shift state, bit 3 is dropped, so VK_GUI_WIN is not pressed
            ' along with Ctrl.
            If 0 <> (iKeyFlags And KB_STATE_FLAG_CTRL) Then iKeyFlags = iKeyFlags And Not KB_STATE_FLAG_WIN
            If 0 <> (iKeyFlags And KB_STATE_FLAG_WIN) Then
                ' Both the generic code and the left-hand code are marked down, as for Shift, Ctrl
                ' and Alt below.
                pbKeyState(VK_GUI_WIN) = KEYBD_STATE_KEY_DOWN_FLAG
                pbKeyState(VK_GUI_LWIN) = KEYBD_STATE_KEY_DOWN_FLAG
            End If
            If 0 <> (iKeyFlags And KB_STATE_FLAG_SHIFT) Then
                pbKeyState(VK_SHIFT) = KEYBD_STATE_KEY_DOWN_FLAG
                pbKeyState(VK_LSHIFT) = KEYBD_STATE_KEY_DOWN_FLAG
            End If
            If 0 <> (iKeyFlags And KB_STATE_FLAG_CTRL) Then
                pbKeyState(VK_CONTROL) = KEYBD_STATE_KEY_DOWN_FLAG
                pbKeyState(VK_LCONTROL) = KEYBD_STATE_KEY_DOWN_FLAG
            End If
            If 0 <> (iKeyFlags And KB_STATE_FLAG_ALT) Then
                pbKeyState(VK_MENU) = KEYBD_STATE_KEY_DOWN_FLAG
                pbKeyState(VK_LMENU) = KEYBD_STATE_KEY_DOWN_FLAG
            End If
            ' Three translations follow, each with Ctrl and Alt as the shift state asks. Step one
            ' toggles Caps Lock on and keeps Shift as asked. Step two turns Caps Lock off and
            ' inverts Shift. Step three turns Caps Lock off and keeps Shift as asked, which gives
            ' the plain result. When a step hits a dead key (-1), Space is translated with the
            ' untouched pbReleasedKeyState, and that result replaces the step's result.
            If Not bIsNotHasALTCombination Then
                'first step make di key can get capital
                iChar1 = -2
                pbKeyState(VK_CAPITAL) = CAPS_LOCK_FLAG
                ' Each translation's character variable is seeded with -2, which lies outside 0 to
                ' 255, so unless a translation writes a character it cannot equal a real code in
                ' the comparisons below.
                Result = ToAsciiEx(iVirtualKey, iKeyCode, pbKeyState, iChar1, 1, hKeyboardLayout)
                If -1 = Result Then
                    ' Translating Space ends the pending dead-key sequence. Without it, the dead
                    ' key would stay in the layout and combine with the next translation.
                    Result = ToAsciiEx(VK_SPACE, iSpaceScanCode, pbReleasedKeyState, iChar1, 0, hKeyboardLayout)
                End If
                ' Caps Lock is released here and stays off for steps two and three.
                pbKeyState(VK_CAPITAL) = KEY_UNDEFINE

                'second step make di no caps lock status
                If 0 <> (iKeyFlags And KB_STATE_FLAG_SHIFT) Then
                    pbKeyState(VK_SHIFT) = KEY_UNDEFINE
                    pbKeyState(VK_LSHIFT) = KEY_UNDEFINE
                Else
                    ' Inverting Shift lets step two show whether Caps Lock simply swaps Shift for
                    ' this key.
                    pbKeyState(VK_SHIFT) = KEYBD_STATE_KEY_DOWN_FLAG
                    pbKeyState(VK_LSHIFT) = KEYBD_STATE_KEY_DOWN_FLAG
                End If
                iChar2 = -2
                Result2 = ToAsciiEx(iVirtualKey, iKeyCode, pbKeyState, iChar2, 1, hKeyboardLayout)
                If -1 = Result2 Then
                    Result2 = ToAsciiEx(VK_SPACE, iSpaceScanCode, pbReleasedKeyState, iChar2, 0, hKeyboardLayout)
                End If

                'third step make di shift status
                If 0 <> (iKeyFlags And KB_STATE_FLAG_SHIFT) Then
                    'Shift
                    pbKeyState(VK_SHIFT) = KEYBD_STATE_KEY_DOWN_FLAG
                    pbKeyState(VK_LSHIFT) = KEYBD_STATE_KEY_DOWN_FLAG
                Else
                    'Non shift
                    pbKeyState(VK_SHIFT) = KEY_UNDEFINE
                    pbKeyState(VK_LSHIFT) = KEY_UNDEFINE
                End If
                iFlagASCIICode = -2
                ' Step three's character, iFlagASCIICode, is the one compared with the character
                ' code being looked up.
                iResult3 = ToAsciiEx(iVirtualKey, iKeyCode, pbKeyState, iFlagASCIICode, 1, hKeyboardLayout)
                If -1 = iResult3 Then
                    iResult3 = ToAsciiEx(VK_SPACE, iSpaceScanCode, pbReleasedKeyState, iFlagASCIICode, 0, hKeyboardLayout)
                    ' A dead key counts as typed with a following Space only when Space completes
                    ' it as this same character. Any other outcome marks the entry as Alt plus the
                    ' numeric code.
                    If (0 < iResult3) AndAlso (iAsciiCode = iFlagASCIICode) Then
                        iKeyFlags = iKeyFlags Or KB_FLAG_SPACE
                    Else
                        iKeyFlags = iKeyFlags Or KB_FLAG_ALT_ASCII
                        ' With bIsErrorToAltAndASCII False the character is dropped instead.
                        ' iKeyCode = -1 makes the stored entry -1.
                        If Not bIsErrorToAltAndASCII Then iFlagASCIICode = -1 : iKeyCode = -1
                    End If
                End If

                ' Caps Lock matters only when step one differs from step three and both steps
                ' produced something, and only for entries not flagged as Alt plus code. If step
                ' two matches step one, Caps Lock acts like Shift and KB_FLAG_CAPSLOCK is set.
                ' Otherwise KB_FLAG_SET_CAPSLOCK is set, with KB_FLAG_CAPSLOCK added when step one
                ' typed this character, which means Caps Lock must be on. Example: if "a" comes
                ' from key &H41 with no shift, step one gives "A" (65), step two gives "A" and
                ' step three gives "a" (97), so "a" gets &H40.
                If (iFlagASCIICode <> iChar1) AndAlso (0 <> Result) AndAlso (0 <> iResult3) Then
                    If 0 = (iKeyFlags And KB_FLAG_ALT_ASCII) Then
                        If iChar2 = iChar1 Then
                            iKeyFlags = iKeyFlags Or KB_FLAG_CAPSLOCK
                        Else
                            iKeyFlags = iKeyFlags Or KB_FLAG_SET_CAPSLOCK
                            If iAsciiCode = iChar1 Then iKeyFlags = iKeyFlags Or KB_FLAG_CAPSLOCK
                        End If
                    End If
                End If
            Else
                ' No key types the character, so its entry stays 0.
                iFlagASCIICode = KEY_UNDEFINE
                iKeyCode = KEY_UNDEFINE
            End If

            ' Only a positive code is packed with flags. A 0, or the -1 set by
            ' bIsErrorToAltAndASCII, is stored as it is at the bottom.
            If 0 < iKeyCode Then
                ' The converters return -1 when m_tKeyTable has no row for the scan code.
                Select Case (iCodeType And KBCodeTypeConstants.CodeTypeMask)
                    Case KBCodeTypeConstants.HIDUsageID
                        iKeyCode = ScanCode1ToHID(iKeyCode)
                    Case KBCodeTypeConstants.PS2Set2
                        iKeyCode = ScanCode1To2(iKeyCode)
                End Select

                ' Keeps bits 2 to 7 and swaps bits 0 and 1. So Shift (1) becomes 2, Ctrl (2)
                ' becomes 1, and Shift+Alt (5) becomes 6.
                If 0 <> (iCodeType And KBCodeTypeConstants.ExchangeCtrlShift) Then iKeyFlags = (iKeyFlags And &HFC) Or ((iKeyFlags And KB_FLAG_SHIFT) << 1) Or ((iKeyFlags And KB_FLAG_CTRL) >> 1)
                If KEY_ERROR_DEFINE = iKeyCode Then
                    sKeyCodes(iAsciiCode) = 0
                Else
                    ' A code with bit 8 set is extended. The flag moves to bit 7 of the flag byte
                    ' as KB_FLAG_EXPAND_KEY, and only the low byte is kept as the code.
                    If 0 <> (iKeyCode And SCAN_CODE1_EXTENDED_KEY_FLAG) Then iKeyFlags = iKeyFlags Or KB_FLAG_EXPAND_KEY
                    iKeyCode = iKeyCode And KEYBD_STATE_UBOUND
                End If
                ' Packs the flags above the code byte. For example, code &H1E with flags &H40
                ' gives &H401E. A code of -1 sets all 16 bits, so such an entry is stored as -1
                ' whatever the flags.
                sKeyCodes(iAsciiCode) = CShort((iKeyFlags << 8) Or iKeyCode)
                ' Entries flagged as Alt plus code are counted too.
                iDefineCount += 1
            Else
                ' Stores 0 when no key types the character, or -1 when bIsErrorToAltAndASCII is
                ' False and the character was dropped.
                sKeyCodes(iAsciiCode) = CShort(iKeyCode)
            End If
        Next

        Return New KeyboardLayoutTable(hKeyboardLayout, iCodeType, sKeyCodes, iDefineCount)
    End Function

    ''' <summary>
    ''' Cuts or pads the hex digits of iValue to exactly iLen. For example, &amp;H1234 gives "34"
    ''' and 5 gives "05". -1 gives "FF", because ToString("X") writes all eight digits of a negative
    ''' value.
    ''' </summary>
    Private Function ToHex(ByVal iValue As Integer, Optional ByVal iLen As Integer = 2) As String
        Dim sHexString As String = iValue.ToString("X")
        Dim iStrLen As Integer = sHexString.Length
        If iLen < iStrLen Then
            sHexString = sHexString.Substring(iStrLen - iLen)
        ElseIf iLen > iStrLen Then
            sHexString = sHexString.PadLeft(iLen, "0"c)
        End If

        Return sHexString
    End Function

    ''' <summary>
    ''' Returns the shift-state byte that VkKeyScanEx gives under the calling thread's layout.
    ''' Character 3 is mapped to Ctrl, as in MakeKeyboardLayoutTable. A character that no key types
    ''' gives &amp;HFF.
    ''' </summary>
    Public Function GetASCIIKeyModifierFlag(ByVal iASCII As Integer) As Integer
        If 3 = iASCII Then
            Return KB_STATE_FLAG_CTRL
        Else
            Return (VkKeyScanEx(CByte(iASCII And KEYBD_STATE_UBOUND), GetCurrentKeyboardLayout) >> 8) And KEYBD_STATE_UBOUND
        End If
    End Function

    ''' <summary>
    ''' Builds the table for hKeyboardLayout and, unless hDifferenceFromKBL is IntPtr.Zero, a second
    ''' table for that layout. Both tables are built with bIsErrorToAltAndASCII True, then formatted
    ''' by the overload below.
    ''' </summary>
    Public Function GetKeyTableDescription(ByVal hKeyboardLayout As System.IntPtr, ByVal hDifferenceFromKBL As System.IntPtr, _
                                           ByVal iCodeType As KeyCodes.KBCodeTypeConstants, ByVal iCodeFormat As KeyCodes.KBCodeFormatConstants, ByVal iMaxCountPerRow As Integer, Optional ByVal iFlagMask As KeyCodes.KBFlagConstants = KBFlagConstants.All) As String
        Dim hDifferenceFromKBLTable As KeyboardLayoutTable = Nothing
        Dim oLayoutTable As KeyboardLayoutTable = MakeKeyboardLayoutTable(hKeyboardLayout, iCodeType, True)
        If LANGUAGE_HANDLE_INVALID <> hDifferenceFromKBL Then hDifferenceFromKBLTable = MakeKeyboardLayoutTable(hDifferenceFromKBL, iCodeType, True)

        Return GetKeyTableDescription(oLayoutTable, hDifferenceFromKBLTable, iCodeType, iCodeFormat, iMaxCountPerRow, iFlagMask)
    End Function

    ''' <summary>
    ''' Writes a header of comment lines (layout name and id, code type, flag-bit meanings,
    ''' remarks), then one entry per listed character, iMaxCountPerRow entries to a row. Each row
    ''' ends with a comment holding the code of its last character. Without oDifferenceFromKBL all
    ''' 256 characters are listed. With it, a character is listed only when its entry differs and
    ''' oKeyboardLayout defines it. Error entries are collected into a list after the table, and
    ''' Nothing is returned when no character is listed.
    ''' </summary>
    Public Function GetKeyTableDescription(ByVal oKeyboardLayout As KeyboardLayoutTable, ByVal oDifferenceFromKBL As KeyboardLayoutTable, _
                                           ByVal iCodeType As KeyCodes.KBCodeTypeConstants, ByVal iCodeFormat As KeyCodes.KBCodeFormatConstants, ByVal iMaxCountPerRow As Integer, Optional ByVal iFlagMask As KeyCodes.KBFlagConstants = KBFlagConstants.All) As String
        Dim oErrorMessage As New StringBuilder
        Dim oResult As New StringBuilder
        Dim oDefineString As New StringBuilder
        Dim bIsExchangeCtrlShift As Boolean
        Dim iDefineCount1, iDefineCount2 As Integer
        Dim sLanguageName As String = Nothing
        Dim iRowCount As Integer = 0
        Dim iLineCount As Integer
        Dim iCode2 As Integer
        Dim sComment As String = Nothing
        Dim sTypeName As String = Nothing
        Dim sKeyTable As String = Nothing
        Dim sLanguageID As String = Nothing
        Dim sTextFormat1 As String
        Dim sTextFormat2 As String
        Dim sResult2 As String
        Dim sType As String = Nothing
        Dim iResult As Integer
        Dim iCode1 As Integer
        Dim bIsChanged As Boolean
        Dim iDefineCount As Integer
        Dim sResult1 As String
        Dim iFlag1 As Integer
        Dim iScanCode1 As Integer
        Dim iModifierStart As Integer

        If Not oKeyboardLayout Is Nothing Then
            With oKeyboardLayout
                iDefineCount1 = .DefineCount
                sLanguageID = "0x" & .Handle.ToString("X").PadLeft(8, "0"c)
                ' The flag is passed as a Boolean, so any nonzero EnglishKeyboardLayoutName bit,
                ' as in All, gives both names.
                sLanguageName = """" & KeyCodes.GetKeyboardLayoutName(.Handle, (iFlagMask And KBFlagConstants.EnglishKeyboardLayoutName)) & """"
            End With
            iDefineCount = iDefineCount1
            If Not (oDifferenceFromKBL Is Nothing) Then
                With oDifferenceFromKBL
                    iDefineCount2 = .DefineCount
                    sLanguageID = sLanguageID & " difference from 0x" & .Handle.ToString("X").PadLeft(8, "0"c)
                    sLanguageName = sLanguageName & " difference from """ & KeyCodes.GetKeyboardLayoutName(.Handle, (iFlagMask And KBFlagConstants.EnglishKeyboardLayoutName)) & """"
                End With
                If iDefineCount < iDefineCount2 Then iDefineCount = iDefineCount2
            End If
        End If

        ' Comment and hex prefixes default to C style. ASM uses ";" and a trailing "h" instead of
        ' a leading "0x", and writes DW or DB at the start of each row.
        sTextFormat1 = "//"
        sTextFormat2 = "0x"
        If iCodeFormat = KBCodeFormatConstants.CodeFormat_ASM Then
            sTextFormat1 = ";"
            sTextFormat2 = Nothing
            sComment = "h"
            If 0 <> (iFlagMask And KBFlagConstants.UseWord) Then sTypeName = "DW " Else sTypeName = "DB "
        End If

        bIsExchangeCtrlShift = False
        If 0 <> (iCodeType And KBCodeTypeConstants.ExchangeCtrlShift) Then bIsExchangeCtrlShift = True

        ' A key-press description needs a whole row, so KeyPressInfo forces one entry per row.
        If 0 <> (iFlagMask And KBFlagConstants.KeyPressInfo) Then iMaxCountPerRow = 1
        iLineCount = 0
        With oResult
            .Remove(0, .Length)
            .Append(sTextFormat1) : .Append(" Language: ") : .AppendLine(sLanguageName)
            .Append(sTextFormat1) : .Append(" LanguageID: ") : .AppendLine(sLanguageID)
            .Append(sTextFormat1) : .Append(" Code Type: ")
            Select Case (iCodeType And KBCodeTypeConstants.CodeTypeMask)
                Case KBCodeTypeConstants.PS2Set1
                    sType = "Scan Code Set 1"
                Case KBCodeTypeConstants.PS2Set2
                    sType = "Scan Code Set 2"
                Case Else
                    sType = "HID Usage ID"
            End Select
            If 0 <> (iCodeType And KBCodeTypeConstants.ExchangeCtrlShift) Then sType = sType & "(Exchange Ctrl And Shift)"

            .AppendLine(sType)
            .Append(sTextFormat1) : .AppendLine(" Flag Bit Meaning: (HID: 0:Ctrl, 1:Shift, 2:Alt)")
            .Append(sTextFormat1) : If bIsExchangeCtrlShift Then .AppendLine("   Bit0=1: Either CTRL key is pressed.") Else .AppendLine("   Bit0=1: Either SHIFT key is pressed.")
            .Append(sTextFormat1) : If bIsExchangeCtrlShift Then .AppendLine("   Bit1=1: Either SHIFT key is pressed.") Else .AppendLine("   Bit1=1: Either CTRL key is pressed.")
            .Append(sTextFormat1) : .AppendLine("   Bit2=1: Either ALT key is pressed.")
            .Append(sTextFormat1) : If 0 <> (iFlagMask And KBFlagConstants.AltWithASCII) Then .AppendLine("   Bit3=1: Use Alt+ASCII Code(The Hankaku key is pressed)")
            .Append(sTextFormat1) : If 0 <> (iFlagMask And KBFlagConstants.Space) Then .AppendLine("   Bit4=1: Press the space after pessing some key")
            .Append(sTextFormat1)
            If 0 <> (iFlagMask And KBFlagConstants.SetCapsLock) OrElse 0 <> (iFlagMask And KBFlagConstants.CapsLock) Then
                .AppendLine("   Bit5=1: Must to set CapLock(Bit6: 0=Off, 1=On)")
                .Append(sTextFormat1) : .AppendLine("   Bit6=1 & Bit5=0: CapsLock effect Shift features")
            End If
            .Append(sTextFormat1)
            If 0 <> (iFlagMask And KBFlagConstants.Expand_Key) Then
                .Append("   Bit7=1: Expand Key (Scan Code ") : .Append(sTextFormat2) : .Append("E0") : .Append(sComment) : .AppendLine(")")
            End If
            .Append(sTextFormat1) : .AppendLine(" Remark:")
            .Append(sTextFormat1) : .AppendLine(" * Code=0x00 is no define")
            .Append(sTextFormat1) : .AppendLine(" * Code=0xFF is can't key in, use Alt+ASCII Code")
            ' HID tables (type bits 0) also get a description of the modifier byte of a USB HID
            ' keyboard report.
            If 0 = (iCodeType And KBCodeTypeConstants.CodeTypeMask) Then
                .Append(sTextFormat1) : .AppendLine(" Modifier for USB HID Keyboard Report")
                .Append(sTextFormat1) : .AppendLine("   Bit 0/4: Left/Right Ctrl")
                .Append(sTextFormat1) : .AppendLine("   Bit 1/5: Left/Right Shift")
                .Append(sTextFormat1) : .AppendLine("   Bit 2/6: Left/Right Alt")
                .Append(sTextFormat1) : .AppendLine("   Bit 3/7: Left/Right GUI (Win/Apple/Meta Key)")
            End If

            ' In C format the entries become the initializer of an unsigned char array named
            ' bKeyTable, or an unsigned short array named uKeyTable in word mode.
            If iCodeFormat = KBCodeFormatConstants.CodeFormat_C Then
                If 0 <> (iFlagMask And KBFlagConstants.UseWord) Then .Append("unsigned short u") Else .Append("unsigned char b")
                .AppendLine("KeyTable[]=")
            End If

            If iCodeFormat = KBCodeFormatConstants.CodeFormat_C Then .Append("{  ")
            .Append(sTextFormat1)
            ' KEY format writes one "code-name = flag, &Hcode" line per character instead of rows.
            If iCodeFormat = KBCodeFormatConstants.CodeFormat_KEY Then
                .AppendLine(" ASCII-NAME = Flag, Code")
            Else
                If Not (oDifferenceFromKBL Is Nothing) Then
                    If 0 <> (iFlagMask And KBFlagConstants.UseWord) Then .AppendLine("  Fields：ASCII0, (Flags0*100h+Code0), ASCII1, (Flags1*100h+Code1)") Else .AppendLine("  Fields：ASCII0, Flags0, Code0, ASCII1, Flags1, Code1")
                Else
                    If 0 <> (iFlagMask And KBFlagConstants.UseWord) Then .AppendLine("  Fields：(Flags0*100h+Code0), (Flags1*100h+Code1)") Else .AppendLine("  Fields：Flags0, Code0, Flags1, Code1")
                End If
            End If
        End With

        For iAsciiKey As Integer = KEYBD_STATE_LBOUND To KEYBD_STATE_UBOUND
            bIsChanged = False
            ' KeyCode returns a value from 0 to &HFFFF, so a stored -1 arrives as &HFFFF.
            iCode1 = oKeyboardLayout.KeyCode(iAsciiKey)
            ' Without a difference table every character is listed, and undefined ones appear as
            ' 0.
            If oDifferenceFromKBL Is Nothing Then
                bIsChanged = True
            Else
                iCode2 = oDifferenceFromKBL.KeyCode(iAsciiKey)
                If iCode1 <> iCode2 Then
                    ' In difference mode an entry is listed only if it differs and the main
                    ' layout defines it. Because the entries are then sparse, each one also
                    ' carries its character code, as in the ASCII0 fields. KeyCode reads a
                    ' stored -1 as &HFFFF.
                    If iCode1 <> 0 AndAlso iCode1 <> (KEY_ERROR_DEFINE And KB_PRIMARY_LANGUAGE_ID_MASK) Then bIsChanged = True
                End If
            End If

            If bIsChanged Then
                iLineCount = iLineCount + 1
                iResult = iCode1
                ' The flag byte is filtered by iFlagMask, so flags left out of the mask print as
                ' 0. The error test below uses iCode1, not this filtered value.
                iFlag1 = iResult >> 8
                iFlag1 = iFlag1 And iFlagMask
                ' An error entry is still printed, with flag &HFF And the mask and code &HFF,
                ' which matches the "0xFF" remark in the header.
                If (KEY_ERROR_DEFINE And KB_PRIMARY_LANGUAGE_ID_MASK) = iCode1 Then
                    With oErrorMessage
                        ' Error lines are separated by line breaks, with none before the first.
                        If 0 < .Length Then .AppendLine()
                        .Append(sTextFormat1) : .Append(" ASCII=") : .Append(sTextFormat2) : .Append(ToHex(iAsciiKey)) : .Append(sComment) : .Append(" is error")
                    End With
                End If

                iResult = iResult And KEYBD_STATE_UBOUND
                sResult1 = ToHex(iFlag1)
                sResult2 = ToHex(iResult)

                ' KEY format example: character 97 with entry &H401E writes "97-a = 64, &H1E".
                If iCodeFormat = KBCodeFormatConstants.CodeFormat_KEY Then
                    With oResult
                        .Append(CStr(iAsciiKey)) : .Append("-")
                        Select Case iAsciiKey
                            Case 0 To 32
                                .Append(GetASCIIName(CByte(iAsciiKey)))
                            Case 33 To 127
                                .Append(Chr(iAsciiKey))
                            Case Else
                                .Append(ToHex(iAsciiKey))
                        End Select
                        .Append(" = ") : .Append(CStr(iFlag1)) : .Append(", &H") : .AppendLine(sResult2)
                    End With
                Else
                    With oDefineString
                        ' The first entry of a row starts with an indent and the ASM type name. In
                        ' C format sTypeName is Nothing, so nothing is written for it. Later
                        ' entries follow ", ".
                        If 0 >= .Length Then .Append("   ") : .Append(sTypeName) Else .Append(", ")
                        If 0 <> (iFlagMask And KBFlagConstants.AddCurlyBrackets) Then .Append("{")
                        ' In word mode the flags and code are written as one four-digit number,
                        ' such as 0x401E. In byte mode they are two fields, such as 0x40, 0x1E. In
                        ' difference mode each entry is preceded by its character code: four
                        ' digits in word mode, two in byte mode.
                        If 0 <> (iFlagMask And KBFlagConstants.UseWord) Then
                            If Not (oDifferenceFromKBL Is Nothing) Then
                                .Append(sTextFormat2) : .Append(ToHex(iAsciiKey, 4)) : .Append(sComment) : .Append(", ")
                            End If
                            .Append(sTextFormat2) : .Append(sResult1) : .Append(sResult2) : .Append(sComment)
                        Else
                            If Not (oDifferenceFromKBL Is Nothing) Then
                                .Append(sTextFormat2) : .Append(ToHex(iAsciiKey)) : .Append(sComment) : .Append(", ")
                            End If
                            .Append(sTextFormat2) : .Append(sResult1) : .Append(sComment) : .Append(", ")
                            .Append(sTextFormat2) : .Append(sResult2) : .Append(sComment)
                        End If
                        If 0 <> (iFlagMask And KBFlagConstants.AddCurlyBrackets) Then .Append("}")
                    End With
                    iRowCount = iRowCount + 1
                    ' Closing a row appends a comma, the comment prefix and the code of the row's
                    ' last character. The row is then moved into oResult and oDefineString is
                    ' emptied.
                    If iRowCount >= iMaxCountPerRow Then
                        iRowCount = 0
                        With oDefineString
                            .Append(",   ") : .Append(sTextFormat1) : .Append(" ") : .Append(sTextFormat2) : .Append(ToHex(iAsciiKey)) : .Append(sComment) : .Append(" ")
                            ' Comparisons bind tighter than And, so the description is written
                            ' only for one-entry rows with KeyPressInfo set.
                            If 1 = iMaxCountPerRow And (iFlagMask And KBFlagConstants.KeyPressInfo) <> 0 Then
                                If 0 <> iCode1 Then
                                    ' The character is quoted when it is printable ASCII, or when
                                    ' it is 128 or above and comes back unchanged from Chr and Asc
                                    ' in the ANSI code page.
                                    If ((32 <= iAsciiKey) AndAlso (iAsciiKey <= 127)) OrElse _
                                       ((128 <= iAsciiKey) AndAlso (iAsciiKey = Asc(Chr(iAsciiKey)))) Then
                                        .Append("'") : .Append(Chr(iAsciiKey)) : .Append("' ")
                                    End If
                                    ' iModifierStart remembers where the modifier text starts. It is
                                    ' never 0 here because the row already holds text.
                                    iModifierStart = .Length
                                    ' Entries flagged as Alt plus code get no modifier names. With
                                    ' ExchangeCtrlShift the bits have swapped meaning, so bit 1 is
                                    ' named Shift and bit 0 Ctrl.
                                    If 0 = (iFlag1 And KB_FLAG_ALT_ASCII) Then
                                        If bIsExchangeCtrlShift Then
                                            If (iFlag1 And KB_FLAG_CTRL) <> 0 Then .Append("+Shift")
                                            If (iFlag1 And KB_FLAG_SHIFT) <> 0 Then .Append("+Ctrl")
                                        Else
                                            If (iFlag1 And KB_FLAG_CTRL) <> 0 Then .Append("+Ctrl")
                                            If (iFlag1 And KB_FLAG_SHIFT) <> 0 Then .Append("+Shift")
                                        End If
                                        If (iFlag1 And KB_FLAG_ALT) <> 0 Then .Append("+Alt")
                                    End If

                                    ' The code is turned back into a set 1 scan code, because
                                    ' GetKeyName names set 1 codes.
                                    Select Case (iCodeType And KBCodeTypeConstants.CodeTypeMask)
                                        Case KBCodeTypeConstants.HIDUsageID
                                            iScanCode1 = HIDToScanCode1(iResult)
                                        Case KBCodeTypeConstants.PS2Set2
                                            iScanCode1 = ScanCode2To1(iResult)
                                        Case Else
                                            iScanCode1 = iResult
                                    End Select
                                    ' If modifiers were written, their leading "+" becomes "{",
                                    ' and the key name is joined with "+" and closed with "}". So
                                    ' Shift with the key named "A" reads "{Shift+A}". With no
                                    ' modifiers, iModifierStart is reset to 0 and the name stands
                                    ' alone.
                                    If iModifierStart < .Length Then
                                        .Chars(iModifierStart) = "{"c
                                        .Append("+")
                                    Else
                                        iModifierStart = 0
                                    End If
                                    ' The lookup with the extended code joins plain and extended
                                    ' names, such as "Num 1 / End" from m_tKeyTable.
                                    .Append(GetKeyName(CShort(iScanCode1), True))
                                    If 0 <> iModifierStart Then .Append("}")

                                    'Second Key
                                    If 0 <> (iFlag1 And KB_FLAG_ALT_ASCII) Then
                                        .Append(", ALT+ASCII_Code")
                                    Else
                                        If 0 <> (iFlag1 And KB_FLAG_SPACE) Then .Append(", Space")
                                        ' Bit 5 means Caps Lock must be set, on or off as bit 6
                                        ' says. Bit 6 alone means Caps Lock acts as Shift.
                                        If 0 <> (iFlag1 And KB_FLAG_SET_CAPSLOCK) Then
                                            .Append(", Have to set CapsLock to ")
                                            If 0 <> (iFlag1 And KB_FLAG_CAPSLOCK) Then .Append("on") Else .Append("off")
                                        Else
                                            If 0 <> (iFlag1 And KB_FLAG_CAPSLOCK) Then .Append(", CapsLock effect Shift")
                                        End If
                                        If 0 <> (iFlag1 And KB_FLAG_EXPAND_KEY) Then .Append(", Expand Key")
                                    End If
                                Else
                                    ' A zero entry prints "Undefine" after the row comment.
                                    .Append("Undefine")
                                End If
                            End If
                            .AppendLine()
                        End With
                        oResult.Append(oDefineString)
                        With oDefineString
                            .Remove(0, .Length)
                        End With
                    End If
                End If
            End If
        Next

        With oResult
            If 0 < iLineCount Then
                ' A last row with fewer than iMaxCountPerRow entries is still open.
                If 0 < oDefineString.Length Then .Append(oDefineString).AppendLine()
                ' In C format a closing brace ends the initializer.
                If iCodeFormat = KBCodeFormatConstants.CodeFormat_C Then
                    .AppendLine("}")
                End If
            End If
            ' The collected error lines follow the table. With ShowErrorMessageBox they are also
            ' shown in a modal message box, which blocks until it is closed.
            If 0 < oErrorMessage.Length Then
                .AppendLine(" Possibly has the mistake as below:")
                .Append(oErrorMessage)
                If 0 <> (iFlagMask And KBFlagConstants.ShowErrorMessageBox) Then
                    MsgBox(oErrorMessage.ToString(), MsgBoxStyle.Exclamation, "Possibly has the mistake")
                End If
            End If
            ' The text is returned only when at least one character was listed.
            If 0 < iLineCount Then sKeyTable = .ToString()
        End With

        Return sKeyTable
    End Function

    ''' <summary>
    ''' Bits 0 and 1 choose the code set and are read through CodeTypeMask. ExchangeCtrlShift is a
    ''' separate bit: MakeKeyboardLayoutTable uses it to swap flag bits 0 and 1, and
    ''' GetKeyTableDescription uses it to relabel them.
    ''' </summary>
    Public Enum KBCodeTypeConstants
        HIDUsageID = 0
        PS2Set1 = 1
        PS2Set2 = 2
        CodeTypeMask = 3
        ExchangeCtrlShift = &H100
        ''' <summary>
        ''' The device's language table: HID usages (the JIS106 keys have their own rows in
        ''' m_tKeyTable) with flags in KB_FLAG_* order, the same as KeyCodeBox entries.
        ''' </summary>
        TYPE_JIS106 = HIDUsageID
    End Enum

    ''' <summary>
    ''' C writes an array initializer, ASM writes DB or DW rows, and KEY writes one "code-name =
    ''' flag, &amp;Hcode" line per character.
    ''' </summary>
    Public Enum KBCodeFormatConstants
        CodeFormat_C
        CodeFormat_ASM
        CodeFormat_KEY
    End Enum

    ''' <summary>
    ''' The values that flag bits 5 and 6 take together, as ASCIICodeInfo.CapsLockStatus extracts
    ''' them: no rule, Caps Lock acting as Shift, Caps Lock required off, and Caps Lock required on.
    ''' </summary>
    Public Enum CapsLockStatusConstants
        None = KB_FLAG_NONE
        EffectShift = KB_FLAG_CAPSLOCK
        MustClear = KB_FLAG_SET_CAPSLOCK
        MustSet = KB_FLAG_SET_CAPSLOCK Or KB_FLAG_CAPSLOCK
    End Enum

    ''' <summary>
    ''' The low byte mirrors the KB_FLAG_* entry bits, so the enum can mask the flag byte directly.
    ''' The higher bits are output options for GetKeyTableDescription. All (-1) keeps every flag and
    ''' turns on every option, including the message box.
    ''' </summary>
    Public Enum KBFlagConstants As Integer
        Shift = KB_FLAG_SHIFT
        Ctrl = KB_FLAG_CTRL
        Alt = KB_FLAG_ALT
        AltWithASCII = KB_FLAG_ALT_ASCII
        Space = KB_FLAG_SPACE
        SetCapsLock = KB_FLAG_SET_CAPSLOCK
        CapsLock = KB_FLAG_CAPSLOCK
        Expand_Key = KB_FLAG_EXPAND_KEY
        EnglishKeyboardLayoutName = KB_LIB_FLAG_ENGLISH_LAYOUT_NAME
        KeyPressInfo = KB_LIB_FLAG_KEY_PRESS_INFO
        UseWord = KB_LIB_FLAG_USE_WORD
        AddCurlyBrackets = KB_LIB_FLAG_CURLY_BRACKETS
        ShowErrorMessageBox = KB_LIB_FLAG_SHOW_ERROR_MESSAGE_BOX
        All = KB_FLAG_ALL
    End Enum

    ''' <summary>
    ''' Holds the result of MakeKeyboardLayoutTable: the layout handle, the code type used, 256
    ''' entries indexed by character code, and the count of defined entries. The layout names are
    ''' fetched from the API on each property read; they are not stored.
    ''' </summary>
    <Diagnostics.DebuggerNonUserCode()> _
    <Diagnostics.DebuggerDisplay("ID: {LayoutID}, CodeType: {CodeType}, Defines: {DefineCount}")> _
    Public Class KeyboardLayoutTable
        Public ReadOnly Handle As System.IntPtr
        Public ReadOnly CodeType As KBCodeTypeConstants
        Public ReadOnly KeyCodes As Short()
        Public ReadOnly DefineCount As Integer

        ''' <summary>
        ''' Stores the array reference as passed, so later changes to that array show through
        ''' KeyCodes.
        ''' </summary>
        Public Sub New(ByVal hKeyboardLayout As System.IntPtr, ByVal iCodeType As KBCodeTypeConstants, ByRef sKeyCodes As Short(), ByVal iDefineCount As Integer)
            Handle = hKeyboardLayout
            CodeType = iCodeType
            Me.KeyCodes = sKeyCodes
            DefineCount = iDefineCount
        End Sub

        Public ReadOnly Property LayoutName() As String
            Get
                Return KeyboardLib.KeyCodes.GetLayoutName(Handle)
            End Get
        End Property

        Public ReadOnly Property LayoutName(ByVal bIsWithEnglishName As Boolean) As String
            Get
                Dim sLayoutName As String = KeyboardLib.KeyCodes.GetLayoutName(Handle)
                If bIsWithEnglishName Then sLayoutName = sLayoutName & " - " & KeyboardLib.KeyCodes.GetLayoutEnglishName(Handle)

                Return sLayoutName
            End Get
        End Property

        Public ReadOnly Property LayoutEnglishName() As String
            Get
                Return KeyboardLib.KeyCodes.GetLayoutEnglishName(Handle)
            End Get
        End Property

        Public ReadOnly Property LayoutEnglishName(ByVal bIsWithLocaleName As Boolean) As String
            Get
                Dim sLayoutEnglishName As String = KeyboardLib.KeyCodes.GetLayoutEnglishName(Handle)
                If bIsWithLocaleName Then sLayoutEnglishName = sLayoutEnglishName & " - " & KeyboardLib.KeyCodes.GetLayoutName(Handle)

                Return sLayoutEnglishName
            End Get
        End Property

        ''' <summary>
        ''' Returns the entry as an unsigned 16-bit value, so a stored -1 reads as &amp;HFFFF.
        ''' INVALID_VALUE (-1) comes back only for an index outside the array, or when there is no
        ''' array.
        ''' </summary>
        Public ReadOnly Property KeyCode(ByVal iASCII As Integer) As Integer
            Get
                Dim iKeyCode As Integer = INVALID_VALUE
                If Not Me.KeyCodes Is Nothing Then
                    If 0 <= iASCII AndAlso Me.KeyCodes.Length > iASCII Then iKeyCode = Me.KeyCodes(iASCII) And KB_PRIMARY_LANGUAGE_ID_MASK
                End If

                Return iKeyCode
            End Get
        End Property

        ''' <summary>
        ''' An out-of-range character gives an ASCIICodeInfo with IsValid False and KeyCode 0.
        ''' </summary>
        Public ReadOnly Property ASCIICodeInfo(ByVal iASCII As Integer) As KeyboardLib.KeyCodes.ASCIICodeInfo
            Get
                Dim iKeyCode As Integer = KeyCode(iASCII)

                Return New KeyboardLib.KeyCodes.ASCIICodeInfo(iASCII, iKeyCode)
            End Get
        End Property

        Public Enum ToBytesType
            KeyCodeWithKeyFlag
            KeyFlagWithKeyCode
            ''' <summary>
            ''' The device's order: flags byte first, then the code, as in KeyCodeBox entries.
            ''' </summary>
            OEM = KeyFlagWithKeyCode
        End Enum
        ''' <summary>
        ''' Always returns 512 bytes, two per character code from 0 to 255. Entries beyond a short
        ''' array, or all entries when there is no array, are written as 0. KeyFlagWithKeyCode puts
        ''' the flag byte first, so &amp;H401E becomes &amp;H40, &amp;H1E.
        ''' </summary>
        Public Function ToBytes(ByVal iToBytesType As ToBytesType) As Byte()
            Dim oBytes As New List(Of Byte)
            Dim iLen As Integer
            If Not Me.KeyCodes Is Nothing Then iLen = Me.KeyCodes.Length
            Dim iCode As Integer
            For iIndex As Integer = KEYBD_STATE_LBOUND To KEYBD_STATE_UBOUND

                iCode = KEY_UNDEFINE
                If 0 <= iIndex AndAlso iLen > iIndex Then iCode = Me.KeyCodes(iIndex) And KB_PRIMARY_LANGUAGE_ID_MASK

                If ToBytesType.KeyFlagWithKeyCode = iToBytesType Then
                    oBytes.Add(CByte((iCode >> 8) And KEYBD_STATE_UBOUND))
                    oBytes.Add(CByte(iCode And KEYBD_STATE_UBOUND))
                Else
                    oBytes.Add(CByte(iCode And KEYBD_STATE_UBOUND))
                    oBytes.Add(CByte((iCode >> 8) And KEYBD_STATE_UBOUND))
                End If
            Next

            Return oBytes.ToArray()
        End Function
        ''' <summary>
        ''' Puts the code byte first, then the flags, so &amp;H401E becomes &amp;H1E, &amp;H40.
        ''' </summary>
        Public Function ToBytes() As Byte()
            Return ToBytes(ToBytesType.KeyCodeWithKeyFlag)
        End Function
    End Class

    <Diagnostics.DebuggerDisplay("ID: {Handle}, Name: {EnglsihName}[{LocaleName}]")> _
    <Diagnostics.DebuggerNonUserCode()> _
    Public Class KeybaordLayoutInfo
        Public ReadOnly Handle As System.IntPtr
        Public ReadOnly LocaleName As String
        Public ReadOnly EnglsihName As String
        Public ReadOnly IsDisplayWithEnglsihName As Boolean

        Public Sub New(ByVal hKeyboardLayout As System.IntPtr, ByVal bIsDisplayWithEnglsihName As Boolean)
            Handle = hKeyboardLayout
            LocaleName = KeyCodes.GetLayoutName(Handle)
            EnglsihName = KeyCodes.GetLayoutEnglishName(Handle)
            IsDisplayWithEnglsihName = bIsDisplayWithEnglsihName
        End Sub

        Public Sub New(ByVal hKeyboardLayout As System.IntPtr)
            Me.New(hKeyboardLayout, True)
        End Sub

        ''' <summary>
        ''' With IsDisplayWithEnglsihName the text reads "English name [localized name]"; otherwise
        ''' it is the localized name alone.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sDisp As String = LocaleName
            If IsDisplayWithEnglsihName Then sDisp = EnglsihName & " [" & LocaleName & "]"

            Return sDisp
        End Function
    End Class

    ''' <summary>
    ''' The constructor fills the list with the layouts installed at that moment, in the order
    ''' GetKeyboardLayoutList returns them.
    ''' </summary>
    <Diagnostics.DebuggerNonUserCode()> _
    Public Class KeybaordLayoutInfoList
        Inherits List(Of KeybaordLayoutInfo)
        ''' <summary>
        ''' Shows English names by default.
        ''' </summary>
        Public Sub New()
            Me.New(True)
        End Sub

        Public Sub New(ByVal bIsWithEnglsihName As Boolean)
            ' Called with a count of 0 and no buffer, the API returns how many layouts are
            ' installed.
            Dim iCount As Integer = Win32API_GetKeyboardLayoutList(0, Nothing)
            If 0 < iCount Then
                ' The second call returns how many handles it wrote, and that count bounds the
                ' loop.
                Dim hKeyboardLayouts(iCount - 1) As System.IntPtr : iCount = Win32API_GetKeyboardLayoutList(iCount, hKeyboardLayouts)
                Dim oItem As KeybaordLayoutInfo
                For iKBL As Integer = 0 To iCount - 1
                    oItem = New KeybaordLayoutInfo(hKeyboardLayouts(iKBL), bIsWithEnglsihName)
                    If Not oItem Is Nothing Then MyBase.Add(oItem)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Builds the item from the handle, appends it and returns it, so the caller gets the same
        ''' instance the list holds.
        ''' </summary>
        Public Overloads Function Add(ByVal hKeyboardLayout As System.IntPtr, ByVal bIsWithEnglsihName As Boolean) As KeybaordLayoutInfo
            Dim oItem As New KeybaordLayoutInfo(hKeyboardLayout, bIsWithEnglsihName)
            MyBase.Add(oItem)
            Return oItem
        End Function

        Public Overloads Function Add(ByVal hKeyboardLayout As System.IntPtr) As KeybaordLayoutInfo
            Dim oItem As New KeybaordLayoutInfo(hKeyboardLayout)
            MyBase.Add(oItem)
            Return oItem
        End Function

        ''' <summary>
        ''' Returns the index of the first item with this handle, or INVALID_VALUE.
        ''' </summary>
        Public Overloads Function IndexOf(ByVal hKeyboardLayout As System.IntPtr) As Integer
            Dim iIndex As Integer = INVALID_VALUE
            For iCnt As Integer = 0 To Me.Count - 1
                With Me.Item(iCnt)
                    If .Handle = hKeyboardLayout Then iIndex = iCnt : Exit For
                End With
            Next

            Return iIndex
        End Function
    End Class

    ''' <summary>
    ''' Splits a table entry into its flag byte and code byte. The bit tests read the flag byte
    ''' in place, shifted up by 8 bits. In ExchangeCtrlShift tables, Shift and Ctrl swap meaning.
    ''' </summary>
    <Diagnostics.DebuggerNonUserCode()> _
    <Diagnostics.DebuggerDisplay("Flag: {Flag}, Code: {Code}")> _
    Public Class ASCIICodeInfo
        Public ReadOnly ASCII As Integer
        Public ReadOnly KeyCode As Integer
        Public ReadOnly IsValid As Boolean

        Public Sub New(ByVal iASCII As Integer, ByVal iKeyCode As Integer)
            ASCII = iASCII
            ' INVALID_VALUE becomes KeyCode 0 with IsValid False, so an out-of-range lookup reads
            ' as "no key" in Flag and Code. An entry of &HFFFF stays valid.
            If INVALID_VALUE = iKeyCode Then IsValid = False : iKeyCode = KEY_UNDEFINE Else IsValid = True
            KeyCode = iKeyCode
        End Sub

        ''' <summary>
        ''' Declared without a type, it returns the high byte of KeyCode as a Byte.
        ''' </summary>
        Public ReadOnly Property Flag()
            Get
                Return CByte((KeyCode >> 8) And KEYBD_STATE_UBOUND)
            End Get
        End Property

        ''' <summary>
        ''' Returns the low byte of KeyCode, which is the scan code or HID usage.
        ''' </summary>
        Public ReadOnly Property Code()
            Get
                Return CByte(KeyCode And KEYBD_STATE_UBOUND)
            End Get
        End Property

        Public ReadOnly Property Shift() As Boolean
            Get
                ' Each flag test checks the bit in place, shifted up by 8, instead of reading Flag
                ' first.
                Return 0 <> (KeyCode And (KB_FLAG_SHIFT << 8))
            End Get
        End Property

        Public ReadOnly Property Ctrl() As Boolean
            Get
                Return 0 <> (KeyCode And (KB_FLAG_CTRL << 8))
            End Get
        End Property

        Public ReadOnly Property Alt() As Boolean
            Get
                Return 0 <> (KeyCode And (KB_FLAG_ALT << 8))
            End Get
        End Property

        Public ReadOnly Property UseAltWithCode() As Boolean
            Get
                Return 0 <> (KeyCode And (KB_FLAG_ALT_ASCII << 8))
            End Get
        End Property

        Public ReadOnly Property FollowSpaceKey() As Boolean
            Get
                Return 0 <> (KeyCode And (KB_FLAG_SPACE << 8))
            End Get
        End Property

        ''' <summary>
        ''' Returns Flag And &amp;H60: &amp;H40 gives EffectShift, &amp;H60 gives MustSet, &amp;H20
        ''' gives MustClear and 0 gives None.
        ''' </summary>
        Public ReadOnly Property CapsLockStatus() As CapsLockStatusConstants
            Get
                Return (Flag And CapsLockStatusConstants.MustSet)
            End Get
        End Property
    End Class
End Module
