' Exposes the reader's GPIO, trigger, buzzer, voice, antenna-selection and tag read/write commands
' as methods. Each method packs its arguments into a byte payload and sends it through the shared
' m_oGNetPlus channel with Query. Where a reply is expected, the method fetches it with
' GetReplyValue and parses it into a result object. Most public overloads only adapt their
' arguments (lists, single items, strings, a previous-tag flag) and funnel into one worker per
' command, so the payload and parsing rules live in those workers. GPIO and trigger configuration
' reads also refresh cached pin and source counts that later calls check against, and
' TriggerMaxSourceCount fills its cache by issuing such a read on first use.
Partial Public Class UM800L
    Inherits System.ComponentModel.Component

#Region "System Constants"
#End Region

#Region "System Variables"

#End Region

#Region "[220] GPIO Command"
    ''' <summary>
    ''' Worker for command 220 GPIO configuration. A Set mode first writes the given pin configs
    ''' and, only if that write succeeds, goes on to a read so the caller gets the resulting
    ''' configuration back; a Get mode skips the write. It returns Nothing on invalid input or on
    ''' any failed step. Every read that succeeds also refreshes m_iGPIOMaxPins and m_bGPIOMaxPinNo.
    ''' </summary>
    Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, _
                               ByVal ParamArray oConfigs As GPIOConfigItem()) As GPIOConfigItem()
        ' The header is the two-byte module id (0 for GPIO); the mode byte follows at index 2, so
        ' item pairs start at index 3.
        Const GPIOCONFIG_CMD_HDR_LEN = 2

        GPIOConfig = Nothing
        Dim bIsReturn As Boolean = True

        Select Case bConfigMode
            Case GPIOConfigModeConstants.Set_PinInput, GPIOConfigModeConstants.Set_PinOutput
                ' Cleared so that a rejected or failed write skips the read-back and the method
                ' returns Nothing; the item count must be between 1 and GPIOMaxPins.
                bIsReturn = False
                'Set config item list
                If oConfigs IsNot Nothing AndAlso oConfigs.Length > 0 AndAlso _
                  oConfigs.Length <= GPIOMaxPins Then
                    ' The upper bound 2 + 2n gives 3 + 2n bytes: header, mode, then a pin/config
                    ' pair per item. Three items make 9 bytes, with pairs at offsets 3, 5 and 7.
                    Dim oData As Byte() = New Byte(GPIOCONFIG_CMD_HDR_LEN + _
                                                   (oConfigs.Length << 1) + _
                                                   1 - 1) {}
                    oData(0) = 0 '0x0000: UM800L
                    oData(1) = 0
                    oData(2) = bConfigMode
                    For i = 0 To oConfigs.Length - 1
                        Dim iOffset As Integer = GPIOCONFIG_CMD_HDR_LEN + 1 + (i << 1)
                        With oConfigs(i)
                            oData(iOffset) = .PinNo
                            oData(iOffset + 1) = .Config
                        End With
                        'Switch to next GPIO config item
                    Next
                    ' Only the write's own success decides whether the read-back below is sent.
                    bIsReturn = m_oGNetPlus.Query(220, oData)
                End If
                ' Shifting the mode by 2 lets the second Select treat the finished Set as one of
                ' the Get modes; if the shifted value matches neither Get mode, no read is sent
                ' and the result stays Nothing.
                bConfigMode = bConfigMode + 2
        End Select

        If bIsReturn Then
            ' Reset so that an unmatched mode or a failed read ends with Nothing.
            bIsReturn = False

            Select Case bConfigMode
                Case GPIOConfigModeConstants.GetSystemDefaultConfig, _
                     GPIOConfigModeConstants.GetFromRegister
                    ' The read request is only the header plus the mode byte, 3 bytes in all.
                    Dim oData As Byte() = New Byte(GPIOCONFIG_CMD_HDR_LEN + _
                                                   1 - 1) {}
                    oData(0) = 0 '0x0000: UM800L
                    oData(1) = 0
                    oData(2) = bConfigMode

                    'Send query
                    Dim Reply As Byte() = Nothing

                    ' The caches are cleared before the query, so a failed or too-short reply
                    ' leaves zero pins and GPIO0 instead of earlier values.
                    m_iGPIOMaxPins = 0
                    m_bGPIOMaxPinNo = GPIOPinNoConstants.GPIO0
                    ' The reply must hold at least GPIO_DEFAULT_MAX_PINS bytes, one configuration
                    ' byte per pin, indexed by pin number.
                    If m_oGNetPlus.Query(220, oData) AndAlso _
                       m_oGNetPlus.GetReplyValue(Reply) AndAlso _
                       Reply IsNot Nothing AndAlso _
                       Reply.Length >= GPIO_DEFAULT_MAX_PINS Then
                        'Extract GPIO Config from reply
                        Dim oItems As GPIOConfigItem() = New GPIOConfigItem(Reply.Length - 1) {} : GPIOConfig = oItems
                        For i = 0 To Reply.Length - 1
                            ' Byte i of the reply is the configuration of pin i.
                            oItems(i) = New GPIOConfigItem(i, Reply(i))
                        Next

                        'Default value
                        m_iGPIOMaxPins = GPIO_DEFAULT_MAX_PINS
                        ' These defaults remain when the reply is longer than 256 bytes, because
                        ' the Case below then does not match and the checked flag is not set.
                        m_bGPIOMaxPinNo = GPIOPinNoConstants.GPIO13

                        'Extract number of GPIO pins supported
                        Select Case Reply.Length
                            ' Example: a 16-byte reply sets 16 pins and tries GPIO15 as the
                            ' highest pin number; a value that is not defined in
                            ' GPIOPinNoConstants keeps GPIO13.
                            Case GPIO_DEFAULT_MAX_PINS To 256 '14 - 256
                                m_iGPIOMaxPins = Reply.Length
                                ' Marks the pin count as taken from a reply rather than from the
                                ' default.
                                m_bIsCheckGPIOMaxPins = True

                                'Extract max GPIO pin no.
                                Dim bGPIOMaxPinNo As Byte = CByte(m_iGPIOMaxPins - 1)
                                If System.Enum.IsDefined(GetType(GPIOPinNoConstants), bGPIOMaxPinNo) Then
                                    m_bGPIOMaxPinNo = bGPIOMaxPinNo
                                End If
                        End Select

                        bIsReturn = True
                    End If
            End Select
        End If
    End Function

    ''' <summary>
    ''' Adapts a generic List to the array worker. A Nothing list returns Nothing without any query,
    ''' and a result that is not Nothing is copied into a new List.
    ''' </summary>
    Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, _
                                ByVal oConfigList As System.Collections.Generic.List(Of GPIOConfigItem)) _
                                As System.Collections.Generic.List(Of GPIOConfigItem)

        'Initial return value
        GPIOConfig = Nothing

        'Check input
        If oConfigList IsNot Nothing Then
            Dim Result As GPIOConfigItem() = Nothing
            Result = GPIOConfig(bConfigMode, oConfigList.ToArray)
            If Result IsNot Nothing Then
                GPIOConfig = New System.Collections.Generic.List(Of GPIOConfigItem)()
                GPIOConfig.AddRange(Result)
            End If
        End If

    End Function

    ''' <summary>
    ''' Same adaptation as the List overload, for GPIOConfigList in and out.
    ''' </summary>
    Public Function GPIOConfig(ByVal bConfigMode As GPIOConfigModeConstants, _
                                       ByVal oConfigList As GPIOConfigList) As GPIOConfigList
        'Initial return value
        GPIOConfig = Nothing

        'Check input
        If oConfigList IsNot Nothing Then
            Dim Result As GPIOConfigItem() = Nothing
            Result = GPIOConfig(bConfigMode, oConfigList.ToArray)
            If Result IsNot Nothing Then
                GPIOConfig = New GPIOConfigList()
                GPIOConfig.AddRange(Result)
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads GPIO levels with command 220, sub-command 1. The payload is module id 0, then 1, then
    ''' the requested pin numbers. With no pins the payload is just the two header bytes and all
    ''' sixteen pins, GPIO0 to GPIO15, are reported. It returns Nothing when the query fails or the
    ''' reply is too short.
    ''' </summary>
    Public Function GPIOGetStatus(ByVal ParamArray bGPIONos As GPIOPinNoConstants()) As GPIOStatusList

        'Initialize return value
        GPIOGetStatus = Nothing

        'Check input
        Dim oData As Byte() = Nothing
        Dim bGPIONoCount As Integer = 0

        If bGPIONos IsNot Nothing Then
            bGPIONoCount = bGPIONos.Length
        End If

        ' The upper bound 1 + n gives 2 + n bytes: two header bytes and one byte per requested
        ' pin.
        oData = New Byte(1 + bGPIONoCount + 1 - 1) {}
        oData(0) = 0 '0x0000: UM800L
        oData(1) = 1
        If bGPIONoCount > 0 Then
            ' Pin numbers are copied straight after the header, one byte each, in the caller's
            ' order.
            Array.Copy(bGPIONos, 0, oData, 2, bGPIONoCount)
        End If

        'Send query
        If m_oGNetPlus.Query(220, oData) Then
            Dim bReply As Byte() = Nothing
            ' The reply needs at least 6 bytes and its first byte must also be at least 6; the
            ' level bits sit in bytes 4 and 5.
            If m_oGNetPlus.GetReplyValue(bReply) AndAlso _
                    bReply IsNot Nothing AndAlso _
                    bReply.Length >= 6 AndAlso bReply(0) >= 6 Then
                Dim iGPIOStatus As Integer
                GPIOGetStatus = New GPIOStatusList()
                ' A little-endian 16-bit level mask with byte 4 as the low byte. Example: byte 4 =
                ' &H05 and byte 5 = &H80 give &H8005, so GPIO0, GPIO2 and GPIO15 read 1 and the
                ' rest read 0.
                iGPIOStatus = (CInt(bReply(5)) << 8) Or bReply(4)
                If bGPIONoCount <= 0 Then
                    'Get status from GPIO 0 to GPIO 15
                    Dim iBit As Integer
                    ' Bit n of the mask is the level of GPIOn, so this yields sixteen entries in
                    ' pin order.
                    For iBit = GPIOPinNoConstants.GPIO0 To GPIOPinNoConstants.GPIO15
                        GPIOGetStatus.Add(New GPIOStatus(iBit, _
                                                         (iGPIOStatus >> iBit) And 1))
                    Next
                Else
                    'Get status from specified GPIO
                    For i As Integer = 0 To bGPIONoCount - 1
                        ' Requested pins are reported in the caller's order, duplicates included,
                        ' each read from its own bit of the same mask.
                        GPIOGetStatus.Add(New GPIOStatus(bGPIONos(i), _
                                                         (iGPIOStatus >> bGPIONos(i)) And 1))
                    Next
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' List adapter; a Nothing list becomes a Nothing array, which the worker treats as a request
    ''' for all sixteen pins.
    ''' </summary>
    Public Function GPIOGetStatus(ByVal oGPIONoList As System.Collections.Generic.List(Of GPIOPinNoConstants)) As GPIOStatusList
        'Initialize return value
        GPIOGetStatus = Nothing

        Dim oGPIOPinNos As GPIOPinNoConstants() = Nothing
        If oGPIONoList IsNot Nothing Then
            oGPIOPinNos = oGPIONoList.ToArray
        End If
        GPIOGetStatus = GPIOGetStatus(oGPIOPinNos)

    End Function

    ''' <summary>
    ''' Writes GPIO levels with command 220, header 0 and 2, then a pin/level pair per entry, so two
    ''' entries make 6 bytes. A Nothing or empty array returns False without sending. Only bit 0 of
    ''' each status is sent, so a status value of 2 goes out as 0.
    ''' </summary>
    Public Function GPIOSetStatus(ByVal ParamArray oGPIOStatuses As GPIOStatus()) As Boolean
        Const cmdHdrLen As Integer = 2

        'Initialize return value
        GPIOSetStatus = False

        'Check input
        If oGPIOStatuses IsNot Nothing Then
            'Get GPIO Status list length
            Dim iStatusCount As Integer = oGPIOStatuses.Length
            If iStatusCount > 0 Then
                'Set command
                Dim oData As Byte() = New Byte(cmdHdrLen + (iStatusCount << 1) - 1) {}
                oData(0) = 0  'GPIO module_id is 0
                oData(1) = &H2 'GPIO set_status
                For i = 0 To iStatusCount - 1
                    Dim iOffset As Integer = cmdHdrLen + (i << 1)
                    With oGPIOStatuses(i)
                        'Set GPIO Pin No.
                        oData(iOffset) = .PinNo
                        'Set GPIO status
                        oData(iOffset + 1) = CByte(.Status) And &H1
                        'Switch to next GPIO Status
                    End With
                Next

                ' The result is only the query's success; no reply value is read.
                GPIOSetStatus = m_oGNetPlus.Query(220, oData)
            End If
        End If

    End Function

    ''' <summary>
    ''' Wraps one pin and level into a one-element array for the array worker.
    ''' </summary>
    Public Function GPIOSetStatus(ByVal bPinNo As GPIOPinNoConstants, ByVal bStatus As GPIOStatusConstants) As Boolean
        GPIOSetStatus = GPIOSetStatus(New GPIOStatus() {New GPIOStatus(bPinNo, bStatus)})
    End Function

    ''' <summary>
    ''' A Nothing or empty list returns False without sending anything.
    ''' </summary>
    Public Function GPIOSetStatus(ByVal oGPIOStatusList As System.Collections.Generic.List(Of GPIOStatus)) As Boolean
        'Check input
        GPIOSetStatus = False
        If oGPIOStatusList IsNot Nothing AndAlso _
            oGPIOStatusList.Count > 0 Then
            GPIOSetStatus = GPIOSetStatus(oGPIOStatusList.ToArray)
        End If
    End Function

    ''' <summary>
    ''' Sets output actions with command 220, header 0 and 2, then for each action a pin byte and an
    ''' action byte, plus a third timeout byte for GPIOTimeoutAction entries. Any invalid timeout
    ''' stops the loop and returns False before anything is sent, so a batch is sent whole or not at
    ''' all.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal ParamArray oGPIOActions As GPIOAction()) As Boolean
        'Initialize return value
        GPIOSetOutputAction = False

        'Check input
        Dim iActionCount As Integer = 0
        If oGPIOActions IsNot Nothing Then
            'Get GPIO action list length
            iActionCount = oGPIOActions.Length
            If iActionCount > 0 Then
                'Prepare comand list
                Dim oData As New System.Collections.Generic.List(Of Byte)()
                oData.Add(CByte(0)) 'GPIO module_id is 0
                oData.Add(CByte(2)) 'GPIO cmd_id is 2

                ' Assumed valid until an entry fails its timeout checks; the query below is sent
                ' only if this stays True.
                GPIOSetOutputAction = True
                'Set config item list
                For i = 0 To iActionCount - 1
                    Dim oAction As GPIOAction = oGPIOActions(i)

                    Dim bPinNo As Byte
                    Dim bAction As Byte
                    Dim iTimeout As Integer

                    'Set default value
                    iTimeout = -1

                    'Get GPIO Pin No
                    With oAction
                        bPinNo = .PinNo
                        bAction = .Action
                    End With

                    'Get timeout value
                    Dim oTimeoutAction As GPIOTimeoutAction

                    'Flush out higher bits
                    bPinNo = bPinNo And &H1F
                    ' Only the low 5 bits carry the pin number, 0 to 31; bits 5 and 6 are set
                    ' below as flags.
                    If TypeOf oAction Is GPIOTimeoutAction Then
                        oTimeoutAction = DirectCast(oAction, GPIOTimeoutAction)
                        ' The timeout is given in milliseconds.
                        iTimeout = oTimeoutAction.Timeout
                        'Make sure that timeout value is multiple of 100,
                        If (iTimeout Mod 100) <> 0 Then
                            ' Rejects values that are not on a 100 ms step, such as 150.
                            GPIOSetOutputAction = False
                            Exit For
                        End If

                        'convert to 100 millisecond unit
                        iTimeout = Int(iTimeout / 100)
                        ' After division by 100 the count must be 0 to 127, that is 0 to 12700 ms;
                        ' a negative multiple of 100 such as -100 becomes -1 and is rejected.
                        Select Case iTimeout
                            Case 0 To 127 'Must less than 0x80
                                ' Bit 6 is set exactly for entries that carry the extra timeout
                                ' byte.
                                bPinNo = bPinNo Or &H40
                            Case Else
                                iTimeout = -1
                                GPIOSetOutputAction = False
                                Exit For
                        End Select

                        'Get GPIO Output action
                        If oTimeoutAction.NormalLevel = GPIOStatusConstants.High Then
                            ' Bit 5 is set when the normal level is High. Example: pin 3 with 1500
                            ' ms and a High normal level gives pin byte &H63, followed by the
                            ' action byte and 15.
                            bPinNo = bPinNo Or &H20
                        End If
                        oTimeoutAction = Nothing
                    End If

                    'Create config item
                    With oData
                        'Set GPIO Pin No.
                        'Set GPIO Output action
                        'Set Timeout
                        .Add(bPinNo)
                        .Add(bAction)
                        ' Plain GPIOAction entries keep -1 here and add only two bytes, so entries
                        ' in one payload can differ in length.
                        If iTimeout <> -1 Then
                            .Add(iTimeout And &HFF)
                        End If
                    End With

                    'Switch to next GPIO Action
                Next

                If GPIOSetOutputAction Then
                    ' Sent only when every entry passed its checks; the result is then the query's
                    ' success.
                    GPIOSetOutputAction = m_oGNetPlus.Query(220, oData.ToArray)
                End If
            End If
        End If
    End Function

    Public Function GPIOSetOutputAction(ByVal bPinNo As GPIOPinNoConstants, ByVal bAction As GPIOActionConstants) As Boolean
        GPIOSetOutputAction = GPIOSetOutputAction(New GPIOAction() {New GPIOAction(bPinNo, bAction)})
    End Function

    Public Function GPIOSetOutputAction(ByVal oGPIOActionList As System.Collections.Generic.List(Of GPIOAction)) As Boolean
        'Check input
        GPIOSetOutputAction = False
        If oGPIOActionList IsNot Nothing AndAlso _
            oGPIOActionList.Count > 0 Then
            GPIOSetOutputAction = GPIOSetOutputAction(oGPIOActionList.ToArray)
        End If
    End Function

    ''' <summary>
    ''' Builds a GPIOTimeoutAction, whose timeout is in milliseconds and must be a multiple of 100
    ''' up to 12700; otherwise nothing is sent and False is returned.
    ''' </summary>
    Public Function GPIOSetOutputAction(ByVal bPinNo As GPIOPinNoConstants, _
                                        ByVal bAction As GPIOActionConstants, _
                                        ByVal iTimeout As Integer _
                                       ) As Boolean
        GPIOSetOutputAction = GPIOSetOutputAction(New GPIOAction() {New GPIOTimeoutAction(bPinNo, bAction, iTimeout)})
    End Function

    ''' <summary>
    ''' Number of trigger sources, read from the reader once and cached in m_iTriggerMaxSourceCount.
    ''' </summary>
    Public ReadOnly Property TriggerMaxSourceCount() As Integer
        Get
            TriggerMaxSourceCount = 0

            ' Before the first successful read, a register read fills the count and sets the
            ' checked flag.
            If m_bIsCheckTriggerMaxSourceCount = False Then
                TriggerSourceConfig(TriggerConfigModeConstants.GetFromRegister)
            End If

            ' If the flag is still unset the read failed, so 0 is returned and the next access
            ' tries again.
            If m_bIsCheckTriggerMaxSourceCount Then
                TriggerMaxSourceCount = m_iTriggerMaxSourceCount
            End If
        End Get
    End Property

    ''' <summary>
    ''' Trigger counterpart of GPIOConfig, on module 1, with the same write-then-read flow. The
    ''' pairs are trigger ID and source mask, each cut to one byte. The item count is checked
    ''' against TriggerMaxSourceCount, which may itself send a register read before the write.
    ''' </summary>
    Public Function TriggerSourceConfig(ByVal bConfigMode As TriggerConfigModeConstants, _
                                        ByVal ParamArray oConfigs As TriggerSourceConfigInfo()) As TriggerSourceConfigInfo()
        Const TRIGGERCONFIG_CMD_HDR_LEN = 2

        'Initial return value
        TriggerSourceConfig = Nothing

        'Check status and do action
        Dim bIsReturn As Boolean = True
        Select Case bConfigMode
            'Set mode
            Case TriggerConfigModeConstants.Set_Async, _
                TriggerConfigModeConstants.Set_Sync
                bIsReturn = False
                'Set config item list
                If oConfigs IsNot Nothing AndAlso oConfigs.Length > 0 AndAlso _
                  oConfigs.Length <= TriggerMaxSourceCount Then
                    ' Same layout as the GPIO write: two header bytes, the mode byte, then two
                    ' bytes per item.
                    Dim oData As Byte() = New Byte(TRIGGERCONFIG_CMD_HDR_LEN + _
                                                   (oConfigs.Length << 1) + _
                                                   1 - 1) {}
                    oData(0) = &H1 '0x0001: Trigger Module
                    oData(1) = &H0
                    oData(2) = bConfigMode
                    For i = 0 To oConfigs.Length - 1
                        Dim iOffset As Integer = TRIGGERCONFIG_CMD_HDR_LEN + 1 + (i << 1)
                        With oConfigs(i)
                            oData(iOffset) = .TriggerID And &HFF
                            oData(iOffset + 1) = .SourceMask And &HFF
                        End With
                        'Switch to next trigger config item
                    Next
                    bIsReturn = m_oGNetPlus.Query(220, oData)
                End If
                ' The same shift by 2 as in GPIOConfig moves a finished Set onto a Get mode for
                ' the read-back.
                bConfigMode = bConfigMode + 2
        End Select

        If bIsReturn Then
            bIsReturn = False

            Select Case bConfigMode
                Case TriggerConfigModeConstants.GetSystemDefaultConfig, _
                     TriggerConfigModeConstants.GetFromRegister
                    Dim oData As Byte() = New Byte(TRIGGERCONFIG_CMD_HDR_LEN + _
                                                   1 - 1) {}
                    oData(0) = &H1 '0x0001: Trigger Module
                    oData(1) = &H0
                    oData(2) = bConfigMode

                    'Send query
                    Dim Reply As Byte() = Nothing

                    ' Cleared before the query; a failed query leaves it 0 and the checked flag
                    ' unchanged.
                    m_iTriggerMaxSourceCount = 0
                    If m_oGNetPlus.Query(220, oData) AndAlso _
                       m_oGNetPlus.GetReplyValue(Reply) Then
                        ' The flag and the default are set as soon as any reply arrives, even one
                        ' too short to parse, so TriggerMaxSourceCount then reports
                        ' TRIGGER_MAX_SOURCE_COUNT while this call returns Nothing.
                        m_bIsCheckTriggerMaxSourceCount = True
                        m_iTriggerMaxSourceCount = TRIGGER_MAX_SOURCE_COUNT
                        'Extract trigger source config from reply
                        If Reply IsNot Nothing AndAlso Reply.Length >= 2 Then
                            Dim oItems As TriggerSourceConfigInfo() = New TriggerSourceConfigInfo(Reply.Length - 1) {} : TriggerSourceConfig = oItems
                            For i = 0 To Reply.Length - 1
                                ' Byte i of the reply becomes the source configuration for trigger
                                ' i.
                                oItems(i) = New TriggerSourceConfigInfo(i, Reply(i))
                            Next
                            ' The reply length replaces the default as the source count.
                            m_iTriggerMaxSourceCount = Reply.Length
                            bIsReturn = True
                        End If
                    End If
            End Select
        End If
    End Function

    ''' <summary>
    ''' Sends trigger actions with command 220, header 1 and 2, then an ID/action pair per entry.
    ''' With no actions, a single TriggerA Set action is sent. The result is the query's success.
    ''' </summary>
    Public Function Trigger(ByVal ParamArray oTriggerActionList As TriggerAction()) As Boolean
        Const TRIGGER_CMD_HDR_LEN = 2
        If oTriggerActionList Is Nothing OrElse oTriggerActionList.Length = 0 Then
            ' ReDim replaces only this method's reference to the array.
            ReDim oTriggerActionList(0)
            oTriggerActionList(0) = New TriggerAction(TriggerIDConstants.TriggerA, _
                                                      TriggerActionConstants.Set)

        End If

        'Prepare command
        Dim oData As Byte() = New Byte(TRIGGER_CMD_HDR_LEN + (oTriggerActionList.Length << 1) - 1) {}
        oData(0) = &H1 '0x0001: Trigger Module
        oData(1) = &H2
        ' Pairs start at index 2, so each trigger ID lands at an even index and each action at the
        ' odd index after it.
        Dim iOffset As Integer = TRIGGER_CMD_HDR_LEN
        For Each oAction In oTriggerActionList
            oData(iOffset) = oAction.TriggerID
            iOffset += 1
            oData(iOffset) = oAction.Action
            iOffset += 1
        Next

        Trigger = m_oGNetPlus.Query(220, oData)
    End Function

    Public Function Trigger(ByVal bTriggerIdx As Byte, ByVal bTriggerAction As TriggerActionConstants) As Boolean
        Trigger = Trigger(New TriggerAction() {New TriggerAction(bTriggerIdx, bTriggerAction)})
    End Function

    ''' <summary>
    ''' Reads trigger status with header 1 and 1 and no other payload; only the first reply byte is
    ''' used. It returns Nothing on a failed query or an empty reply.
    ''' </summary>
    Public Function Trigger() As TriggerStatus
        Const TRIGGER_CMD_HDR_LEN = 2

        'Prepare command
        Dim oData As Byte() = New Byte(TRIGGER_CMD_HDR_LEN - 1) {}
        oData(0) = &H1 '0x0001: Trigger Module
        oData(1) = &H1

        'Send query
        Dim Reply As Byte() = Nothing
        Trigger = Nothing
        With m_oGNetPlus
            If .Query(220, oData) AndAlso .GetReplyValue(Reply) AndAlso _
               Reply IsNot Nothing AndAlso 1 <= Reply.Length Then
                Trigger = New TriggerStatus(Reply(0))
            End If
        End With
    End Function
#End Region

#Region "[176] Buzzer Control"
    'This is for "Buzzer Control"
    Public Function BuzzerControl(ByVal bAction As DefaultBeepActionConstants) As Boolean
        ' Uses the default beep type with the given action.
        BuzzerControl = BuzzerControl(BuzzerControlTypeConstants.DefaultBeeps, bAction)
    End Function

    ''' <summary>
    ''' Two bytes, buzzer type then action, sent as UM800L_BUZZER_CONTROL; the result is only the
    ''' query's success.
    ''' </summary>
    Public Function BuzzerControl(ByVal iType As BuzzerControlTypeConstants, ByVal bAction As DefaultBeepActionConstants) As Boolean
        Dim oData As Byte() = New Byte(1) {}
        oData(0) = CByte(iType) And &HFF
        oData(1) = bAction
        BuzzerControl = m_oGNetPlus.Query(UM800L_BUZZER_CONTROL, oData)
    End Function
#End Region

#Region "[189] Voice Play"
    ''' <summary>
    ''' Sent as command 189 with root action 1, sub-action 1 and the voice number big-endian in
    ''' two bytes. Only the low 16 bits are sent, so 300 goes out as &amp;H01 &amp;H2C.
    ''' </summary>
    Public Function VoicePlay(ByVal iVoiceNumber As Integer) As Boolean
        'Prepare query message
        Dim oData() As Byte = Nothing
        ' ReDim Preserve on a Nothing array allocates four zero bytes.
        ReDim Preserve oData(3)
        oData(0) = &H1 '0x0001: The root action is set 
        oData(1) = &H1 '0x0001: Select language sub-action and play the specified voice
        oData(2) = (iVoiceNumber >> 8) And &HFF
        oData(3) = iVoiceNumber And &HFF

        'Send query
        VoicePlay = m_oGNetPlus.Query(189, oData)
    End Function
#End Region

#Region "[30] Select antenna command"
    ''' <summary>
    ''' Sends an antenna selection as two bytes, antenna then mode, and returns the first reply
    ''' byte, or -1 if the query fails or no byte comes back. Modes numerically above
    ''' SetAntennaWithAuto fall back to Auto, and modes below SetAntenna always send antenna 0, so
    ''' the antenna argument counts only from SetAntenna upward.
    ''' </summary>
    Private Function SetSelectAntennaMode(ByVal bMode As SelectAntennaModes, ByVal bAntenna As Byte) As Integer
        Dim oData As Byte() = New Byte(1) {}

        'Initial return value
        SetSelectAntennaMode = -1

        'Check mode
        If bMode > SelectAntennaModes.SetAntennaWithAuto Then
            bMode = SelectAntennaModes.Auto
        End If
        If bMode < SelectAntennaModes.SetAntenna Then
            bAntenna = 0
        End If

        oData(0) = bAntenna
        oData(1) = CByte(bMode) And &HFF

        '   Send query
        If m_oGNetPlus.Query(UM800L_SELECT_ANTENNA_MODE, oData) Then
            Dim Reply As Byte() = Nothing
            If m_oGNetPlus.GetReplyValue(Reply) AndAlso _
                Reply IsNot Nothing AndAlso _
                Reply.Length >= 1 Then
                SetSelectAntennaMode = Reply(0)
            End If
        End If
    End Function

    ''' <summary>
    ''' Mode values 0 to 2 pass through as SelectAntennaModes and any other value becomes Auto; the
    ''' antenna sent is always 0.
    ''' </summary>
    Public Function SetSelectAntennaMode(ByVal iMode As SelectAntennaModeConstants) As Integer
        Dim bMode As SelectAntennaModes = SelectAntennaModes.Auto
        Select Case iMode
            Case 0 To 2
                bMode = CByte(iMode)
        End Select
        SetSelectAntennaMode = SetSelectAntennaMode(bMode, CByte(0))
    End Function

    Public Function SetSelectAntenna(ByVal bAntenna As Byte) As Integer
        SetSelectAntenna = SetSelectAntennaMode(SelectAntennaModes.SetAntenna, bAntenna)
    End Function

    ''' <summary>
    ''' The auto flag picks SetAntennaWithAuto; otherwise the antenna is set with SetAntenna.
    ''' </summary>
    Public Function SetSelectAntenna(ByVal bAntenna As Byte, ByVal bIsAutoAntenna As Boolean) As Integer
        Dim bMode As SelectAntennaModes = SelectAntennaModes.SetAntenna
        If bIsAutoAntenna Then
            bMode = SelectAntennaModes.SetAntennaWithAuto
        End If
        SetSelectAntenna = SetSelectAntennaMode(bMode, bAntenna)
    End Function

    ''' <summary>
    ''' Queries the antenna command with no payload. Reply byte 0 is the antenna count and bytes 1
    ''' and 2 are the current antenna, high byte first. It returns Nothing when the query fails or
    ''' the reply is Nothing or empty.
    ''' </summary>
    Public Function GetAntennaInfo() As AntennaInfo
        'Initial return value
        GetAntennaInfo = Nothing

        '   Send query
        If m_oGNetPlus.Query(UM800L_SELECT_ANTENNA_MODE) Then
            '   Get reply value from GNetPlus instance
            Dim Reply As Byte() = Nothing
            If m_oGNetPlus.GetReplyValue(Reply) AndAlso _
                Reply IsNot Nothing Then
                Dim iAntennaCount As Integer = 0


                Dim iCurrentAntenna As Integer = 1
                Dim iLen As Integer = Reply.Length
                If iLen >= 1 Then
                    '   Get maximum number of antenna
                    iAntennaCount = Reply(0)
                    ' With fewer than 3 bytes the current antenna stays 1. Example: the reply 04
                    ' 00 02 gives 4 antennas, current antenna 2.
                    If iLen >= 3 Then
                        '   Get current usage antenna 
                        iCurrentAntenna = CInt(Reply(1)) << 8 Or Reply(2)
                    End If
                    '   Extract antenna information
                    GetAntennaInfo = New AntennaInfo(iAntennaCount, iCurrentAntenna)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns -1 when GetAntennaInfo returns Nothing.
    ''' </summary>
    Public Function GetCurrentAntenna() As Integer
        'Initial return value
        GetCurrentAntenna = -1

        'Get antenna information
        Dim oAntennaInfo As AntennaInfo = Nothing
        oAntennaInfo = GetAntennaInfo()
        If oAntennaInfo IsNot Nothing Then
            '   Get current usage antenna no.
            GetCurrentAntenna = oAntennaInfo.CurrentAntenna
        End If
    End Function
#End Region

#Region "[128] Write tag data"

    'Common function for command 128
    Public Function WriteTagDataEx(ByVal szAccessPassword As String, _
                                   ByVal szEPC As String, _
                                   ByVal bDataType As TagDataTypeConstants, _
                                   ByVal bTagDatas As Byte()) As TagDataResult
        ' Worker for command 128 tag writes. It builds the password and EPC header with
        ' MakePasswordWithXEPCHeader, appends the data type byte and the data, and for non-EPC
        ' types reads a TID from the reply. Nothing or empty data, or a header that cannot be
        ' built, gives a PARAMETER error result without sending.
        Dim TagDataCount As Integer = 0

        Dim szTID As String = Nothing
        Dim iWordCount As Integer = -1

        If bTagDatas IsNot Nothing Then
            TagDataCount = bTagDatas.Length
        End If

        Dim errCode As UM800LErrorCode = UM800LErrorCode.PARAMETER

        If TagDataCount > 0 Then
            Const XEPCExternFlagMask As TagDataTypeConstants = &H7F
            ' As a flag it is bit 7 (&H80) of the data type byte, and the low 7 bits are the
            ' type.
            Const XEPCExternFlag As TagDataTypeConstants = REPLY_TAG_DATA_WITH_TID
            ' Filled by MakePasswordWithXEPCHeader, which leaves iOffset at the first byte after
            ' the header.
            Dim iOffset As Integer = 0
            Dim oData As Byte() = Nothing

            Dim bXEPCExternFlag As XEPCExternFlagConstants = XEPCExternFlagConstants.None
            ' For EPC writes the TID request moves out of the data type byte into the header flag;
            ' other data types keep the flag in the type byte itself.
            If DeviceDataIndexConstants.EPCData = (bDataType And XEPCExternFlagMask) AndAlso _
               (bDataType And XEPCExternFlag) <> 0 Then
                'EPC Data with TID
                bDataType = bDataType And XEPCExternFlagMask
                bXEPCExternFlag = XEPCExternFlagConstants.ReplyWithTID
            End If

            If MakePasswordWithXEPCHeader(oData, iOffset, szAccessPassword, szEPC, bXEPCExternFlag) Then
                'Set EPC Data with or without TID
                ReDim Preserve oData(iOffset + _
                                     1 + _
                                     TagDataCount - 1)

                ' The data type byte comes right after the header, followed by the data; the array
                ' was grown by 1 plus the data length to hold both.
                oData(iOffset) = CByte(bDataType)
                iOffset += 1

                ' Assumed successful from here; the branches below downgrade it on failure.
                errCode = UM800LErrorCode.SUCCESS
                Array.Copy(bTagDatas, 0, oData, iOffset, TagDataCount)

                If DeviceDataIndexConstants.EPCData = (bDataType And XEPCExternFlagMask) Then
                    ' For EPC writes the first data byte is reported as the word count.
                    iWordCount = bTagDatas(0)
                    If False = QueryWithReplyEPC(UM800L_WRITE_TAG_DATA, _
                                                 oData) Then
                        ' QueryWithReplyEPC handles the reply; only its failure is mapped here,
                        ' from LastErrorCode.
                        errCode = ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
                    End If
                Else
                    If m_oGNetPlus.Query(UM800L_WRITE_TAG_DATA, oData) Then
                        Dim Reply As Byte() = Nothing
                        If m_oGNetPlus.GetReplyValue(Reply) AndAlso _
                            Reply IsNot Nothing AndAlso _
                            0 < Reply.Length Then
                            ' Reply byte 0 is the TID length. Example: 03 AA BB CC gives the TID
                            ' "AABBCC", because the dashes from BitConverter are removed.
                            Dim iLen As Integer = Reply(0)
                            If iLen > 0 AndAlso _
                               iLen + 1 <= Reply.Length Then
                                'Get TID value
                                szTID = BitConverter.ToString(Reply, 1, iLen).Replace("-", "")
                            End If
                        End If

                        ' A TID was requested in the type byte but none came back, so the write is
                        ' reported as UNKNOWN.
                        If 0 <> (bDataType And XEPCExternFlag) AndAlso _
                            szTID Is Nothing Then
                            errCode = UM800LErrorCode.UNKNOWN
                        End If
                    Else
                        errCode = ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
                    End If
                End If

            End If

        End If

        If errCode = UM800LErrorCode.SUCCESS Then
            ' On success the result carries the data type (flag already stripped for EPC), the
            ' word count (-1 for non-EPC types) and the TID, with no data or header.
            WriteTagDataEx = New TagDataWithHeaderResult(bDataType, iWordCount, Nothing, Nothing, szTID)
        Else
            WriteTagDataEx = New TagDataWithHeaderResult(bDataType, errCode)
        End If
    End Function

    Public Function WriteTagDataEx(ByVal szAccessPassword As String, _
                                   ByVal bDataType As TagDataTypeConstants, _
                                   ByVal bTagDatas As Byte()) As TagDataResult
        WriteTagDataEx = WriteTagDataEx(szAccessPassword, CStr(Nothing), bDataType, bTagDatas)
    End Function

    Public Function WriteTagDataEx(ByVal szAccessPassword As String, _
                                   ByVal szEPC As String, _
                                   ByVal bDataType As TagDataTypeConstants, _
                                   ByVal szTagData As String) As TagDataResult
        WriteTagDataEx = WriteTagDataEx(szAccessPassword, szEPC, bDataType, TextToBytes(szTagData))
    End Function

    Public Function WriteTagDataEx(ByVal szAccessPassword As String, _
                                   ByVal bDataType As TagDataTypeConstants, _
                                   ByVal szTagData As String) As TagDataResult
        WriteTagDataEx = WriteTagDataEx(szAccessPassword, CStr(Nothing), bDataType, szTagData)
    End Function

    Public Function WriteTagDataEx(ByVal szAccessPassword As String, _
                                   ByVal bIsPreviousTag As Boolean, _
                                   ByVal bTagDataType As TagDataTypeConstants, _
                                   ByVal bTagDatas As Byte()) As TagDataResult

        Dim szEPC As String = Nothing
        If bIsPreviousTag Then
            ' Otherwise szEPC stays Nothing and the worker gets no EPC.
            szEPC = PREVIOUS_EPC
        End If
        WriteTagDataEx = WriteTagDataEx(szAccessPassword, szEPC, bTagDataType, bTagDatas)
    End Function

    Public Function WriteTagDataEx(ByVal szAccessPassword As String, _
                                   ByVal bIsPreviousTag As Boolean, _
                                   ByVal bTagDataType As TagDataTypeConstants, _
                                   ByVal szTagData As String) As TagDataResult
        WriteTagDataEx = WriteTagDataEx(szAccessPassword, _
                                        bIsPreviousTag, _
                                        bTagDataType, _
                                        TextToBytes(szTagData))
    End Function

    Public Function WriteTagDataEx(ByVal bIsPreviousTag As Boolean, _
                                  ByVal bTagDataType As TagDataTypeConstants, _
                                  ByVal bTagDatas As Byte()) As TagDataResult
        WriteTagDataEx = WriteTagDataEx(Nothing, _
                                        bIsPreviousTag, _
                                        bTagDataType, _
                                        bTagDatas)
    End Function

    Public Function WriteTagDataEx(ByVal bTagDataType As TagDataTypeConstants, _
                                  ByVal bTagDatas As Byte()) As TagDataResult
        WriteTagDataEx = WriteTagDataEx(Nothing, _
                                        CStr(Nothing), _
                                        bTagDataType, _
                                        bTagDatas)
    End Function

    Public Function WriteTagDataEx(ByVal bTagDataType As TagDataTypeConstants, _
                                  ByVal szTagData As String) As TagDataResult
        WriteTagDataEx = WriteTagDataEx(Nothing, _
                                        CStr(Nothing), _
                                        bTagDataType, _
                                        TextToBytes(szTagData))
    End Function

    'Common function for UM800 only because it can "NOT" use extern flag
    'Common function for command 128
    Private Function WriteTagData(ByVal bEPCLen As Byte, _
                                  ByVal bDataType As TagDataTypeConstants, _
                                  ByVal bTagDatas As Byte()) As TagDataResult
        '  Set Password
        Select Case bEPCLen
            ' Only EPCLEN_ANY_EPC and EPCLEN_PREVIOUS_EPC are accepted; any other length returns a
            ' PARAMETER error without sending. The write goes through WriteTagDataEx with no
            ' password.
            Case EPCLEN_ANY_EPC, EPCLEN_PREVIOUS_EPC
                Dim szEPC As String = Nothing
                If EPCLEN_PREVIOUS_EPC = bEPCLen Then
                    szEPC = PREVIOUS_EPC
                End If
                WriteTagData = WriteTagDataEx(Nothing, _
                                              szEPC, _
                                              bDataType, _
                                              bTagDatas)
            Case Else
                WriteTagData = New TagDataWithHeaderResult(bDataType, _
                                                           UM800LErrorCode.PARAMETER)
        End Select
    End Function

    'Common function for command 128
    Private Function WriteTagData(ByVal bEPCLen As Byte, _
                                  ByVal bIsResultWithTID As Boolean, _
                                  ByVal bTagDataType As TagDataTypeConstants, _
                                  ByVal bTagDatas As Byte()) As TagDataResult
        Const XEPCExternFlagMask As TagDataTypeConstants = &H7F
        Const XEPCExternFlag As TagDataTypeConstants = REPLY_TAG_DATA_WITH_TID
        ' Sets or clears bit 7 of the data type from bIsResultWithTID and leaves the low 7 bits
        ' untouched.
        If bIsResultWithTID Then
            'EPC data with TID
            bTagDataType = XEPCExternFlag Or _
                           bTagDataType
        Else
            'EPC data without TID
            bTagDataType = bTagDataType And XEPCExternFlagMask
        End If
        WriteTagData = WriteTagData(bEPCLen, _
                                    bTagDataType, _
                                    bTagDatas)
    End Function

    Public Function WriteTagData(ByVal bIsPreviousTag As Boolean, _
                                ByVal bTagDataType As TagDataTypeConstants, _
                                ByVal bTagDatas As Byte()) As TagDataResult
        Dim bEPCLen As Byte = EPCLEN_ANY_EPC
        If bIsPreviousTag Then
            bEPCLen = EPCLEN_PREVIOUS_EPC
        End If

        ' The public WriteTagData overloads always request a TID, so for non-EPC types a reply
        ' without a TID is reported as UNKNOWN.
        WriteTagData = WriteTagData(bEPCLen, True, _
                                    bTagDataType, _
                                    bTagDatas)
    End Function

    Public Function WriteTagData(ByVal bTagDataType As TagDataTypeConstants, _
                                ByVal bTagDatas As Byte()) As TagDataResult
        WriteTagData = WriteTagData(False, bTagDataType, bTagDatas)
    End Function

    Public Function WriteTagData(ByVal bIsPreviousTag As Boolean, _
                                ByVal bTagDataType As TagDataTypeConstants, _
                               ByVal szTagData As String) As TagDataResult
        Dim bEPCLen As Byte = EPCLEN_ANY_EPC
        If bIsPreviousTag Then
            bEPCLen = EPCLEN_PREVIOUS_EPC
        End If

        WriteTagData = WriteTagData(bEPCLen, True, _
                                    bTagDataType, _
                                    TextToBytes(szTagData))
    End Function

    Public Function WriteTagData(ByVal bTagDataType As TagDataTypeConstants, _
                       ByVal szTagData As String) As TagDataResult
        WriteTagData = WriteTagData(False, _
                                    bTagDataType, _
                                    szTagData)
    End Function

#End Region

#Region "[129] Read tag data"

    'Common function for command 129
    Private Function ReadTagDataEx(ByVal bEPCLen As Integer, _
                                    ByVal bDataType As TagDataTypeConstants) As TagDataResult
        ' Worker for command 129. It sends the EPC length byte and the data type, then walks the
        ' reply in order: optional word count, data block, optional header, optional TID. A failed
        ' query is mapped from LastErrorCode; a reply that does not hold the data block gives
        ' UNKNOWN.
        Dim oData(1) As Byte
        Dim szTID As String = Nothing
        Dim bReadTagResult As Byte() = Nothing
        Dim bXPCHeader As Byte() = Nothing
        Dim errCode As UM800LErrorCode

        Dim iWordCount As Integer = -1

        oData(0) = CByte(bEPCLen)
        oData(1) = bDataType

        If m_oGNetPlus.Query(UM800L_READ_TAG_DATA, oData) Then
            Dim bReply As Byte() = Nothing
            errCode = UM800LErrorCode.UNKNOWN
            If m_oGNetPlus.GetReplyValue(bReply) AndAlso _
               bReply IsNot Nothing AndAlso _
               0 < bReply.Length Then
                Dim iOffset As Integer = 0
                ' For DataWithHeader the word count is byte 2 and the data length byte sits at
                ' index 3; otherwise the data length is byte 0.
                If (bDataType And &H7F) = TagDataTypeConstants.DataWithHeader Then
                    iWordCount = bReply(2)
                    iOffset = 3
                End If
                Dim iTagDataLen As Integer = bReply(iOffset)
                ' The length must exceed the start offset and the block must fit. Example without
                ' a header: 04 11 22 33 44 gives the data 11223344 and moves the offset to 5.
                If iTagDataLen > iOffset AndAlso _
                   iOffset + iTagDataLen + 1 <= bReply.Length Then
                    ReDim bReadTagResult(iTagDataLen - 1)
                    Array.Copy(bReply, iOffset + 1, bReadTagResult, 0, iTagDataLen)
                    iOffset += iTagDataLen + 1
                    errCode = UM800LErrorCode.SUCCESS
                End If

                If (bDataType And &H7F) = TagDataTypeConstants.DataWithHeader AndAlso _
                   iWordCount = 48 Then
                    Dim iHdrLen As Integer = 3
                    If iOffset + iHdrLen <= bReply.Length Then
                        ' The header is 3 bytes, plus one byte per started group of 8 in the value
                        ' at its third byte. Example: 10 adds (10 + 7) >> 3 = 2, giving 5 bytes;
                        ' this applies only when the word count is 48.
                        Dim iUserLen As Integer = bReply(iOffset + 2)
                        If iUserLen > 0 Then
                            iHdrLen = iHdrLen + _
                                      ((iUserLen + 7) >> 3)
                        End If
                    End If
                    ' The header must fit in the reply, or the whole read fails.
                    If iOffset + iHdrLen <= bReply.Length Then
                        ReDim bXPCHeader(iHdrLen - 1)
                        Array.Copy(bReply, iOffset, bXPCHeader, 0, iHdrLen)
                        iOffset += iHdrLen
                    Else
                        errCode = UM800LErrorCode.UNKNOWN
                    End If
                End If

                If errCode = UM800LErrorCode.SUCCESS AndAlso _
                   iOffset < bReply.Length Then
                    ' Any remaining bytes are a length-prefixed TID; a TID that does not fit is
                    ' left Nothing without failing the read.
                    iTagDataLen = bReply(iOffset)
                    If iOffset + iTagDataLen + 1 <= bReply.Length Then
                        szTID = BitConverter.ToString(bReply, iOffset + 1, iTagDataLen).Replace("-", "")
                    End If
                End If

            End If
        Else
            errCode = ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
        End If

        If errCode = UM800LErrorCode.SUCCESS Then
            ' On success the result holds the type, word count (-1 without a header), data, header
            ' (Nothing unless the word count is 48) and TID.
            ReadTagDataEx = New TagDataWithHeaderResult(bDataType, iWordCount, bReadTagResult, bXPCHeader, szTID)
        Else
            ReadTagDataEx = New TagDataWithHeaderResult(bDataType, _
                                                        errCode)
        End If
    End Function

    Public Function ReadTagDataEx(ByVal bIsPreviousTag As Boolean, _
                                  ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Dim bEPCLen As Byte = EPCLEN_ANY_EPC

        If bIsPreviousTag Then
            bEPCLen = EPCLEN_PREVIOUS_EPC
        End If

        ReadTagDataEx = ReadTagDataEx(bEPCLen, bTagDataType)
    End Function

    Public Function ReadTagDataEx(ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        ReadTagDataEx = ReadTagDataEx(False, bTagDataType)
    End Function

    Private Function ReadTagData(ByVal bEPCLen As Integer, _
                                 ByVal bIsResultWithTID As Boolean, _
                                 ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        ' Sets or clears bit 7 of the data type, as WriteTagData does, before calling the worker.
        Const XEPCExternFlagMask As TagDataTypeConstants = &H7F
        Const XEPCExternFlag As TagDataTypeConstants = REPLY_TAG_DATA_WITH_TID
        If bIsResultWithTID Then
            'EPC data with TID
            bTagDataType = XEPCExternFlag Or _
                           bTagDataType
        Else
            'EPC data without TID
            bTagDataType = bTagDataType And XEPCExternFlagMask
        End If
        ReadTagData = ReadTagDataEx(bEPCLen, bTagDataType)
        If ReadTagData IsNot Nothing Then
            With ReadTagData
                ' A successful read that was asked for a TID but has none becomes a plain
                ' TagDataResult with UNKNOWN, dropping the data type, data and header.
                If bIsResultWithTID AndAlso _
                    .IsSuccess AndAlso _
                    .TID Is Nothing Then
                    'It has to reply TID
                    ReadTagData = New TagDataResult(UM800LErrorCode.UNKNOWN)
                End If
            End With
        End If
    End Function

    ''' <summary>
    ''' The public ReadTagData overloads always request a TID.
    ''' </summary>
    Public Function ReadTagData(ByVal bIsPreviousTag As Boolean, _
                                 ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        Dim bEPCLen As Byte = EPCLEN_ANY_EPC
        If bIsPreviousTag Then
            bEPCLen = EPCLEN_PREVIOUS_EPC
        End If

        ReadTagData = ReadTagData(bEPCLen, True, bTagDataType)
    End Function

    Public Function ReadTagData(ByVal bTagDataType As TagDataTypeConstants) As TagDataResult
        ReadTagData = ReadTagData(EPCLEN_ANY_EPC, True, bTagDataType)
    End Function
#End Region

    ''' <summary>
    ''' Encodes with Encoding.Default, so the bytes depend on the runtime's default encoding;
    ''' Nothing passes through as Nothing, which the write worker reports as PARAMETER.
    ''' </summary>
    Private Shared Function TextToBytes(ByVal szText As String) As Byte()
        TextToBytes = Nothing
        If szText IsNot Nothing Then
            TextToBytes = System.Text.Encoding.Default.GetBytes(szText)
        End If
    End Function

    ''' <summary>
    ''' True only for integers that are defined members of DeviceDataIndexConstants.
    ''' </summary>
    Private Function IsDeviceDataIndexExist(ByVal iIndex As Integer) As Boolean
        IsDeviceDataIndexExist = System.Enum.IsDefined(GetType(DeviceDataIndexConstants), iIndex)
    End Function

End Class
