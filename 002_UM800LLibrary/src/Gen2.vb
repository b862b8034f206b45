' Models the data that moves between a Gen2 UHF RFID reader library and its callers: select masks
' and targets, lock requests, bank read results, decoded EPC and TID contents, and the arguments
' for an untraceable command. Nearly all of it is held in public read-only fields that are set
' once in constructors. Read results are kept per bank as MemBankData or MemBankRange objects,
' four of which are grouped per tag in MemBankRanges. Gen2Tag combines those ranges with an
' EPCInfo and, when the TID bank is valid, decodes that bank into a TIDInfo. EPCInfo and TIDInfo
' parse raw bytes in their constructors and leave -1 or Nothing in any field they could not
' decode. TIDInfo looks up names in two shared tables that are built when the type is first used,
' and addresses throughout are 16-bit words that are shifted left once to get bytes and twice to
' get hex-character positions.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Text

''' <summary>
''' A container type: it holds constants, one helper, and nested enums and classes, and keeps no
''' instance state. DebuggerNonUserCode makes the debugger step over its code.
''' </summary>
<DebuggerNonUserCode()>
Public Class Gen2
#Region "Static Members"
    ''' <summary>
    ''' The protocol-control word before the EPC is two bytes. EPCInfo needs at least this many
    ''' bytes before it reads the length field, and GetPCEPCByteLength adds it to the body size.
    ''' </summary>
    Public Const PC_BYTE_LENGTH As Integer = 2
    Public Const EPC_MAX_BYTE_LENGTH As Integer = 62
    ''' <summary>
    ''' TIDInfo decodes a TID bank only when it has at least these four bytes: the class byte plus
    ''' three bytes that hold either the designer and model numbers or, for the ISO class, the
    ''' manufacturer ID.
    ''' </summary>
    Public Const TID_BYTE_LENGTH As Integer = 4
    ''' <summary>
    ''' The XTID header is read from bytes 4 and 5, so a TID must hold 4 + 2 = 6 bytes before the
    ''' header is examined, and XTID serial parsing starts at byte offset 6.
    ''' </summary>
    Public Const XTID_HEADER_BYTE_LENGTH As Integer = 2
    ''' <summary>
    ''' For the ISO/IEC 7816-6 class, TIDInfo requires 2 + 6 = 8 bytes before it accepts a serial
    ''' number. The smallest nonzero XTID serial setting (n = 1) also gives 3 words, or 6 bytes.
    ''' </summary>
    Public Const XTID_SERIAL_NUMBER_MIN_BYTE_LENGTH As Integer = 6
    ''' <summary>
    ''' Matches the largest serial length that the XTID parser can compute: a 3-bit field of 7 gives
    ''' 7 + 2 = 9 words, which is 18 bytes.
    ''' </summary>
    Public Const XTID_SERIAL_NUMBER_MAX_BYTE_LENGTH As Integer = 18
    ''' <summary>
    ''' Equals the 4 fixed TID bytes plus the 2 header bytes plus the largest serial number of 18
    ''' bytes.
    ''' </summary>
    Public Const TID_WITH_XTID_MAX_BYTE_LENGTH As Integer = 24
    Public Const NON_XTID_UID_MAX_BYTE_LENGTH As Integer = 8
    ''' <summary>
    ''' Equals the 4 fixed TID bytes plus the 8-byte non-XTID unique ID declared above.
    ''' </summary>
    Public Const TID_WITH_NON_XTID_MAX_BYTE_LENGTH As Integer = 12
    ''' <summary>
    ''' Each password is two words in the Reserved bank. The kill password therefore spans words
    ''' 0-1, and the access password, which starts at word 2, spans words 2-3. MemBankRanges uses
    ''' these values for its lookups.
    ''' </summary>
    Public Const PASSWORD_WORD_LENGTH As Integer = 2
    Public Const KILL_PASSWORD_WORD_ADDRESS As Integer = 0
    Public Const ACCESS_PASSWORD_WORD_ADDRESS As Integer = 2
    Public Const NO_PASSWORD As String = "00000000"
    ''' <summary>
    ''' MemBankRanges returns this mask in place of a password that is locked and was not read. Its
    ''' eight characters match the width of a two-word password written in hex (2 words × 4 digits).
    ''' </summary>
    Public Const LOCKED_PASSWORD As String = "********"
    ''' <summary>
    ''' UntraceableInfo stores this value as the new EPC length whenever the caller asks for more
    ''' than 31 words.
    ''' </summary>
    Public Const UNTRACEABLE_NEW_EPC_LENGTH_UNCHANGED As Byte = &HFF

#End Region

    ''' <summary>
    ''' Takes the first PC byte, whose top five bits are the EPC length in words, and returns the
    ''' combined PC and EPC size in bytes. Masking with F8 keeps those five bits. Shifting right by
    ''' 2 instead of 3 extracts the word count and doubles it in one step. Example: 0x30 &gt;&gt; 2
    ''' = 12 body bytes, plus 2 PC bytes gives 14.
    ''' </summary>
    Friend Shared Function GetPCEPCByteLength(ByVal bPCHighByte As Byte) As Integer
        Return PC_BYTE_LENGTH + ((bPCHighByte And &HF8) >> 2)
    End Function

#Region "Selects Members"
#Region "Enums"
    ''' <summary>
    ''' Values 0-3 equal the first four SelectTagSession values, which lets SelectTagInfo cast a
    ''' Session directly to SelectTagSession.
    ''' </summary>
    Public Enum Session As Byte
        S0 = &H0
        S1
        S2
        S3
    End Enum
    Public Enum QueryTarget As Byte
        A = &H0
        B
    End Enum 'Query: Target
    ''' <summary>
    ''' UnSel and Sel have the same values as QueryTarget A and B, so SelectTagInfo converts between
    ''' the two enums by casting. Inventoried_flag_for_Session_S0 reuses value 0, so it converts to
    ''' target A just as UnSel does.
    ''' </summary>
    Public Enum QuerySelectFlag As Byte
        UnSel = &H0
        Sel
        Inventoried_flag_for_Session_S0 = &H0 'Select target 000
    End Enum 'Query: SELFlag
    ''' <summary>
    ''' S0-S3 line up with Session. SL (value 4) is set by the SelectTagInfo constructors that take
    ''' a select flag or only masks.
    ''' </summary>
    Public Enum SelectTagSession As Byte
        S0 = &H0
        S1
        S2
        S3
        SL
    End Enum
    ''' <summary>
    ''' Values 0-7 follow declaration order. SelectTagInfo's mask-list constructor gives the first
    ''' mask value 0 and every later mask Not_Match_To_NSL_B, which is value 2.
    ''' </summary>
    Public Enum SelectTagAction As Byte
        ' Match: Include tag in population
        ' Not Match: Exclude tag from population
        Match_To_SL_A_Else_To_NSL_B = &H0
        Match_To_SL_A
        Not_Match_To_NSL_B
        Match_Negage_SL_A_B

        Match_To_NSL_B_Else_To_SL_A
        Match_To_NSL_B
        Not_Match_To_SL_A
        Not_Match_Negage_SL_A_B
    End Enum
#End Region

#Region "SelectMemBankData Class"
    ''' <summary>
    ''' Holds one select mask: the bank to match, the start position in bits, the number of bits
    ''' covered, and the mask bytes. The protected constructor with an Integer length fills in
    ''' defaults for a negative start or length. The public constructor with a Byte length stores
    ''' its arguments exactly as given.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("MemBank: {MemBank}, StartBit: {MaskStartBit}, BitLength: {MaskBitLength}")>
    Public Class SelectMemBankData
        '         -------------------------------------------------------------------------
        Protected Sub New(ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal iMaskBitLength As Integer, ByVal bMaskDatas As Byte())
            '         -------------------------------------------------------------------------
            Me.MemBank = bMemBank
            ' A negative start bit means "use the default": 0 for every bank except EPC, where the
            ' mask starts at bit 0x10 (16), one word into the bank.
            If (0 > iMaskStartBit) Then
                iMaskStartBit = 0
                Select Case bMemBank
                    Case MemBank.EPC
                        iMaskStartBit = &H10
                End Select
            End If
            Me.MaskStartBit = iMaskStartBit
            ' A negative length is derived from the data at eight bits per byte, and stays 0 when
            ' there is no data. Example: 4 mask bytes give 32 bits.
            If 0 > iMaskBitLength Then
                iMaskBitLength = 0
                If bMaskDatas IsNot Nothing Then
                    iMaskBitLength = bMaskDatas.Length << 3
                    ' MaskBitLength is a Byte, so a derived length over 255 is capped. The data is
                    ' cut to its first 32 (0x20) bytes and the length is set to 255. Example: 40
                    ' bytes give 320 bits, so the data is trimmed to 32 bytes with length 255.
                    ' ReDim Preserve builds a new array, so the caller's array keeps its own size.
                    If 255 < iMaskBitLength Then
                        iMaskBitLength = &H20
                        ReDim Preserve bMaskDatas(iMaskBitLength - 1)
                        iMaskBitLength = &HFF
                    End If
                End If
            End If
            ' Masking with FF keeps CByte from overflowing. A nonnegative length above 255 passed
            ' in directly is stored modulo 256, so 300 becomes 44.
            Me.MaskBitLength = CByte(iMaskBitLength And &HFF)
            Me.MaskDatas = bMaskDatas
        End Sub
        '         -------------------------------------------------------------------------
        Protected Sub New(ByVal oMemBankData As SelectMemBankData)
            '         -------------------------------------------------------------------------
            Me.New(oMemBankData.MemBank, oMemBankData.MaskStartBit, oMemBankData.MaskBitLength, oMemBankData.MaskDatas)
        End Sub
        '         -------------------------------------------------------------------------
        Public Sub New(ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskBitLength As Byte, ByVal bMaskDatas As Byte())
            '         -------------------------------------------------------------------------
            Me.MemBank = bMemBank
            ' No defaults are applied here, so a negative start bit is stored as is. The protected
            ' copy constructor passes a Byte length, so its call resolves to this overload and
            ' copies the source's settled values unchanged.
            Me.MaskStartBit = iMaskStartBit
            Me.MaskBitLength = bMaskBitLength
            Me.MaskDatas = bMaskDatas
        End Sub
        '         -------------------------------------------------------------------------
        Public Sub New(ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskDatas As Byte())
            ' The -1 literal is an Integer and cannot be a Byte, so this call resolves to the
            ' protected constructor, which derives the bit length from the mask data.
            Me.New(bMemBank, iMaskStartBit, -1, bMaskDatas)
            '         -------------------------------------------------------------------------
        End Sub
        '         -------------------------------------------------------------------------
        Public Sub New(ByVal bMemBank As MemBank, ByVal bMaskDatas As Byte())
            ' Both -1 values select the defaulting constructor: the start bit becomes 0 (or 16 for
            ' EPC) and the length comes from the data.
            Me.New(bMemBank, -1, -1, bMaskDatas)
            '         -------------------------------------------------------------------------
        End Sub

        ''' <summary>
        ''' The fields are read-only, but MaskDatas refers to the array that was passed in (or to
        ''' its trimmed copy). Changing that array's bytes later therefore changes this mask.
        ''' </summary>
        Public ReadOnly MemBank As MemBank
        Public ReadOnly MaskStartBit As Integer
        Public ReadOnly MaskBitLength As Byte
        Public ReadOnly MaskDatas As Byte()
    End Class
    ''' <summary>
    ''' Adds the Select action that says how matching and non-matching tags have their flags
    ''' changed. Each constructor mirrors a SelectMemBankData constructor, so the same defaulting
    ''' rules apply.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("Action: {Action}, MemBank: {MemBank}, StartBit: {MaskStartBit}, BitLength: {MaskBitLength}")>
    Public Class SelectMemBankInfo
        Inherits SelectMemBankData

        '         -------------------------------------------------------------
        Public Sub New(ByVal bAction As SelectTagAction, ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskBitLength As Byte, ByVal bMaskDatas As Byte())
            '         -------------------------------------------------------------
            MyBase.New(bMemBank, iMaskStartBit, bMaskBitLength, bMaskDatas)
            Me.Action = bAction
        End Sub
        '         -------------------------------------------------------------
        Public Sub New(ByVal bAction As SelectTagAction, ByVal bMemBank As MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskDatas As Byte())
            MyBase.New(bMemBank, iMaskStartBit, -1, bMaskDatas)
            Me.Action = bAction
            '         -------------------------------------------------------------
        End Sub
        '         -------------------------------------------------------------
        Public Sub New(ByVal bAction As SelectTagAction, ByVal bMemBank As MemBank, ByVal bMaskDatas As Byte())
            MyBase.New(bMemBank, -1, -1, bMaskDatas)
            Me.Action = bAction
            '         -------------------------------------------------------------
        End Sub
        '         -------------------------------------------------------------
        Public Sub New(ByVal bAction As SelectTagAction, ByVal oMemBankData As SelectMemBankData)
            '         -------------------------------------------------------------
            MyBase.New(oMemBankData)
            ' Wrapping an existing mask copies its bank, start, length and data reference
            ' unchanged. This lets one SelectMemBankData be reused under several actions.
            Me.Action = bAction
        End Sub
        '         -------------------------------------------------------------

        Public ReadOnly Action As SelectTagAction
    End Class
    ''' <summary>
    ''' Groups the masks of one select round with the session flag they act on and the query target.
    ''' The DebuggerDisplay text refers to the field Sesstion by that exact spelling, so renaming
    ''' the field breaks the debugger display.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("Sesstion: {Sesstion}, Target: {Target}, Count: {MemBanks.Length}")>
    Public Class SelectTagInfo
        '         -------------------------------------------------------------
        Public Sub New(ByVal bSesstion As Session, ByVal bTarget As QueryTarget, ByVal ParamArray oMemBanks As SelectMemBankInfo())
            '         -------------------------------------------------------------
            Me.Sesstion = CType(bSesstion, SelectTagSession)
            ' The constructor that takes a session casts Session 0-3 to the matching
            ' SelectTagSession. The SL session can only come from the other constructors.
            Me.Target = bTarget
            Me.MemBanks = oMemBanks
        End Sub
        '         -------------------------------------------------------------
        Public Sub New(ByVal bTarget As QuerySelectFlag, ByVal ParamArray oMemBanks As SelectMemBankInfo())
            '         -------------------------------------------------------------
            Me.Sesstion = SelectTagSession.SL
            ' With a select flag the session is SL, and the flag's value becomes the target: UnSel
            ' gives A and Sel gives B.
            Me.Target = CType(bTarget, QueryTarget)
            Me.MemBanks = oMemBanks
        End Sub
        '         -------------------------------------------------------------
        Public Sub New(ByVal ParamArray oMemBanks As SelectMemBankData())
            '         -------------------------------------------------------------
            Me.Sesstion = SelectTagSession.SL
            ' A mask list on its own defaults to target B with session SL.
            Me.Target = QueryTarget.B
            Me.MemBanks = Nothing
            ' Passing Nothing leaves MemBanks as Nothing. Calling with no arguments gives an empty
            ' ParamArray, and ReDim to index -1 then makes MemBanks an empty array.
            If oMemBanks IsNot Nothing Then
                Dim iMemBanks As Integer
                Dim bAction As SelectTagAction
                iMemBanks = oMemBanks.Length
                ReDim Me.MemBanks(iMemBanks - 1)
                ' The first mask gets action 0 and each later mask gets Not_Match_To_NSL_B.
                ' Example: three masks receive actions 0, 2 and 2, in that order.
                bAction = SelectTagAction.Match_To_SL_A_Else_To_NSL_B
                For i As Integer = 0 To iMemBanks - 1
                    Me.MemBanks(i) = New SelectMemBankInfo(bAction, oMemBanks(i))
                    bAction = SelectTagAction.Not_Match_To_NSL_B
                Next
            End If
        End Sub
        '         -------------------------------------------------------------
        Public Sub New(ByVal oMemBankList As List(Of SelectMemBankData))
            '         -------------------------------------------------------------
            Me.New(oMemBankList.ToArray())
        End Sub
        '         -------------------------------------------------------------
        Public Sub New(ByVal bMemBank As MemBank, ByVal bMaskDatas As Byte())
            '         -------------------------------------------------------------
            Me.New(New SelectMemBankData() _
                       {
                           New SelectMemBankData(bMemBank, bMaskDatas)
                       })
        End Sub
        '         -------------------------------------------------------------
        Public ReadOnly Property SelectFlag As QuerySelectFlag
            '         -------------------------------------------------------------
            Get
                ' Reverses the cast made in the flag constructor, so target A reads back as UnSel
                ' and B as Sel, whichever constructor built the object.
                Return CType(Target, QuerySelectFlag)
            End Get
        End Property
        '         -------------------------------------------------------------

        Public ReadOnly Sesstion As SelectTagSession
        Public ReadOnly Target As QueryTarget
        ''' <summary>
        ''' Every element is a SelectMemBankInfo, even when the object was built from plain
        ''' SelectMemBankData, because the mask-list constructor wraps each mask with an action.
        ''' </summary>
        Public ReadOnly MemBanks As SelectMemBankInfo()
    End Class
#End Region
#End Region

#Region "Access Mem Bank Members"
#Region "Enums"
    ''' <summary>
    ''' Values 0-3 are the four bank numbers. MemBankRanges indexes its four ranges by them, and
    ''' LockMemBank reuses the same values before adding its password entries.
    ''' </summary>
    Public Enum MemBank As Byte
        Reserved = &H0
        EPC
        TID
        User
    End Enum
    ''' <summary>
    ''' Adds KillPassword (4) and AccessPassword (5) after the four banks, so only values 0-3 have a
    ''' matching MemBank name.
    ''' </summary>
    Public Enum LockMemBank As Byte
        Reserved = &H0
        EPC
        TID
        User
        KillPassword
        AccessPassword
    End Enum
    Public Enum LockAction As Byte
        Unlock = &H0
        Lock
        PermaUnlock
        PermaLock
    End Enum
#End Region

#Region "LockTagInfo Class"
    ''' <summary>
    ''' Pairs one lockable area with the lock action for it. Neither value is checked.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("MemBank: {MemBank}, LockAction: {LockAction}")>
    Public Class LockTagInfo

        '         -------------------------------------------------------------
        Public Sub New(ByVal bMemBank As LockMemBank, ByVal bLockAction As LockAction)
            '         -------------------------------------------------------------
            Me.MemBank = bMemBank
            Me.LockAction = bLockAction
        End Sub
        '         -------------------------------------------------------------

        Public ReadOnly MemBank As LockMemBank
        Public ReadOnly LockAction As LockAction
    End Class
#End Region

#Region "MemBankDataInfo Class"
    ''' <summary>
    ''' Describes a span of bank memory in 16-bit words. MemBankRange keeps lists of these spans for
    ''' readable, locked and failed memory. ToHexString turns a span into hex-character positions by
    ''' doubling ByteAddress once more.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("Address: {WordAddress}, Length: {WordLength}")>
    Public Class MemBankDataInfo

        '         -------------------------------------------------------------
        Public Sub New(ByVal iWordAddress As Integer, ByVal iWordLength As Integer)
            '         -------------------------------------------------------------
            Me.WordAddress = iWordAddress
            Me.WordLength = iWordLength
        End Sub
        '         -------------------------------------------------------------
        Public ReadOnly Property ByteAddress As Integer
            '         -------------------------------------------------------------
            Get
                ' Converts words to bytes, so word 3 starts at byte 6.
                Return WordAddress << 1
            End Get
        End Property
        '         -------------------------------------------------------------
        Public ReadOnly Property ByteLength As Integer
            '         -------------------------------------------------------------
            Get
                Return WordLength << 1
            End Get
        End Property
        '         -------------------------------------------------------------

        Public ReadOnly WordAddress As Integer
        Public ReadOnly WordLength As Integer
    End Class
#End Region

#Region "MemBankData Classes"
    ''' <summary>
    ''' A typed wrapper that lets a result be built with another Byte-based enum in place of
    ''' MemBank. The value is boxed, converted to Byte and cast to MemBank, so MemBankType must
    ''' convert to Byte. The Shadows property converts back through Object when it is read.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")>
    Public Class MemBankData(Of MemBankType As Structure)
        Inherits MemBankData

        Public Sub New(ByVal bMemBank As MemBankType, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas As Byte(), ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)
            ' Uses the base constructor that marks the data as valid.
            MyBase.New(CType(CByte(CObj(bMemBank)), MemBank), iStartWordAddress, iWordLength, bBankDatas, bIsLocked, bIsEndOfMemBank)
        End Sub
        Public Sub New(ByVal bMemBank As MemBankType, ByVal bIsValid As Boolean, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas As Byte(), ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)
            MyBase.New(CType(CByte(CObj(bMemBank)), MemBank), bIsValid, iStartWordAddress, iWordLength, bBankDatas, bIsLocked, bIsEndOfMemBank)
        End Sub
        Public ReadOnly Shadows Property MemBank As MemBankType
            Get
                ' Because Shadows hides the base member rather than overriding it, code that reads
                ' through a MemBankData reference gets the base MemBank field, not this typed
                ' view.
                Return CType(CObj(MyBase.MemBank), MemBankType)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds the result of one bank access: the bank, start word, word count and data bytes, plus
    ''' flags for validity, lock state and reaching the end of the bank. TagMemBankList collects
    ''' these results and filters them.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")>
    Public Class MemBankData

        Protected Sub New(ByVal bMemBank As MemBank, ByVal bIsValid As Boolean, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas As Byte(), ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)
            ' A word length of 0 with data present means "derive the length from the data".
            ' Example: 8 bytes give 4 words, and 7 bytes are first trimmed to 6 and then give 3
            ' words. With no data the length stays 0. A nonzero length is kept even when the data
            ' holds a different amount.
            If iWordLength = 0 AndAlso bBankDatas IsNot Nothing Then
                iWordLength = bBankDatas.Length
                ' An odd byte count cannot fill a whole word, so the last byte is dropped. ReDim
                ' Preserve makes a new, shorter array, so BankDatas then no longer refers to the
                ' caller's array.
                If (iWordLength And 1) = 1 Then
                    ReDim Preserve bBankDatas(bBankDatas.Length - 1 - 1)
                    iWordLength = bBankDatas.Length
                End If
                iWordLength >>= 1
            End If
            Me.MemBank = bMemBank
            Me.IsValid = bIsValid
            Me.StartWordAddress = iStartWordAddress
            Me.WordLength = iWordLength
            Me.BankDatas = bBankDatas
            Me.IsLocked = bIsLocked
            Me.IsEndOfMemBank = bIsEndOfMemBank
        End Sub

        ''' <summary>
        ''' A shortcut for results that are valid. The generic class's six-argument constructor
        ''' calls it.
        ''' </summary>
        Protected Sub New(ByVal bMemBank As MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas As Byte(), ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean)
            Me.New(bMemBank, True, iStartWordAddress, iWordLength, bBankDatas, bIsLocked, bIsEndOfMemBank)
        End Sub
        '         -------------------------------------------------------------
        Public Sub New(ByVal bMemBank As MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer)
            '         -------------------------------------------------------------
            Me.New(bMemBank, True, iStartWordAddress, iWordLength, Nothing, False, False)
        End Sub
        '         -------------------------------------------------------------
        Public Sub New(ByVal bMemBank As MemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas As Byte())
            ' Passing 0 as the word length makes the main constructor derive the length from the
            ' data.
            Me.New(bMemBank, True, iStartWordAddress, 0, bBankDatas, False, False)
        End Sub
        '         -------------------------------------------------------------
        Public ReadOnly Property StartByteAddress As Integer
            '         -------------------------------------------------------------
            Get
                ' Converts the start word to a start byte, so word 4 becomes byte 8.
                Return StartWordAddress << 1
            End Get
        End Property
        '         -------------------------------------------------------------
        Public ReadOnly Property ByteLength As Integer
            '         -------------------------------------------------------------
            Get
                Return WordLength << 1
            End Get
        End Property
        '         -------------------------------------------------------------

        Public ReadOnly MemBank As MemBank
        Public ReadOnly IsValid As Boolean
        Public ReadOnly StartWordAddress As Integer
        Public ReadOnly WordLength As Integer
        Public ReadOnly BankDatas As Byte()
        Public ReadOnly IsLocked As Boolean
        ''' <summary>
        ''' Taken as reported by the caller; nothing here checks it against the bank size.
        ''' </summary>
        Public ReadOnly IsEndOfMemBank As Boolean
    End Class

    ''' <summary>
    ''' Two independent tests make up these values. MemBankAndRange (1) adds the word-range test,
    ''' MemBankAndLockedOnly (2) adds the locked test, and value 3 applies both. FindMemBanks
    ''' matches the values by name in Select Case rather than testing bits.
    ''' </summary>
    Public Enum FindMemBankTypeConstants As Integer
        MemBankOnly = 0
        MemBankAndRange = 1
        MemBankAndLockedOnly = 2
        MemBankAndLockedAndRagne = 3
    End Enum

    ''' <summary>
    ''' A list of bank results for one tag. Its filter builds and returns a new list and leaves this
    ''' one unchanged.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("Count: {Count}")>
    Public Class TagMemBankList
        Inherits List(Of MemBankData)

        ''' <summary>
        ''' Shadows List.Item with a parameterless property that returns a new array on every call.
        ''' For that reason FindMemBanks reads elements through MyBase.Item.
        ''' </summary>
        Public Shadows ReadOnly Property Item As MemBankData()
            Get
                Return ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Returns the valid entries for one bank, optionally narrowed to locked entries and/or to
        ''' entries that touch a word range. An entry touches the range when its first or last word
        ''' lies within start to start + length - 1. Example: a query with start 2 and length 4
        ''' covers words 2-5. An entry at words 0-2 matches through its last word, while an entry
        ''' covering words 0-9 matches through neither end and is left out.
        ''' </summary>
        Public Function FindMemBanks(ByVal iFindType As FindMemBankTypeConstants,
                                ByVal bMemBank As MemBank,
                                ByVal iStartWordAdress As Integer,
                                ByVal iWordLength As Integer) As TagMemBankList
            Dim iEndWordAddress As Integer
            Dim bIsPositive As Boolean

            FindMemBanks = New TagMemBankList
            ' The end word is used only by the two range-testing find types. The other types
            ' ignore both range arguments.
            iEndWordAddress = iStartWordAdress + iWordLength - 1

            For i As Integer = 0 To Count - 1
                bIsPositive = False
                With MyBase.Item(i)
                    ' Invalid entries and entries for other banks are never returned, whatever the
                    ' find type.
                    If .IsValid AndAlso .MemBank = bMemBank Then
                        bIsPositive = True
                        Select Case iFindType
                            ' The locked test runs before the range test, so an unlocked entry is
                            ' rejected without its addresses being checked.
                            Case FindMemBankTypeConstants.MemBankAndLockedOnly, FindMemBankTypeConstants.MemBankAndLockedAndRagne
                                bIsPositive = .IsLocked
                        End Select
                        If bIsPositive Then
                            Select Case iFindType
                                Case FindMemBankTypeConstants.MemBankAndRange, FindMemBankTypeConstants.MemBankAndLockedAndRagne
                                    ' An empty Case body counts as a hit, because bIsPositive is
                                    ' still True when control leaves the Select. The inner Case
                                    ' Else clears it only when neither the start word nor the end
                                    ' word falls inside the range.
                                    Select Case .StartWordAddress
                                        Case iStartWordAdress To iEndWordAddress
                                        Case Else
                                            Select Case .StartWordAddress + .WordLength - 1
                                                Case iStartWordAdress To iEndWordAddress
                                                Case Else
                                                    bIsPositive = False
                                            End Select
                                    End Select
                            End Select
                        End If
                    End If
                End With
                If bIsPositive Then
                    FindMemBanks.Add(MyBase.Item(i))
                End If
            Next
        End Function
    End Class

#End Region

#Region "MemBankRange Classes"
    ''' <summary>
    ''' Holds one bank as read from its first word, with a readable window from FirstWordAddress to
    ''' LastWordAddress and three span lists: readable, locked and failed. BankDatas is indexed from
    ''' the start of the bank, so word n occupies bytes 2n and 2n+1. ToHexString masks words that
    ''' were not read or are locked, and IsValidInRange reports whether a window is free of failed
    ''' spans.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("IsValid: {IsValid}, Length: {BankDatas.Length}, Data: {ToHexString()}")>
    Public Class MemBankRange
        '         -------------------------------------------------------------------------
        Public Sub New(ByVal bMemBank As MemBank,
                       ByVal bIsValid As Boolean,
                       ByVal iFirstWordAddress As Integer,
                       ByVal iLastWordAddress As Integer,
                       ByVal oVaildDataList As List(Of MemBankDataInfo),
                       ByVal oLockedList As List(Of MemBankDataInfo),
                       ByVal oInvaildDataList As List(Of MemBankDataInfo),
                       ByVal bBankDatas As Byte())
            '         -------------------------------------------------------------------------
            Me.MemBank = bMemBank
            Me.IsValid = bIsValid
            Me.FirstWordAddress = iFirstWordAddress
            Me.LastWordAddress = iLastWordAddress
            Me.VaildDataList = oVaildDataList
            Me.LockedList = oLockedList
            Me.InvaildDataList = oInvaildDataList
            Me.BankDatas = bBankDatas
        End Sub
        '         -------------------------------------------------------------------------
        Public ReadOnly Property BankDataByteLength As Integer
            '         -------------------------------------------------------------------------
            Get
                ' Returns 0 when there is no data, so callers such as GetMemBankHexData can
                ' compare lengths without a null check.
                Dim iByteLength As Integer

                iByteLength = 0
                If BankDatas IsNot Nothing Then
                    iByteLength = BankDatas.Length
                End If
                Return iByteLength
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property BankDataWordLength As Integer
            '         -------------------------------------------------------------------------
            Get
                ' Rounds up, so 5 bytes count as 3 words.
                Return (BankDataByteLength + 1) >> 1
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property RangeBankData As Byte()
            '         -------------------------------------------------------------------------
            Get
                Dim bDatas As Byte()
                Dim iLength As Integer
                Dim iAddress As Integer

                bDatas = Nothing
                ' Copies the window's bytes out of BankDatas, starting at FirstWordAddress × 2.
                ' Example: a window of words 2-5 is 4 words, so 8 bytes are copied starting at
                ' byte 4. An empty window returns Nothing. BankDatas must reach the end of the
                ' window, or Array.Copy throws.
                iLength = RangeByteLength
                If iLength > 0 Then
                    ReDim bDatas(iLength - 1)
                    iAddress = FirstWordAddress << 1
                    Array.Copy(BankDatas, iAddress, bDatas, 0, iLength)
                End If
                Return bDatas
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property RangeWordLength As Integer
            '         -------------------------------------------------------------------------
            Get
                Dim iLength As Integer = 0

                If BankDatas IsNot Nothing Then
                    ' A window whose last word is before its first word, such as first 4 and last
                    ' 3, has length 0. So does any range with no data.
                    If (LastWordAddress >= FirstWordAddress) Then
                        iLength = LastWordAddress - FirstWordAddress + 1
                    End If
                End If
                Return iLength
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property RangeByteLength As Integer
            '         -------------------------------------------------------------------------
            Get
                Return RangeWordLength << 1
            End Get
        End Property

        '         -------------------------------------------------------------------------
        Public Shadows Function ToHexString() As String
            ' Uses the default masks, '?' for words that were not read and '*' for locked words,
            ' and covers the whole bank.
            Return ToHexString(0, -1, "?"c, "*"c)
        End Function

        '         -------------------------------------------------------------------------
        Public Shadows Function ToHexString(ByVal bIsHexStaringOnly As Boolean) As String
            '         -------------------------------------------------------------------------
            Dim sAscHex As String

            sAscHex = Nothing
            If BankDatas IsNot Nothing Then
                If bIsHexStaringOnly Then

                    ' Raw mode ignores the span lists and writes every byte as two hex digits,
                    ' including bytes that were never read.
                    sAscHex = BitConverter.ToString(BankDatas).Replace("-", "")
                Else
                    ' False gives the masked form with the default '?' and '*' characters.
                    sAscHex = ToHexString()
                End If
            End If

            Return sAscHex
        End Function
        '         -------------------------------------------------------------------------
        Public Shadows Function ToHexString(ByVal cUnreadChar As Char, _
                                            ByVal cLockChar As Char) As String
            '         -------------------------------------------------------------------------
            Return ToHexString(0, -1, cUnreadChar, cLockChar)
        End Function
        '         -------------------------------------------------------------------------
        Public Shadows Function ToHexString(ByVal iWordOffset As Integer, _
                                            ByVal iWordLength As Integer) As String
            '         -------------------------------------------------------------------------
            Return ToHexString(iWordOffset, iWordLength, "?"c, "*"c)
        End Function

        '         -------------------------------------------------------------------------
        Public Shadows Function ToHexString(ByVal iWordOffset As Integer, _
                                            ByVal iWordLength As Integer, _
                                            ByVal cUnreadChar As Char, _
                                            ByVal cLockChar As Char) As String
            '         -------------------------------------------------------------------------
            Dim bDatas As Byte()
            Dim bHexDatas As Byte()
            Dim szHex As String
            Dim bUnread As Byte
            Dim bLock As Byte
            Dim iAddress As Integer
            Dim iLength As Integer
            '         -------------------------------------------------------------
            Dim i As Integer
            Dim oDataInfo As MemBankDataInfo

            ToHexString = Nothing
            If BankDatas IsNot Nothing Then
                ' Only the low byte of each mask character's code is kept, because the result is
                ' built as a byte buffer and decoded back to text.
                bUnread = CByte(Asc(cUnreadChar) And &HFF)
                bLock = CByte(Asc(cLockChar) And &HFF)
                ' Builds the full hex text, two characters per data byte, as a byte array. A
                ' second buffer of the same length is filled with the unread character. The spans
                ' then copy real digits into it or overwrite digits with the lock character.
                szHex = BitConverter.ToString(BankDatas).Replace("-", "")
                bDatas = Text.Encoding.Default.GetBytes(szHex)
                ReDim bHexDatas(bDatas.Length - 1)
                For i = 0 To bHexDatas.Length - 1
                    bHexDatas(i) = bUnread
                Next
                szHex = Nothing
                ' VaildDataList and LockedList must not be Nothing when BankDatas is set, because
                ' For Each over Nothing throws.
                For Each oDataInfo In VaildDataList
                    With oDataInfo
                        ' A span's word address becomes a character position by multiplying by 4:
                        ' ByteAddress doubles the word address and the shift doubles it again.
                        ' Example: a readable span at word 2 with length 2 copies characters 8-15.
                        ' Spans must lie inside BankDatas, or Array.Copy throws.
                        iAddress = .ByteAddress << 1
                        iLength = .ByteLength << 1
                        Array.Copy(bDatas, iAddress, bHexDatas, iAddress, iLength)
                    End With
                Next
                ' Locked spans are applied after readable ones, so a word that appears in both
                ' lists shows the lock character.
                For Each oDataInfo In LockedList
                    With oDataInfo
                        iAddress = .ByteAddress << 1
                        iLength = .ByteLength << 1
                        For i = iAddress To iAddress + iLength - 1
                            bHexDatas(i) = bLock
                        Next
                    End With
                Next

                ' The requested window is also scaled by 4 into characters. Example: offset 1 and
                ' length 2 return characters 4-11.
                iAddress = iWordOffset << 2
                ' A length of 0 or less means "to the end of the data".
                If iWordLength > 0 Then
                    iLength = iWordLength << 2
                Else
                    iLength = bHexDatas.Length
                End If
                ' A request that runs past the end is shortened to what remains. A request that
                ' starts past the end leaves a length of 0 or less, and the result is Nothing.
                If iAddress + iLength > bHexDatas.Length Then
                    iLength = bHexDatas.Length - iAddress
                End If
                If 0 < iLength AndAlso iAddress + iLength <= bHexDatas.Length Then
                    ToHexString = Text.Encoding.Default.GetString(bHexDatas, iAddress, iLength)
                End If
                bHexDatas = Nothing
                bDatas = Nothing
            End If
            Return ToHexString
        End Function
        '         -------------------------------------------------------------------------
        Public ReadOnly Property IsValidInRange(ByVal iWordOffset As Integer, ByVal iWordLength As Integer) As Boolean
            Get
                Dim bIsValidInRange As Boolean
                Dim iWordEndAddress As Integer
                '         -------------------------------------------------------------
                Dim iAddress As Integer
                Dim iEndAddress As Integer
                Dim oDataInfo As MemBankDataInfo

                ' Returns False at once for an invalid bank. Otherwise the window needs a positive
                ' length and both ends inside FirstWordAddress..LastWordAddress, and no failed
                ' span may start or end inside it.
                bIsValidInRange = IsValid
                If bIsValidInRange Then
                    bIsValidInRange = False
                    iWordEndAddress = iWordOffset + iWordLength - 1
                    If iWordLength > 0 Then
                        With Me
                            Select Case iWordOffset
                                Case .FirstWordAddress To .LastWordAddress
                                    Select Case iWordEndAddress
                                        Case .FirstWordAddress To .LastWordAddress
                                            bIsValidInRange = True
                                    End Select
                            End Select
                            If bIsValidInRange Then
                                ' Example: for a window of words 4-7, a failed span at words 6-9
                                ' starts inside the window, so the result is False. A failed span
                                ' at words 2-3 misses both tests and the scan continues.
                                For Each oDataInfo In .InvaildDataList
                                    With oDataInfo
                                        iAddress = .WordAddress
                                        Select Case iAddress
                                            Case iWordOffset To iWordEndAddress
                                                bIsValidInRange = False
                                                Exit For
                                        End Select
                                        iEndAddress = .WordAddress + .WordLength - 1
                                        Select Case iEndAddress
                                            Case iWordOffset To iWordEndAddress
                                                bIsValidInRange = False
                                                Exit For
                                        End Select
                                        ' The early exit depends on InvaildDataList being in
                                        ' ascending address order. Entries after the first span
                                        ' that starts at or beyond the window's last word are not
                                        ' examined.
                                        If .WordAddress >= iWordEndAddress Then
                                            Exit For
                                        End If
                                    End With
                                Next
                            End If
                        End With
                    End If
                End If
                Return bIsValidInRange
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property IsValidInRange As Boolean
            '         -------------------------------------------------------------------------
            Get
                ' Checks the whole window. When LastWordAddress is below FirstWordAddress the
                ' length is 0 or less, so the result is False.
                Return Me.IsValidInRange(FirstWordAddress, LastWordAddress - FirstWordAddress + 1)
            End Get
        End Property
        '         -------------------------------------------------------------------------

        Public ReadOnly MemBank As MemBank
        Public ReadOnly IsValid As Boolean
        Public ReadOnly FirstWordAddress As Integer
        Public ReadOnly LastWordAddress As Integer
        ''' <summary>
        ''' Spans of words read successfully. ToHexString copies real digits only for these spans.
        ''' </summary>
        Public ReadOnly VaildDataList As List(Of MemBankDataInfo)
        ''' <summary>
        ''' Spans reported as locked. ToHexString shows them with the lock character, and the
        ''' password-lock properties of MemBankRanges search them.
        ''' </summary>
        Public ReadOnly LockedList As List(Of MemBankDataInfo)
        ''' <summary>
        ''' Spans that failed to read. Only IsValidInRange looks at them.
        ''' </summary>
        Public ReadOnly InvaildDataList As List(Of MemBankDataInfo)
        Public ReadOnly BankDatas As Byte()

    End Class
    ''' <summary>
    ''' Adds the word address and code of the first failure. The shorter constructor records -1 and
    ''' SUCCESS, meaning no failure.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("WordAddress: {FirstErrorWordAddress}, Error: {FirstErrorCode}, Length: {BankDatas.Length}, Data: {ToHexString()}")>
    Public Class MemBankRangeWithError
        Inherits MemBankRange
        '         -------------------------------------------------------------------------
        Public Sub New(ByVal bMemBank As MemBank,
                       ByVal bIsValid As Boolean,
                       ByVal iFirstWordAddress As Integer,
                       ByVal iLastWordAddress As Integer,
                       ByVal oVaildDataList As List(Of MemBankDataInfo),
                       ByVal oLockedList As List(Of MemBankDataInfo),
                       ByVal oInvaildDataList As List(Of MemBankDataInfo),
                       ByVal bBankDatas As Byte(),
                       ByVal iFirstErrorWordAddress As Integer,
                       ByVal iFirstErrorCode As UM800L.UM800LErrorCode)
            '         -------------------------------------------------------------------------
            MyBase.New(bMemBank, bIsValid, iFirstWordAddress, iLastWordAddress, oVaildDataList, oLockedList, oInvaildDataList, bBankDatas)
            Me.FirstErrorWordAddress = iFirstErrorWordAddress
            Me.FirstErrorCode = iFirstErrorCode

        End Sub
        Public Sub New(ByVal bMemBank As MemBank,
                       ByVal bIsValid As Boolean,
                       ByVal iFirstWordAddress As Integer,
                       ByVal iLastWordAddress As Integer,
                       ByVal oVaildDataList As List(Of MemBankDataInfo),
                       ByVal oLockedList As List(Of MemBankDataInfo),
                       ByVal oInvaildDataList As List(Of MemBankDataInfo),
                       ByVal bBankDatas As Byte())
            ' The pair -1 / SUCCESS is the "no error" value for this class.
            Me.New(bMemBank, bIsValid, iFirstWordAddress, iLastWordAddress, oVaildDataList, oLockedList, oInvaildDataList, bBankDatas, -1, UM800L.UM800LErrorCode.SUCCESS)
        End Sub
        '         -------------------------------------------------------------------------
        Public ReadOnly FirstErrorWordAddress As Integer
        Public ReadOnly FirstErrorCode As UM800L.UM800LErrorCode
    End Class
    ''' <summary>
    ''' Bundles the four bank ranges of one tag and derives the two passwords from the Reserved
    ''' bank. ToString uses each of the four ranges without a null check, so all four must be set
    ''' before ToString is called.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("{ToString("", "")}")>
    Public Class MemBankRanges
        '         -------------------------------------------------------------------------
        Public Sub New(ByVal oReserved As MemBankRange,
                       ByVal oEPC As MemBankRange,
                       ByVal oTID As MemBankRange,
                       ByVal oUser As MemBankRange)
            '         -------------------------------------------------------------------------
            Me.Reserved = oReserved
            Me.EPC = oEPC
            Me.TID = oTID
            Me.User = oUser
        End Sub
        '         -------------------------------------------------------------------------
        Public ReadOnly Property MemBanks As MemBankRange()
            '         -------------------------------------------------------------------------
            Get
                ' Returns the banks in the fixed order Reserved, EPC, TID, User, matching MemBank
                ' values 0-3. A new array is built on each call.
                Return New MemBankRange() {Reserved, EPC, TID, User}
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property MemBanks(ByVal bMemBank As MemBank) As MemBankRange
            '         -------------------------------------------------------------------------
            Get
                Dim oMemBank As MemBankRange

                oMemBank = Nothing
                ' Any value outside the four banks returns Nothing.
                Select Case bMemBank
                    Case MemBank.Reserved
                        oMemBank = Reserved
                    Case MemBank.EPC
                        oMemBank = EPC
                    Case MemBank.TID
                        oMemBank = TID
                    Case MemBank.User
                        oMemBank = User
                End Select
                Return oMemBank
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public Overloads Function ToString(ByVal szDelimiter As String) As String
            '         -------------------------------------------------------------------------
            Dim sdbTagRange As TextRecordBuilder

            sdbTagRange = New TextRecordBuilder(szDelimiter)

            ' A bank is printed only when it is valid. For Reserved the two passwords come first,
            ' each as hex digits, the lock mask, or Nothing.
            With Reserved
                If .IsValid Then
                    sdbTagRange.AppendNewField("Kill Password: ", KillPassword)
                    sdbTagRange.AppendNewField("Access Password: ", AccessPassword)
                    sdbTagRange.AppendNewField("Reserved Bank: ", .ToHexString())
                End If
            End With
            With EPC
                If .IsValid Then
                    sdbTagRange.AppendNewField("EPC Bank: ", .ToHexString())
                End If
            End With
            With TID
                If .IsValid Then
                    sdbTagRange.AppendNewField("TID Bank: ", .ToHexString())
                End If
            End With
            With User
                If .IsValid Then
                    sdbTagRange.AppendNewField("User Bank: ", .ToHexString())
                End If
            End With

            Return sdbTagRange.ToString()
        End Function
        '         -------------------------------------------------------------------------
        Public Overrides Function ToString() As String
            '         -------------------------------------------------------------------------
            Return ToString(Environment.NewLine)
        End Function

        '         -------------------------------------------------------------------------
        Public Function FindDataInfo(ByVal oInfoList As List(Of MemBankDataInfo),
                                     ByVal iStartWordAdress As Integer,
                                     ByVal iWordLength As Integer) As Integer
            '         -------------------------------------------------------------------------
            Dim iEndWordAddress As Integer
            Dim iEndAddress As Integer
            Dim iFindIndex As Integer
            '         -------------------------------------------------------------
            Dim i As Integer

            ' Returns the index of the first span that contains the query's first or last word, or
            ' -1 when none does. Example: with a span at words 0-3, the kill-password query (0, 2)
            ' matches through its start word. The access-password query (2, 2) also matches,
            ' because word 2 lies inside the span.
            iEndWordAddress = iStartWordAdress + iWordLength - 1
            iFindIndex = -1
            With oInfoList
                For i = 0 To .Count - 1
                    With .Item(i)
                        iEndAddress = .WordAddress + .WordLength - 1
                        Select Case iStartWordAdress
                            Case .WordAddress To iEndAddress
                                iFindIndex = i
                            Case Else
                                Select Case iEndWordAddress
                                    Case .WordAddress To iEndAddress
                                        iFindIndex = i
                                End Select
                        End Select
                    End With
                    ' Stops at the first hit, so when spans overlap the earliest one in the list
                    ' wins.
                    If iFindIndex <> -1 Then
                        Exit For
                    End If
                Next
            End With
            Return iFindIndex
        End Function
        '         -------------------------------------------------------------------------
        Public Function GetMemBankHexData(ByVal oMemBank As MemBankRange,
                                          ByVal iWordAdress As Integer,
                                          ByVal iWordLength As Integer) As String
            '         -------------------------------------------------------------------------
            Dim iAddress As Integer
            Dim iLength As Integer
            Dim sHexData As String

            sHexData = Nothing
            If oMemBank IsNot Nothing Then
                With oMemBank
                    ' Addresses count from the start of the bank's data. Example: words 2-3 read
                    ' bytes 4-7 and give eight hex digits. A request past the end of the data
                    ' returns Nothing instead of throwing.
                    iAddress = iWordAdress << 1
                    iLength = iWordLength << 1
                    If iAddress + iLength <= .BankDataByteLength Then
                        sHexData = BitConverter.ToString(.BankDatas, iAddress, iLength).Replace("-", "")
                    End If
                End With
            End If

            Return sHexData
        End Function
        '         -------------------------------------------------------------------------
        Public ReadOnly Property KillPasswordIsLocked As Boolean
            '         -------------------------------------------------------------------------
            Get
                Dim iFindIndex As Integer

                iFindIndex = -1
                ' Only a valid Reserved bank is searched; otherwise the result is False.
                If Reserved IsNot Nothing AndAlso Reserved.IsValid Then
                    iFindIndex = FindDataInfo(Reserved.LockedList, Gen2.KILL_PASSWORD_WORD_ADDRESS, Gen2.PASSWORD_WORD_LENGTH)
                End If
                Return (iFindIndex <> -1)
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property KillPassword As String
            '         -------------------------------------------------------------------------
            Get
                Dim iFindIndex As Integer
                Dim sPassword As String

                sPassword = Nothing
                iFindIndex = -1
                ' The result is chosen in this order: a readable span that touches words 0-1 gives
                ' their hex digits, otherwise a locked span gives LOCKED_PASSWORD, otherwise
                ' Nothing. GetMemBankHexData still reads words 0-1 and returns Nothing when the
                ' data is shorter than that.
                If Reserved IsNot Nothing Then
                    If Reserved.IsValid Then
                        iFindIndex = FindDataInfo(Reserved.VaildDataList, Gen2.KILL_PASSWORD_WORD_ADDRESS, Gen2.PASSWORD_WORD_LENGTH)
                    End If
                    If iFindIndex <> -1 Then
                        With Reserved.VaildDataList(iFindIndex)
                            sPassword = GetMemBankHexData(Reserved, Gen2.KILL_PASSWORD_WORD_ADDRESS, Gen2.PASSWORD_WORD_LENGTH)
                        End With
                    Else
                        If KillPasswordIsLocked Then
                            sPassword = Gen2.LOCKED_PASSWORD
                        End If
                    End If
                End If
                Return sPassword
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property AccessPasswordIsLocked As Boolean
            '         -------------------------------------------------------------------------
            Get
                Dim iFindIndex As Integer

                iFindIndex = -1
                If Reserved IsNot Nothing AndAlso Reserved.IsValid Then
                    iFindIndex = FindDataInfo(Reserved.LockedList, Gen2.ACCESS_PASSWORD_WORD_ADDRESS, Gen2.PASSWORD_WORD_LENGTH)
                End If
                Return (iFindIndex <> -1)
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property AccessPassword As String
            '         -------------------------------------------------------------------------
            Get
                Dim iFindIndex As Integer
                Dim sPassword As String

                sPassword = Nothing
                iFindIndex = -1
                If Reserved IsNot Nothing Then
                    If Reserved.IsValid Then
                        iFindIndex = FindDataInfo(Reserved.VaildDataList, Gen2.ACCESS_PASSWORD_WORD_ADDRESS, Gen2.PASSWORD_WORD_LENGTH)
                    End If
                    If iFindIndex <> -1 Then
                        With Reserved.VaildDataList(iFindIndex)
                            sPassword = GetMemBankHexData(Reserved, Gen2.ACCESS_PASSWORD_WORD_ADDRESS, Gen2.PASSWORD_WORD_LENGTH)
                        End With
                    Else
                        ' Follows the same order as KillPassword, but for words 2-3.
                        If AccessPasswordIsLocked Then
                            sPassword = Gen2.LOCKED_PASSWORD
                        End If
                    End If
                End If
                Return sPassword
            End Get
        End Property
        '         -------------------------------------------------------------------------

        Public ReadOnly Reserved As MemBankRange
        Public ReadOnly EPC As MemBankRange
        Public ReadOnly TID As MemBankRange
        Public ReadOnly User As MemBankRange

    End Class
#End Region
#End Region

    ''' <summary>
    ''' Combines one tag's EPC with its four bank ranges and, when the TID bank is valid, a decoded
    ''' TIDInfo. When the TID bank is invalid, TIDInfo stays Nothing and TIDHex returns Nothing.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("{ToString("", "")}")>
    Public Class Gen2Tag

        '         -------------------------------------------------------------------------
        Public Sub New(ByVal oEPC As EPCInfo, ByVal oMemBanks As MemBankRanges)
            '         -------------------------------------------------------------------------
            Me.EPC = oEPC
            Me.MemBanks = oMemBanks
            ' oMemBanks and its TID range must not be Nothing. The TID is decoded from the whole
            ' bank data, not only from the FirstWordAddress window.
            With Me.MemBanks.TID
                If .IsValid Then
                    Me.TIDInfo = New TIDInfo(.BankDatas)
                End If
            End With
        End Sub

        '         -------------------------------------------------------------------------
        Public Sub New(ByVal szEPC As String, ByVal oMemBanks As MemBankRanges)
            '         -------------------------------------------------------------------------
            Me.New(New EPCInfo(szEPC), oMemBanks)
        End Sub
        '         -------------------------------------------------------------------------
        Public Sub New(ByVal bEPCs As Byte(), ByVal oMemBanks As MemBankRanges)
            '         -------------------------------------------------------------------------
            Me.New(New EPCInfo(bEPCs), oMemBanks)
        End Sub

        ''' <summary>
        ''' True unless some valid bank fails IsValidInRange. Invalid banks are skipped rather than
        ''' counted as gaps. All four ranges must be non-null, because each one is dereferenced.
        ''' </summary>
        Public ReadOnly Property IsContiguousVaildMemory As Boolean
            '         -------------------------------------------------------------------------
            Get
                Dim bReturn As Boolean

                With MemBanks
                    bReturn = True
                    For Each oMemBank As MemBankRange In .MemBanks
                        With oMemBank
                            If bReturn Then
                                If .IsValid Then
                                    bReturn = .IsValidInRange
                                    If Not bReturn Then
                                        Exit For
                                    End If
                                End If
                            End If
                        End With
                    Next
                End With

                Return bReturn
            End Get
        End Property

        '         -------------------------------------------------------------------------
        Public ReadOnly Property EPCHex As String
            '         -------------------------------------------------------------------------
            Get
                ' QueryEPC holds the raw hex of every input byte and is set even when the PC/EPC
                ' layout did not parse.
                EPCHex = Nothing
                If EPC IsNot Nothing Then
                    EPCHex = EPC.QueryEPC
                End If
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property TIDHex As String
            '         -------------------------------------------------------------------------
            Get
                TIDHex = Nothing
                If TIDInfo IsNot Nothing Then
                    TIDHex = TIDInfo.TID
                End If
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public Overloads Function ToString(ByVal szDelimiter As String) As String
            '         -------------------------------------------------------------------------
            Dim sdbTagInfo As TextRecordBuilder

            sdbTagInfo = New TextRecordBuilder(szDelimiter)
            ' CStr on an EPCInfo uses its widening operator, which returns QueryEPC.
            sdbTagInfo.AppendNewField("EPC: ")
            If EPC IsNot Nothing Then
                sdbTagInfo.Append(CStr(EPC))
            Else
                sdbTagInfo.Append("<Empty>")
            End If
            If TIDInfo IsNot Nothing Then
                ' The TID text and the bank text receive the same delimiter, so the whole record
                ' uses a single separator.
                sdbTagInfo.AppendNewField(TIDInfo.ToString(szDelimiter))
            End If
            If MemBanks IsNot Nothing Then
                sdbTagInfo.AppendNewField(MemBanks.ToString(szDelimiter))
            End If

            Return sdbTagInfo.ToString()
        End Function
        '         -------------------------------------------------------------------------
        Public Overrides Function ToString() As String
            '         -------------------------------------------------------------------------

            Return ToString(Environment.NewLine)
        End Function

        Public ReadOnly EPC As EPCInfo
        Public ReadOnly TIDInfo As TIDInfo
        Public ReadOnly MemBanks As MemBankRanges
    End Class

#Region "EPC Class"
    ''' <summary>
    ''' Parses the bytes of a PC word plus EPC into four results: the raw hex, the PC and EPC with
    ''' any XPC words removed, the XPC words on their own, and the PC flag bits. Operators let an
    ''' EPCInfo be used as a string. The widening cast and the &amp; and + overloads all yield
    ''' QueryEPC, and a Nothing object contributes Nothing.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("EPC: {QueryEPC}")>
    Public Class EPCInfo

        '         -------------------------------------------------------------------------
        Public Shared Widening Operator CType(ByVal oEPCInfo As EPCInfo) As String
            '         -------------------------------------------------------------------------
            Return GetQueryEPCHex(oEPCInfo)
        End Operator
        '         -------------------------------------------------------------------------
        Public Shared Narrowing Operator CType(ByVal szEPC As String) As EPCInfo
            '         -------------------------------------------------------------------------
            Dim oEPC As EPCInfo
            ' A Nothing string gives Nothing rather than an object with empty fields.
            oEPC = Nothing
            If szEPC IsNot Nothing Then
                oEPC = New EPCInfo(szEPC)
            End If
            Return oEPC
        End Operator
        '         -------------------------------------------------------------------------
        Public Shared Narrowing Operator CType(ByVal bEPCs As Byte()) As EPCInfo
            '         -------------------------------------------------------------------------
            Dim oEPC As EPCInfo
            oEPC = Nothing
            If bEPCs IsNot Nothing Then
                oEPC = New EPCInfo(bEPCs)
            End If
            Return oEPC
        End Operator
        '         -------------------------------------------------------------------------
        Private Shared Function GetQueryEPCHex(ByVal oEPCInfo As EPCInfo) As String
            '         -------------------------------------------------------------------------
            GetQueryEPCHex = Nothing
            If oEPCInfo IsNot Nothing Then
                GetQueryEPCHex = oEPCInfo.QueryEPC
            End If
        End Function

        '         -------------------------------------------------------------------------
        Public Shared Operator &(ByVal szText As String, ByVal oEPCInfo As EPCInfo) As String
            '         -------------------------------------------------------------------------
            Return szText & GetQueryEPCHex(oEPCInfo)
        End Operator
        '         -------------------------------------------------------------------------
        Public Shared Operator &(ByVal oEPCInfo As EPCInfo, ByVal szText As String) As String
            '         -------------------------------------------------------------------------
            Return GetQueryEPCHex(oEPCInfo) & szText
        End Operator
        '         -------------------------------------------------------------------------
        Public Shared Operator +(ByVal szText As String, ByVal oEPCInfo As EPCInfo) As String
            '         -------------------------------------------------------------------------
            Return szText & GetQueryEPCHex(oEPCInfo)
        End Operator
        '         -------------------------------------------------------------------------
        Public Shared Operator +(ByVal oEPCInfo As EPCInfo, ByVal szText As String) As String
            '         -------------------------------------------------------------------------
            Return GetQueryEPCHex(oEPCInfo) & szText
        End Operator
        '         -------------------------------------------------------------------------
        Public Sub New(ByVal szEPC As String)
            '         -------------------------------------------------------------------------
            Me.New(modByte.HexToBytes(szEPC))
        End Sub
        '         -------------------------------------------------------------------------
        Public Sub New(ByVal bEPCs As Byte())
            '         -------------------------------------------------------------------------
            Dim iAFI As Integer
            Dim bUmi As Boolean
            Dim bIsGS1EPCglobalApplication As Boolean
            Dim bIsBatteryAssisted As Boolean
            '         -------------------------------------------------------------
            Dim bIsValidEPC As Boolean
            Dim iEPCLength As Integer
            Dim iEPCWordSize As Integer
            Dim iEPCByteSize As Integer
            Dim sXPC As String
            Dim sEPC As String

            ' Example of valid input: 30 00 followed by 12 bytes. (0x30 And F8) >> 3 = 6 words =
            ' 12 bytes, and 2 + 12 = 14 equals the byte count. Any other total, such as 13 or 16
            ' bytes, marks the EPC invalid.
            bIsValidEPC = False
            iEPCWordSize = 0
            If bEPCs IsNot Nothing Then
                Me.QueryEPC = BitConverter.ToString(bEPCs).Replace("-", "")
            Else
                Me.QueryEPC = Nothing
            End If
            sXPC = Nothing
            sEPC = Nothing
            Try
                If bEPCs IsNot Nothing Then
                    iEPCByteSize = bEPCs.Length
                    If iEPCByteSize >= PC_BYTE_LENGTH Then
                        iEPCWordSize = (bEPCs(0) And &HF8) >> 3
                        iEPCLength = iEPCWordSize << 1
                        ' The length field must describe the input exactly; extra or missing bytes
                        ' are not tolerated.
                        If PC_BYTE_LENGTH + iEPCLength = iEPCByteSize Then
                            bIsValidEPC = True
                        End If
                    End If
                End If
                If bIsValidEPC Then
                    Dim iPC As Integer
                    Dim iXPCIndex As Integer
                    Dim sPC As String

                    ' Three bits of the first PC byte are tested below. 0x04 sets UMI, 0x02 means
                    ' XPC words follow the PC, and 0x01 chooses between setting
                    ' IsGS1EPCglobalApplication and reading AFI.
                    iPC = bEPCs(0)
                    iXPCIndex = 0
                    If (iPC And &H4) <> 0 Then
                        bUmi = True
                    End If
                    If (iPC And &H2) <> 0 Then
                        iXPCIndex += 1
                        ' With bit 0x02 set there is one XPC word in bytes 2-3, and bit 0x80 of
                        ' byte 2 adds a second word. Bit 0x80 of byte 3 sets IsBatteryAssisted. If
                        ' the length field is too short to cover these bytes, the index error is
                        ' caught below and the EPC becomes invalid.
                        If (bEPCs(2) And &H80) <> 0 Then
                            iXPCIndex += 1
                        End If
                        If (bEPCs(3) And &H80) <> 0 Then
                            bIsBatteryAssisted = True
                        End If
                    End If
                    ' Bit 0 is the toggle: when it is clear the tag is flagged as GS1 and AFI
                    ' stays 0. When it is set, the second PC byte is taken as the AFI.
                    If (iPC And &H1) = 0 Then
                        bIsGS1EPCglobalApplication = True
                    Else
                        iAFI = bEPCs(1)
                    End If
                    ' XPC words are counted in the PC length, so they are subtracted, and the PC
                    ' is rebuilt with the smaller count and the low three flag bits. Example:
                    ' first byte 0x32, second byte 0x00, one XPC word. The count becomes 6 - 1 =
                    ' 5, (5 << 3) Or 2 = 0x2A, and the PC becomes "2A00".
                    iEPCWordSize -= iXPCIndex
                    iPC = ((iEPCWordSize << 3) Or (iPC And &H7)) And &HFF
                    ' iPC is an Integer, so shifting by 8 keeps all 16 bits of the PC.
                    iPC = iPC << 8 Or bEPCs(1)
                    ' Formats the PC as four zero-padded hex digits, so 0x0800 becomes "0800".
                    sPC = iPC.ToString("X").PadLeft(4, "0"c)
                    ' The XPC word count becomes a byte count (×2) and is taken off the body
                    ' length. Continuing the example, 12 - 2 = 10 EPC bytes remain, and XPC is the
                    ' hex of bytes 2-3.
                    If iXPCIndex > 0 Then
                        iXPCIndex = iXPCIndex << 1
                        iEPCLength = iEPCLength - iXPCIndex
                        sXPC = BitConverter.ToString(bEPCs, PC_BYTE_LENGTH, iXPCIndex).Replace("-", "")
                    End If
                    sEPC = sPC
                    ' The body starts after the PC and XPC (byte 4 in the example) and runs 10
                    ' bytes to the end. If nothing follows the XPC, EPC holds only the rebuilt PC.
                    If PC_BYTE_LENGTH + iXPCIndex < bEPCs.Length AndAlso PC_BYTE_LENGTH + iXPCIndex + iEPCLength <= bEPCs.Length Then
                        sEPC = sEPC & (BitConverter.ToString(bEPCs, PC_BYTE_LENGTH + iXPCIndex, iEPCLength).Replace("-", ""))
                    End If
                End If
            Catch ex As Exception
                ' Any exception during parsing, such as reading XPC bytes that are not there,
                ' makes the EPC invalid instead of being thrown to the caller.
                bIsValidEPC = False
            End Try
            ' Invalid input leaves only QueryEPC set: EPC and XPC are Nothing, the flags are False
            ' and AFI is -1. A parsed EPC whose toggle bit is clear has AFI 0 instead.
            If Not bIsValidEPC Then

                sXPC = Nothing
                sEPC = Nothing
                bUmi = False
                bIsGS1EPCglobalApplication = False
                bIsBatteryAssisted = False
                iAFI = -1
            End If

            Me.XPC = sXPC
            Me.EPC = sEPC
            Me.UMI = bUmi
            Me.IsGS1EPCglobalApplication = bIsGS1EPCglobalApplication
            Me.AFI = iAFI
            Me.IsBatteryAssisted = bIsBatteryAssisted
        End Sub
        '         -------------------------------------------------------------------------
        Public Overrides Function ToString() As String
            '         -------------------------------------------------------------------------
            Return Me.QueryEPC
        End Function

        ''' <summary>
        ''' The raw hex of all input bytes. ToString and the string operators return this value.
        ''' </summary>
        Public ReadOnly QueryEPC As String
        ''' <summary>
        ''' The PC, with XPC words removed from its length, followed by the EPC body, as hex.
        ''' </summary>
        Public ReadOnly EPC As String
        Public ReadOnly XPC As String
        Public ReadOnly UMI As Boolean
        Public ReadOnly IsGS1EPCglobalApplication As Boolean
        Public ReadOnly AFI As Integer
        Public ReadOnly IsBatteryAssisted As Boolean
    End Class
#End Region

#Region "TID Class"
    ''' <summary>
    ''' Decodes a TID bank. Class 0xE0 gives a manufacturer ID and serial number. Class 0xE2 gives
    ''' the designer (MDID) and model numbers, feature flags, and then either an XTID section
    ''' (serial, optional commands, block write/erase, user-memory size) or, without XTID, a serial
    ''' at a position registered for the model. Names come from shared lookup tables. Fields that
    ''' are not found keep -1 or Nothing, and IsValidTID says whether decoding finished.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("Model: {ModelName}, TID: {TID}, S/N: {SerialNumber}")>
    Public Class TIDInfo
        Private Const DesignerAlien As String = "Alien Technology"
        Private Const DesignerNXP As String = "NXP Semiconductors"

        ''' <summary>
        ''' Built once when TIDInfo is first used. Only the Manufacturer property consults it.
        ''' </summary>
        Private Shared ReadOnly m_oAPACSManufacturers As New APACSManufacturerInfoList()
        ''' <summary>
        ''' Public and shared, so entries that callers add through its Add methods affect every
        ''' TIDInfo. That includes the serial-number positions the constructor looks up.
        ''' </summary>
        Public Shared ReadOnly TIDInfoList As New DesignerInfoList()

        '         -------------------------------------------------------------------------
        Private Function GetEnumDescription(ByVal iValue As System.Enum) As String
            '         -------------------------------------------------------------------------
            Dim oFieldInfo As FieldInfo
            Dim oAttributes As DescriptionAttribute()
            Dim sDescription As String
            ' Returns the member's DescriptionAttribute text, for example "UHF Class 1 Gen 2" for
            ' 0xE2.
            Dim sName As String = iValue.ToString()

            sDescription = Nothing
            oFieldInfo = iValue.GetType().GetField(sName)
            If oFieldInfo IsNot Nothing Then
                oAttributes = CType(oFieldInfo.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
                If oAttributes IsNot Nothing AndAlso oAttributes.Length > 0 Then
                    sDescription = oAttributes(0).Description
                End If
            End If
            If sDescription Is Nothing Then
                ' Fallback for members without a description and for values that are not members:
                ' the last three hex digits plus the decimal text. Example: an undefined ClassID
                ' 0xE1 has ToString "225" and hex "000000E1", so the result is "0E1 (225D)".
                sDescription = Right(iValue.ToString("X").PadLeft(3, "0"c), 3) & " (" & sName & "D)"
            End If
            Return sDescription
        End Function
        '         -------------------------------------------------------------------------
        Private Shared Function BitsToWords(ByVal iBits As Integer) As Integer
            '         -------------------------------------------------------------------------
            Return iBits >> 4
        End Function
        '         -------------------------------------------------------------------------
        Public Shared Function ModelNameToNumber(ByVal szModelName As String) As Integer
            '         -------------------------------------------------------------------------
            Dim oModelInfo As ModelNumberInfo
            Dim iModelNumber As Integer

            ' Searches designers in list order and returns the number of the first model whose
            ' product name matches case-insensitively, or -1 if there is none. When a designer
            ' lists one product name under several numbers, the first of them in its list is
            ' returned.
            iModelNumber = DesignerInfoList.UnknownModelNumber.ModelNumber
            For Each oDesigner As DesignerInfo In TIDInfoList
                oModelInfo = oDesigner.Find(szModelName)
                If oModelInfo IsNot Nothing Then
                    iModelNumber = oModelInfo.ModelNumber
                    Exit For
                End If
            Next
            Return iModelNumber
        End Function
        '         -------------------------------------------------------------------------
        Public ReadOnly Property Designer As String
            '         -------------------------------------------------------------------------
            Get
                Dim oDesigner As DesignerInfo
                Dim sDesigner As String = Nothing

                ' An MDID of -1, which remains for the ISO class or an undecoded TID, matches the
                ' unknown-designer entry, because that entry is in the list with MDID -1.
                oDesigner = TIDInfoList.Find(MDID)
                If oDesigner Is Nothing Then
                    sDesigner = DesignerInfoList.UnknownDesigner.Designer
                Else
                    sDesigner = oDesigner.Designer
                End If
                Return sDesigner
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property MDIDHex As String
            '         -------------------------------------------------------------------------
            Get
                Dim sHex As String = Nothing

                ' Three hex digits, so MDID 6 gives "006". Returns Nothing while MDID is -1.
                If MDID <> -1 Then
                    sHex = MDID.ToString("X").PadLeft(3, "0"c)
                End If
                Return sHex
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property ModelName As String
            '         -------------------------------------------------------------------------
            Get
                Dim oModelInfo As ModelNumberInfo
                Dim oDesigner As DesignerInfo
                Dim sModelName As String = Nothing

                ' There are three outcomes. A known designer and a known model give the product
                ' name. A known designer with an unregistered model gives Nothing. A designer not
                ' in the list gives the unknown product name.
                oDesigner = TIDInfoList.Find(MDID)
                If oDesigner IsNot Nothing Then
                    oModelInfo = oDesigner.Find(ModelNumber)
                    If oModelInfo IsNot Nothing Then
                        sModelName = oModelInfo.Product
                    End If
                Else
                    sModelName = DesignerInfoList.UnknownModelNumber.Product
                End If
                Return sModelName
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property ModelNumberHex As String
            '         -------------------------------------------------------------------------
            Get
                Dim sHex As String = Nothing

                If ModelNumber <> -1 Then
                    sHex = ModelNumber.ToString("X").PadLeft(3, "0"c)
                End If
                Return sHex
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property ManufacturerIDHex As String
            '         -------------------------------------------------------------------------
            Get
                Dim sHex As String = Nothing

                If ManufacturerID <> -1 Then
                    sHex = ManufacturerID.ToString("X").PadLeft(2, "0"c)
                End If
                Return sHex
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property Manufacturer As String
            '         -------------------------------------------------------------------------
            Get
                Dim oManufacturer As ManufacturerInfo
                Dim sManufacturer As String = Nothing

                ' The list starts with an entry for ID -1, so a UHF-class TID, whose
                ' ManufacturerID is -1, finds that entry and gets its placeholder name.
                oManufacturer = m_oAPACSManufacturers.Find(ManufacturerID)
                If oManufacturer IsNot Nothing Then
                    sManufacturer = oManufacturer.Manufacturer
                Else
                    ' An ID not in the list gives only the hex in parentheses, such as " (7F)",
                    ' because sManufacturer is still Nothing when it is concatenated.
                    sManufacturer = sManufacturer & " (" & ManufacturerIDHex & ")"
                End If
                Return sManufacturer
            End Get
        End Property
        '         -------------------------------------------------------------------------
        Public ReadOnly Property ClassDescription As String
            '         -------------------------------------------------------------------------
            Get
                ' Works for any ClassID, including values missing from ClassIDConstants, through
                ' the fallback format.
                Return GetEnumDescription(ClassID)
            End Get
        End Property

        '         -------------------------------------------------------------------------
        Public Shared Widening Operator CType(ByVal oTIDInfo As TIDInfo) As String
            '         -------------------------------------------------------------------------
            Dim sTID As String = Nothing

            If oTIDInfo IsNot Nothing Then
                sTID = oTIDInfo.TID
            End If
            Return sTID
        End Operator
        '         -------------------------------------------------------------------------
        Public Shared Narrowing Operator CType(ByVal szTID As String) As TIDInfo
            '         -------------------------------------------------------------------------
            Dim oTID As TIDInfo
            oTID = Nothing
            If szTID IsNot Nothing Then
                oTID = New TIDInfo(modByte.HexToBytes(szTID))
            End If
            Return oTID
        End Operator
        '         -------------------------------------------------------------------------
        Public Shared Narrowing Operator CType(ByVal bTIDs As Byte()) As TIDInfo
            '         -------------------------------------------------------------------------
            Dim oTID As TIDInfo
            oTID = Nothing
            If bTIDs IsNot Nothing Then
                oTID = New TIDInfo(bTIDs)
            End If
            Return oTID
        End Operator
        '         -------------------------------------------------------------------------
        Private Shared Function GetTIDHex(ByVal oTIDInfo As TIDInfo) As String
            '         -------------------------------------------------------------------------
            GetTIDHex = Nothing
            If oTIDInfo IsNot Nothing Then
                GetTIDHex = oTIDInfo.TID
            End If
        End Function
        '         -------------------------------------------------------------------------
        Public Shared Operator &(ByVal szText As String, ByVal oTIDInfo As TIDInfo) As String
            '         -------------------------------------------------------------------------
            Return szText & GetTIDHex(oTIDInfo)
        End Operator
        '         -------------------------------------------------------------------------
        Public Shared Operator &(ByVal oTIDInfo As TIDInfo, ByVal szText As String) As String
            '         -------------------------------------------------------------------------
            Return GetTIDHex(oTIDInfo) & szText
        End Operator
        '         -------------------------------------------------------------------------
        Public Shared Operator +(ByVal szText As String, ByVal oTIDInfo As TIDInfo) As String
            '         -------------------------------------------------------------------------
            Return szText & GetTIDHex(oTIDInfo)
        End Operator
        '         -------------------------------------------------------------------------
        Public Shared Operator +(ByVal oTIDInfo As TIDInfo, ByVal szText As String) As String
            '         -------------------------------------------------------------------------
            Return GetTIDHex(oTIDInfo) & szText
        End Operator
        '         -------------------------------------------------------------------------
        Public Sub New(ByVal bBankDatas As Byte())
            '         -------------------------------------------------------------------------
            Dim iByteOffset As Integer
            '         -------------------------------------------------------------
            Dim iByteLength As Integer
            Dim iSNByteLength As Integer
            Dim bIsXTIDExtendedHeader As Boolean
            Dim bHasUserMemory As Boolean
            Dim bHasBlockWriteErase As Boolean

            ' Each field first gets a "not decoded" value (-1, False or Nothing), so returning
            ' early from any length check leaves a consistent object.
            Me.IsValidTID = False
            Me.MDID = -1
            Me.ModelNumber = -1
            Me.ManufacturerID = -1
            Me.IsXTIDSupported = False
            Me.IsSecuritySupported = False
            Me.IsFileSupported = False
            Me.SerialNumberWordLength = -1
            Me.SerialNumber = Nothing
            Me.IsXTIDExtendedHeader = False
            Me.OptionalCommands = Nothing
            Me.BlcokWriteInfo = Nothing
            Me.BlcokEraseInfo = Nothing
            Me.UserMemoryWordSize = -1
            Me.BlockPermaLockBlockWordSize = -1
            Me.TID = Nothing
            iByteLength = 0
            ' TID holds the raw hex of all the bytes, whether or not they decode.
            If bBankDatas IsNot Nothing Then
                iByteLength = bBankDatas.Length
                Me.TID = BitConverter.ToString(bBankDatas).Replace("-", "")
            End If
            ' With fewer than four bytes only TID is set, and ClassID stays 0, which is not a
            ' listed class.
            If iByteLength >= TID_BYTE_LENGTH Then
                Me.ClassID = CType(bBankDatas(0), TIDInfo.ClassIDConstants)

                ' Any class byte other than the two listed leaves IsValidTID False and every
                ' parsed field at its default.
                Select Case Me.ClassID
                    Case TIDInfo.ClassIDConstants.ISO_IEC_7816_6
                        Me.ManufacturerID = bBankDatas(1)
                        ' Needs at least 8 bytes, and everything after byte 1 is the serial.
                        ' Example: 10 bytes give an 8-byte serial.
                        If iByteLength >= 2 + XTID_SERIAL_NUMBER_MIN_BYTE_LENGTH Then
                            iSNByteLength = iByteLength - 2
                            ' The byte count is stored in words, rounded up, e.g. 3 for a 6-byte
                            ' serial number.
                            Me.SerialNumberWordLength = (iSNByteLength + 1) >> 1
                            Me.SerialNumber = BitConverter.ToString(bBankDatas, 2, iSNByteLength).Replace("-", "")
                            Me.IsValidTID = True
                        End If
                    Case TIDInfo.ClassIDConstants.UHFC1G2
                        Dim iSNWordLength As Integer
                        Dim sSerialNumber As String
                        Dim oOptionalCommandsSupport As OptionalCommandsSupportedInfo
                        Dim oBlockWriteInfo As BlockWriteEraseInfo
                        Dim oBlockEraseInfo As BlockWriteEraseInfo
                        Dim iUserMemoryWordSize As Integer
                        Dim iBlockPermaLockSize As Integer
                        iByteOffset = 0
                        iUserMemoryWordSize = -1
                        iBlockPermaLockSize = -1
                        iSNWordLength = -1
                        sSerialNumber = Nothing
                        oOptionalCommandsSupport = Nothing
                        oBlockWriteInfo = Nothing
                        oBlockEraseInfo = Nothing
                        ' The 24 bits after the class byte split into two 12-bit numbers. MDID is
                        ' byte 1 plus the high nibble of byte 2, and the model number is the low
                        ' nibble of byte 2 plus byte 3. Example: E2 00 34 12 gives MDID 0x003 and
                        ' model 0x412.
                        Me.MDID = (CInt(bBankDatas(1)) << 4) Or (bBankDatas(2) >> 4)
                        Me.ModelNumber = ((bBankDatas(2) And &HF) << 8) Or bBankDatas(3)
                        ' Bits 9, 10 and 11 of the 12-bit MDID are feature flags, not part of the
                        ' designer number. Both branches below mask them off and keep bits 0-8.
                        If Me.MDID And CInt(2 ^ 9) Then
                            Me.IsFileSupported = True
                        End If
                        If Me.MDID And CInt(2 ^ 10) Then
                            Me.IsSecuritySupported = True
                        End If
                        If Me.MDID And CInt(2 ^ 11) Then
                            ' Refer Figure 9-21: XTID - Serial Number with additional MSB serial number 
                            ' Remove XTID support flag
                            Me.IsXTIDSupported = True
                            ' Example: MDID 0x801 has bit 11 set, so XTID is flagged, and masking
                            ' with 0x1FF leaves designer 0x001. The Else branch strips bits 9 and
                            ' 10 the same way.
                            Me.MDID = Me.MDID And CInt(2 ^ 9 - 1)
                            Dim iXTIDHeader As Integer
                            iXTIDHeader = 0
                            ' Without the two header bytes, IsValidTID stays False and the XTID
                            ' flag is cleared at the end.
                            If iByteLength >= TID_BYTE_LENGTH + XTID_HEADER_BYTE_LENGTH Then
                                iXTIDHeader = CInt(bBankDatas(4)) << 8 Or bBankDatas(5)
                                bIsXTIDExtendedHeader = (iXTIDHeader And &H1) <> 0
                                ' Decoding continues only when there is no extended header and
                                ' bits 1-9 are clear; otherwise the TID is left invalid.
                                If Not bIsXTIDExtendedHeader AndAlso (iXTIDHeader And &H3FE) = 0 Then
                                    ' iByteOffset starts at 6, just past the 4 fixed bytes and the
                                    ' 2 header bytes, and each segment read below moves it forward.
                                    iByteOffset = TID_BYTE_LENGTH + XTID_HEADER_BYTE_LENGTH
                                    bHasUserMemory = (iXTIDHeader And CInt(2 ^ 10)) <> 0
                                    bHasBlockWriteErase = (iXTIDHeader And CInt(2 ^ 11)) <> 0
                                    ' The top three header bits give the serial length: 0 means no
                                    ' serial, and n > 0 means n + 2 words. Example: n = 1 gives 3
                                    ' words (6 bytes), and n = 7 gives 9 words (18 bytes).
                                    iSNByteLength = iXTIDHeader >> 13
                                    If iSNByteLength > 0 Then
                                        iSNByteLength = 3 + (iSNByteLength - 1)
                                    End If
                                    iSNWordLength = iSNByteLength
                                    If iSNByteLength > 0 Then
                                        iSNByteLength = iSNByteLength << 1
                                    End If
                                    ' The serial must fit within the data. On success, iByteOffset
                                    ' points at the next optional section.
                                    If iByteLength >= iByteOffset + iSNByteLength Then
                                        sSerialNumber = BitConverter.ToString(bBankDatas, iByteOffset, iSNByteLength).Replace("-", "")
                                        iByteOffset = iByteOffset + iSNByteLength
                                        Me.IsValidTID = True
                                    End If
                                End If
                            End If
                            If Me.IsValidTID Then
                                ' Bit 12 means that a 16-bit optional-command word follows the
                                ' serial number, so it needs two more bytes.
                                If (iXTIDHeader And CInt(2 ^ 12)) <> 0 Then
                                    Me.IsValidTID = False
                                    If iByteLength >= iByteOffset + 2 Then
                                        Dim iOptionalCommands As Integer
                                        iOptionalCommands = CInt(bBankDatas(iByteOffset)) << 8 Or bBankDatas(iByteOffset + 1)
                                        iByteOffset += 2

                                        oOptionalCommandsSupport = New OptionalCommandsSupportedInfo(iOptionalCommands)
                                        Me.IsValidTID = True
                                    End If
                                End If
                            End If

                            ' The sections are read in the order serial, optional commands, block
                            ' write/erase, user memory. Each present section needs enough bytes
                            ' left; a short one clears IsValidTID, and every later section is
                            ' skipped.
                            If Me.IsValidTID Then
                                If bHasBlockWriteErase Then
                                    Me.IsValidTID = False
                                    If iByteLength >= iByteOffset + 8 Then
                                        ' Refer Figure 9-22 format: MSB first
                                        Dim iBlockInfo As Integer
                                        Dim bBlockDatas As Byte()

                                        ReDim bBlockDatas(7)
                                        Array.Copy(bBankDatas, iByteOffset, bBlockDatas, 0, 8)
                                        Me.IsValidTID = True
                                        iByteOffset += 8

                                        ' The 8 bytes are reversed so that BitConverter, on a
                                        ' little-endian host, reads each half MSB first. Offset 0
                                        ' of the reversed array holds the second four input bytes
                                        ' and goes to block write. Offset 4 holds the first four
                                        ' input bytes and goes to block erase.
                                        Array.Reverse(bBlockDatas)
                                        iBlockInfo = BitConverter.ToInt32(bBlockDatas, 0)
                                        oBlockWriteInfo = New BlockWriteEraseInfo(iBlockInfo)
                                        iBlockInfo = BitConverter.ToInt32(bBlockDatas, 4)
                                        oBlockEraseInfo = New BlockWriteEraseInfo(iBlockInfo)
                                    End If
                                End If
                            End If
                            If Me.IsValidTID Then
                                ' Bit 10 adds a final 2-byte word whose low byte is the
                                ' user-memory size in words and whose high byte is the
                                ' permalock block size in words.
                                If bHasUserMemory Then
                                    Me.IsValidTID = False
                                    If iByteLength >= iByteOffset + 2 Then
                                        Dim iUserMemory As Integer
                                        iUserMemory = CInt(bBankDatas(iByteOffset)) << 8 Or bBankDatas(iByteOffset + 1)
                                        iByteOffset += 2

                                        iUserMemoryWordSize = iUserMemory And &HFF
                                        iBlockPermaLockSize = (iUserMemory >> 8) And &HFF

                                        Me.IsValidTID = True
                                    End If
                                End If
                            End If

                            ' The collected values are stored only after every present section has
                            ' been read, so a partial XTID never leaves half its fields set.
                            If Me.IsValidTID Then
                                Me.SerialNumberWordLength = iSNWordLength
                                Me.SerialNumber = sSerialNumber

                                Me.IsXTIDExtendedHeader = bIsXTIDExtendedHeader
                                Me.OptionalCommands = oOptionalCommandsSupport
                                Me.BlcokWriteInfo = oBlockWriteInfo
                                Me.BlcokEraseInfo = oBlockEraseInfo
                                Me.UserMemoryWordSize = iUserMemoryWordSize
                                Me.BlockPermaLockBlockWordSize = iBlockPermaLockSize
                            Else
                                ' A failed XTID parse reports XTID as unsupported even though bit
                                ' 11 was set, and MDID stays masked.
                                Me.IsXTIDSupported = False
                            End If
                        Else
                            ' Without XTID the TID counts as valid once the two 12-bit numbers are
                            ' read. A serial number is added only if the designer table registers
                            ' a serial position for this model.
                            Me.IsValidTID = True
                            Me.MDID = Me.MDID And CInt(2 ^ 9 - 1)
                            Dim oDesignerInfo As DesignerInfo
                            Dim oModelInfo As ModelNumberInfo
                            Dim oModelWithSerialNumber As ModelNumberWithSerialNumberInfo
                            ' Uses the shared table, so designers or models that callers add
                            ' before this TIDInfo is built are included in the lookup.
                            oDesignerInfo = TIDInfo.TIDInfoList.Find(Me.MDID)
                            If oDesignerInfo IsNot Nothing Then
                                oModelInfo = oDesignerInfo.Find(Me.ModelNumber)
                                If oModelInfo IsNot Nothing Then
                                    oModelWithSerialNumber = TryCast(oModelInfo, ModelNumberWithSerialNumberInfo)
                                    If oModelWithSerialNumber IsNot Nothing Then
                                        Dim iOffset As Integer
                                        Dim iLength As Integer
                                        With oModelWithSerialNumber.SerialNumber
                                            Me.SerialNumberWordLength = .Length
                                            iOffset = .ByteOffset
                                            iLength = .ByteLength
                                        End With
                                        ' Example: a model registered with BitsToWords(32) and
                                        ' BitsToWords(64) has an offset of 2 words and a length of
                                        ' 4 words, which is bytes 4-11, so the TID needs at least
                                        ' 12 bytes. With fewer bytes, SerialNumberWordLength is
                                        ' set but SerialNumber stays Nothing.
                                        If iOffset + iLength <= iByteLength Then
                                            Me.SerialNumber = BitConverter.ToString(bBankDatas, iOffset, iLength).Replace("-", "")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                End Select
            End If
        End Sub
        '         -------------------------------------------------------------------------

        Public Overloads Function ToString(ByVal szDelimiter As String) As String
            '         -------------------------------------------------------------------------
            Dim sdbTagTID As TextRecordBuilder
            Dim sdbFeatures As StringBuilder
            '         -------------------------------------------------------------

            sdbTagTID = New TextRecordBuilder(szDelimiter)
            If IsValidTID Then

                sdbTagTID.AppendNewField("Tag Class: ", ClassID.ToString())
                ' The ISO class prints the manufacturer ID and serial. Every other valid class
                ' prints the designer and model together with their hex numbers.
                If ClassID = TIDInfo.ClassIDConstants.ISO_IEC_7816_6 Then
                    sdbTagTID.AppendNewField("Manufacturer ID: ", ManufacturerIDHex)
                    sdbTagTID.AppendNewField("Serial Number: ", SerialNumber)
                Else
                    sdbTagTID.AppendNewField("Designer: ", Designer)
                    sdbTagTID.Append(" (")
                    sdbTagTID.Append(MDIDHex)
                    sdbTagTID.Append(")")

                    sdbTagTID.Append(szDelimiter)
                    sdbTagTID.Append("Model: ")
                    sdbTagTID.Append(ModelName)
                    sdbTagTID.Append(" (")
                    sdbTagTID.Append(ModelNumberHex)
                    sdbTagTID.Append(")")

                    ' Only the XTID sections that were present are printed: the serial when its
                    ' word length is positive, and each section object or size that is not Nothing
                    ' or -1.
                    If IsXTIDSupported Then
                        sdbTagTID.AppendNewField("XTID: Supported")
                        If SerialNumberWordLength > 0 Then
                            sdbTagTID.AppendNewField("Serial Number: ", SerialNumber)
                        End If
                        If IsXTIDExtendedHeader Then
                            sdbTagTID.AppendNewField("XTID Extended Header: Supported")
                        End If
                        If OptionalCommands IsNot Nothing Then
                            sdbTagTID.AppendNewField(OptionalCommands.ToString())
                        End If
                        If BlcokWriteInfo IsNot Nothing Then
                            sdbTagTID.AppendNewField("Block Write: ", BlcokWriteInfo.ToString())
                        End If
                        If BlcokEraseInfo IsNot Nothing Then
                            sdbTagTID.AppendNewField("Block Erase: ", BlcokEraseInfo.ToString())
                        End If
                        If UserMemoryWordSize <> -1 Then
                            sdbTagTID.AppendNewField("User Msmory Size: ")
                            ' Word counts are printed as bits (×16), so 32 words become "512
                            ' bits".
                            sdbTagTID.Append(CStr(UserMemoryWordSize << 4)) : sdbTagTID.Append(" bits")
                        End If
                        If BlockPermaLockBlockWordSize <> -1 Then
                            sdbTagTID.AppendNewField("Block Perma Lock Block Size: ")
                            sdbTagTID.Append(CStr(BlockPermaLockBlockWordSize << 4)) : sdbTagTID.Append(" bits")
                        End If
                    Else
                        sdbTagTID.AppendNewField("XTID: No Supported")
                    End If
                    ' Feature names are joined with ", " only between entries, and the line is
                    ' left out when neither flag is set.
                    sdbFeatures = New StringBuilder
                    If IsSecuritySupported Then
                        sdbFeatures.Append("Security")
                    End If
                    If IsFileSupported Then
                        With sdbFeatures
                            If .Length > 0 Then
                                .Append(", ")
                            End If
                            .Append("File")
                        End With
                    End If
                    If sdbFeatures.Length > 0 Then
                        sdbTagTID.AppendNewField("Features: " & sdbFeatures.ToString())
                    End If
                End If
            Else
                ' An invalid TID prints only this line, even if some numbers were decoded.
                sdbTagTID.AppendNewField("TID: Invalid")
            End If


            Return sdbTagTID.ToString()
        End Function
        '         -------------------------------------------------------------------------
        Public Overrides Function ToString() As String
            '         -------------------------------------------------------------------------
            Return ToString(Environment.NewLine)
        End Function
#Region "Enums"
        '  -------------------------------------------------------------------------
        Public Enum ClassIDConstants As Integer
            '  -------------------------------------------------------------------------
            <Description("APACS (ISO/IEC 7816-6)")> _
            ISO_IEC_7816_6 = &HE0
            <Description("UHF Class 1 Gen 2")> _
            UHFC1G2 = &HE2

        End Enum
#End Region
        ''' <summary>
        ''' Raw hex of the whole bank.
        ''' </summary>
        Public ReadOnly TID As String
        Public ReadOnly ClassID As ClassIDConstants
        ''' <summary>
        ''' The designer number with the three flag bits removed, or -1 for the ISO class or for
        ''' data that is too short.
        ''' </summary>
        Public ReadOnly MDID As Integer
        Public ReadOnly ModelNumber As Integer
        Public ReadOnly ManufacturerID As Integer
        Public ReadOnly IsXTIDSupported As Boolean
        Public ReadOnly IsSecuritySupported As Boolean
        Public ReadOnly IsFileSupported As Boolean
        ''' <summary>
        ''' The number of serial words, or -1 when no serial was decoded. It is 0 for an XTID header
        ''' that declares no serial.
        ''' </summary>
        Public ReadOnly SerialNumberWordLength As Integer
        Public ReadOnly SerialNumber As String
        Public ReadOnly IsXTIDExtendedHeader As Boolean
        Public ReadOnly OptionalCommands As OptionalCommandsSupportedInfo
        Public ReadOnly BlcokWriteInfo As BlockWriteEraseInfo
        Public ReadOnly BlcokEraseInfo As BlockWriteEraseInfo
        Public ReadOnly UserMemoryWordSize As Integer
        Public ReadOnly BlockPermaLockBlockWordSize As Integer
        ''' <summary>
        ''' True only when the bytes fit the layout for their class. When it is False, other fields
        ''' may still hold partly decoded values such as MDID, ModelNumber and the feature flags.
        ''' </summary>
        Public ReadOnly IsValidTID As Boolean

        ''' <summary>
        ''' Splits the 16-bit optional-command word. Bits 0-4 give the largest EPC size in words,
        ''' and bits 5-12 are one support flag each, in field order.
        ''' </summary>
        <DebuggerNonUserCode()>
        Public Class OptionalCommandsSupportedInfo
            '         -------------------------------------------------------------------------
            Public Sub New(ByVal iValue As Integer)
                '         -------------------------------------------------------------------------
                Me.MaxEPCWordSize = iValue And 31
                ' Example: the value 0x00FF gives a maximum of 31 words with Recom, Access and
                ' LockEachBank set.
                Me.IsRecomSupport = (iValue And 32) <> 0
                Me.IsAccessSupport = (iValue And 64) <> 0
                Me.IsLockEachBankSupport = (iValue And 128) <> 0
                Me.IsAutoUserMemoryIndicatorSupport = (iValue And 256) <> 0
                Me.IsPhaseJitterModulationSupport = (iValue And 512) <> 0
                Me.IsBlockEraseSupport = (iValue And 1024) <> 0
                Me.IsBlockWriteSupport = (iValue And 2048) <> 0
                Me.IsBlockPermaLockSupport = (iValue And 4096) <> 0
            End Sub
            '         -------------------------------------------------------------------------
            Public Overrides Function ToString() As String
                '         -------------------------------------------------------------------------
                Dim sdbReturn As StringBuilder
                Dim sdbSupport As StringBuilder
                Dim szDelimiter As String

                sdbReturn = New StringBuilder
                sdbSupport = New StringBuilder
                szDelimiter = Environment.NewLine
                sdbReturn.Append("Max EPC Size: ")
                sdbReturn.Append((Me.MaxEPCWordSize << 4).ToString())
                sdbReturn.Append(" bits")
                If Me.IsRecomSupport Then
                    sdbSupport.Append(", Recom")
                End If
                If Me.IsAccessSupport Then
                    sdbSupport.Append(", Access")
                End If
                If Me.IsLockEachBankSupport Then
                    sdbSupport.Append(", LockEachBank")
                End If
                If Me.IsAutoUserMemoryIndicatorSupport Then
                    sdbSupport.Append(", AutoUMI")
                End If
                If Me.IsPhaseJitterModulationSupport Then
                    sdbSupport.Append(", PJM")
                End If
                If Me.IsBlockEraseSupport Then
                    sdbSupport.Append(", BlockErase")
                End If
                If Me.IsBlockWriteSupport Then
                    sdbSupport.Append(", BlockWrite")
                End If
                If Me.IsBlockPermaLockSupport Then
                    sdbSupport.Append(", BlockPermaLock")
                End If
                ' Every flag name is appended with a leading ", ", so the text is taken from index
                ' 2 to drop the first separator. Example: 0x00FF prints "Max EPC Size: 496 bits"
                ' and then "Optional Commands Supported: Recom, Access, LockEachBank".
                If sdbSupport.Length > 2 Then
                    sdbReturn.Append(szDelimiter)
                    sdbReturn.Append("Optional Commands Supported: ")
                    sdbReturn.Append(sdbSupport.ToString(2, sdbSupport.Length - 2))
                End If
                ' The text always ends with a newline, whatever delimiter was passed to
                ' TIDInfo.ToString.
                sdbReturn.Append(szDelimiter)

                Return sdbReturn.ToString()
            End Function
            '         -------------------------------------------------------------------------

            Public ReadOnly MaxEPCWordSize As Integer
            Public ReadOnly IsRecomSupport As Boolean
            Public ReadOnly IsAccessSupport As Boolean
            Public ReadOnly IsLockEachBankSupport As Boolean
            Public ReadOnly IsAutoUserMemoryIndicatorSupport As Boolean
            Public ReadOnly IsPhaseJitterModulationSupport As Boolean
            Public ReadOnly IsBlockEraseSupport As Boolean
            Public ReadOnly IsBlockWriteSupport As Boolean
            Public ReadOnly IsBlockPermaLockSupport As Boolean
        End Class
        '         -------------------------------------------------------------------------
        <DebuggerNonUserCode()>
        Public Class BlockWriteEraseInfo
            '         -------------------------------------------------------------------------
            Public Sub New(ByVal iValue As Integer)
                '         -------------------------------------------------------------------------

                Me.MaxBlockSize = iValue And &HFF
                ' Bit layout of the 32-bit value: bits 0-7 are the block size, bit 8 allows
                ' variable size, bits 9-16 are the EPC first word, bit 17 is EPC alignment, bits
                ' 18-25 are the User first word, and bit 26 is User alignment.
                Me.IsCanVariableSize = (iValue And &H100) <> 0
                Me.EPCFirstWordAddress = (iValue >> 9) And &HFF
                Me.EPCIsAddressAlignment = (iValue And &H20000) <> 0
                Me.UserFirstWordAddress = (iValue >> 18) And &HFF
                Me.UserIsAddressAlignment = (iValue And &H4000000) <> 0
            End Sub
            '         -------------------------------------------------------------------------
            Public Overrides Function ToString() As String
                '         -------------------------------------------------------------------------
                Dim sdbReturn As StringBuilder
                '         -------------------------------------------------------------

                sdbReturn = New StringBuilder
                sdbReturn.Append("Block Size: ")
                ' The block size prints as " 1~N" when variable and as "N" otherwise. Addresses
                ' print as four hex digits, so EPC first word 2 prints as "0002".
                If Me.IsCanVariableSize Then
                    sdbReturn.Append(" 1~")
                    sdbReturn.Append(Me.MaxBlockSize.ToString())
                Else
                    sdbReturn.Append(Me.MaxBlockSize.ToString())
                End If
                sdbReturn.Append(" bits, EPC First Address: ")
                sdbReturn.Append(Me.EPCFirstWordAddress.ToString("X").PadLeft(4, "0"c))
                If Me.EPCIsAddressAlignment Then
                    sdbReturn.Append("(Alignment)")
                End If
                sdbReturn.Append("words, User First Address: ")
                sdbReturn.Append(Me.UserFirstWordAddress.ToString("X").PadLeft(4, "0"c))
                If Me.UserIsAddressAlignment Then
                    sdbReturn.Append("(Alignment)")
                End If
                sdbReturn.Append(" words")

                Return sdbReturn.ToString()
            End Function
            '         -------------------------------------------------------------------------

            Public ReadOnly MaxBlockSize As Integer
            Public ReadOnly IsCanVariableSize As Boolean
            Public ReadOnly EPCFirstWordAddress As Integer
            Public ReadOnly EPCIsAddressAlignment As Boolean
            Public ReadOnly UserFirstWordAddress As Integer
            Public ReadOnly UserIsAddressAlignment As Boolean
        End Class

#Region "Manufacturer Class"
        <DebuggerNonUserCode()>
        Private Class ManufacturerInfo

            '         -------------------------------------------------------------------------
            Public Sub New(ByVal iManufacturerID As Integer, ByVal szManufacturer As String)
                '         -------------------------------------------------------------------------
                Me.ManufacturerID = iManufacturerID
                Me.Manufacturer = szManufacturer
            End Sub

            Public ReadOnly ManufacturerID As Integer
            Public ReadOnly Manufacturer As String
        End Class

        ''' <summary>
        ''' Maps the numeric manufacturer IDs of ISO-class TIDs to names. Adding an ID that already
        ''' exists removes the old entry and appends the new one, so IDs stay unique and the last
        ''' entry added wins.
        ''' </summary>
        <DebuggerNonUserCode()>
        <DebuggerDisplay("Count: {Count}")>
        Private Class APACSManufacturerInfoList
            Inherits List(Of ManufacturerInfo)
            ''' <summary>
            ''' The -1 entry is what TIDInfo.Manufacturer finds for TIDs that have no manufacturer
            ''' ID.
            ''' </summary>
            Public Shared ReadOnly UnknownManufacturer As ManufacturerInfo = New ManufacturerInfo(-1, "Unkonwn")

            '         -------------------------------------------------------------------------
            Public Sub New()
                '         -------------------------------------------------------------------------
                Add(UnknownManufacturer)
                ' IDs are unique and Find scans the whole list, so the order of these entries does
                ' not change any lookup result.
                Add(1, "Motorola")
                Add(2, "ST")
                Add(3, "Hitachi, Ltd")
                Add(4, DesignerNXP)
                Add(5, "Infineon")
                Add(6, "Cylink")
                Add(7, "Texas Instrument")
                Add(8, "Fujitsu")
                Add(9, "Matsushita")
                Add(10, "NEC")
                Add(11, "Oki")
                Add(12, "Toshiba")
                Add(13, "Mitsubishi")
                Add(14, "Samsung")
                Add(15, "Hynix")
                Add(16, "LG")
                Add(17, "Emosyn-EM")
                Add(18, "INSIDE")
                Add(19, "ORGA")
                Add(20, "SHARP")
                Add(21, "Atmel")
                Add(22, "EM")
                Add(23, "SMARTRAC")
                Add(24, "ZMD")
                Add(25, "XICOR")
                Add(26, "Sony")
                Add(27, "Malaysia")
                Add(28, "Emosyn")
                Add(29, "Fudan")
                Add(30, "Magellan")
                Add(31, "Melexis")
                Add(32, "Renesas Technology")
                Add(33, "TAGSYS")
                Add(34, "Transcore")
                Add(35, "Belling")
                Add(36, "Masktech")
                Add(37, "Innovision")
                Add(38, "Hitachi")
                Add(39, "Yubico")
                Add(40, "Ricoh")
                Add(41, "ASK")
                Add(42, "Unicore")
                Add(43, "Dallas")
                Add(44, "Impinj")
                Add(45, "RightPlug")
                Add(46, "Broadcom")
                Add(47, "MStar")
                Add(48, "BeeDar")
                Add(49, "RFIDsec")
                Add(50, "Schweizer")
                Add(51, "AMIC")
                Add(52, "Mikron JSC")
                Add(53, "Fraunhofer")
                Add(54, "IDS Microchip")
                Add(55, "Kovio")
                Add(56, "HMT")
                Add(57, "Silicon")
                Add(58, "Advanced")
                Add(59, "Nitecrest")
                Add(60, "Verayo")
                Add(61, "HID")
                Add(62, "Productivity")
                Add(63, "AMS")
                Add(64, "Gemalto")
                Add(65, "Renesas Electronics")
                Add(66, "3Alogics")
                Add(67, "Top")
                Add(68, "Gentag")
                Add(69, "Invengo")
                Add(70, "Guangzhou")
                Add(71, "CEITEC")
                Add(72, "Quanray")
                Add(73, "MediaTek")
                Add(74, "Angstrem")
                Add(75, "Celisic")
                Add(76, "LEGIC")
                Add(77, "Balluff")
                Add(78, "Oberthur")
                Add(79, "Silterra")
                Add(80, "DELTA")
                Add(81, "Giesecke")
                Add(82, "China Vision")
                Add(83, "Shanghai Feiju")
                Add(84, "Intel")
                Add(85, "Microsensys")
                Add(86, "Sonix")
                Add(87, "Qualcomm")
                Add(88, "Realtek")
                Add(89, "Freevision")
                Add(90, "Giantec")
                Add(91, "JSC")
                Add(92, "STARCHIP")
                Add(93, "SPIRTECH")
                Add(94, "GANTNER")
                Add(95, "Nordic")
                Add(96, "Verisiti")
                Add(97, "Wearlinks")
                Add(98, "Userstar")
                Add(99, "Pragmatic")
                Add(100, "LSI-TEC")
                Add(101, "Tendyron")
                Add(102, "MUTO")
                Add(103, "ON")
                Add(104, "TÜBİTAK BİLGEM")
                Add(105, "Huada")
                Add(106, "SEVENEY")
                Add(107, "ISSM")
                Add(108, "Wisesec")
                Add(126, "Holtek")
                Add(125, "SATO")
                Add(124, "DB HiTek")
            End Sub
            '         -------------------------------------------------------------------------
            Public Sub New(ByVal ParamArray oManufacturers As ManufacturerInfo())
                '         -------------------------------------------------------------------------
                Me.New()
                ' Caller entries are added after the built-in ones, so they replace any built-in
                ' entry with the same ID.
                Add(oManufacturers)
            End Sub
            '         -------------------------------------------------------------------------
            Public Shadows Function Find(ByVal iManufacturerID As Integer) As ManufacturerInfo
                '         -------------------------------------------------------------------------
                Dim oManufacturer As ManufacturerInfo
                '         -------------------------------------------------------------

                Find = Nothing
                ' A linear search by ID that returns Nothing when no entry matches.
                For Each oManufacturer In Me
                    If oManufacturer.ManufacturerID = iManufacturerID Then
                        Find = oManufacturer
                        Exit For
                    Else
                        oManufacturer = Nothing
                    End If
                Next

                Return Find
            End Function
            '         -------------------------------------------------------------------------
            Public Shadows Function Find(ByVal szManufacturer As String) As ManufacturerInfo
                '         -------------------------------------------------------------------------
                Dim oManufacturer As ManufacturerInfo
                '         -------------------------------------------------------------

                Find = Nothing
                If szManufacturer IsNot Nothing Then
                    ' Two upper-cased shorthand names are replaced by the full designer-name
                    ' constants before the case-insensitive comparison.
                    Select Case szManufacturer.ToUpper()
                        Case "ALIEN"
                            szManufacturer = DesignerAlien
                        Case "NXP"
                            szManufacturer = DesignerNXP
                    End Select
                    For Each oManufacturer In Me
                        If String.Compare(oManufacturer.Manufacturer, szManufacturer, True) = 0 Then
                            Find = oManufacturer
                            Exit For
                        Else
                            oManufacturer = Nothing
                        End If
                    Next
                End If
                Return Find
            End Function
            '         -------------------------------------------------------------------------
            Public Shadows Function Find(ByVal oManufacturerInfo As ManufacturerInfo) As ManufacturerInfo
                '         -------------------------------------------------------------------------
                Find = Nothing
                If oManufacturerInfo IsNot Nothing Then
                    Find = Find(oManufacturerInfo.ManufacturerID)
                End If
                Return Find
            End Function
            '         -------------------------------------------------------------------------
            Public Shadows Function Add(ByVal oManufacturerInfo As ManufacturerInfo) As ManufacturerInfo
                '         -------------------------------------------------------------------------
                Add = Me.Find(oManufacturerInfo)
                ' Replacing an entry means Find by ID, then Remove, then append at the end, so the
                ' replaced entry loses its position.
                If Add IsNot Nothing Then
                    Me.Remove(Add)
                End If
                Add = oManufacturerInfo
                MyBase.Add(Add)
                Return Add
            End Function
            '         -------------------------------------------------------------------------
            Public Shadows Function Add(ByVal iManufacturerID As Integer, ByVal szManufacturer As String) As ManufacturerInfo
                '         -------------------------------------------------------------------------
                Return Add(New ManufacturerInfo(iManufacturerID, szManufacturer))
            End Function
            '         -------------------------------------------------------------------------
            Public Shadows Sub Add(ByVal ParamArray oManufacturerInfos As ManufacturerInfo())
                '         -------------------------------------------------------------------------
                Dim oManufacturerInfo As ManufacturerInfo
                '         -------------------------------------------------------------

                If oManufacturerInfos IsNot Nothing AndAlso oManufacturerInfos.Length > 0 Then
                    For Each oManufacturerInfo In oManufacturerInfos
                        Add(oManufacturerInfo)
                    Next
                End If
            End Sub
            '         -------------------------------------------------------------------------
        End Class
#End Region

#Region "Designer Class"
        ''' <summary>
        ''' One chip designer (MDID) and its models. Add replaces an existing model with the same
        ''' number, so model numbers are unique per designer while product names may repeat.
        ''' </summary>
        <DebuggerNonUserCode()>
        <DebuggerDisplay("MDID: {MDID}, Designer: {Designer}, Model Count: {ModelNumberCount}")>
        Public Class DesignerInfo

            '         -------------------------------------------------------------------------
            Public Sub New(ByVal iMDID As Integer, _
                           ByVal szDesigner As String, _
                           ByVal ParamArray oModelNumbers As ModelNumberInfo())
                '         -------------------------------------------------------------------------
                Me.MDID = iMDID
                Me.Designer = szDesigner
                Me.ModelNumbers = New List(Of ModelNumberInfo)
                ' Called with no models, the list simply stays empty.
                Me.Add(oModelNumbers)
            End Sub
            '         -------------------------------------------------------------------------
            Public Function Find(ByVal iModelNumber As Integer) As ModelNumberInfo
                '         -------------------------------------------------------------------------
                Dim oModelInfo As ModelNumberInfo
                '         -------------------------------------------------------------

                Find = Nothing
                For Each oModelInfo In ModelNumbers
                    If oModelInfo.ModelNumber = iModelNumber Then
                        Find = oModelInfo
                        Exit For
                    Else
                        oModelInfo = Nothing
                    End If
                Next

                Return Find
            End Function
            '         -------------------------------------------------------------------------
            Public Function Find(ByVal szProduct As String) As ModelNumberInfo
                '         -------------------------------------------------------------------------
                Dim oModelInfo As ModelNumberInfo
                '         -------------------------------------------------------------

                Find = Nothing
                For Each oModelInfo In ModelNumbers
                    ' A case-insensitive comparison that returns the first match in list order.
                    If String.Compare(oModelInfo.Product, szProduct, True) = 0 Then
                        Find = oModelInfo
                        Exit For
                    Else
                        oModelInfo = Nothing
                    End If
                Next

                Return Find
            End Function
            '         -------------------------------------------------------------------------
            Public Function Find(ByVal oModelNumber As ModelNumberInfo) As ModelNumberInfo
                '         -------------------------------------------------------------------------
                Find = Nothing
                If oModelNumber IsNot Nothing Then
                    ' Matches by model number only and ignores the argument's product name.
                    Find = Find(oModelNumber.ModelNumber)
                End If
            End Function
            '         -------------------------------------------------------------------------
            Public Function Add(ByVal oModelNumber As ModelNumberInfo) As ModelNumberInfo
                '         -------------------------------------------------------------------------
                Add = Me.Find(oModelNumber)
                If Add IsNot Nothing Then
                    ModelNumbers.Remove(Add)
                End If
                Add = oModelNumber
                ModelNumbers.Add(Add)
                Return Add
            End Function
            '         -------------------------------------------------------------------------
            Public Function Add(ByVal iModelNumber As Integer, ByVal szProduct As String) As ModelNumberInfo
                '         -------------------------------------------------------------------------
                Return Add(New ModelNumberInfo(iModelNumber, szProduct))
            End Function
            '         -------------------------------------------------------------------------
            Public Function Add(ByVal iModelNumber As Integer, _
                                ByVal szProduct As String, _
                                ByVal iSNWordOffset As Integer, _
                                ByVal iSNWordLength As Integer) As ModelNumberInfo
                '         -------------------------------------------------------------------------
                Return Add(New ModelNumberWithSerialNumberInfo(iModelNumber, szProduct, iSNWordOffset, iSNWordLength))
            End Function
            '         -------------------------------------------------------------------------
            Public Sub Add(ByVal ParamArray oModelNumbers As ModelNumberInfo())
                '         -------------------------------------------------------------------------
                Dim oModelNumber As ModelNumberInfo

                If oModelNumbers IsNot Nothing AndAlso oModelNumbers.Length > 0 Then
                    For Each oModelNumber In oModelNumbers
                        Add(oModelNumber)
                    Next
                End If
            End Sub
            '         -------------------------------------------------------------------------
            Public ReadOnly Property ModelNumberCount As Integer
                '         -------------------------------------------------------------------------
                Get
                    Return ModelNumbers.Count
                End Get
            End Property
            '         -------------------------------------------------------------------------

            Public ReadOnly MDID As Integer
            Public ReadOnly Designer As String
            Public ReadOnly ModelNumbers As List(Of ModelNumberInfo)
        End Class

#End Region
#Region "Model Class"
        ''' <summary>
        ''' A registered model number and its product name. ModelNumberWithSerialNumberInfo adds
        ''' where the serial number sits in the TID.
        ''' </summary>
        <DebuggerNonUserCode()>
        <DebuggerDisplay("ModelNumber: {ModelNumber}, Product: {Product}")>
        Public Class ModelNumberInfo

            '         -------------------------------------------------------------------------
            Public Sub New(ByVal iModelNumber As Integer, ByVal szProduct As String)
                '         -------------------------------------------------------------------------
                Me.ModelNumber = iModelNumber
                Me.Product = szProduct
            End Sub

            Public ReadOnly ModelNumber As Integer
            Public ReadOnly Product As String
        End Class
        '         -------------------------------------------------------------------------
        <DebuggerNonUserCode()>
        <DebuggerDisplay("Offset: {Offset}, Length: {Length}")>
        Public Class SerialNumberInfo

            '         -------------------------------------------------------------------------
            Public Sub New(ByVal iWordOffset As Integer, ByVal iWordLength As Integer)
                '         -------------------------------------------------------------------------
                Me.Offset = iWordOffset
                Me.Length = iWordLength
            End Sub
            '         -------------------------------------------------------------------------
            Public ReadOnly Property ByteOffset As Integer
                '         -------------------------------------------------------------------------
                Get
                    ' Converts the word offset to bytes, so 2 becomes 4.
                    Return Me.Offset << 1
                End Get
            End Property
            '         -------------------------------------------------------------------------
            Public ReadOnly Property ByteLength As Integer
                '         -------------------------------------------------------------------------
                Get
                    Return Me.Length << 1
                End Get
            End Property

            '         -------------------------------------------------------------------------
            Public ReadOnly Offset As Integer
            Public ReadOnly Length As Integer
        End Class
#End Region
#Region "Model With Serial Number Class"
        ''' <summary>
        ''' Used by TIDInfo for TIDs without XTID. A TryCast to this type decides whether a serial
        ''' number is extracted.
        ''' </summary>
        <DebuggerNonUserCode()>
        <DebuggerDisplay("ModelNumber: {ModelNumber}, Product: {Product}")>
        Public Class ModelNumberWithSerialNumberInfo
            Inherits ModelNumberInfo

            '         -------------------------------------------------------------------------
            Public Sub New(ByVal iModelNumber As Integer, ByVal szProduct As String, ByVal oSerialNumber As SerialNumberInfo)
                '         -------------------------------------------------------------------------
                MyBase.New(iModelNumber, szProduct)
                Me.SerialNumber = oSerialNumber
            End Sub
            '         -------------------------------------------------------------------------
            Public Sub New(ByVal iModelNumber As Integer, _
                           ByVal szProduct As String, _
                           ByVal iSNWordOffset As Integer, _
                           ByVal iSNWordLength As Integer)
                '         -------------------------------------------------------------------------
                Me.New(iModelNumber, szProduct, New SerialNumberInfo(iSNWordOffset, iSNWordLength))
            End Sub
            '         -------------------------------------------------------------------------

            Public ReadOnly SerialNumber As SerialNumberInfo
        End Class
#End Region

        ''' <summary>
        ''' The designer table behind TIDInfo.TIDInfoList. As with models, adding an existing MDID
        ''' replaces the old designer together with its entire model list.
        ''' </summary>
        <DebuggerNonUserCode()>
        <DebuggerDisplay("Count: {Count}")>
        Public Class DesignerInfoList
            Inherits List(Of DesignerInfo)

            ''' <summary>
            ''' Created before the list and added to it first with MDID -1. Lookups for -1 therefore
            ''' return this entry, and its single model sits at index 0 for UnknownModelNumber.
            ''' </summary>
            Public Shared ReadOnly UnknownDesigner As DesignerInfo = _
                        New DesignerInfo(-1, _
                                         "Unkonwn", _
                                         New ModelNumberInfo(-1, "Unkonwn"))
            Public Shared ReadOnly Property UnknownModelNumber As ModelNumberInfo
                Get
                    Return UnknownDesigner.ModelNumbers(0)
                End Get
            End Property

            '         -------------------------------------------------------------------------
            Public Sub New()
                '         -------------------------------------------------------------------------
                Dim oDesigner As DesignerInfo
                Dim i As Integer

                ' Designers added without a model list make ModelName return Nothing for every
                ' model number.
                Add(UnknownDesigner)
                '         -------------------------------------------------------------
                oDesigner = Add(1, "Impinj")

                ' A designer's Add(number, name) returns the model, and that return value is
                ' ignored here.
                oDesigner.Add(&H170, "Monza R6-P")
                oDesigner.Add(&H171, "Monza S6-C")
                oDesigner.Add(&H160, "Monza R6")
                oDesigner.Add(&H130, "Monza 5")
                oDesigner.Add(&H100, "Monza 4D")
                oDesigner.Add(&H10C, "Monza 4E")
                oDesigner.Add(&H105, "Monza 4QT")
                oDesigner.Add(&H114, "Monza 4i")
                oDesigner.Add(&H140, "Monza X-2K Dura")
                oDesigner.Add(&H150, "Monza X-8K Dura")
                oDesigner.Add(&H93, "Monza 3")
                oDesigner.Add(&H71, "Monza 2")
                Add(2, "Texas Instruments")
                oDesigner = Add(3, DesignerAlien)
                oDesigner.Add(&H411, "Higgs-2")
                ' The four-argument Add registers a serial position: BitsToWords turns 32 bits
                ' into an offset of 2 words and 64 bits into a length of 4 words.
                oDesigner.Add(&H412, "Higgs-3", BitsToWords(32), BitsToWords(64))
                oDesigner.Add(&H414, "Higgs-4", BitsToWords(32), BitsToWords(64))
                oDesigner.Add(&H811, "Higgs-EC")
                oDesigner.Add(&H821, "Higgs-9")
                Add(4, "Intelleflex")
                Add(5, "Atmel")
                oDesigner = Add(6, DesignerNXP)
                oDesigner.Add(1, "UCODE 2 G2")
                oDesigner.Add(2, "UCODE 2 G2X")
                oDesigner.Add(3, "UCODE 2 G2XM")
                oDesigner.Add(4, "UCODE 2 G2XL")
                oDesigner.Add(2054, "UCODE 2 G2iL")
                oDesigner.Add(2310, "UCODE 2 G2iL")
                oDesigner.Add(2822, "UCODE 2 G2iL")
                oDesigner.Add(2055, "UCODE 2 G2iL+")
                oDesigner.Add(2311, "UCODE 2 G2iL+")
                oDesigner.Add(2823, "UCODE 2 G2iL+")
                oDesigner.Add(2058, "UCODE 2 G2iM")
                oDesigner.Add(2059, "UCODE 2 G2iM+")
                oDesigner.Add(2064, "UCODE 7")
                oDesigner.Add(2192, "UCODE 7 (V1)")
                oDesigner.Add(2065, "UCODE 7m")
                oDesigner.Add(2061, "UCODE I2C(SL3S4011)")
                oDesigner.Add(2189, "UCODE I2C(SL3S4021)")
                oDesigner.Add(2194, "UCODE DNA")
                oDesigner.Add(2196, "UCODE 8")
                oDesigner.Add(2452, "UCODE 8m")
                oDesigner.Add(3346, "UCODE 7xm-1k")
                oDesigner.Add(3858, "UCODE 7xm-2k")
                oDesigner.Add(3474, "UCODE UCODE 7xm+")
                Add(7, "ST")
                Add(8, "EP")
                Add(9, "Motorola")
                Add(10, "Sentech Snd Bhd")
                oDesigner = Add(11, "EM Microelectronics")
                oDesigner.Add(1, "EM4324")
                oDesigner.Add(2, "EM4324 (Tamper Detection)")
                oDesigner.Add(&H40, "EM4325")
                ' i = 1 to 7 gives model numbers 0x41-0x47, each named with the base name and the
                ' index.
                For i = 1 To 7
                    oDesigner.Add(&H40 + i, "EM4325-" & i)
                Next
                oDesigner.Add(&HA0, "EM4423")
                oDesigner.Add(&HA1, "EM4423 (Large EPC Memory)")
                oDesigner.Add(&HC0, "EM4126")
                For i = 1 To 7
                    oDesigner.Add(&HC0 + i, "EM4126-" & i)
                Next
                oDesigner.Add(&H80, "EM4124")
                ' This loop steps by eight: i = 1 gives 0x88 and i = 7 gives 0xB8. Because Add
                ' replaces by number, i = 4 gives 0xA0 and that number ends up with this loop's
                ' name rather than the one added earlier.
                For i = 1 To 7
                    oDesigner.Add(&H80 + (i << 3), "EM4124-" & i)
                Next
                oDesigner = Nothing
                Add(12, "Renesas")
                Add(13, "Mstar")
                Add(14, "Tyco")
                oDesigner = Add(15, "Quanray")
                oDesigner.Add(&H301, "QStar-5")
                oDesigner.Add(&H352, "QStar-35")
                oDesigner.Add(&H451, "QStar-56")
                oDesigner.Add(&H951, "QStar-56")
                oDesigner = Add(16, "Fujitsu")
                oDesigner.Add(&H70, "MB97R8050")
                ' i = 1 to 15 fills 0x71-0x7F, and the next loop fills 0x81-0x8F, so the two
                ' ranges do not overlap.
                For i = 1 To &HF
                    oDesigner.Add(&H70 + i, "MB97R8050-" & i)
                Next
                oDesigner.Add(&H80, "MB97R8110")
                For i = 1 To &HF
                    oDesigner.Add(&H80 + i, "MB97R8110-" & i)
                Next
                oDesigner = Nothing
                Add(17, "LSIS")
                Add(18, "CAEN")
                Add(19, "Productivity")
                Add(20, "Federal")
                Add(21, "ON")
                Add(22, "Ramtron")
                Add(23, "Tego")
                Add(24, "Ceitec S.A.")
                Add(25, "CPA")
                Add(26, "TransCore")
                Add(27, "Nationz")
                Add(28, "Invengo")
                Add(29, "Kiloway")
                Add(30, "Longjing")
                Add(31, "Chipus")
                Add(32, "ORIDAO")
                Add(33, "Maintag")
                Add(34, "Yangzhou")
                Add(35, "Gate Elektronik")
                Add(36, "RFMicron")
                Add(37, "RST-Invent")
                Add(38, "Crystone")
                Add(39, "Fudan")
                Add(40, "Farsens")
                Add(41, "Giesecke")
                Add(42, "AWID")
                Add(43, "Unitec")
                Add(44, "Q-Free")
                Add(45, "Valid")
                Add(46, "Fraunhofer")
                Add(47, "AMS")
                Add(48, "Angstrem")
                Add(49, "Honeywell")
                Add(50, "Huada")
                Add(51, "Lapis")
                Add(52, "PJSC")
                Add(53, "Hangzhou")
                Add(54, "Nanjing")
                Add(55, "Southwest")
                Add(56, "Silictec")
                Add(57, "Nation")
            End Sub
            '         -------------------------------------------------------------------------
            Public Sub New(ByVal ParamArray oDesigners As DesignerInfo())
                '         -------------------------------------------------------------------------
                Me.New()
                ' Caller designers are added after the built-ins and replace any built-in designer
                ' with the same MDID.
                Add(oDesigners)
            End Sub
            '         -------------------------------------------------------------------------
            Public Shadows Function Find(ByVal iMDID As Integer) As DesignerInfo
                '         -------------------------------------------------------------------------
                Dim oDesigner As DesignerInfo
                '         -------------------------------------------------------------

                Find = Nothing
                ' A linear search by MDID that returns Nothing when no designer matches.
                For Each oDesigner In Me
                    If oDesigner.MDID = iMDID Then
                        Find = oDesigner
                        Exit For
                    Else
                        oDesigner = Nothing
                    End If
                Next

                Return Find
            End Function
            '         -------------------------------------------------------------------------
            Public Shadows Function Find(ByVal szDesigner As String) As DesignerInfo
                '         -------------------------------------------------------------------------
                Dim oDesigner As DesignerInfo
                '         -------------------------------------------------------------

                Find = Nothing
                If szDesigner IsNot Nothing Then
                    ' Applies the same shorthand mapping as the manufacturer list, then matches
                    ' names case-insensitively.
                    Select Case szDesigner.ToUpper()
                        Case "ALIEN"
                            szDesigner = DesignerAlien
                        Case "NXP"
                            szDesigner = DesignerNXP
                    End Select
                    For Each oDesigner In Me
                        If String.Compare(oDesigner.Designer, szDesigner, True) = 0 Then
                            Find = oDesigner
                            Exit For
                        Else
                            oDesigner = Nothing
                        End If
                    Next
                End If

                Return Find
            End Function
            '         -------------------------------------------------------------------------
            Public Shadows Function Find(ByVal oDesignerInfo As DesignerInfo) As DesignerInfo
                '         -------------------------------------------------------------------------
                Find = Nothing
                If Not oDesignerInfo Is Nothing Then
                    Return Find(oDesignerInfo.MDID)
                Else
                    Find = Nothing
                End If
            End Function
            '         -------------------------------------------------------------------------
            Public Shadows Function Add(ByVal oDesignerInfo As DesignerInfo) As DesignerInfo
                '         -------------------------------------------------------------------------
                Add = Me.Find(oDesignerInfo)
                ' Applies the same replace rule as the model list: remove by MDID, then append.
                If Not Add Is Nothing Then
                    Me.Remove(Add)
                End If
                Add = oDesignerInfo
                MyBase.Add(Add)
                Return Add
            End Function
            '         -------------------------------------------------------------------------
            Public Shadows Function Add(ByVal iMDID As Integer, ByVal szDesigner As String) As DesignerInfo
                '         -------------------------------------------------------------------------
                Return Add(New DesignerInfo(iMDID, szDesigner))
            End Function
            '         -------------------------------------------------------------------------
            Public Shadows Sub Add(ByVal ParamArray oDesignerInfos As DesignerInfo())
                '         -------------------------------------------------------------------------
                Dim oDesignerInfo As DesignerInfo
                '         -------------------------------------------------------------

                If oDesignerInfos IsNot Nothing AndAlso oDesignerInfos.Length > 0 Then

                    For Each oDesignerInfo In oDesignerInfos
                        Add(oDesignerInfo)
                    Next
                End If
            End Sub
            '         -------------------------------------------------------------------------

        End Class
    End Class
#End Region
#Region "Untraceable Class"
    '   -----------------------------------------------------------------------------

#Region "Enums"
    ''' <summary>
    ''' Values 0-3. UntraceableInfo keeps any defined value, including RFU, and turns anything else
    ''' into All.
    ''' </summary>
    Public Enum UntraceableHideTIDConstants As Byte
        None = 0
        Some = 1
        All = 2
        RFU = 3
    End Enum
    ''' <summary>
    ''' UntraceableInfo turns any value outside 0-3 into Reduced.
    ''' </summary>
    Public Enum UntraceableRangeConstants As Byte
        Normal = 0
        <Description("Toggle Temporarily")> _
        ToggleTemporarily
        Reduced
        RFU
    End Enum
#End Region

    ''' <summary>
    ''' Arguments of a Gen2 untraceable command. The constructor checks and clamps them, and they
    ''' become bytes only through the ProtectTagPrivacy.IProtectCommandArgs interface.
    ''' </summary>
    <DebuggerNonUserCode()>
    <DebuggerDisplay("Assert U: {IsAssertXPCFlagU}, Hide EPC: {IsHideEPC}, New EPC Length: {NewEPCWordLength}, Hide TID: {HideTID}, Hide User Bank: {IsHideUserBank}, Range: {Range}")>
    Public Class UntraceableInfo
        Implements ProtectTagPrivacy.IProtectCommandArgs

        '         -------------------------------------------------------------------------
        Public Sub New(ByVal bRFU As Byte, _
                       ByVal bIsAssertXPCFlagU As Boolean, _
                       ByVal bIsHideEPC As Boolean, _
                       ByVal bNewEPCWordLength As Byte, _
                       ByVal bHideTID As UntraceableHideTIDConstants, _
                       ByVal bIsHideUserBank As Boolean, _
                       ByVal bRange As UntraceableRangeConstants)
            ' RFU is stored without checks, and the shorter constructor passes 0.
            Me.RFU = bRFU
            Me.IsAssertXPCFlagU = bIsAssertXPCFlagU
            Me.IsHideEPC = bIsHideEPC
            ' Lengths 0-31 are kept, and anything larger becomes
            ' UNTRACEABLE_NEW_EPC_LENGTH_UNCHANGED. Example: 32 becomes 0xFF, while 20 stays 20.
            If bNewEPCWordLength > 31 Then
                bNewEPCWordLength = UNTRACEABLE_NEW_EPC_LENGTH_UNCHANGED
            ElseIf bNewEPCWordLength < 0 Then
                bNewEPCWordLength = 0
            End If
            Me.NewEPCWordLength = bNewEPCWordLength
            ' Enum.IsDefined checks the value against the declared members, so a HideTID of 5
            ' becomes All.
            If Not System.Enum.IsDefined(GetType(UntraceableHideTIDConstants), bHideTID) Then
                bHideTID = UntraceableHideTIDConstants.All
            End If
            Me.HideTID = bHideTID
            Me.IsHideUserBank = bIsHideUserBank
            ' Likewise, a Range of 7 becomes Reduced.
            If Not System.Enum.IsDefined(GetType(UntraceableRangeConstants), bRange) Then
                bRange = UntraceableRangeConstants.Reduced
            End If
            Me.Range = bRange
        End Sub
        '         -------------------------------------------------------------------------
        Public Sub New(ByVal bIsAssertXPCFlagU As Boolean, _
                       ByVal bIsHideEPC As Boolean, _
                       ByVal bNewEPCWordLength As Byte, _
                       ByVal bHideTID As UntraceableHideTIDConstants, _
                       ByVal bIsHideUserBank As Boolean, _
                       ByVal bRange As UntraceableRangeConstants)
            '         -------------------------------------------------------------------------
            Me.New(0, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange)
        End Sub
        ''' <summary>
        ''' Private, but it implements the interface method, so it can be called only through an
        ''' IProtectCommandArgs reference.
        ''' </summary>
        Private Function GetArgumentBytes() As Byte() Implements ProtectTagPrivacy.IProtectCommandArgs.GetArgumentBytes
            '         -------------------------------------------------------------------------
            Dim bDatas As Byte()

            ' The header is created for method Gen2_Untraceable with argument 10.
            ' UM800L.CopyUntraceableInfoToBytes then writes this object's fields into the same
            ' buffer starting at index 3, so the header call must come first.
            bDatas = ProtectTagPrivacy.MakeProtectCommandArgumentHeader(ProtectTagPrivacy.ProtectMethodConstants.Gen2_Untraceable, 10)
            UM800L.CopyUntraceableInfoToBytes(Me, bDatas, 3)

            Return bDatas
        End Function
        '         -------------------------------------------------------------------------

        Public ReadOnly RFU As Byte
        Public ReadOnly IsAssertXPCFlagU As Boolean
        Public ReadOnly IsHideEPC As Boolean
        Public ReadOnly NewEPCWordLength As Byte
        Public ReadOnly HideTID As UntraceableHideTIDConstants
        Public ReadOnly IsHideUserBank As Boolean
        Public ReadOnly Range As UntraceableRangeConstants

    End Class
#End Region
End Class
