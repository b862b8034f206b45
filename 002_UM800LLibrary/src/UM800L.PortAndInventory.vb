' Wraps one GNetPlus port object held in m_oGNetPlus and adds tag operations on top of it. Connect
' parses the baud rate, reopens the port and sets its timeouts, while the pass-through properties
' and enumerators read and write the same object. GNetPlus events are raised again from this
' component; the open handler first clears cached per-connection values and can close the port
' again. Inventory, select and direct Gen2 methods build a parameter byte array, send it through
' Query or QueryWithReplyEPC, and parse the replies into TagInfo objects, with SelectTag and
' MakePasswordWithXEPCHeader recording the tag in m_oCurrentTag.
Imports System.Runtime.InteropServices

Partial Public Class UM800L
    Inherits System.ComponentModel.Component

#Region "Events"

#End Region

#Region "Declaration Variable"

#End Region

#Region "Open/Close"
    'Connect/Open Port
    Public Function Connect(ByVal PortName As String, ByVal Settings As String) As Boolean
        Dim Port As GNetPlus
        Dim szBaudrate As String
        Dim iBaudrate As Integer
        Try
            Connect = False

            ' The EEPROM read/write length goes back to its default before the port is touched, so
            ' a Connect that fails still leaves the default in place.
            m_iMaxEEPRomReadWriteLen = MAX_EEPROM_READ_WRITE_LEN

            ' The baud rate is the text before the first comma of Settings, e.g. "9600,n,8,1"
            ' gives "9600", and Settings with no comma is used whole; text that does not parse as
            ' an integer falls back to 19200.
            szBaudrate = Settings
            Dim iPos As Integer = InStr(szBaudrate, ",")
            If iPos > 0 Then szBaudrate = Mid(szBaudrate, 1, iPos - 1)

            If Not Integer.TryParse(szBaudrate, iBaudrate) Then iBaudrate = 19200

            ' Port is only a local alias of m_oGNetPlus, so setting it to Nothing at the end
            ' releases the alias and leaves the shared port object in place.
            Port = m_oGNetPlus
            'if -1 then port is open
            If Port.PortOpen Then
                ' An already open port is closed and given 250 ms to settle before it is reopened
                ' with the new name and settings.
                Port.PortOpen = False
                Threading.Thread.Sleep(250)
            End If
            Port.PortName = PortName
            Port.Settings = Settings
            Port.PortOpen = True
            ' If the first open did not take, one more open is tried after 100 ms; Connect does
            ' not retry beyond that.
            If Not Port.PortOpen Then
                Threading.Thread.Sleep(100)
                Port.PortOpen = True
            End If
            Port.SThreshold = 0
            Port.RThreshold = 1
            Port.CommMonitorType = GNetPlus.CommMonitorTypeConstants.comMonitorRAW
            ' The reply timeout depends on the parsed baud rate: 4800 gives 1500, while 9600 or
            ' the 19200 fallback gives 1000.
            If iBaudrate < 9600 Then
                Port.GNetTimeout = 1500
            Else
                Port.GNetTimeout = 1000
            End If

            Port.GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_Both
            ' The result is whatever PortOpen reports after all the steps above, not whether each
            ' setter succeeded.
            Connect = Port.PortOpen
            If Connect Then
                ' After a 50 ms pause, bytes that arrived during the open are discarded by setting
                ' InBufferCount to zero, so the first query starts on an empty input buffer.
                Threading.Thread.Sleep(50)
                If 0 < Port.InBufferCount Then Port.InBufferCount = 0
            End If
            Port = Nothing
        Catch ex As Exception
            ' Any exception while opening or configuring reports False, and the port is left in
            ' whatever state it reached.
            Connect = False
        End Try
    End Function

    '/////////////////////////////////////////////////////////////////////////////
    'Current Port connection
    Public ReadOnly Property GNetPlus() As GNetPlus
        Get
            ' Returns the shared port object itself, so changes made through it act on the same
            ' connection as every method here.
            Return m_oGNetPlus
        End Get
    End Property

    ''' <summary>
    ''' This and the following properties and functions forward straight to m_oGNetPlus with no
    ''' caching, so each read reflects the port's current state.
    ''' </summary>
    Public Property CommPort() As String
        Get
            Return m_oGNetPlus.CommPort
        End Get
        Set(ByVal Value As String)
            m_oGNetPlus.CommPort = Value
        End Set
    End Property

    Public Property PortOpen() As Boolean
        Get
            Return m_oGNetPlus.PortOpen
        End Get
        Set(ByVal Value As Boolean)
            m_oGNetPlus.PortOpen = Value
        End Set
    End Property

    Public ReadOnly Property IsOpenPortError() As Boolean
        Get
            Return m_oGNetPlus.IsOpenPortError
        End Get
    End Property

    Public Property Settings() As String
        Get
            Return m_oGNetPlus.Settings
        End Get
        Set(ByVal Value As String)
            m_oGNetPlus.Settings = Value
        End Set
    End Property

    Public Function NumberOfCommPorts() As Integer
        Return m_oGNetPlus.NumberOfCommPorts
    End Function

    Public Function EnumCommPort(ByVal Index As Integer) As String
        Return m_oGNetPlus.EnumCommPort(Index)
    End Function

    Public Function EnumCommPortEx(ByVal Index As Integer) As String
        Return m_oGNetPlus.EnumCommPortEx(Index)
    End Function

    Public Function EnumCommPortEx(ByVal Index As String) As String
        Return m_oGNetPlus.EnumCommPortEx(Index)
    End Function

    ''' <summary>
    ''' This parameterless overload returns the whole PortInfo array from GNetPlus, while the Index
    ''' overloads return one entry as a string.
    ''' </summary>
    Public Function EnumCommPort() As GNetPlus.PortInfo()
        Return m_oGNetPlus.EnumCommPort
    End Function

#Region "GNetPlus Events"
    ''' <summary>
    ''' Each forwarding handler swallows exceptions thrown by subscribers, so a failing subscriber
    ''' does not throw back into GNetPlus event raising.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Sub m_oGNetPlus_OnPort(ByVal sender As Object, ByVal iAction As IMSComm.CommPortEventConstants, ByVal CommPort As String) Handles m_oGNetPlus.OnPort
        Try
            RaiseEvent OnPort(Me, iAction, CommPort)
        Catch ex As Exception

        End Try
    End Sub

    <DebuggerNonUserCode()> _
    Private Sub m_oGNetPlus_OnMonitor(ByVal sender As Object, ByVal iType As GNetPlus.CommMonitorTypeConstants, ByVal iEvent As GNetPlus.CommMonitorEventConstants, ByVal bBuffer() As Byte) Handles m_oGNetPlus.OnMonitor
        Try
            ' The monitor type, event kind and byte buffer are passed to subscribers exactly as
            ' GNetPlus delivered them.
            RaiseEvent OnMonitor(Me, iType, iEvent, bBuffer)
        Catch ex As Exception
        End Try
    End Sub

    <DebuggerNonUserCode()> _
    Private Sub m_oGNetPlus_OnPortOpen(ByVal sender As Object, ByVal bIsPortOpened As Boolean) Handles m_oGNetPlus.OnPortOpen
        ' Every cached per-connection value goes back to its default on open, before
        ' IsCYTERENDevice is read below.
        Dim bIsOpen As Boolean
        ' bIsOpen starts True, so a close notification (bIsPortOpened False) skips the reset block
        ' and is always raised.
        bIsOpen = True
        If bIsPortOpened = True Then
            m_oCurrentTag = Nothing
            m_iMaxEEPRomReadWriteLen = MAX_EEPROM_READ_WRITE_LEN
            m_bIsSupportEEPRomReadLenChecked = False
            m_iLastSensitivitys = Nothing
            m_szLastSensitivityDeviceInfo = Nothing
            m_bIsSupportSecurityCode = False
            m_szSecurityCode = Nothing

            m_oDeviceInfo = Nothing
            m_bIsCYTERENDevice = False
            m_bIsCYTERENDeviceChecked = False

            m_bIsCheckGPIOMaxPins = False
            m_iGPIOMaxPins = GPIO_DEFAULT_MAX_PINS
            m_bGPIOMaxPinNo = GPIOPinNoConstants.GPIO13

            m_bIsCheckTriggerMaxSourceCount = False
            m_iTriggerMaxSourceCount = 0
            m_bIsTagEventTypeChecked = False
            m_bIsTagEventTypeSupported = False
            ' -1 is the reset value for the reflect power value; every other cached value above
            ' goes back to Nothing, False, zero or its named default.
            m_iReflectPowerGValue = -1
            ' Except for TCPListenerComm, a port whose IsCYTERENDevice is False is closed again and
            ' OnPortOpen is not raised. Close notifications are always raised.
            If Not TypeOf m_oGNetPlus.CurrentMSComm Is TCPListenerComm Then
                If (IsCYTERENDevice = False) Then
                    ' The port is closed from inside its own open notification, and bIsOpen False
                    ' stops subscribers from seeing an open that was just undone.
                    m_oGNetPlus.PortOpen = False
                    bIsOpen = False
                End If
            End If

        End If

        If bIsOpen = True Then
            Try
                RaiseEvent OnPortOpen(Me, bIsPortOpened)
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region

    Public Property RTSEnable() As Boolean
        Get
            RTSEnable = m_oGNetPlus.RTSEnable
        End Get
        Set(ByVal Value As Boolean)
            m_oGNetPlus.RTSEnable = Value
        End Set
    End Property

    Public Property DTREnable() As Boolean
        Get
            DTREnable = m_oGNetPlus.DTREnable
        End Get
        Set(ByVal Value As Boolean)
            m_oGNetPlus.DTREnable = Value
        End Set
    End Property

    Public ReadOnly Property CDHolding() As Boolean
        Get
            Return m_oGNetPlus.CDHolding
        End Get
    End Property

    Public ReadOnly Property DSRHolding() As Boolean
        Get
            Return m_oGNetPlus.DSRHolding
        End Get
    End Property

    Public ReadOnly Property CTSHolding() As Boolean
        Get
            Return m_oGNetPlus.CTSHolding
        End Get
    End Property

    ''' <summary>
    ''' Timeout is the same GNetTimeout that Connect overwrites from the baud rate, so a value set
    ''' before Connect is replaced, and it should be set after Connect to stick.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return m_oGNetPlus.GNetTimeout
        End Get
        Set(ByVal Value As Integer)
            m_oGNetPlus.GNetTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' InventoryTags and SelectTagGetReplyTagInfo read this address when they build TagInfo
    ''' results, so each tag carries the address in effect at parse time.
    ''' </summary>
    Public Property CurrentAddress() As Byte
        Get
            Return m_oGNetPlus.CurrentAddress
        End Get
        Set(ByVal Value As Byte)
            m_oGNetPlus.CurrentAddress = Value
        End Set
    End Property

#End Region

#Region "Inventory Tags"

    Public Function InventoryTags() As List(Of TagInfo)
        ' Passing False goes through the Boolean overload, which maps it to plain EPC mode; each
        ' shorter overload fills in the default timeout and the default new-tag-event flag.
        Return InventoryTags(False, INVENTORY_TAG_TIMEOUT, INVENTORY_TAG_RAISE_NEW_TAG_EVENT)
    End Function

    Public Function InventoryTags(ByVal iWaitNextTagTimeout As Integer) As List(Of TagInfo)
        Return InventoryTags(False, iWaitNextTagTimeout, INVENTORY_TAG_RAISE_NEW_TAG_EVENT)
    End Function

    Public Function InventoryTags(ByVal bIsReplyTagWithTID As Boolean) As List(Of TagInfo)
        Return InventoryTags(bIsReplyTagWithTID, INVENTORY_TAG_TIMEOUT, INVENTORY_TAG_RAISE_NEW_TAG_EVENT)
    End Function

    Public Function InventoryTags(ByVal bInvetoryTagMode As InvetoryTagModeConstants) As List(Of TagInfo)
        Return InventoryTags(bInvetoryTagMode, INVENTORY_TAG_TIMEOUT, INVENTORY_TAG_RAISE_NEW_TAG_EVENT)
    End Function

    Public Function InventoryTags(ByVal bIsReplyTagWithTID As Boolean, ByVal iWaitNextTagTimeout As Integer) As List(Of TagInfo)
        Return InventoryTags(bIsReplyTagWithTID, iWaitNextTagTimeout, INVENTORY_TAG_RAISE_NEW_TAG_EVENT)
    End Function

    Public Function InventoryTags(ByVal bInvetoryTagMode As InvetoryTagModeConstants, ByVal iWaitNextTagTimeout As Integer) As List(Of TagInfo)
        Return InventoryTags(bInvetoryTagMode, iWaitNextTagTimeout, INVENTORY_TAG_RAISE_NEW_TAG_EVENT)
    End Function

    Public Function InventoryTags(ByVal bIsReplyTagWithTID As Boolean, ByVal iWaitNextTagTimeout As Integer, ByVal bIsRaiseNewTagEvent As Boolean) As List(Of TagInfo)
        Dim bInventoryMode As InvetoryTagModeConstants

        bInventoryMode = InvetoryTagModeConstants.EPC
        ' True picks XEPC mode and False picks EPC mode, and the call then forwards to the
        ' mode-based overload.
        If bIsReplyTagWithTID Then
            bInventoryMode = InvetoryTagModeConstants.XEPC
        End If
        Return InventoryTags(bInventoryMode, iWaitNextTagTimeout, bIsRaiseNewTagEvent)
    End Function

    Public Function InventoryTags(ByVal bInvetoryTagMode As InvetoryTagModeConstants, ByVal iWaitNextTagTimeout As Integer, ByVal bIsRaiseNewTagEvent As Boolean) As List(Of TagInfo)
        Dim iSaveTimeOut As Integer
        Dim oResults As List(Of TagInfo)
        Dim iAddress As Integer
        Dim bOutPuts() As Byte
        Dim iReplyValueCount As Integer
        Dim iReplyValueLoop As Integer

        oResults = Nothing
        With m_oGNetPlus
            'save timeout
            iSaveTimeOut = .WaitMultipleReplyTimeout
            ' The multi-reply wait is swapped for iWaitNextTagTimeout only for this call and
            ' restored after the Try block, so it is restored even when parsing throws.
            .WaitMultipleReplyTimeout = iWaitNextTagTimeout
            Try
                ' A mode outside the EPC..QueryLast range is replaced by XEPC, not by EPC.
                If bInvetoryTagMode < InvetoryTagModeConstants.EPC OrElse bInvetoryTagMode > InvetoryTagModeConstants.QueryLast Then bInvetoryTagMode = InvetoryTagModeConstants.XEPC

                ' One inventory query can produce several reply values, and each one is parsed
                ' below as a separate tag.
                If .Query(CommandGroupConstants.CS108_CS468_UM800_UM800L_UM800LV_UMR800L_INVENTORY_GROUP, bInvetoryTagMode) Then
                    ' The address is read once, and every tag from this inventory is stamped with
                    ' it.
                    iAddress = .CurrentAddress
                    iReplyValueCount = .GetReplyValuesCount
                    ' With no reply values, or when Query fails, oResults stays Nothing, so
                    ' callers get Nothing instead of an empty list.
                    If 0 < iReplyValueCount Then
                        oResults = New List(Of TagInfo)
                        'Parse tag infos
                        For iReplyValueLoop = 0 To iReplyValueCount - 1
                            bOutPuts = Nothing
                            If .GetReplyValues(iReplyValueLoop, bOutPuts, -1, 0) Then
                                If Not bOutPuts Is Nothing Then
                                    ' Reply values of 6 bytes or fewer are skipped before
                                    ' BytesToTagInfo is called, and a Nothing from BytesToTagInfo
                                    ' is skipped as well.
                                    If 6 < bOutPuts.Length Then
                                        Dim oTagInfo As TagInfo
                                        oTagInfo = BytesToTagInfo(iAddress, bOutPuts, 0)
                                        If Not oTagInfo Is Nothing Then
                                            oResults.Add(oTagInfo)
                                            ' OnNewTag fires for each tag as soon as it is parsed,
                                            ' before the full list is returned; an exception from
                                            ' a subscriber is reported and the loop continues with
                                            ' the next value.
                                            If bIsRaiseNewTagEvent Then
                                                Try
                                                    RaiseEvent OnNewTag(Me, oTagInfo)
                                                Catch ex As Exception
                                                    DisplayException("UM800L.InventoryTags - ", ex)
                                                End Try
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' An exception during the loop still returns the tags parsed up to that point,
                ' because oResults is kept.
                DisplayException("UM800L.InventoryTags - ", ex)
            End Try
            .WaitMultipleReplyTimeout = iSaveTimeOut
        End With
        InventoryTags = oResults
    End Function
#End Region

#Region "Gen2 Select Tag"
    ''' <summary>
    ''' The request is one length byte followed by the EPC bytes, e.g. a 12-byte EPC gives a 13-byte
    ''' array whose first byte is 12; Nothing, empty or longer than UHF_PC_EPC_MAX_BYTE_LENGTH
    ''' returns False with nothing sent.
    ''' </summary>
    Public Function SelectTag(ByVal bEPCs() As Byte) As Boolean
        Dim bInputs() As Byte
        Dim iEPCByteLen As Integer
        SelectTag = False
        iEPCByteLen = 0
        If Not bEPCs Is Nothing Then iEPCByteLen = bEPCs.Length
        If 0 < iEPCByteLen AndAlso iEPCByteLen <= UHF_PC_EPC_MAX_BYTE_LENGTH Then

            'make inputs
            ReDim bInputs(iEPCByteLen)

            'Set EPC length
            bInputs(0) = CByte(iEPCByteLen)

            'copy EPC
            Array.Copy(bEPCs, 0, bInputs, 1, iEPCByteLen)

            'Query
            SelectTag = m_oGNetPlus.Query(QueryCodes.SELECT_TAG, bInputs, -1, 0, 0, 0, -1)
            ' A successful query alone is not enough: the reply must also parse into a TagInfo.
            ' This overload does not clear m_oCurrentTag first, so a reply that fails to parse
            ' leaves the earlier tag there.
            If SelectTag Then
                If Not SelectTagGetReplyTagInfo() Is Nothing Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    Public Function SelectTag(ByVal szEPCHex As String) As Boolean
        ' The hex text is turned into bytes with HexToBytes and then checked by the byte
        ' overload's length rules.
        SelectTag = SelectTag(HexToBytes(szEPCHex))
    End Function

    Public Function SelectTag(ByVal bMemBank As Gen2.MemBank, ByVal bMaskDatas() As Byte) As TagInfo
        Return SelectTag(New Gen2.SelectTagInfo(bMemBank, bMaskDatas))
    End Function

    Public Function SelectTag(ByVal ParamArray oMemBanks() As Gen2.SelectMemBankData) As TagInfo
        Return SelectTag(New Gen2.SelectTagInfo(oMemBanks))
    End Function

    Public Function SelectTag(ByVal oMemBankList As List(Of Gen2.SelectMemBankData)) As TagInfo
        ' A Nothing list throws a NullReferenceException from ToArray before any request is built.
        Return SelectTag(New Gen2.SelectTagInfo(oMemBankList.ToArray))
    End Function

    ''' <summary>
    ''' The request is a 3-byte header (select flag 0, session, target) written once, then for each
    ''' bank 7 bytes (action, bank, 4-byte big-endian start bit, bit length) followed by the mask
    ''' bytes.
    ''' </summary>
    Public Function SelectTag(ByVal oSelectTagInfo As Gen2.SelectTagInfo) As TagInfo
        Dim oResult As TagInfo
        Dim bInputs() As Byte
        Dim iInputsIndex As Integer
        oResult = Nothing
        If Not oSelectTagInfo Is Nothing AndAlso Not oSelectTagInfo.MemBanks Is Nothing Then
            Dim iMemBankLoop As Integer

            ' A 256-byte scratch buffer is filled and then trimmed to the bytes actually used
            ' before sending.
            ReDim bInputs(255)
            ' The current tag is cleared before anything is sent, so a failed select leaves no
            ' current tag.
            m_oCurrentTag = Nothing
            iInputsIndex = 0
            For iMemBankLoop = 0 To oSelectTagInfo.MemBanks.Length - 1
                Dim iMaskBitLen As Integer
                Dim iMaskByteLen As Integer
                iMaskBitLen = oSelectTagInfo.MemBanks(iMemBankLoop).MaskBitLength

                ' The bit length is rounded up to whole bytes: 12 bits gives 2 bytes, 16 gives 2,
                ' 17 gives 3.
                iMaskByteLen = (iMaskBitLen + 7) >> 3
                ' A zero-length mask, or a bank whose 7 bytes plus mask would reach index 255,
                ' resets iInputsIndex to 0 and ends the loop, so nothing is sent and Nothing is
                ' returned even if earlier banks fit.
                If 0 = iMaskByteLen OrElse (iInputsIndex + iMaskByteLen + 7) >= 255 Then
                    iInputsIndex = 0
                    Exit For
                End If

                ' The header is written only for the first bank, which moves the write position to
                ' 3; e.g. one bank with a 96-bit mask ends at 3 + 7 + 12 = 22.
                If 0 = iInputsIndex Then
                    'Fill select flag
                    bInputs(0) = &H0
                    With oSelectTagInfo
                        'Fill sesstion
                        bInputs(1) = CByte(.Sesstion)
                        'Fill target
                        bInputs(2) = CByte(.Target)
                    End With
                    'add pointer
                    iInputsIndex = 3
                End If

                With oSelectTagInfo.MemBanks(iMemBankLoop)
                    'fill action
                    bInputs(iInputsIndex + 0) = CByte(.Action)
                    'fill mem bank
                    bInputs(iInputsIndex + 1) = CByte(.MemBank)
                    'fill start bit
                    Dim iMaskStartBit As Integer = .MaskStartBit
                    ' The start bit is stored most significant byte first, e.g. bit 32 becomes 00
                    ' 00 00 20.
                    bInputs(iInputsIndex + 2) = CByte((iMaskStartBit >> 24) And &HFF)
                    bInputs(iInputsIndex + 3) = CByte((iMaskStartBit >> 16) And &HFF)
                    bInputs(iInputsIndex + 4) = CByte((iMaskStartBit >> 8) And &HFF)
                    bInputs(iInputsIndex + 5) = CByte(iMaskStartBit And &HFF)
                    'fill mask bit length
                    bInputs(iInputsIndex + 6) = CByte(iMaskBitLen And &HFF)
                    iInputsIndex += 7
                    ' MaskDatas must hold at least iMaskByteLen bytes, or Array.Copy throws here.
                    Array.Copy(.MaskDatas, 0, bInputs, iInputsIndex, iMaskByteLen)
                    iInputsIndex += iMaskByteLen
                End With
            Next

            If 0 < iInputsIndex Then
                ReDim Preserve bInputs(iInputsIndex - 1)
                'Send query
                If m_oGNetPlus.Query(QueryCodes.SELECT_TAG, bInputs, -1, 0, 0, 0, -1) Then
                    ' The parsed reply becomes both the return value and, on success,
                    ' m_oCurrentTag.
                    oResult = SelectTagGetReplyTagInfo()
                End If
            End If
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Reply byte 0 is a data length, and the PC+EPC bytes start at byte 1, with their length taken
    ''' from byte 1. If the data length is larger, the extra bytes inside it are TID; otherwise a
    ''' separate TID-length byte may follow the EPC. A TID count byte may come after that.
    ''' </summary>
    Private Function SelectTagGetReplyTagInfo() As TagInfo
        Dim oResult As TagInfo
        Dim bOutputs() As Byte
        Dim iAddress As Integer
        oResult = Nothing
        bOutputs = Nothing
        iAddress = m_oGNetPlus.CurrentAddress
        Dim iDataLen As Integer
        With m_oGNetPlus
            If .GetReplyValue(bOutputs, -1, 0) Then
                ' Replies shorter than 3 bytes leave iDataLen at 0, so no tag is built.
                If bOutputs.Length >= 3 Then iDataLen = bOutputs(0)
                If 0 < iDataLen Then
                    Dim bEPCs() As Byte
                    Dim bTIDs() As Byte
                    Dim iUIIByteLen As Integer
                    Dim iOffset As Integer
                    Dim iTIDByteCount As Integer
                    Dim bIsTIDExists As Boolean
                    Dim iTIDCount As Integer

                    bEPCs = Nothing
                    bTIDs = Nothing
                    iTIDCount = -1
                    iOffset = 0
                    iTIDByteCount = 0
                    bIsTIDExists = False

                    iUIIByteLen = Gen2.GetPCEPCByteLength(bOutputs(1))

                    ' Example: data length 26 with a PC+EPC length of 14 gives 12 TID bytes
                    ' starting at offset 15 and ending at offset 27. A data length of 14 instead
                    ' puts a TID-length byte at offset 15.
                    If iDataLen > iUIIByteLen Then
                        iTIDByteCount = iDataLen - iUIIByteLen
                        iOffset = 1 + iUIIByteLen
                        bIsTIDExists = True
                    Else
                        iOffset = 1 + iDataLen
                        If iOffset < bOutputs.Length Then
                            iTIDByteCount = bOutputs(iOffset)
                            iOffset += 1
                        End If
                    End If

                    ' TID bytes are copied only when they fit completely inside the reply. In the
                    ' first layout bIsTIDExists is already True, even if bTIDs stays Nothing.
                    If 0 < iTIDByteCount Then
                        Dim iTIDEnd As Integer = iOffset + iTIDByteCount
                        If iTIDEnd <= bOutputs.Length Then
                            ReDim bTIDs(iTIDByteCount - 1)
                            Array.Copy(bOutputs, iOffset, bTIDs, 0, iTIDByteCount)
                            iOffset = iTIDEnd
                            bIsTIDExists = True
                        End If
                    End If
                    ' iTIDCount stays -1 when no byte is left for it.
                    If iOffset < bOutputs.Length Then
                        iTIDCount = bOutputs(iOffset)
                        iOffset += 1
                    End If

                    ' When the declared lengths point past the end of the reply, no tag is built
                    ' and Nothing is returned.
                    If iOffset <= bOutputs.Length Then
                        If 0 < iUIIByteLen Then
                            ReDim bEPCs(iUIIByteLen - 1)
                            Array.Copy(bOutputs, 1, bEPCs, 0, iUIIByteLen)
                            'Create result
                            oResult = NewTagInfo(iAddress, -1, Integer.MinValue, 0, bIsTIDExists, bEPCs, bTIDs, iTIDCount)
                            'Save last tag
                            m_oCurrentTag = oResult
                        End If
                    Else
                        iDataLen = 0
                    End If
                End If
            End If
        End With
        Return oResult
    End Function

    ''' <summary>
    ''' Builds select masks from a known tag: an EPC bank with all EPC bytes, and a TID bank
    ''' starting at bit 0. With neither EPC nor TID present, the result is Nothing, and SelectTag
    ''' then sends nothing.
    ''' </summary>
    Private Function GetSelectTagInfo(ByVal oTagInfo As TagInfo) As Gen2.SelectTagInfo
        Dim oMemBanks As List(Of Gen2.SelectMemBankData)
        Dim oSelectTagInfo As Gen2.SelectTagInfo
        oMemBanks = New List(Of Gen2.SelectMemBankData)
        oSelectTagInfo = Nothing
        If Not oTagInfo Is Nothing Then
            With oTagInfo
                If Not .EPCs Is Nothing Then
                    oMemBanks.Add(New Gen2.SelectMemBankData(Gen2.MemBank.EPC, .EPCs))
                End If
                If Not .TIDs Is Nothing Then
                    ' TID
                    Dim iTIDByteLen As Integer
                    Dim iTIDBitLen As Integer
                    With .TIDInfo
                        If .IsXTIDSupported Then
                            ' With XTID support the length is 2 bytes plus 2 per serial-number
                            ' word, e.g. 3 words gives 8; without XTID it is 8 bytes.
                            iTIDByteLen = 2 + (.SerialNumberWordLength << 1)
                        Else
                            iTIDByteLen = 8
                        End If
                    End With

                    ' Four more bytes are added, the total is capped at the TID's actual length
                    ' and converted to bits: 8 + 4 = 12 bytes gives 96 bits, while a 10-byte TID
                    ' gives 80 bits.
                    iTIDBitLen = 4 + iTIDByteLen
                    If iTIDBitLen > .TIDs.Length Then iTIDBitLen = .TIDs.Length
                    iTIDBitLen = iTIDBitLen << 3

                    oMemBanks.Add(New Gen2.SelectMemBankData(Gen2.MemBank.TID, 0, CByte(iTIDBitLen), .TIDs))

                End If
            End With
            If oMemBanks.Count > 0 Then oSelectTagInfo = New Gen2.SelectTagInfo(oMemBanks)
        End If
        Return oSelectTagInfo
    End Function


    Public Function SelectTag(ByVal oTagInfo As TagInfo) As TagInfo
        Return SelectTag(GetSelectTagInfo(oTagInfo))
    End Function
#End Region

#Region "Direct Gen2 Command"
    ''' <summary>
    ''' Only the ReplyWithTID bit of m_bXEPCExternFlag is read or changed, so other bits in that
    ''' flag are kept; DirectGen2Command passes the whole flag on.
    ''' </summary>
    Public Property ReplyXEPCWithTID() As Boolean
        Get
            ReplyXEPCWithTID = False
            If (m_bXEPCExternFlag And XEPCExternFlagConstants.ReplyWithTID) <> 0 Then ReplyXEPCWithTID = True
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_bXEPCExternFlag = m_bXEPCExternFlag Or XEPCExternFlagConstants.ReplyWithTID
            Else
                m_bXEPCExternFlag = m_bXEPCExternFlag And (Not XEPCExternFlagConstants.ReplyWithTID)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the prefix shared by direct commands: byte 0 with flags and EPC length, then an
    ''' optional 4-byte password, optional 2 extern bytes and the EPC. On return iLen is the offset
    ''' where the caller appends its own data.
    ''' </summary>
    Private Function MakePasswordWithXEPCHeader(ByRef bParams() As Byte, ByRef iLen As Integer, ByVal szAccessPassword As String, ByVal szEPC As String, ByVal bExternFlag As XEPCExternFlagConstants) As Boolean
        Dim bPassWord() As Byte
        Dim iPasswordLen As Integer
        Dim bEPC() As Byte
        Dim iEPCLen As Integer

        iLen = 1
        MakePasswordWithXEPCHeader = True
        ReDim bParams(0)

        ' A Nothing password adds no password section and leaves byte 0 at 0. An empty string
        ' sends 4 zero bytes, and hex that is not exactly 4 bytes makes the result False.
        If Not szAccessPassword Is Nothing Then
            iPasswordLen = 0

            bPassWord = Nothing

            If 0 < szAccessPassword.Length Then
                bPassWord = HexToBytes(szAccessPassword)
                If Not bPassWord Is Nothing Then iPasswordLen = bPassWord.Length
            End If

            If iPasswordLen = 0 Then
                iPasswordLen = 4
                ReDim bPassWord(iPasswordLen - 1)
            End If

            If 4 <> iPasswordLen Then
                MakePasswordWithXEPCHeader = False
            Else
                iLen += iPasswordLen

                ReDim bParams(iLen - 1)

                ' The high bit marks that password bytes follow, and the low 7 bits are filled
                ' below with the EPC length or &H7F.
                bParams(0) = EPCLEN_PASSWORD_FLAG

                Array.Copy(bPassWord, 0, bParams, 1, iPasswordLen)
            End If
        End If

        iEPCLen = 0
        bEPC = Nothing
        If Not szEPC Is Nothing Then
            ' PREVIOUS_EPC adds only a flag bit in byte 0 and no EPC bytes.
            If szEPC = PREVIOUS_EPC Then
                bParams(0) = bParams(0) Or EPCLEN_PREVIOUS_EPC
            Else
                bEPC = HexToBytes(szEPC)

                iEPCLen = bEPC.Length
                'Len must be even and at least 2
                If 2 > iEPCLen OrElse (iEPCLen And 1) <> 0 Then
                    iEPCLen = 0
                    MakePasswordWithXEPCHeader = False
                End If
            End If

        End If

        Dim bIsXEPCWithTID As Boolean
        If MakePasswordWithXEPCHeader Then
            Dim iTotalLen As Integer
            Dim bTemp As Byte
            ' Example: a password, a 14-byte EPC and a nonzero extern flag give 1 + 4 + 2 + 14 =
            ' 21 bytes.
            iTotalLen = iLen
            If 0 < iEPCLen Then
                iTotalLen += iEPCLen
                bParams(0) = CByte(bParams(0) Or (iEPCLen And EPCLEN_LENGTH_MASK))
            End If

            If bExternFlag <> 0 Then
                iTotalLen += 2
            End If

            'Set length
            ReDim Preserve bParams(iTotalLen - 1)
            ' With an extern flag, byte 0 keeps only the password bit plus the extern marker, and
            ' the length bits move to the second extern byte after the flag byte.
            If bExternFlag <> 0 Then
                bTemp = bParams(0)
                bParams(0) = (EPCLEN_PASSWORD_FLAG And bTemp) Or EPCLEN_EXTERN_HEADER
                bTemp = bTemp And EPCLEN_LENGTH_MASK
                bParams(iLen) = bExternFlag
                bParams(iLen + 1) = bTemp
                iLen += 2
            End If
            If 0 < iEPCLen Then
                'copy EPC
                Array.Copy(bEPC, 0, bParams, iLen, iEPCLen)
                iLen += iEPCLen

                Dim bTIDs() As Byte
                Dim iPCEPCLen As Integer

                bTIDs = Nothing
                ' Bytes beyond the PC+EPC length from the first EPC byte are split off as TID;
                ' e.g. a 26-byte value with a PC+EPC length of 14 gives 12 TID bytes.
                iPCEPCLen = Gen2.GetPCEPCByteLength(bEPC(0))
                If iEPCLen > iPCEPCLen Then
                    Dim iTIDLen As Integer
                    iTIDLen = iEPCLen - iPCEPCLen
                    ReDim bTIDs(iTIDLen - 1)
                    bIsXEPCWithTID = True
                    Array.Copy(bEPC, iPCEPCLen, bTIDs, 0, iTIDLen)
                    ReDim Preserve bEPC(iPCEPCLen - 1)
                End If
                ' bIsXEPCWithTID is True only when trailing TID bytes were split off.
                m_oCurrentTag = NewTagInfo(-1, -1, Integer.MinValue, 0, bIsXEPCWithTID, bEPC, bTIDs, -1)
            End If
        End If
    End Function

#Region "4 DirectGen2Command"
    ''' <summary>
    ''' After the shared prefix it appends the command code, the 16-bit receive bit length and the
    ''' 16-bit transmit bit length (high byte first), then the command data.
    ''' </summary>
    Public Function DirectGen2Command(ByVal szAccessPassword As String, _
                                        ByVal szEPC As String, _
                                        ByVal bDirectGen2CommandCode As DirectGen2CommandCode, _
                                        ByVal iRxBitLength As Integer, _
                                        ByVal iTxBitLength As Integer, _
                                        ByVal bCommandDatas As Byte(), _
                                        ByVal bRxBuffer As Byte(), _
                                        ByVal iRxBufferOffset As Integer, _
                                        ByVal iRxBufferLength As Integer) As Boolean
        Dim bParams() As Byte
        Dim iLen As Integer
        Dim iCommandDataLen As Integer
        Dim iExpectedTxByteLen As Integer
        DirectGen2Command = False
        iLen = 0
        bParams = Nothing
        DirectGen2Command = MakePasswordWithXEPCHeader(bParams, iLen, szAccessPassword, szEPC, m_bXEPCExternFlag)
        If DirectGen2Command Then
            'Copy Command
            iCommandDataLen = 0
            If Not bCommandDatas Is Nothing Then iCommandDataLen = bCommandDatas.Length

            ' Example: a 1-byte prefix and 3 data bytes give 1 + 5 + 3 = 9 bytes.
            ReDim Preserve bParams(iLen + 5 + iCommandDataLen - 1)
            bParams(iLen) = bDirectGen2CommandCode
            bParams(iLen + 1) = CByte((iRxBitLength >> 8) And &HFF)
            bParams(iLen + 2) = CByte(iRxBitLength And &HFF)
            bParams(iLen + 3) = CByte((iTxBitLength >> 8) And &HFF)
            bParams(iLen + 4) = CByte(iTxBitLength And &HFF)
            iLen += 5
            ' The transmit bit length must round up to exactly the number of data bytes, e.g. 20
            ' bits needs 3 bytes; a mismatch returns False with nothing sent.
            iExpectedTxByteLen = (iTxBitLength + 7) >> 3
            DirectGen2Command = iExpectedTxByteLen = iCommandDataLen
            If DirectGen2Command Then
                If 0 < iCommandDataLen Then
                    Array.Copy(bCommandDatas, 0, bParams, iLen, iCommandDataLen)
                    iLen += iCommandDataLen
                End If
                'Send command and wait ack
                DirectGen2Command = QueryWithReplyEPC(QueryCodes.DIRECT_GEN2_COMMAND000, bParams, -1, 0, 0, 0)
                ' Reply bits are copied into the caller's buffer at the given offset and length.
                ' Copy errors are swallowed, so the result stays True even when the buffer is too
                ' small.
                If DirectGen2Command AndAlso Not bRxBuffer Is Nothing Then
                    Try
                        m_oGNetPlusBitsReplyWithoutEPC.CopyTo(bRxBuffer, iRxBufferOffset, iRxBufferLength)
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas() As Byte, ByVal bRxBuffer() As Byte, ByVal iRxBufferOffset As Integer, ByVal iRxBufferLength As Integer) As Boolean
        ' A Nothing tag gives a Nothing EPC, so no EPC is sent.
        Return DirectGen2Command(szAccessPassword, GetTagXEPC(oTag), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas() As Byte, ByVal bRxBuffer() As Byte, ByVal iRxBufferOffset As Integer, ByVal iRxBufferLength As Integer) As Boolean
        ' CType(Nothing, String) makes the call resolve to the String overload instead of the
        ' TagInfo overload.
        Return DirectGen2Command(szAccessPassword, CType(Nothing, String), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function

    Public Function DirectGen2Command(ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas() As Byte, ByVal bRxBuffer() As Byte, ByVal iRxBufferOffset As Integer, ByVal iRxBufferLength As Integer) As Boolean
        Return DirectGen2Command(Nothing, CType(Nothing, String), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, bRxBuffer, iRxBufferOffset, iRxBufferLength)
    End Function
#End Region

#Region "3 Not using rx buffer, iRxBufferOffset, iRxBufferLength"
    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas() As Byte) As Boolean
        ' Passing a Nothing buffer means the reply bits are not copied anywhere.
        Return DirectGen2Command(szAccessPassword, szEPC, bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas() As Byte) As Boolean
        Return DirectGen2Command(szAccessPassword, GetTagXEPC(oTag), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function

    Public Function DirectGen2Command(ByVal szAccessPassword As String, ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas() As Byte) As Boolean
        Return DirectGen2Command(szAccessPassword, CType(Nothing, String), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function

    Public Function DirectGen2Command(ByVal bDirectCommandCode As DirectGen2CommandCode, ByVal iRxBitLength As Integer, ByVal iTxBitLength As Integer, ByVal bCommandDatas() As Byte) As Boolean
        Return DirectGen2Command(Nothing, CType(Nothing, String), bDirectCommandCode, iRxBitLength, iTxBitLength, bCommandDatas, Nothing, 0, 0)
    End Function
#End Region

#End Region

#Region "MultiReadTag"
    Private Function GetTagXEPC(ByVal oTagInfo As TagInfo) As String
        Dim szResult As String
        szResult = Nothing
        ' A Nothing tag gives Nothing, which callers treat as no EPC.
        If Not oTagInfo Is Nothing Then szResult = oTagInfo.XEPCHex
        Return szResult
    End Function

    Public Function MultiReadTag(ByVal bMemBank As Gen2.MemBank) As UM800L.MultiResultList
        ' With no range given, reading starts at word 0 and uses READ_TO_END_OF_MEM_LENGTH, and
        ' every overload forwards to the password, EPC and bank-array form.
        Return MultiReadTag(Nothing, CType(Nothing, String), New Gen2.MemBankData(bMemBank, 0, READ_TO_END_OF_MEM_LENGTH))
    End Function

    Public Function MultiReadTag(ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As UM800L.MultiResultList
        Return MultiReadTag(Nothing, CType(Nothing, String), New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength))
    End Function

    Public Function MultiReadTag(ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As UM800L.MultiResultList
        Return MultiReadTag(Nothing, CType(Nothing, String), TagMemBankList)
    End Function

    Public Function MultiReadTag(ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        ' As with SelectTag, a Nothing list throws from ToArray before any request is sent.
        Return MultiReadTag(Nothing, CType(Nothing, String), TagMemBankList.ToArray)
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal bMemBank As Gen2.MemBank) As UM800L.MultiResultList
        Return MultiReadTag(AccessPassword, CType(Nothing, String), New Gen2.MemBankData(bMemBank, 0, READ_TO_END_OF_MEM_LENGTH))
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As UM800L.MultiResultList
        Return MultiReadTag(AccessPassword, CType(Nothing, String), New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength))
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As UM800L.MultiResultList
        Return MultiReadTag(AccessPassword, CType(Nothing, String), TagMemBankList)
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        Return MultiReadTag(AccessPassword, CType(Nothing, String), TagMemBankList.ToArray)
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As Gen2.MemBank) As UM800L.MultiResultList
        Return MultiReadTag(AccessPassword, EPC, New Gen2.MemBankData(bMemBank, 0, READ_TO_END_OF_MEM_LENGTH))
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As UM800L.MultiResultList
        Return MultiReadTag(AccessPassword, EPC, New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength))
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        Return MultiReadTag(AccessPassword, EPC, TagMemBankList.ToArray)
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As Gen2.MemBank) As UM800L.MultiResultList
        ' The tag is reduced to its XEPC hex, so a Nothing tag reads with no EPC.
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData(bMemBank, 0, READ_TO_END_OF_MEM_LENGTH))
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal iWordLength As Integer) As UM800L.MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData(bMemBank, iStartWordAdress, iWordLength))
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As UM800L.MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray)
    End Function

    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As UM800L.MultiResultList
        Return MultiReadTag(AccessPassword, GetTagXEPC(oTag), TagMemBankList)
    End Function

#End Region

End Class
