' Writes and reads the device EEPROM through m_oGNetPlus queries, and turns frames that
' m_oGNetPlus raises into OnNewTag, OnRemoveTag, OnInventoryInfo, OnSensorEvent and OnDeviceEvent
' events. Byte writes go through the chunking SetEEPROM. The public overload wraps it with a probe
' that halves the chunk size until a write succeeds, then stores that size in
' m_iMaxEEPRomReadWriteLen for later writes. A DeviceDataSource is loaded by GetEEPROM and written
' back as runs of differing bytes. That write is then committed by UpdateEEPRomToRegister, which
' also moves the host link to a new baud rate or device address when those registers were written.
' The remaining members send radio test, multi-polling and GPIO queries.
Partial Public Class UM800L
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' Writes bytes in chunks of at most iMaxEEPRomWriteLen, capped at 128. A size of 0 (no length
    ''' support) writes one byte per query, as GetEEPROM reads one. Each query carries a
    ''' big-endian 2-byte address followed by the data. It stops at the first failed chunk, leaving
    ''' earlier chunks written.
    ''' </summary>
    Private Function SetEEPROM(ByVal iMaxEEPRomWriteLen As Integer, ByVal iAddress As Integer, ByVal iLength As Integer, ByVal bDatas() As Byte, ByVal iOffset As Integer) As Boolean
        Dim bRet As Boolean = False
        Dim bDataToSend() As Byte = Nothing
        Dim iBufferLen As Integer = 0
        Dim iEndIndex As Integer

        ' When bDatas is Nothing, iBufferLen stays 0, so no query is sent and False is returned.
        ' Otherwise the length is clipped to what the array holds past iOffset; for example, 10
        ' bytes with offset 4 and length 8 gives 6.
        If (bDatas IsNot Nothing) Then
            iEndIndex = (iOffset + iLength)
            If (iEndIndex > bDatas.Length) Then
                iBufferLen = (bDatas.Length - iOffset)
            Else
                iBufferLen = iLength
            End If
        End If

        With Me
            iLength = iBufferLen
            bRet = False
            ' A zero or negative length skips the loop and returns False without any query.
            If (0 < iLength) Then
                Dim iMaxReadWriteLen As Integer = iMaxEEPRomWriteLen
                Dim iTotalWriteLen As Integer

                ' The chunk size is clamped to 1..MAX_EEPROM_READ_WRITE_LEN, so a probed size of 0
                ' still sends single bytes.
                If (iMaxReadWriteLen > MAX_EEPROM_READ_WRITE_LEN) Then
                    iMaxReadWriteLen = MAX_EEPROM_READ_WRITE_LEN
                ElseIf (iMaxReadWriteLen < 1) Then
                    iMaxReadWriteLen = 1
                End If

                iMaxEEPRomWriteLen = iMaxReadWriteLen

                ' The send buffer holds the 2 address bytes plus one full chunk and is reused
                ' across iterations.
                ReDim bDataToSend(2 + iMaxReadWriteLen - 1)

                iEndIndex = iAddress + iLength - 1
                ' The loop variable is the device address of each chunk, not a count. For example,
                ' address &H100 with 300 bytes and chunk size 128 gives chunks at &H100, &H180 and
                ' &H200, the last one 44 bytes long.
                For iTotalWriteLen = iAddress To iEndIndex Step iMaxReadWriteLen
                    'Set data length to be sent
                    iBufferLen = (iEndIndex - iTotalWriteLen + 1)
                    If (iBufferLen > iMaxReadWriteLen) Then
                        iBufferLen = iMaxReadWriteLen
                    End If

                    ' Only the final chunk can be shorter than the chunk size, so the buffer
                    ' shrinks at most once, and the last query carries no trailing bytes from the
                    ' previous chunk.
                    If (iBufferLen < iMaxReadWriteLen) Then
                        ReDim bDataToSend(2 + iBufferLen - 1)
                    End If

                    ' The address is sent big-endian, so &H0180 becomes &H01, &H80. Only the low
                    ' 16 bits reach the device.
                    bDataToSend(0) = CByte((iTotalWriteLen >> 8) And &HFF)
                    bDataToSend(1) = CByte(iTotalWriteLen And &HFF)
                    ' The source index maps the chunk's device address back into bDatas, relative
                    ' to iOffset.
                    Array.Copy(bDatas, (iTotalWriteLen - iAddress + iOffset), bDataToSend, 2, iBufferLen)

                    'Set EEPROM data.
                    bRet = .m_oGNetPlus.Query(GNetPlus.Commands.CMD_SET_EEPROM, bDataToSend, -1, 0, 0, 0, -1)
                    If (bRet = False) Then
                        'Set fail
                        Exit For
                    End If
                Next
            End If

            Return bRet
        End With
    End Function

    ''' <summary>
    ''' True when a multi-byte chunk size is stored; 0 means one byte per query. Setting the
    ''' property resets m_bIsSupportEEPRomReadLenChecked, so the next failing write runs the size
    ''' probe again.
    ''' </summary>
    Public Property IsEEPRomSupportLength As Boolean
        Get
            With Me
                Return (.m_iMaxEEPRomReadWriteLen > 0)
            End With
        End Get

        Set(value As Boolean)
            With Me
                If (value = True) Then
                    .m_iMaxEEPRomReadWriteLen = MAX_EEPROM_READ_WRITE_LEN
                Else
                    .m_iMaxEEPRomReadWriteLen = 0
                End If

                .m_bIsSupportEEPRomReadLenChecked = False
            End With
        End Set
    End Property

    ''' <summary>
    ''' The write is tried with the stored chunk size first. A failure starts the probe only until
    ''' some write has succeeded; after that, failures are returned as they are.
    ''' </summary>
    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal bDatas() As Byte, ByVal iOffset As Integer) As Boolean
        With Me
            Dim iMaxEEPRomWriteLen As Integer = .m_iMaxEEPRomReadWriteLen
            Dim bRet As Boolean = SetEEPROM(iMaxEEPRomWriteLen, iAddress, iLength,
                                           bDatas, iOffset)

            If (bRet = False) AndAlso (.m_bIsSupportEEPRomReadLenChecked = False) Then
                'Try for the value
                While (iMaxEEPRomWriteLen > 0)
                    ' A timeout is treated as a link failure rather than a size problem, so
                    ' probing stops and False is returned.
                    If (.m_oGNetPlus.LastErrorCode = UM800LLibrary.GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT) Then
                        'Timeout, maybe connection fail.
                        Exit While
                    End If

                    iMaxEEPRomWriteLen = (iMaxEEPRomWriteLen >> 1)
                    bRet = SetEEPROM(iMaxEEPRomWriteLen, iAddress, iLength,
                                    bDatas, iOffset)

                    If (bRet = True) Then
                        .m_iMaxEEPRomReadWriteLen = iMaxEEPRomWriteLen
                        Exit While
                    End If
                End While
            End If

            ' Once any write succeeds, the size counts as confirmed and later failures no longer
            ' trigger probing.
            If (bRet = True) Then
                .m_bIsSupportEEPRomReadLenChecked = True
            End If

            Return bRet
        End With
    End Function

    ''' <summary>
    ''' A negative address or Nothing returns False. An empty array also returns False, because the
    ''' chunking overload writes nothing.
    ''' </summary>
    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal bDatas() As Byte) As Boolean
        Dim bRet As Boolean = False
        Dim iLength As Integer = 0

        If (0 <= iAddress) AndAlso (bDatas IsNot Nothing) Then
            iLength = bDatas.Length
            bRet = SetEEPROM(iAddress, iLength, bDatas, 0)
        End If

        Return bRet
    End Function

    Public Function SetEEPROM(ByVal bIsSetToRAM As Boolean, ByVal iAddress As Integer, ByVal bDatas() As Byte) As Boolean
        ' Bit 15 of the address selects RAM instead of EEPROM. Address &H12 becomes &H8012 with
        ' bIsSetToRAM; &H9012 without it becomes &H1012.
        iAddress = (iAddress And &H7FFF)
        If (bIsSetToRAM = True) Then
            iAddress = (&H8000 Or iAddress)
        End If

        Return SetEEPROM(iAddress, bDatas)
    End Function

    Public Function SetEEPROM(ByVal bIsSetToRAM As Boolean, ByVal iAddress As Integer,
                              ByVal bData As Byte) As Boolean
        iAddress = (iAddress And &H7FFF)
        If (bIsSetToRAM = True) Then
            iAddress = (&H8000 Or iAddress)
        End If

        ' This resolves to the single-byte overload, which sends one query with no chunking or
        ' probing.
        Return SetEEPROM(iAddress, bData)
    End Function

    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal iData As Integer, Optional ByVal bIsBigEndian As Boolean = False) As Boolean
        Dim bDatas() As Byte
        Dim bRet As Boolean
        ' A zero or negative iLength returns False without a query, and more than 4 is cut to 4.
        If (iLength > 0) Then
            If (iLength > 4) Then
                iLength = 4
            End If

            ' BitConverter yields bytes in the platform's order, so on a little-endian machine
            ' keeping the first iLength bytes keeps the low-order ones. For example, iData &H1234
            ' with iLength 2 gives &H34, &H12, and with bIsBigEndian the reversal sends &H12,
            ' &H34.
            bDatas = BitConverter.GetBytes(iData)
            If (iLength <> 4) Then
                ReDim Preserve bDatas(iLength - 1)
            End If

            If (bIsBigEndian = True) Then
                System.Array.Reverse(bDatas)
            End If

            bRet = SetEEPROM(iAddress, iLength, bDatas, 0)
        End If

        Return bRet
    End Function

    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal szData As String) As Boolean
        Dim bDatas() As Byte
        Dim iLen As Integer
        Dim iIndex As Integer
        Dim bRet As Boolean
        ' Nothing or an empty string returns False. The text is encoded with Encoding.Default, so
        ' the byte count can differ from the character count.
        If (szData IsNot Nothing) AndAlso (szData.Length > 0) Then
            bDatas = System.Text.Encoding.Default.GetBytes(szData)
            iLen = bDatas.Length

            'Padding the string
            If (iLen < iLength) Then
                ' A shorter encoding is padded up to iLength with &HFF; a 2-byte encoding with
                ' iLength 4 writes those two bytes, then &HFF, &HFF. A longer encoding is cut to
                ' iLength by the clipping in the chunking overload.
                ReDim Preserve bDatas(iLength - 1)
                'Fill empty bytes by 0xFF
                For iIndex = iLen To (iLength - 1)
                    bDatas(iIndex) = &HFF
                Next
            End If

            bRet = SetEEPROM(iAddress, iLength, bDatas, 0)
        End If

        Return bRet
    End Function


    ''' <summary>
    ''' Sends the address high byte, the address low byte, then the data byte in one CMD_SET_EEPROM
    ''' query. No RAM bit is applied here.
    ''' </summary>
    Public Function SetEEPROM(ByVal iAddress As Integer, ByVal bData As Byte) As Boolean
        Return Me.m_oGNetPlus.Query(GNetPlus.Commands.CMD_SET_EEPROM,
                                    New Byte() {CByte((iAddress >> 8) And &HFF), CByte(iAddress And &HFF), bData}, -1, 0, 0, 0, -1)
    End Function

    ''' <summary>
    ''' Uses the same CMD_SET_EEPROM query with address bytes &amp;HFF, &amp;HFF and the option byte
    ''' in place of data.
    ''' </summary>
    Public Function UpdateEEPRomToRegister(ByVal bUpdateOptions As UpdateEEPRomOptions) As Boolean
        Return Me.m_oGNetPlus.Query(GNetPlus.Commands.CMD_SET_EEPROM,
                                    New Byte() {&HFF, &HFF, bUpdateOptions}, -1, 0, 0, 0, -1)
    End Function

    Public Function UpdateEEPRomToRegister() As Boolean
        Return UpdateEEPRomToRegister(UpdateEEPRomOptions.DEFAULT)
    End Function

    ''' <summary>
    ''' Commits the registers and keeps the host link in step with a changed baud rate or device
    ''' address. iNewBaudrate counts only when it is 150 or more, and iNewAddress only when it is
    ''' within 0..255, so -1 leaves either one unchanged.
    ''' </summary>
    Private Function UpdateEEPRomToRegister(ByVal bUpdateOptions As UpdateEEPRomOptions,
                                             ByVal iNewAddress As Integer, ByVal iNewBaudrate As Integer) As Boolean
        Dim bRet As Boolean
        Dim iRetry As Integer
        Dim iTimeout As Integer
        Dim iBaudrate As Integer
        Dim iAddress As Integer
        With Me.m_oGNetPlus
            ' The link timeout, retry count, baud rate and address are saved so they can be
            ' restored. The first try uses one retry and a timeout of 150.
            iTimeout = .GNetTimeout
            iRetry = .GNetRetry
            iBaudrate = ToBaudrate(.Settings)
            iAddress = .CurrentAddress

            .GNetRetry = 1
            .GNetTimeout = 150
            Try
                bRet = UpdateEEPRomToRegister(bUpdateOptions)

                ' If the first query succeeds, the host switches to the new settings afterwards.
                ' If it fails, the host switches first and repeats the query with a timeout of
                ' 1000.
                If (bRet = False) Then
                    If (iNewBaudrate >= 150) OrElse
                        ((iNewAddress >= 0) AndAlso (iNewAddress <= 255)) Then
                        .GNetTimeout = 1000 'Increase timeout
                        If (iNewBaudrate >= 150) Then
                            .Settings = CStr(iNewBaudrate)
                        End If
                        If (iNewAddress >= 0 AndAlso iNewAddress <= 255) Then
                            .CurrentAddress = CByte(iNewAddress)
                        End If

                        bRet = UpdateEEPRomToRegister(bUpdateOptions)
                    End If
                Else
                    If (iNewBaudrate >= 150) Then
                        .Settings = CStr(iNewBaudrate)
                    End If
                    If (iNewAddress >= 0 AndAlso iNewAddress <= 255) Then
                        .CurrentAddress = CByte(iNewAddress)
                    End If
                End If
            Catch ex As Exception
                ' An exception is reported and leaves bRet at its last value, so the restore steps
                ' below still run.
                DisplayException("clsHUF860.UpdateEEPRomToRegister - ", ex)
            End Try

            ' If both tries failed, the saved baud rate and address are put back, so the host
            ' stays on the settings it started with.
            If (bRet = False) Then
                If (iNewBaudrate >= 150) Then
                    .Settings = CStr(iBaudrate)
                End If
                If (iNewAddress >= 0 AndAlso iNewAddress <= 255) Then
                    .CurrentAddress = CByte(iAddress)
                End If
            End If

            ' Timeout and retry count are restored on every path, including after an exception.
            .GNetTimeout = iTimeout
            .GNetRetry = iRetry
        End With

        Return bRet
    End Function

    Private Function UpdateEEPRomToRegister(ByVal iNewAddress As Integer, ByVal iNewBaudrate As Integer) As Boolean
        Return UpdateEEPRomToRegister(UpdateEEPRomOptions.DEFAULT, iNewAddress, iNewBaudrate)
    End Function

    Public Function GetEEPROM(ByVal oDataSource As DeviceDataSource) As Boolean
        Dim bRet As Boolean = False
        If (oDataSource IsNot Nothing) Then
            Dim bData() As Byte
            Dim iLen As Integer
            Dim iIndex As Integer

            With oDataSource
                iLen = .RegisterBufferSize
                ' The buffer is preset to &HFF and read from EEPROM address 0. It is stored in the
                ' data source and snapshotted even when the read returns False.
                ReDim bData(iLen - 1)
                For iIndex = 0 To (iLen - 1)
                    bData(iIndex) = &HFF
                Next
                'Read all data
                bRet = GetEEPROM(0, iLen, bData, 0)

                .RegisterBuffer = bData
                .TakeSnapshot()
            End With
        End If

        Return bRet
    End Function


    ''' <summary>
    ''' Writes oDataSource.RegisterBuffer back with EEPROM address equal to buffer index, in runs of
    ''' bytes that differ from a reference. It commits with UpdateEEPRomToRegister only if some run
    ''' was written. If no byte differs, it returns True without any query. A missing buffer, an
    ''' empty buffer, or a snapshot of another length returns False.
    ''' </summary>
    Public Function SetEEPROM(ByVal oDataSource As DeviceDataSource, ByVal bIsChangedOnly As Boolean,
                                ByVal bUpdateOptions As UpdateEEPRomOptions) As Boolean
        Dim bRet As Boolean = False
        Dim bSave As Boolean = False
        Dim bData() As Byte
        Dim bSnapshot() As Byte
        Dim bIsValueChanged As Boolean
        Dim iLen As Integer
        Dim iIndex As Integer
        Dim iStartIndex As Integer
        Dim iTotalWriteLen As Integer
        Dim iBaudrate As Integer
        Dim iNewAddress As Integer = -1
        Dim iNewBaudrate As Integer = -1

        If (oDataSource IsNot Nothing) Then
            bData = oDataSource.RegisterBuffer
            If (bData IsNot Nothing) Then
                iLen = bData.Length
                If (iLen > 0) Then
                    ' With bIsChangedOnly False, the reference is the bitwise complement of the
                    ' buffer. Every byte then differs, so the whole buffer goes out as one run
                    ' from address 0.
                    If (bIsChangedOnly = True) Then
                        bSnapshot = oDataSource.SnapshotBuffer
                    Else
                        ReDim bSnapshot(iLen - 1)
                        For iIndex = 0 To (iLen - 1)
                            bSnapshot(iIndex) = CByte(Not bData(iIndex))
                        Next
                    End If
                Else
                    bSnapshot = Nothing
                End If

                If (bSnapshot IsNot Nothing) AndAlso (bSnapshot.Length = iLen) Then
                    bRet = True

                    iStartIndex = 0
                    iTotalWriteLen = 0

                    ' The loop runs one index past the end. At iIndex = iLen, bIsValueChanged
                    ' stays True, which flushes a run still open at the end of the buffer. True in
                    ' that variable means the current run ends here.
                    For iIndex = 0 To iLen
                        bIsValueChanged = True
                        If (iIndex < iLen) Then
                            If (bData(iIndex) <> bSnapshot(iIndex)) Then
                                If (iTotalWriteLen = 0) Then
                                    iStartIndex = iIndex
                                End If
                                iTotalWriteLen += 1
                                bIsValueChanged = False
                            ElseIf (iTotalWriteLen > 0) Then
                                If (iIndex + 1 < iLen - 1) Then
                                    If (bData((iIndex + 1)) <> bSnapshot((iIndex + 1))) Then
                                        iTotalWriteLen += 1
                                        bIsValueChanged = False
                                    End If
                                End If
                            End If
                        End If

                        If (bIsValueChanged = True) AndAlso (iTotalWriteLen > 0) Then
                            ' The start index serves as both the EEPROM address and the offset
                            ' into bData. A failed run stops the loop with bRet False, which skips
                            ' the commit; runs already written stay written.
                            bRet = SetEEPROM(iStartIndex, iTotalWriteLen, bData, iStartIndex)

                            If (bRet = False) Then
                                Exit For
                            End If

                            bSave = True

                            'Check for the new baudrate address register
                            If ((CType(UHF860DeviceSettings.UHF860SettingsConstants.BAUDRATE, Integer) >= iStartIndex) AndAlso
                                (UHF860DeviceSettings.UHF860SettingsConstants.BAUDRATE <= (iStartIndex + iTotalWriteLen - 1))) Then

                                ' The written run covers the baud rate setting. Its value is
                                ' decoded with ToUM800LBaudrate and recorded only if it differs
                                ' from the host's current rate.
                                With Me.m_oGNetPlus
                                    iBaudrate = ToUM800LBaudrate(bData(RegisterIDConstants.BAUDRATE))
                                    If (ToBaudrate(.Settings) <> iBaudrate) Then
                                        iNewBaudrate = iBaudrate
                                    End If
                                End With
                            End If

                            'Check for the new address register
                            If ((CType(UHF860DeviceSettings.UHF860SettingsConstants.DEVICE_ADDRESS, Integer) >= iStartIndex) AndAlso
                                 (UHF860DeviceSettings.UHF860SettingsConstants.DEVICE_ADDRESS <= (iStartIndex + iTotalWriteLen - 1))) Then
                                ' The same check is made for the device address, with iBaudrate
                                ' reused as a temporary for the address byte.
                                With Me.m_oGNetPlus
                                    iBaudrate = bData(RegisterIDConstants.DEVICEADDRESS)
                                    If (.CurrentAddress <> iBaudrate) Then
                                        iNewAddress = iBaudrate
                                    End If
                                End With

                            End If

                            ' Resetting the counters lets the next differing byte start a new run.
                            iStartIndex = 0
                            iTotalWriteLen = 0
                        End If
                    Next
                End If
            End If
        End If

        ' The commit runs only after at least one run was written. When a baud rate or address was
        ' recorded, the private overload also moves the host link.
        If (bRet = True) Then
            If (bSave = True) Then
                If (iNewBaudrate <> -1) OrElse (iNewAddress <> -1) Then
                    bRet = UpdateEEPRomToRegister(bUpdateOptions, iNewAddress, iNewBaudrate)
                Else
                    bRet = UpdateEEPRomToRegister(bUpdateOptions)
                End If
            End If
        End If

        Return bRet
    End Function

    Public Function SetEEPROM(ByVal oDataSource As DeviceDataSource, ByVal bIsChangedOnly As Boolean) As Boolean
        Return SetEEPROM(oDataSource, bIsChangedOnly, UpdateEEPRomOptions.DEFAULT)
    End Function

    ''' <summary>
    ''' Writes the whole buffer, since the changed-only flag is False.
    ''' </summary>
    Public Function SetEEPROM(ByVal oDataSource As DeviceDataSource) As Boolean
        Return SetEEPROM(oDataSource, False, UpdateEEPRomOptions.DEFAULT)
    End Function

    Private Sub OnReceiveGNetEvent(ByVal szEvent As String)
        'Event
        If (szEvent IsNot Nothing) Then
            Dim iTotalLen As Integer = szEvent.Length
            Dim bIsGetPhaseInfo As Boolean = False
            Dim bIsGetFrequency As Boolean = False

            'The event may be:
            'EVENT,tagid,frequency,phase,checksum
            'EVENT,tagid,frequency,phase
            'EVENT,tagid,frequency
            'EVENT,tagid
            Dim iEventIndex As Integer = 0
            Dim iTimeStamp As Integer = 0
            Dim iPhaseMs As Integer = Integer.MinValue
            Dim iFrequencyKHz As Integer = -1
            Dim iChecksum As Integer = -1
            Dim bTagID() As Byte = Nothing
            Dim bTagGroup() As Byte = Nothing
            Dim oEvent As TagInfo

            Dim bIsGetSupportedInfo As Boolean
            bIsGetPhaseInfo = False
            bIsGetFrequency = False
            ' bIsGetPhaseInfo and bIsGetFrequency are False throughout this method. Field 1 is
            ' therefore always parsed as a decimal frequency and field 2 as the phase; the group
            ' and checksum branches are not taken from here.
            bIsGetSupportedInfo = True

            If (bIsGetSupportedInfo = True) Then
                Dim szItem As String
                Dim iEndIndex As Integer
                Dim iFieldStart As Integer

                iEventIndex = 0
                iFieldStart = 1
                iTotalLen = szEvent.Length

                ' InStr and Mid are 1-based, so iFieldStart starts at 1 and a missing comma ends the
                ' last field at iTotalLen + 1.
                Do While (iFieldStart <= iTotalLen)
                    ' Fields are split on commas. Field 0 is the hex tag ID and later fields are
                    ' integers. For example, "0A1B,915250,12" gives the tag bytes from "0A1B",
                    ' frequency 915250 and phase 12. Fields after the third are scanned but not
                    ' used.
                    iEndIndex = InStr(iFieldStart, szEvent, ",")
                    If (iEndIndex = 0) Then
                        iEndIndex = iTotalLen + 1
                    End If

                    ' An empty field, as between two adjacent commas, fails TryParse and drops the
                    ' event.
                    szItem = Mid(szEvent, iFieldStart, iEndIndex - iFieldStart)

                    Select Case (iEventIndex)
                        Case 0
                            bTagID = HexToBytes(szItem)
                            If (bTagID Is Nothing) Then
                                bIsGetSupportedInfo = False
                            End If

                        Case 1
                            If ((bIsGetFrequency = True) AndAlso (szItem.Length > 1)) Then
                                'if this field is frequency, it must be not correct.
                                'If this field is group, it may be the Group id (hex number with 2 or multi-difits, example: A1)
                                bTagGroup = HexToBytes(szItem)
                                If (bTagGroup Is Nothing) Then
                                    bIsGetSupportedInfo = False
                                End If
                            Else
                                bIsGetSupportedInfo = Integer.TryParse(szItem, iFrequencyKHz)
                            End If

                        Case 2
                            If (bIsGetPhaseInfo = True) Then
                                bIsGetSupportedInfo = Integer.TryParse(szItem, iChecksum)
                            Else
                                bIsGetSupportedInfo = Integer.TryParse(szItem, iPhaseMs)
                            End If

                    End Select

                    iEventIndex = (iEventIndex + 1)
                    iFieldStart = (iEndIndex + 1)

                    ' Any field that fails to parse stops the scan, and no event is raised.
                    If (bIsGetSupportedInfo = False) Then
                        Exit Do
                    End If
                Loop

                If (bIsGetSupportedInfo = True) Then
                    'Create event info
                    oEvent = NewTagInfo(iChecksum, -1, iPhaseMs, iTimeStamp, False, bTagID, bTagGroup, iFrequencyKHz)

                    ' Exceptions thrown by event subscribers are discarded here and in the frame
                    ' handler below, so they do not propagate back into m_oGNetPlus's event.
                    Try
                        RaiseEvent OnNewTag(Me, oEvent)
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Sub


    <DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnGNetEvent(ByVal sender As Object, ByVal szEvent As String) Handles m_oGNetPlus.OnGNetEvent
        ' Forwards only text in which "EVENT" does not occur, compared case-sensitively. Nothing
        ' also passes, because InStr returns 0 for it, and OnReceiveGNetEvent then ignores it.
        If (InStr(szEvent, "EVENT", CompareMethod.Binary) = 0) Then
            OnReceiveGNetEvent(szEvent)
        End If
    End Sub

    <DebuggerNonUserCode()>
    Private Function BytesToTagInfo(ByVal iAddress As Integer, ByVal bBuffer() As Byte,
               ByVal iOffset As Integer) As TagInfo
        Dim oTagInfo As TagInfo = Nothing
        Try
            ' The frame from iOffset is laid out as antenna, RSSI as a signed byte, a 3-byte
            ' big-endian frequency, the PC+EPC length, then the PC+EPC bytes and an optional tail.
            ' More than 6 bytes must remain and the length byte must be nonzero; otherwise Nothing
            ' is returned.
            If (bBuffer IsNot Nothing) AndAlso
                ((bBuffer.Length - iOffset) > 6) Then
                Dim iPCEPCLen As Integer = bBuffer(iOffset + 5)
                If (iPCEPCLen > 0) Then
                    Dim bIsReadOneBank As Boolean
                    Dim iAntenna As Integer
                    Dim iRSSI As Integer
                    Dim iFrequencyKHz As Integer
                    Dim bPCEPCs() As Byte = Nothing
                    Dim bANCs() As Byte = Nothing
                    Dim iConfigurationBits As Integer = -1
                    Dim oExtraData As TagData = Nothing

                    Dim iOptionLen As Integer

                    iAntenna = bBuffer(iOffset)
                    iRSSI = SByteToInteger(bBuffer(iOffset + 1))
                    ' For example, bytes &H0D, &HBB, &HA0 give &H0DBBA0, which is 900000.
                    iFrequencyKHz = (CInt(bBuffer((iOffset + 4))) Or (CInt(bBuffer(iOffset + 3)) << 8) Or (CInt(bBuffer(iOffset + 2)) << 16))

                    bIsReadOneBank = False

                    iOffset += 6
                    If (iPCEPCLen > 0) Then
                        Dim iPCEPCLenFromPC As Integer
                        Dim iANCLen As Integer = 0
                        'Get PC EPC length
                        'Update for GNetPlus DEV03
                        iPCEPCLenFromPC = Gen2.GetPCEPCByteLength(bBuffer(iOffset))

                        ' iOptionLen is what remains after the stated PC+EPC bytes. 0 or 1 means
                        ' no option, 2 is kept as is, and 3 or more is checked against the length
                        ' byte found at that position.
                        iOptionLen = (bBuffer.Length - (iOffset + iPCEPCLen))
                        'No option length byte, or The option length in value
                        If (iOptionLen <= 1) Then
                            iOptionLen = 0
                        ElseIf (iOptionLen >= 3) Then
                            Dim iOptionLenByte As Integer = bBuffer((iOffset + iPCEPCLen))
                            ' If the length byte is smaller than what remains, it is the option
                            ' length. Otherwise everything remaining is taken as PC+EPC, cut to an
                            ' even count. The PC-derived length is then set 2 bytes shorter, so
                            ' the last 2 bytes become the ANC part below.
                            If (iOptionLenByte < iOptionLen) Then
                                iOptionLen = iOptionLenByte
                            Else
                                'Search option, ignore all EPC data.
                                iPCEPCLen = (bBuffer.Length - iOffset)
                                If (iPCEPCLen And 1) Then
                                    iPCEPCLen -= 1
                                End If

                                iPCEPCLenFromPC = (iPCEPCLen - 2)
                                iOptionLen = 0
                            End If
                        End If

                        'ANC no more
                        If (iPCEPCLen > iPCEPCLenFromPC) Then
                            ' Bytes beyond the length the PC word gives are copied as ANC data and
                            ' set bIsReadOneBank. A stated length shorter than the PC-derived one
                            ' trims the PC+EPC copy to the stated length.
                            bIsReadOneBank = True
                            iANCLen = (iPCEPCLen - iPCEPCLenFromPC)
                        ElseIf (iPCEPCLen < iPCEPCLenFromPC) Then
                            iPCEPCLenFromPC = iPCEPCLen
                        End If

                        ReDim bPCEPCs(iPCEPCLenFromPC - 1)
                        Array.Copy(bBuffer, iOffset, bPCEPCs, 0, iPCEPCLenFromPC)
                        iOffset += iPCEPCLenFromPC

                        If (iANCLen > 0) Then
                            ReDim bANCs(iANCLen - 1)
                            Array.Copy(bBuffer, iOffset, bANCs, 0, iANCLen)
                            iOffset += iANCLen
                        End If

                        ' The option is laid out as a length byte, a data-bank byte, then length
                        ' minus 1 data bytes; the length counts the bank byte plus the data. For
                        ' example, a length of 5 gives a bank byte and 4 data bytes, and iOffset
                        ' ends after them.
                        If (iOptionLen > 1) Then
                            Dim bDataBank As TagData.DataTypeConstants

                            iOffset += 1
                            bDataBank = CType(bBuffer(iOffset), TagData.DataTypeConstants)
                            iOffset += 1
                            iOptionLen -= 1

                            Dim bExtraData(iOptionLen - 1) As Byte

                            Array.Copy(bBuffer, iOffset, bExtraData, 0, iOptionLen)
                            oExtraData = New TagData(bDataBank, bExtraData)
                        ElseIf (iOptionLen > 0) Then
                            'For store the option length field.
                            iOptionLen += 1
                        End If

                        'Last option
                        iOffset += iOptionLen
                    End If

                    ' A byte left over after all parts is read as the configuration bits;
                    ' otherwise -1 is kept.
                    If (iOffset < bBuffer.Length) Then
                        'Get the Configuration Bits
                        iConfigurationBits = bBuffer(iOffset)
                    End If

                    oTagInfo = NewTagInfo(iAddress, iAntenna, iRSSI, iFrequencyKHz,
                                          bIsReadOneBank, bPCEPCs, bANCs, oExtraData, iConfigurationBits)
                End If
            End If
        Catch ex As Exception
            ' An index error from a short or inconsistent frame lands here, so a malformed frame
            ' yields Nothing and no event.
            oTagInfo = Nothing
        End Try

        Return oTagInfo
    End Function

    <DebuggerNonUserCode()>
    Private Sub m_oGNetPlus_OnGNetPlus(ByVal sender As Object, ByVal iAddress As Integer, ByVal bBuffer() As Byte) Handles m_oGNetPlus.OnGNetPlus
        If (bBuffer IsNot Nothing) Then
            Dim iBufferLen As Integer = bBuffer.Length
            If (iBufferLen > 0) Then
                ' Frames are dispatched on their first byte. Unknown first bytes, and frames whose
                ' length does not match a case, are ignored without any event.
                Select Case (bBuffer(0))
                    Case GNetPlus.CharConstants.CAP_I, GNetPlus.CharConstants.CAP_R
                        ' 'I' reports a new tag and 'R' a removed one; both are parsed from byte 1
                        ' by BytesToTagInfo.
                        Dim oTagInfo As TagInfo = BytesToTagInfo(iAddress, bBuffer, 1)

                        If (oTagInfo Is Nothing) Then
                            Exit Sub
                        End If

                        Try
                            If (bBuffer(0) = GNetPlus.CharConstants.CAP_I) Then
                                RaiseEvent OnNewTag(Me, oTagInfo)
                            Else
                                RaiseEvent OnRemoveTag(Me, oTagInfo)
                            End If
                        Catch ex As Exception
                        End Try

                        oTagInfo = Nothing

                    Case GNetPlus.CharConstants.LOWER_B, GNetPlus.CharConstants.LOWER_C
                        'New Tag or Remove Tag: Buffer: <Antenna, TagID>
                        Dim oEvent As TagDecodeInfo = TagDecodeInfo.Parse(iAddress, bBuffer, 1, Me.m_oNewTagType)

                        ' The frame from byte 1 is passed to TagDecodeInfo.Parse together with
                        ' m_oNewTagType. A Nothing result drops the frame.
                        If (oEvent Is Nothing) Then
                            Exit Sub
                        End If

                        Try
                            If (bBuffer(0) = GNetPlus.CharConstants.LOWER_B) Then
                                RaiseEvent OnNewTag(Me, oEvent)
                            Else
                                RaiseEvent OnRemoveTag(Me, oEvent)
                            End If
                        Catch ex As Exception
                        End Try

                    Case GNetPlus.CharConstants.CAP_C
                        'Tag count when hardware support a single execution time inventory
                        If (iBufferLen = (1 + 5)) Then
                            ' The frame must be exactly 6 bytes: a type byte, then count and total
                            ' as 16-bit big-endian values. For example, &H00, &H0C gives 12.
                            Dim bType As Byte = bBuffer(1)
                            Dim iCount As Integer = (((CInt(bBuffer(2)) << 8) And &HFF00) Or
                                                   ((CInt(bBuffer(3))) And &HFF))

                            Dim iTotalTags As Integer = (((CInt(bBuffer(4)) << 8) And &HFF00) Or
                                                   ((CInt(bBuffer(5))) And &HFF))

                            Dim oEvent As InventoryInfoBase
                            'CAP_T,NONE or CAP_T,SINGLE
                            'bType: 0 for NONE; bType: 1 for Single

                            oEvent = New InventoryTagCountInfo(bType, iCount, iTotalTags)

                            Try
                                RaiseEvent OnInventoryInfo(Me, oEvent)
                            Catch ex As Exception
                            End Try
                        End If

                    Case GNetPlus.CharConstants.CAP_S
                        ' Length 3 carries a sensor ID and a status byte. Length 4 carries a
                        ' sensor ID and a 16-bit big-endian value.
                        If (iBufferLen = (1 + 2)) Then
                            'SS: Status
                            Try
                                Dim iSensorID As Integer = bBuffer(1)

                                RaiseEvent OnSensorEvent(Me, New SersorStatusChangedArgs(iAddress, iSensorID, bBuffer(2)))
                            Catch ex As Exception
                            End Try

                        ElseIf (iBufferLen = (1 + 3)) Then
                            'SS: Value
                            Try
                                Dim iSensorID As Integer = bBuffer(1)
                                Dim iValue As Integer = ((CInt(bBuffer(2)) << 8) Or bBuffer(3))
                                RaiseEvent OnSensorEvent(Me, New SersorValueChangedArgs(iAddress, iSensorID, iValue))
                            Catch ex As Exception
                            End Try
                        End If

                    Case GNetPlus.CharConstants.CAP_D
                        'Device Event:
                        'CAP_D,xx,[yy...]
                        'xx is the source ID of device. 
                        'yy is may be stated information.
                        '0: for IO Stated
                        '1: Working Status
                        'If yy is not in table above, the event is device event
                        'Else, yy is source id
                        If (iBufferLen >= 2) Then
                            Dim bDeviceEventSource As DeviceEventArgsBase.DeviceSourceIDConstants

                            bDeviceEventSource = CType(bBuffer(1), DeviceEventArgsBase.DeviceSourceIDConstants)

                            Select Case (bDeviceEventSource)
                                Case DeviceEventArgsBase.DeviceSourceIDConstants.GPIO
                                    ' A GPIO frame must be 8 bytes with &H06, &H00 in bytes 2 and
                                    ' 3. Status and pins are 16-bit values with the low byte
                                    ' first, unlike the big-endian fields elsewhere; for example,
                                    ' bytes &H01, &H02 give &H0201.
                                    If (iBufferLen = 8) AndAlso (bBuffer(2) = &H6) AndAlso (bBuffer(3) = &H0) Then
                                        Dim iStatus As Integer = ((CInt(bBuffer(5)) << 8) Or bBuffer(4))
                                        Dim iPins As Integer = ((CInt(bBuffer(7)) << 8) Or bBuffer(6))

                                        Try
                                            RaiseEvent OnDeviceEvent(Me, New GPIOStatusChangedArgs(iAddress, bDeviceEventSource, iStatus, iPins))
                                        Catch ex As Exception
                                        End Try
                                    End If

                                Case DeviceEventArgsBase.DeviceSourceIDConstants.Status
                                    'CAP_D,1,Status(1),Value(0/1) 
                                    If (iBufferLen = 4) Then
                                        Try
                                            Dim enStatus As DeviceStatusChangedArgs.StatusIDConstants = CType(bBuffer(2), DeviceStatusChangedArgs.StatusIDConstants)
                                            Dim iValue As Integer = bBuffer(3)

                                            RaiseEvent OnDeviceEvent(Me, New DeviceStatusChangedArgs(iAddress, bDeviceEventSource, enStatus, iValue))
                                        Catch ex As Exception
                                        End Try
                                    End If
                            End Select
                        End If
                End Select
            End If
        End If
    End Sub

    Public Property GNetRetry As Integer
        Get
            ' A pass-through to m_oGNetPlus, so setting it also changes the retry count used by
            ' every other query in this class.
            Return Me.m_oGNetPlus.GNetRetry
        End Get

        Set(iValue As Integer)
            Me.m_oGNetPlus.GNetRetry = iValue
        End Set
    End Property

    Public Function GetScanTagMode(ByRef bScanTagMode As Byte) As Boolean
        ' Reads the INVENTORY_MODE register through the single-byte GetEEPROM overload.
        Return GetEEPROM(RegisterIDConstants.INVENTORY_MODE, bScanTagMode)
    End Function


    ''' <summary>
    ''' Change to other mode temp and get some informations, after that, return back to old mode
    ''' </summary>
    ''' <param name="bAddress"></param>
    ''' <param name="iMode"></param>
    ''' <returns>-1 for fail, else the value for multi polling result</returns>
    ''' <remarks></remarks>
    Public Function MultiPolling(ByVal bAddress As Byte, ByVal iMode As ActiveMode) As Integer
        Dim iValue As Integer = -1

        With Me.m_oGNetPlus
            ' QueryEx targets bAddress rather than the current device address, and only the low 8
            ' bits of iMode are sent. -1 is returned when the query fails.
            If (.QueryEx(bAddress, GNetPlus.Commands.CMD_MULTI_POLLING, CByte(iMode And &HFF))) Then
                .GetReplyValue(iValue)
            End If
        End With

        Return iValue
    End Function

    Public Function RadioTestStop() As Boolean
        ' Every radio-test payload starts with 1 followed by the mode byte; stop sends only these
        ' two bytes.
        Return Me.m_oGNetPlus.Query(GNetPlus.Commands.CMD_RADIOTEST,
                                    New Byte() {1, RADIO_TEST_MODE_STOP}, -1, 0, 0, 0, -1)
    End Function

    Public Function RadioTestContinuousWave(ByVal dblFrequencyMHz As Double) As Boolean
        ' Converts MHz to kHz, rounded by CInt; 915.25 becomes 915250.
        Dim iFrequencyKHz As Integer = CInt(dblFrequencyMHz * 1000)
        Return RadioTestContinuousWave(iFrequencyKHz)
    End Function

    Public Function RadioTestContinuousWave(ByVal iFrequencyKHzOrIndex As Integer) As Boolean
        Dim bData() As Byte
        Dim bRet As Boolean = False

        With Me
            ' 0..255 is taken as a channel index and sent as one byte. The UHF range is taken as
            ' kHz in 3 big-endian bytes; for example, 915250 = &H0DF732 sends &H0D, &HF7, &H32.
            ' Any other value sends nothing and returns False.
            Select Case (iFrequencyKHzOrIndex)
                Case 0 To 255
                    bData = New Byte(2) {}
                    bData(0) = 1
                    bData(1) = RADIO_TEST_MODE_CONTINUOUS_WAVE

                    bData(2) = CByte(iFrequencyKHzOrIndex And &HFF)
                    bRet = .m_oGNetPlus.Query(GNetPlus.Commands.CMD_RADIOTEST, bData, -1, 0, 0, 0, -1)

                Case UHF_FREQUENCY_MIN_KHZ To UHF_FREQUENCY_MAX_KHZ   'Frequency: 840MHz  ~960MHz
                    bData = New Byte(4) {}
                    Dim iFrequencyKHz As Integer = iFrequencyKHzOrIndex
                    bData(0) = 1
                    bData(1) = RADIO_TEST_MODE_CONTINUOUS_WAVE

                    bData(2) = CByte((iFrequencyKHz And &HFF0000) >> 16)
                    bData(3) = CByte((iFrequencyKHz And &HFF00) >> 8)
                    bData(4) = CByte(iFrequencyKHz And &HFF)
                    bRet = .m_oGNetPlus.Query(GNetPlus.Commands.CMD_RADIOTEST, bData, -1, 0, 0, 0, -1)
            End Select
        End With

        Return bRet
    End Function

    Public Function RadioTestModulation(ByVal dblFrequencyMHz As Double) As Boolean
        Dim bData(4) As Byte
        ' No range check is made here, unlike the integer overload. Any value is sent, keeping
        ' only the low 24 bits of the kHz value.
        Dim iFrequencyKHz As Integer = CInt(dblFrequencyMHz * 1000)

        bData(0) = 1
        bData(1) = RADIO_TEST_MODE_MODULATION

        'Set Frequency, big-endian as in RadioTestContinuousWave
        bData(2) = CByte((iFrequencyKHz And &HFF0000) >> 16)
        bData(3) = CByte((iFrequencyKHz And &HFF00) >> 8)
        bData(4) = CByte(iFrequencyKHz And &HFF)

        Return Me.m_oGNetPlus.Query(GNetPlus.Commands.CMD_RADIOTEST, bData, -1, 0, 0, 0, -1)
    End Function

    Public Function RadioTestModulation(ByVal iFrequencyIndex As Integer) As Boolean
        Dim bData(2) As Byte
        Dim bRet As Boolean = False

        With Me
            ' Uses the same split as RadioTestContinuousWave. A kHz value is divided to MHz and
            ' passed to the Double overload, which multiplies back: 915250 becomes 915.25 and then
            ' 915250. Other values return False.
            Select Case (iFrequencyIndex)
                Case 0 To 255
                    bData(0) = 1
                    bData(1) = RADIO_TEST_MODE_MODULATION
                    bData(2) = CByte((iFrequencyIndex And &HFF))
                    bRet = .m_oGNetPlus.Query(GNetPlus.Commands.CMD_RADIOTEST, bData, -1, 0, 0, 0, -1)


                Case UHF_FREQUENCY_MIN_KHZ To UHF_FREQUENCY_MAX_KHZ
                    bRet = RadioTestModulation(iFrequencyIndex / 1000.0)
            End Select
        End With

        Return bRet
    End Function

    Public Function RadioTestHopping() As Boolean
        Dim bData(1) As Byte

        bData(0) = 1
        ' Hopping needs only the mode byte, with no frequency.
        bData(1) = RADIO_TEST_MODE_HOPPING

        Return Me.m_oGNetPlus.Query(GNetPlus.Commands.CMD_RADIOTEST, bData, -1, 0, 0, 0, -1)
    End Function

    Public ReadOnly Property GPIOMaxPinNo As GPIOPinNoConstants
        Get
            Dim bRet As GPIOPinNoConstants = GPIOPinNoConstants.GPIO0

            ' The maximum pin number is fetched lazily by a CONFIG_MAX_PIN_NO GPIOConfig call with
            ' no items. While m_bIsCheckGPIOMaxPins stays False, each read repeats the call and
            ' returns GPIO0.
            If (m_bIsCheckGPIOMaxPins = False) Then
                GPIOConfig(GPIOConfigModeConstants.CONFIG_MAX_PIN_NO, New GPIOConfigItem() {})
            End If

            If (m_bIsCheckGPIOMaxPins = True) Then
                bRet = m_bGPIOMaxPinNo
            End If

            Return bRet
        End Get
    End Property

    Public ReadOnly Property GPIOMaxPins As Integer
        Get
            Dim iRet As Integer = 0
            ' Uses the same lazy query as GPIOMaxPinNo and returns 0 while the check flag is
            ' False.
            If (m_bIsCheckGPIOMaxPins = False) Then
                GPIOConfig(GPIOConfigModeConstants.CONFIG_MAX_PIN_NO, New GPIOConfigItem() {})
            End If

            If (m_bIsCheckGPIOMaxPins = True) Then
                iRet = m_iGPIOMaxPins
            End If

            Return iRet
        End Get
    End Property
End Class
