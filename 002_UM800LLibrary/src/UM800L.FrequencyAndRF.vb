' Drives a UM800L device over its GNetPlus link: it programs frequency lists and hopping timings
' into registers or EEPROM, probes and sets sensitivity, measures a reflected-power G value, and
' reads chip registers, version strings, the main PLL frequency and EEPROM in chunks. Most calls
' build a small byte argument, send one Query, then take the reply with GetReplyValue, so each
' read depends on the reply left by the query just before it. EEPROM writes go through SetEEPROM
' and are made active by UpdateEEPRomToRegister, which is why the frequency overloads hold that
' step back until the end. Device info, the sensitivity list, the reflect-power G value and the
' learned EEPROM chunk size are cached in shared fields and reused across calls.
Imports UM800LLibrary.GNetPlus


Partial Public Class UM800L
    Inherits System.ComponentModel.Component


    ''' <summary>
    ''' The other frequency overloads all end up here. A list that is Nothing, empty or longer than
    ''' the profile's maximum returns False without touching the device. InRegisterOnly sends the
    ''' channels one by one through OperateFrequency. Any other mode serializes the whole list into
    ''' EEPROM at offset 38, then writes the profile ID and channel count, and for
    ''' InEEPROMAndRegister also copies EEPROM into the registers.
    ''' </summary>
    Public Function SetFrequency(ByVal iStoreInMemory As UM800L.StoreInMemoryConstants, _
                                 ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, _
                                 ByVal oUHFFrequencyList As List(Of UM800LLibrary.UHFFrequency)) As Boolean

        Dim bResult As Boolean = False

        Dim iMaxFrequencyCount As Integer

        iMaxFrequencyCount = UHFFrequencyList.GetProfileMaxFrequencyCount(bProfileID)

        If oUHFFrequencyList IsNot Nothing AndAlso oUHFFrequencyList.Count > 0 AndAlso oUHFFrequencyList.Count <= iMaxFrequencyCount Then

            ' Update frequency list
            If iStoreInMemory = UM800L.StoreInMemoryConstants.InRegisterOnly Then

                ' Write to register
                Dim oTmpUHFFrequencyList As New List(Of UM800LLibrary.UHFFrequency)
                Dim bIsFirstFrequency As Boolean = True
                Dim oUHFFrequency As UM800LLibrary.UHFFrequency

                Dim bSentData() As Byte

                ' The loop consumes this copy, so the caller's list is left intact. Each pick uses
                ' Int(Count * Rnd), and since Rnd is below 1 the index stays in range: with 3
                ' channels left and Rnd 0.7 the pick is Int(2.1) = 2.
                oTmpUHFFrequencyList.AddRange(oUHFFrequencyList)
                ' Channels are sent in random order, each at most once, since each pick is removed
                ' before the next. The first channel creates the list and the rest are appended;
                ' after a failed step nothing more is sent and the call returns False.
                ' With m_bIsNewSetFrequencySupported only the first channel carries the profile
                ' ID.
                Do While oTmpUHFFrequencyList.Count > 0
                    ' Find frequency in random
                    oUHFFrequency = oTmpUHFFrequencyList(CType(Int((oTmpUHFFrequencyList.Count * Rnd(Timer))), Integer))

                    ' Remove from the old list
                    oTmpUHFFrequencyList.Remove(oUHFFrequency)

                    If m_bIsNewSetFrequencySupported Then
                        If bIsFirstFrequency Then
                            bSentData = oUHFFrequency.ToBytes(bProfileID)
                        Else
                            bSentData = oUHFFrequency.ToBytes(True)
                        End If
                    Else
                        bSentData = oUHFFrequency.ToBytes(bProfileID)
                    End If

                    ' After a failure the loop still keeps picking and removing until the copy is
                    ' empty; only the sends stop.
                    If bIsFirstFrequency Then
                        bIsFirstFrequency = False
                        bResult = OperateFrequency(UM800L.FrequencyOperationConstants.CreateFrequencyList, bSentData)

                        ' On older firmware a one-channel list sends the same bytes twice, first
                        ' as CreateFrequencyList and then as AddToFrequencyList, because the copy
                        ' is already empty after the first pick.
                        If Not m_bIsNewSetFrequencySupported Then

                            ' We need a workaround that Tx in Non-Hopping needs one more channel in the list
                            If bResult AndAlso oTmpUHFFrequencyList.Count = 0 Then

                                ' Add one more channel
                                bResult = OperateFrequency(UM800L.FrequencyOperationConstants.AddToFrequencyList, bSentData)
                            End If
                        End If
                    Else
                        ' Add all frequencies to list
                        bResult = bResult AndAlso OperateFrequency(UM800L.FrequencyOperationConstants.AddToFrequencyList, bSentData)
                    End If
                    bSentData = Nothing
                Loop
            Else

                Dim bNumOfChannels As Byte

                bNumOfChannels = CType(oUHFFrequencyList.Count, Byte)
                ' The whole list is serialized at once with UHFFrequenciesToBytes(False, ...),
                ' unlike the register path, which sends one channel per query. The resulting byte
                ' length decides how much EEPROM is written from offset 38.
                Dim bArrayByteList() As Byte = UHFFrequencyList.UHFFrequenciesToBytes(False, oUHFFrequencyList)
                ' Write to EEPROM
                bResult = SetEEPROM(38, bArrayByteList.Length, bArrayByteList, 0)

                ' SetFrequencyProfile itself calls UpdateEEPRomToRegister after writing the
                ' profile. With InEEPROM the registers are therefore still refreshed once, and
                ' with InEEPROMAndRegister the copy runs twice.
                If bResult AndAlso iStoreInMemory <> UM800L.StoreInMemoryConstants.InRegisterOnly Then
                    ' Update profileid
                    bResult = SetFrequencyProfile(bProfileID, bNumOfChannels)

                    If bResult AndAlso iStoreInMemory = UM800L.StoreInMemoryConstants.InEEPROMAndRegister Then
                        bResult = UpdateEEPRomToRegister()
                    End If
                End If
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Collects the ParamArray into a UHFFrequencyList for the profile and passes it to the list
    ''' overload. Calling with no frequencies gives an empty list, which that overload rejects with
    ''' False.
    ''' </summary>
    Public Function SetFrequency(ByVal iStoreInMemory As UM800L.StoreInMemoryConstants, _
                                 ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, _
                                 ByVal ParamArray oUHFFrequencies() As UM800LLibrary.UHFFrequency) As Boolean

        Dim bResult As Boolean

        Dim oUHFFrequencyList As New UHFFrequencyList(bProfileID)

        If oUHFFrequencies IsNot Nothing Then
            oUHFFrequencyList.AddRange(oUHFFrequencies)
        End If

        bResult = SetFrequency(iStoreInMemory, bProfileID, oUHFFrequencyList)

        oUHFFrequencyList.Clear()

        Return bResult
    End Function

    ''' <summary>
    ''' Builds the channel list from a start, end and step frequency with createFrequencyList and
    ''' programs it, leaving the hopping parameters untouched.
    ''' </summary>
    Public Function SetFrequency(ByVal iStoreInMemory As UM800L.StoreInMemoryConstants, _
                                 ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, _
                                 ByVal dblStartFrequency As Double, _
                                 ByVal dblEndFrequency As Double, _
                                 ByVal dblIncrementFrequency As Double, _
                                 ByVal iRSSIThreshHold As Integer) As Boolean

        Dim bResult As Boolean

        Dim oUHFFrequencyList As UHFFrequencyList

        oUHFFrequencyList = UHFFrequencyList.createFrequencyList(bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)
        bResult = SetFrequency(iStoreInMemory, bProfileID, oUHFFrequencyList)

        oUHFFrequencyList.Clear()

        Return bResult
    End Function

    ''' <summary>
    ''' Programs the channels first and the hopping timings second, skipping the timings if the
    ''' channel write fails. InEEPROMAndRegister is downgraded to InEEPROM for both writes, and a
    ''' single UpdateEEPRomToRegister runs at the end, only if both writes succeeded.
    ''' </summary>
    Public Function SetFrequency(ByVal iStoreInMemory As UM800L.StoreInMemoryConstants, _
                                 ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, _
                                 ByVal dblStartFrequency As Double, _
                                 ByVal dblEndFrequency As Double, _
                                 ByVal dblIncrementFrequency As Double, _
                                 ByVal iRSSIThreshHold As Integer, _
                                 ByVal iListeningTime As Integer, _
                                 ByVal iMaxAllocationTime As Integer, _
                                 ByVal iIdleTime As Integer) As Boolean

        Dim bResult As Boolean
        Dim bSetToRegisterAfterEEPRom As Boolean

        ' UM800L will update register automatically after set frequency if we just update EEPROM.
        ' But we still need to call UpdateEEPRomToRegister function for avoid using different technic in different projects.
        ' Note: Update register automatically after set frequency may be disabled in the future,
        '       so the UpdateEEPRomToRegister may be removed
        If iStoreInMemory = UM800L.StoreInMemoryConstants.InEEPROMAndRegister Then
            bSetToRegisterAfterEEPRom = True
            iStoreInMemory = UM800L.StoreInMemoryConstants.InEEPROM
        End If

        bResult = SetFrequency(iStoreInMemory, bProfileID, dblStartFrequency, dblEndFrequency, dblIncrementFrequency, iRSSIThreshHold)

        If bResult Then
            bResult = SetFrequencyHoppingParameters(iStoreInMemory, iListeningTime, iMaxAllocationTime, iIdleTime)
        End If

        If bResult Then
            If bSetToRegisterAfterEEPRom Then
                bResult = UpdateEEPRomToRegister()
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Same sequence as the overload above, but the profile ID and the listening, allocation and
    ''' idle times come from the list itself. The list must not be Nothing, because its ProfileID is
    ''' read before any check.
    ''' </summary>
    Public Function SetFrequency(ByVal iStoreInMemory As UM800L.StoreInMemoryConstants, _
                                 ByVal oUHFFrequencyList As UHFFrequencyList) As Boolean

        Dim bResult As Boolean
        Dim bSetToRegisterAfterEEPRom As Boolean

        ' UM800L will update register automatically after set frequency if we just update EEPROM.
        ' But we still need to call UpdateEEPRomToRegister function for avoid using different technic in different projects.
        ' Note: Update register automatically after set frequency may be disabled in the future,
        '       so the UpdateEEPRomToRegister may be removed
        If iStoreInMemory = UM800L.StoreInMemoryConstants.InEEPROMAndRegister Then
            bSetToRegisterAfterEEPRom = True
            iStoreInMemory = UM800L.StoreInMemoryConstants.InEEPROM
        End If

        bResult = SetFrequency(iStoreInMemory, oUHFFrequencyList.ProfileID, oUHFFrequencyList)

        If (bResult) Then
            With oUHFFrequencyList
                bResult = SetFrequencyHoppingParameters(iStoreInMemory, .ListeningTime, .MaxAllocationTime, .IdleTime)
            End With
        End If

        If bResult Then
            If bSetToRegisterAfterEEPRom Then
                bResult = UpdateEEPRomToRegister()
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Programs the list that createFrequencyList builds for the profile alone, including that
    ''' list's timing values, through the list overload above.
    ''' </summary>
    Public Function SetFrequency(ByVal iStoreInMemory As UM800L.StoreInMemoryConstants, _
                                     ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Boolean

        Dim oUHFFrequencyList As UHFFrequencyList
        Dim bResult As Boolean

        oUHFFrequencyList = UHFFrequencyList.createFrequencyList(bProfileID)
        bResult = SetFrequency(iStoreInMemory, oUHFFrequencyList)

        Return bResult
    End Function

    ''' <summary>
    ''' Frames an IDS_GNET_SEND_FREQUENCIES request as the operation code followed by the
    ''' parameters, so 3 parameter bytes become a 4-byte array with the code at index 0. With no
    ''' parameters, only the code is sent. ReflectPowerRadar uses the same command with code 2 in
    ''' the first byte.
    ''' </summary>
    Private Function OperateFrequency(ByVal bOperation As UM800L.FrequencyOperationConstants,
                                      Optional ByVal bParams() As Byte = Nothing) As Boolean
        Dim bSentData() As Byte
        Dim bResult As Boolean

        If bParams Is Nothing Then
            ReDim bSentData(0)
        Else
            ReDim bSentData(bParams.Length)
            Array.Copy(bParams, 0, bSentData, 1, bParams.Length)
        End If

        bSentData(0) = CType(bOperation, Byte)
        bResult = m_oGNetPlus.Query(GNetPlus.GNetCommandConstants.IDS_GNET_SEND_FREQUENCIES, bSentData, -1, 0, 0, 0, -1)

        bSentData = Nothing

        Return bResult
    End Function


    ''' <summary>
    ''' Packs the three timings as 16-bit values into 6 bytes, dropping any bits above 16. EEPROM
    ''' takes each value high byte first and the register command low byte first: 300 (&amp;H012C)
    ''' becomes 01 2C in EEPROM and 2C 01 for the register.
    ''' </summary>
    Public Function SetFrequencyHoppingParameters(ByVal iStoreInMemory As UM800L.StoreInMemoryConstants,
                                                  ByVal iListeningTime As Integer,
                                                  ByVal iMaxAllocationTime As Integer,
                                                  ByVal iIdleTime As Integer) As Boolean
        Dim oArgs() As Byte
        Dim bResult As Boolean
        Dim iWordOffset As Integer
        Dim iByteOffset As Integer

        iWordOffset = 0
        iByteOffset = 1
        ' In each pair, iWordOffset is where the high byte goes and iByteOffset is where the low
        ' byte goes.
        If iStoreInMemory = UM800L.StoreInMemoryConstants.InRegisterOnly Then
            iWordOffset = 1
            iByteOffset = 0
        End If

        ReDim oArgs(5)

        oArgs(iByteOffset) = CType(iListeningTime And &HFF, Byte)
        oArgs(iWordOffset) = CType(iListeningTime >> 8 And &HFF, Byte)

        oArgs(2 + iByteOffset) = CType(iMaxAllocationTime And &HFF, Byte)
        oArgs(2 + iWordOffset) = CType(iMaxAllocationTime >> 8 And &HFF, Byte)

        oArgs(4 + iByteOffset) = CType(iIdleTime And &HFF, Byte)
        oArgs(4 + iWordOffset) = CType(iIdleTime >> 8 And &HFF, Byte)

        ' Register writes go through OperateFrequency. EEPROM writes land at offset 32 and are
        ' copied to the registers only for InEEPROMAndRegister.
        If iStoreInMemory = UM800L.StoreInMemoryConstants.InRegisterOnly Then
            bResult = OperateFrequency(UM800L.FrequencyOperationConstants.SetFrequencyHoppingParameters, oArgs)
        Else
            bResult = SetEEPROM(32, oArgs.Length, oArgs, 0)
            If bResult AndAlso iStoreInMemory = UM800L.StoreInMemoryConstants.InEEPROMAndRegister Then
                ' Update to register
                bResult = UpdateEEPRomToRegister()
            End If
        End If
        oArgs = Nothing
        Return bResult
    End Function

    ''' <summary>
    ''' Writes the profile ID and active channel count as two bytes at EEPROM offset 30. EEPROM is
    ''' always copied to the registers afterwards, whatever storage mode the caller chose.
    ''' </summary>
    Private Function SetFrequencyProfile(ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants, ByVal bNumberOfActiveChannels As Byte) As Boolean

        Dim bSentData() As Byte
        Dim bResult As Boolean

        ReDim bSentData(1)
        bSentData(0) = CType(bProfileID, Byte)
        bSentData(1) = bNumberOfActiveChannels

        bResult = SetEEPROM(30, bSentData.Length, bSentData, 0)

        If bResult Then
            ' Update to register
            bResult = UpdateEEPRomToRegister()
        End If

        bSentData = Nothing
        Return bResult
    End Function

    ''' <summary>
    ''' Sends a VER query for the firmware or hardware index; any index above Hardware falls back to
    ''' Firmware. The reply string is cut at its first NUL, so "1.0" padded with zero bytes comes
    ''' back as "1.0". Returns Nothing when the query or the reply fails.
    ''' </summary>
    Private Function GetDeviceVersion(ByVal bAddress As Byte, ByVal bIndex As UM800L.DeviceVersionIndexConstants) As String

        Dim szStringResult As String

        szStringResult = Nothing
        With m_oGNetPlus

            If bIndex > UM800L.DeviceVersionIndexConstants.Hardware Then
                bIndex = UM800L.DeviceVersionIndexConstants.Firmware
            End If

            If .QueryEx(bAddress, GNetPlus.GNetCommandConstants.VER, CType(bIndex, Byte)) Then

                If .GetReplyValue(szStringResult) Then
                    Dim pos As Integer
                    pos = InStr(szStringResult, vbNullChar)
                    If pos > 0 Then
                        szStringResult = Mid$(szStringResult, 1, pos - 1)
                    End If
                End If
            End If
        End With

        Return szStringResult
    End Function

    ''' <summary>
    ''' Answers from GetDeviceInfo, so repeated version calls are served from its cache instead of
    ''' querying the device. Returns Nothing when no info is available.
    ''' </summary>
    Private Function GetDeviceInfoVersion(ByVal bAddress As Byte, ByVal bIndex As UM800L.DeviceVersionIndexConstants) As String
        Dim oDeviceInfo As DeviceInfo
        Dim szResult As String = Nothing

        oDeviceInfo = GetDeviceInfo(bAddress)
        If oDeviceInfo IsNot Nothing Then
            With oDeviceInfo
                If bIndex = UM800L.DeviceVersionIndexConstants.Hardware Then
                    szResult = .HardwardVersion
                Else
                    szResult = .ROMFullVersion
                End If
            End With
        End If

        Return szResult
    End Function

    Public Function GetFirmwareVersion(ByVal bAddress As Byte) As String
        Return GetDeviceInfoVersion(bAddress, UM800L.DeviceVersionIndexConstants.Firmware)
    End Function

    ''' <summary>
    ''' The parameterless forms target m_oGNetPlus.CurrentAddress.
    ''' </summary>
    Public Function GetFirmwareVersion() As String
        Return GetDeviceInfoVersion(m_oGNetPlus.CurrentAddress, UM800L.DeviceVersionIndexConstants.Firmware)
    End Function

    Public Function GetHardwareVersion(ByVal bAddress As Byte) As String
        Return GetDeviceInfoVersion(bAddress, UM800L.DeviceVersionIndexConstants.Hardware)
    End Function

    Public Function GetHardwareVersion() As String
        Return GetDeviceInfoVersion(m_oGNetPlus.CurrentAddress, UM800L.DeviceVersionIndexConstants.Hardware)
    End Function

    ''' <summary>
    ''' When no device info is available for the current address, both outputs are set to Nothing
    ''' and False is returned.
    ''' </summary>
    Public Function GetDeviceInfo(ByRef szFirmware As String,
                                  ByRef szHardware As String) As Boolean
        Dim oDeviceInfo As DeviceInfo

        oDeviceInfo = GetDeviceInfo()
        If oDeviceInfo IsNot Nothing Then
            With oDeviceInfo
                szFirmware = .ROMFullVersion
                szHardware = .HardwardVersion
            End With
        Else
            szFirmware = Nothing
            szHardware = Nothing
        End If

        Return (oDeviceInfo IsNot Nothing)
    End Function

    Public Function GetDeviceInfo() As DeviceInfo
        Return GetDeviceInfo(m_oGNetPlus.CurrentAddress)
    End Function

    ''' <summary>
    ''' Caches one DeviceInfo for one address. The cache is dropped when its timer expires, when
    ''' another address is requested, or when the port is closed. Hardware is queried only after
    ''' firmware succeeds, and both must succeed to build a DeviceInfo. A failed lookup stores
    ''' Nothing, so the next call queries the device again rather than reusing the failure.
    ''' </summary>
    Public Function GetDeviceInfo(ByVal bAddress As Byte) As DeviceInfo
        Dim oDeviceInfo As DeviceInfo = Nothing
        Dim szFirmware As String = Nothing
        Dim szHardware As String = Nothing

        If m_oGNetPlus.PortOpen Then
            If m_oGetDeviceInfoTimeout.IsTimeout OrElse m_iDeviceInfoOfAddress <> bAddress Then
                m_oDeviceInfo = Nothing
            End If

            If m_oDeviceInfo Is Nothing Then
                ' Firmware version
                szFirmware = GetDeviceVersion(bAddress, DeviceVersionIndexConstants.Firmware)

                If szFirmware IsNot Nothing Then
                    ' Hardware version
                    szHardware = GetDeviceVersion(bAddress, DeviceVersionIndexConstants.Hardware)
                End If

                If szFirmware IsNot Nothing AndAlso szHardware IsNot Nothing Then
                    oDeviceInfo = New DeviceInfo(szFirmware, szHardware)
                End If

                m_iDeviceInfoOfAddress = bAddress
                m_oDeviceInfo = oDeviceInfo
                ' The timer restarts on every fetch, including one that failed.
                m_oGetDeviceInfoTimeout.Reset()
            Else
                oDeviceInfo = m_oDeviceInfo
            End If
        Else
            m_oDeviceInfo = Nothing
        End If
        Return oDeviceInfo
    End Function

#Region "UM800L baudrate"

    ''' <summary>
    ''' Maps a standard rate to the code written to BAUDRATE in EEPROM, e.g. 9600 to 6 and 115200 to
    ''' &amp;HFF; ToUM800LBaudrate does the reverse. An unlisted rate leaves the code at 0, so
    ''' nothing is written and False is returned. On success the new rate is passed to
    ''' UpdateEEPRomToRegister.
    ''' </summary>
    Public Function SetUM800LBaudrate(ByVal iBaudrate As Integer) As Boolean
        Dim bResult As Boolean = False
        Dim bBaudrateRegister As Byte = Nothing

        Select Case iBaudrate
            Case 2400
                bBaudrateRegister = 4
            Case 4800
                bBaudrateRegister = 5
            Case 9600
                bBaudrateRegister = 6
            Case 19200
                bBaudrateRegister = 7
            Case 38400
                bBaudrateRegister = 8
            Case 57600
                bBaudrateRegister = 9
            Case 115200
                bBaudrateRegister = &HFF
        End Select

        If bBaudrateRegister <> Nothing Then
            bResult = SetEEPROM(RegisterIDConstants.BAUDRATE, bBaudrateRegister)

            If bResult Then
                bResult = UpdateEEPRomToRegister(-1, iBaudrate)
            End If
        End If

        Return bResult
    End Function

#End Region

#Region "Sensitivity"

    ''' <summary>
    ''' Reads the byte as two's complement: &amp;HFE gives 254 - 256 = -2, while &amp;H7F stays 127.
    ''' </summary>
    Private Function SByteToInteger(ByVal bValue As Byte) As Integer
        Dim iValue As Integer

        iValue = bValue
        If iValue > &H7F Then
            iValue = iValue - &H100
        End If

        Return iValue
    End Function

    ''' <summary>
    ''' Inverse of SByteToInteger: -2 becomes 254 (&amp;HFE). The final mask keeps only the low 8
    ''' bits, so 300 becomes 44.
    ''' </summary>
    Private Function IntegerToSByte(ByVal iValue As Integer) As Byte
        If iValue < 0 Then
            iValue = iValue + &H100
        End If
        Dim bValue As Byte
        Try
            bValue = CType(iValue And &HFF, Byte)
        Catch ex As Exception

        End Try
        Return bValue
    End Function

    ''' <summary>
    ''' Convert rf sensitivity value to register value
    ''' </summary>
    ''' <param name="Value">rf sensitivity value</param>
    ''' <returns>Register value</returns>
    Private Function RFSensitivityToRegister(ByVal Value As Integer) As Integer
        Return IntegerToSByte(Value)
    End Function

    ''' <summary>
    ''' Convert sensitivity register value to value
    ''' </summary>
    ''' <param name="RegisterValue">Register value</param>
    ''' <returns>Sensitivity value</returns>
    Private Function RFSensitivityToValue(ByVal RegisterValue As Integer) As Integer
        Return SByteToInteger(RegisterValue)
    End Function

    ''' <summary>
    ''' Finds the sensitivity steps the device actually accepts by walking downward from 0. Each
    ''' requested value is written to RAM and the value the device reports back is recorded, then
    ''' the next request is one below it: if 0 reads back as -2 and -3 as -5, the list becomes {-5,
    ''' -2}. The walk ends when the device reports a value above the request, when the request
    ''' passes -128, or when the port closes.
    ''' </summary>
    Public Function GetSensitivityList() As List(Of Integer)
        Dim oSensitivityList As List(Of Integer)
        Dim iFrom As Integer
        Dim iTo As Integer
        Dim bContinue As Boolean
        Dim iOriginalStr As Integer
        Dim szCurrentFirmware As String

        oSensitivityList = New List(Of Integer)

        szCurrentFirmware = GetFirmwareVersion()

        ' The cached list is reused only when the firmware read now matches the one stored with
        ' it. An unreadable firmware string always forces a new walk.
        If m_iLastSensitivitys IsNot Nothing AndAlso szCurrentFirmware IsNot Nothing AndAlso m_szLastSensitivityDeviceInfo = szCurrentFirmware Then
            ' Get last saved value
            oSensitivityList.AddRange(m_iLastSensitivitys)
        Else
            ' Clear last saved value
            m_iLastSensitivitys = Nothing

            iTo = 0
            iFrom = 1

            ' The current value must be readable first, since it is what gets restored at the end;
            ' otherwise an empty list is returned.
            If GetSensitivity(False, iOriginalStr) Then

                Do While iTo < iFrom AndAlso iTo >= -128
                    If Not m_oGNetPlus.PortOpen Then
                        ' Port is closed
                        Exit Do
                    End If
                    bContinue = SetSensitivity(iTo, False, iFrom)
                    ' Inserting at index 0 while walking down keeps the list in ascending order.
                    If bContinue AndAlso iTo >= iFrom Then
                        oSensitivityList.Insert(0, iFrom)
                        iTo = iFrom - 1
                    Else
                        Exit Do
                    End If
                Loop

                ' bContinue is True here both when the walk ended normally and when the -128 bound
                ' stopped it. A failed write, or a port closed before the first write, leaves it
                ' False, so nothing is cached or restored.
                If bContinue Then
                    ' Save last value
                    With oSensitivityList
                        If .Count > 0 Then
                            ReDim m_iLastSensitivitys(.Count - 1)
                            For iFrom = 0 To .Count - 1 Step +1
                                m_iLastSensitivitys(iFrom) = .Item(iFrom)
                            Next
                        End If
                    End With
                    m_szLastSensitivityDeviceInfo = szCurrentFirmware

                    ' Set back original str
                    bContinue = SetSensitivity(iOriginalStr, False, iFrom)

                    If Not bContinue Then
                        ' Set again
                        bContinue = SetSensitivity(iOriginalStr, False, iFrom)
                    End If
                End If
            End If
        End If

        Return oSensitivityList
    End Function

    ''' <summary>
    ''' Reads sensitivity either from EEPROM offset 1, or from RAM through a booster configuration
    ''' query sent with 12 zero bytes. In the RAM case it takes byte 11 of a reply that must be at
    ''' least 12 bytes long. The raw byte is signed, so &amp;HF6 reads as -10. Exceptions are
    ''' swallowed and the result reached so far is returned.
    ''' </summary>
    Public Function GetSensitivity(ByVal bIsFromEEPRom As Boolean, ByRef iCurrentSensitivity As Integer) As Boolean
        Dim bResult As Boolean = False
        Try
            If bIsFromEEPRom Then
                ' Get setting from EEPRom
                Dim bData() As Byte = New Byte(0) {}
                bResult = GetEEPROM(1, 1, bData, 0)
                If bResult Then
                    iCurrentSensitivity = RFSensitivityToValue(bData(0))
                End If
            Else
                ' Get Setting From RAM
                Dim bData() As Byte
                With m_oGNetPlus
                    ReDim bData(11)
                    bResult = .Query(GNetPlus.GNetCommandConstants.IDS_GNET_BOOSTER_CONFIGURATION, bData, -1, 0, 0, 0, -1)
                    If bResult Then
                        bResult = False
                        bData = Nothing
                        If .GetReplyValue(bData, -1, 0) AndAlso bData IsNot Nothing AndAlso bData.Length >= 12 Then
                            iCurrentSensitivity = RFSensitivityToValue(bData(11))
                            bResult = True
                        End If
                    End If
                End With
            End If
        Catch ex As Exception

        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Converts the value to its signed register byte, optionally writes it to EEPROM offset 1
    ''' first, then writes it to RAM in a 12-byte booster configuration block. An EEPROM failure
    ''' skips the RAM write. iCurrentSensitivity receives the value the device reports in reply byte
    ''' 11, which can differ from the request; GetSensitivityList relies on that difference.
    ''' </summary>
    Public Function SetSensitivity(ByVal iNewValue As Integer, ByVal bIsWriteEEPRom As Boolean, ByRef iCurrentSensitivity As Integer) As Boolean

        Dim bResult As Boolean = False
        Try
            With m_oGNetPlus
                bResult = True
                ' Set to register and EEPRom
                iNewValue = RFSensitivityToRegister(iNewValue)

                If bIsWriteEEPRom Then
                    ' Write To EEPRom 
                    Dim bData() As Byte = New Byte(0) {}
                    bData(0) = CType(iNewValue And &HFF, Byte)
                    bResult = SetEEPROM(1, 1, bData, 0)
                End If

                If bResult Then
                    ' Write to RAM
                    Dim bData() As Byte
                    ReDim bData(11)
                    bData(10) = 1 ' PWM Period auto

                    ' Every byte except 10 and 11 is sent as zero.
                    bData(11) = CType(iNewValue And &HFF, Byte)

                    bResult = .Query(GNetPlus.GNetCommandConstants.IDS_GNET_BOOSTER_CONFIGURATION, bData, -1, 0, 0, 0, -1)
                    If bResult Then
                        bResult = False
                        bData = Nothing
                        If .GetReplyValue(bData, -1, 0) AndAlso bData IsNot Nothing AndAlso bData.Length >= 12 Then
                            iCurrentSensitivity = RFSensitivityToValue(bData(11))
                            bResult = True
                        End If
                    End If
                End If
            End With
        Catch ex As Exception

        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Returns the raw reply of the same booster configuration query that GetSensitivity uses for
    ''' RAM, sent with 12 zero bytes. bGen2Settings stays Nothing until a reply arrives.
    ''' </summary>
    Public Function GetConfigGen2Settings(ByRef bGen2Settings() As Byte) As Boolean

        Dim bResult As Boolean = False
        Dim bBuff(11) As Byte

        bGen2Settings = Nothing

        With m_oGNetPlus
            If .Query(GNetCommandConstants.IDS_GNET_BOOSTER_CONFIGURATION, bBuff, -1, 0, 0, 0, -1) Then
                If .GetReplyValue(bGen2Settings, -1, 0) Then
                    bResult = True
                End If
            End If
        End With
        Return bResult
    End Function

#End Region

#Region "RF"

    ''' <summary>
    ''' Returns -1 when either register cannot be read and 0 when either reads zero. The upper
    ''' nibble of RFTXAMPREG picks one of the two tables, and the low three bits of RFHPOWRREG
    ''' pick the entry.
    ''' </summary>
    Public Function GetGValue() As Integer
        ' Example: RFTXAMPREG &H53 has upper nibble &H50 and so uses the first table; RFHPOWRREG
        ' &H0A has low bits 2, giving 90. With any other upper nibble, the same low bits give 18.
        Dim RFHPOWRREG As Byte = Nothing
        Dim RFTXAMPREG As Byte = Nothing
        Dim iGValue As Integer

        iGValue = -1

        If ReadRegister(To800L_Registers.RFHPOWRREG, RFHPOWRREG) AndAlso ReadRegister(To800L_Registers.RFTXAMPREG, RFTXAMPREG) Then
            If (RFHPOWRREG = 0 Or RFTXAMPREG = 0) Then
                iGValue = 0
            ElseIf ((RFTXAMPREG And &HF0) = &H50) Then
                Select Case (RFHPOWRREG And &H7)
                    Case 0
                        iGValue = 26
                    Case 1
                        iGValue = 10
                    Case 2
                        iGValue = 90
                    Case 3
                        iGValue = 26
                    Case 4
                        iGValue = 46
                    Case 5
                        iGValue = 25
                    Case 6
                        iGValue = 46
                    Case 7
                        iGValue = 25
                End Select
            Else
                Select Case (RFHPOWRREG And &H7)
                    Case 0
                        iGValue = 23
                    Case 1
                        iGValue = 9
                    Case 2
                        iGValue = 18
                    Case 3
                        iGValue = 7
                    Case 4
                        iGValue = 42
                    Case 5
                        iGValue = 23
                    Case 6
                        iGValue = 42
                    Case 7
                        iGValue = 23
                End Select
            End If
        End If


        Return iGValue
    End Function

#End Region

    ''' <summary>
    ''' Sends IDS_GNET_SET with the register address and takes the first reply byte. bReplyValue is
    ''' left unchanged on failure.
    ''' </summary>
    Private Function ReadRegister(ByVal bRegAddress As Byte, ByRef bReplyValue As Byte) As Boolean
        Dim bResult As Boolean = False
        With m_oGNetPlus
            If .Query(UM800LLibrary.GNetPlus.GNetCommandConstants.IDS_GNET_SET, bRegAddress) Then
                bResult = True
            End If

            If bResult Then
                bResult = False
                Dim bTemp() As Byte = Nothing
                If .GetReplyValue(bTemp, -1, 0) Then
                    bReplyValue = bTemp(0)
                    bResult = True
                End If
            End If
        End With

        Return bResult
    End Function

    ''' <summary>
    ''' Returns -1 when the read fails and otherwise the byte as 0 to 255, which lets callers test
    ''' success with &gt;= 0. Only the low 8 bits of the address are used, so &amp;H10D reads
    ''' register 13.
    ''' </summary>
    Private Function GetRFChipRegister(ByVal iAddress As Integer) As Integer
        Dim iValue As Integer = -1
        Dim bTemp As Byte = Nothing

        If ReadRegister(CType((iAddress And &HFF), Byte), bTemp) Then
            iValue = bTemp
        End If

        Return iValue
    End Function

#Region "Reflect Power"

    ''' <summary>
    ''' Works out the G value that GetReflectPower attaches to readings, from chip registers read
    ''' after RadioTestContinuousWave(915). Two bytes at &amp;H8000 (RAM offset 0, as
    ''' GetEEPROM(Boolean, ...) builds RAM addresses) are backed up and overwritten with 12 and 166.
    ''' They are restored at Exit_Func on every path past the backup. If the backup read fails, 26
    ''' is returned and nothing is written.
    ''' </summary>
    Public Function GetReflectPowerGValue() As Integer

        Const iTestFrequency As Integer = 915
        Dim iPA_VRC_EN_Value As Integer
        Dim gvalue As Integer
        Dim iSecondTXA_VRC_EN_Value As Integer

        ' 26 is returned unless a combination matches, except that the fallback becomes 17 when
        ' bit 2 of register 13 is clear.
        gvalue = 26
        iPA_VRC_EN_Value = -1

        ' Backup and save to eeprom with write command
        Dim bCurTxControlEEPRomContent(1) As Byte

        Dim bBuff(1) As Byte

        If Not GetEEPROM(&H8000, 2, bCurTxControlEEPRomContent, 0) Then
            Return gvalue
        End If

        bBuff(0) = 12
        bBuff(1) = 166

        SetEEPROM(&H8000, 2, bBuff, 0)

        ' Test 915000
        RadioTestContinuousWave(iTestFrequency)

        ' Read register 13
        iSecondTXA_VRC_EN_Value = GetRFChipRegister(13)

        If iSecondTXA_VRC_EN_Value >= 0 Then
            iPA_VRC_EN_Value = GetRFChipRegister(10)
        End If

        If (iPA_VRC_EN_Value >= 0) Then
            iPA_VRC_EN_Value = iPA_VRC_EN_Value And &H3
            If ((iSecondTXA_VRC_EN_Value And &H4) <> 0) Then
                Dim RFHPOWRREG As Integer = GetRFChipRegister(34)
                If RFHPOWRREG >= 0 Then
                    RFHPOWRREG = RFHPOWRREG And &H3F

                    ' Example: register 10 = &H07 gives 3 after the mask, and register 34 = &H4C
                    ' gives 12, so the result is 90.
                    If iPA_VRC_EN_Value = 0 AndAlso RFHPOWRREG = 17 Then
                        gvalue = 26
                        GoTo Exit_Func
                    ElseIf iPA_VRC_EN_Value = 1 AndAlso RFHPOWRREG = 14 Then
                        gvalue = 50
                        GoTo Exit_Func
                    ElseIf iPA_VRC_EN_Value = 3 AndAlso RFHPOWRREG = 12 Then
                        gvalue = 90
                        GoTo Exit_Func
                    ElseIf iPA_VRC_EN_Value = 3 AndAlso RFHPOWRREG = 0 Then
                        gvalue = 160
                        GoTo Exit_Func
                    End If
                End If
            Else
                gvalue = 17

                Dim iRFADCFEEDBKREG As Integer = GetRFChipRegister(4)
                If iRFADCFEEDBKREG >= 0 Then
                    iRFADCFEEDBKREG = iRFADCFEEDBKREG And &H40

                    ' Bit 6 of register 4 separates the last two cases: with register 10 giving 2,
                    ' a clear bit yields 129 and a set bit yields 286.
                    If iPA_VRC_EN_Value = 1 AndAlso iRFADCFEEDBKREG = 0 Then
                        gvalue = 17
                    ElseIf iPA_VRC_EN_Value = 0 AndAlso iRFADCFEEDBKREG = 0 Then
                        gvalue = 40
                    ElseIf iPA_VRC_EN_Value = 2 AndAlso iRFADCFEEDBKREG = 0 Then
                        gvalue = 129
                    ElseIf iPA_VRC_EN_Value = 2 AndAlso iRFADCFEEDBKREG <> 0 Then
                        gvalue = 286
                    End If
                End If
            End If
        End If

Exit_Func:
        ' Restore to eeprom 
        SetEEPROM(&H8000, 2, bCurTxControlEEPRomContent, 0)
        bCurTxControlEEPRomContent = Nothing
        bBuff = Nothing

        Return gvalue
    End Function

    ''' <summary>
    ''' The cached G value is reused until its timer expires, and a cached -1 forces a new
    ''' measurement. A ReflectPowerInfo is returned only when the radar query succeeds; otherwise
    ''' the result is Nothing.
    ''' </summary>
    Public Function GetReflectPower(ByVal iFrequencyKHz As Integer) As ReflectPowerInfo
        Dim oReflectPowerInfo As ReflectPowerInfo = Nothing
        If m_iReflectPowerGValue = -1 OrElse m_oReflectPowerGValueTimeout.IsTimeout Then
            ' Get GValue again
            m_iReflectPowerGValue = GetReflectPowerGValue()
        End If

        If m_iReflectPowerGValue <> -1 Then
            Dim iLevelI As Integer = -1
            Dim iLevelQ As Integer = -1
            If ReflectPowerRadar(iFrequencyKHz, iLevelI, iLevelQ) Then
                oReflectPowerInfo = New ReflectPowerInfo(iFrequencyKHz, iLevelI, iLevelQ, m_iReflectPowerGValue)
            End If
        End If

        Return oReflectPowerInfo
    End Function

    Public Function ReflectPowerRadar(ByVal iFrequencyKHz As Integer, ByRef iLevelI As Integer, ByRef iLevelQ As Integer) As Boolean

        Dim bResult As Boolean = False
        Dim bArgs() As Byte

        With m_oGNetPlus

            ReDim bArgs(3)

            ' FunctionCode
            bArgs(0) = &H2

            ' FrequencyKHz
            bArgs(1) = CType(iFrequencyKHz And &HFF, Byte)
            bArgs(2) = CType((iFrequencyKHz And &HFF00) >> 8, Byte)
            bArgs(3) = CType((iFrequencyKHz And &HFF0000) >> 16, Byte)

            If .Query(GNetPlus.GNetCommandConstants.IDS_GNET_SEND_FREQUENCIES, bArgs, -1, 0, 0, 0, -1) Then
                Dim oResults() As Byte = Nothing
                If .GetReplyValue(oResults, -1, 0) Then
                    If oResults IsNot Nothing AndAlso oResults.Length >= 2 Then
                        iLevelI = SByteToInteger(oResults(0))
                        iLevelQ = SByteToInteger(oResults(1))
                        bResult = True
                    End If
                End If
            End If

        End With

        Return bResult
    End Function


#End Region

#Region "Register"

    ''' <summary>
    ''' Reads with IDS_GNET_SET like ReadRegister, but fills bValue straight from GetReplyValue. It
    ''' is preset to &amp;HFF, so a failed query leaves &amp;HFF.
    ''' </summary>
    Public Function GetRegisterValue(ByVal bRegister As Byte, ByRef bValue As Byte) As Boolean
        Dim bResult As Boolean

        bValue = &HFF

        With m_oGNetPlus
            bResult = .Query(GNetPlus.GNetCommandConstants.IDS_GNET_SET, bRegister)

            If bResult Then
                bResult = .GetReplyValue(bValue)
            End If
        End With

        Return bResult
    End Function

    ''' <summary>
    ''' Writes by sending IDS_GNET_CLEAR with a two-byte argument, register then value. The result
    ''' only reports whether the query succeeded.
    ''' </summary>
    Public Function SetRegisterValue(ByVal bRegister As Byte, ByVal bValue As Byte) As Boolean
        Dim bArgument() As Byte

        ReDim bArgument(1)
        bArgument(0) = bRegister
        bArgument(1) = bValue
        Return m_oGNetPlus.Query(GNetPlus.GNetCommandConstants.IDS_GNET_CLEAR, bArgument, -1, 0, 0, 0, -1)
    End Function

#End Region

#Region "Main Frequency"

    ''' <summary>
    ''' Pads a 3-byte reply to 4 so BitConverter can read it, then keeps the low 23 bits: bits 0-9
    ''' are Q, bits 10-19 are RS, and bits 20-22 index m_iUHFMainRTable to give R. The main
    ''' frequency is R × (RS × 32 + Q × 33). On a little-endian machine, bytes &amp;H10, &amp;H24,
    ''' &amp;H10 give &amp;H102410, so Q = 16, RS = 9 and the index is 1, making the frequency R ×
    ''' 816. Exceptions yield False.
    ''' </summary>
    Public Function GetMainFrequency(ByRef iMainFrequencyKHz As Integer, ByRef iDividerKHz As Integer) As Boolean
        Dim bResult As Boolean = False
        Dim bBuff() As Byte = Nothing
        Try
            With m_oGNetPlus
                If .Query(GNetPlus.GNetCommandConstants.IDS_GNET_SET, GNetCommandArgumentTypeConstants.Register_RFPLLLCKDETSUPMUXREG) Then
                    If .GetReplyValue(bBuff, -1, 0) AndAlso bBuff IsNot Nothing AndAlso bBuff.Length >= 3 Then
                        Dim iPLLWord As Integer
                        Dim iQDiv As Integer
                        Dim iRSDiv As Integer
                        Dim iRDiv As Integer

                        If bBuff.Length < 4 Then
                            ReDim Preserve bBuff(3)
                        End If

                        iPLLWord = BitConverter.ToInt32(bBuff, 0) And &H7FFFFF
                        iQDiv = iPLLWord And &H3FF ' R & R1
                        iRSDiv = (iPLLWord >> 10) And &H3FF ' RS
                        iRDiv = (iPLLWord >> 20) And 7 ' RR

                        iRDiv = m_iUHFMainRTable(iRDiv)

                        iDividerKHz = iRDiv

                        iMainFrequencyKHz = iRDiv * (iRSDiv * 32 + iQDiv * 33)

                        bResult = True
                    End If
                End If
            End With
        Catch ex As Exception
            bResult = False
        End Try
        Return bResult
    End Function

#End Region

    ''' <summary>
    ''' Reads 6 bytes at EEPROM address &amp;HA as text, cut at the first 0 or &amp;HFF byte, and
    ''' keeps a copy in m_szSecurityCode. szSecurityCode is left unchanged on failure.
    ''' </summary>
    Public Function GetSecurityCode(ByRef szSecurityCode As String) As Boolean

        Dim szResult As String = Nothing
        Dim bResult As Boolean = False
        Dim iAddress As Byte

        iAddress = CByte(&HA)

        If GetEEPROM(iAddress, 6, szResult) Then
            szSecurityCode = szResult
            m_szSecurityCode = szResult
            bResult = True
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Disconnect from UM800L
    ''' </summary>
    Public Function Disconnect() As Boolean
        ' Returns True only if PortOpen reads False after closing; with no GNetPlus object it
        ' returns False.
        Dim bResult As Boolean = False

        If m_oGNetPlus IsNot Nothing Then
            With m_oGNetPlus
                .PortOpen = False
                bResult = (Not .PortOpen)
            End With
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Reconnect with UM800L
    ''' </summary>
    Public Function Reconnect() As Boolean
        ' Mirror of Disconnect: True only if the port reports open after the request.
        Dim bResult As Boolean = False

        If m_oGNetPlus IsNot Nothing Then
            With m_oGNetPlus
                .PortOpen = True
                bResult = .PortOpen
            End With
        End If

        Return bResult
    End Function

    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return (m_iBusy <> 0)
        End Get
    End Property

    ''' <summary>
    ''' Everything from the first comma on, and from "bps" on in any case, is dropped. So
    ''' "9600,n,8,1" gives 9600 and "115200bps" gives 115200, while anything unparsable gives 0.
    ''' </summary>
    Private Function ToBaudrate(ByVal szSettings As String) As Integer
        Dim iPos As Integer
        Dim iResult As Integer
        iPos = InStr(szSettings, ",")
        If iPos > 0 Then
            szSettings = Left(szSettings, iPos - 1)
        End If
        iPos = InStr(szSettings, "bps", CompareMethod.Text)
        If iPos > 0 Then
            szSettings = Left(szSettings, iPos - 1)
        End If
        Integer.TryParse(szSettings, iResult)
        Return iResult
    End Function

    ''' <summary>
    ''' Every code outside 4 to 9, &amp;HFF included, maps to 115200.
    ''' </summary>
    Private Function ToUM800LBaudrate(ByVal bValue As Byte) As Integer
        Dim iBaudrate As Integer
        Select Case bValue
            Case 4
                iBaudrate = 2400
            Case 5
                iBaudrate = 4800
            Case 6
                iBaudrate = 9600
            Case 7
                iBaudrate = 19200
            Case 8
                iBaudrate = 38400
            Case 9
                iBaudrate = 57600
            Case Else
                ' 255
                iBaudrate = 115200
        End Select
        Return iBaudrate
    End Function

    ''' <summary>
    ''' Reads EEPROM in chunks into bDatas starting at iOffset, with the length cut to the space
    ''' left in the buffer. A Nothing buffer or a zero length returns False without any query. When
    ''' iMaxEEPRomReadLen is above 0, each request is [address high, address low, count] for up to
    ''' that many bytes. When it is 0, the two-byte form reads one byte per request. Reading 10
    ''' bytes from &amp;H20 with a maximum of 4 requests &amp;H20, &amp;H24 and &amp;H28 with counts
    ''' 4, 4 and 2.
    ''' </summary>
    Private Function GetEEPROM(ByVal iMaxEEPRomReadLen As Integer, _
                                    ByVal iAddress As Integer, _
                                    ByVal iLength As Integer, _
                                    ByVal bDatas() As Byte, _
                                    ByVal iOffset As Integer) As Boolean

        Dim bResult As Boolean = False
        Dim bArguments() As Byte

        Dim iLen As Integer
        Dim iStep As Integer

        iLen = 0
        If bDatas IsNot Nothing Then
            iLen = iOffset + iLength
            If iLen > bDatas.Length Then
                iLen = bDatas.Length - iOffset
            Else
                iLen = iLength
            End If
        End If

        iLength = iLen

        If iLength > 0 Then
            If iMaxEEPRomReadLen > 0 Then
                ReDim bArguments(2)
                bArguments(2) = 1
                iStep = iMaxEEPRomReadLen
            Else
                ReDim bArguments(1)
                iStep = 1
            End If

            Dim iEndAddress As Integer
            Dim iStartAddress As Integer
            iEndAddress = iAddress + iLength - 1

            For iStartAddress = iAddress To iEndAddress Step +iStep
                iLen = iEndAddress - iStartAddress + 1
                If iLen > iStep Then
                    iLen = iStep
                End If
                bArguments(0) = CType((iStartAddress >> 8) And &HFF, Byte)
                bArguments(1) = CType(iStartAddress And &HFF, Byte)
                If iMaxEEPRomReadLen > 0 Then
                    bArguments(2) = CType(iLen, Byte)
                End If
                With m_oGNetPlus
                    bResult = False
                    ' A reply whose size differs from the requested count is treated as a failure.
                    ' The loop stops at the first failed chunk, leaving earlier chunks in the
                    ' buffer.
                    If .Query(GNetCommandConstants.IDS_GNET_READ, bArguments, -1, 0, 0, 0, -1) AndAlso iLen = .GetReplyValueSize() Then
                        bResult = .GetReplyValue(bDatas, iLen, iStartAddress - iAddress + iOffset)
                    End If
                End With

                If Not bResult Then
                    Exit For
                End If
            Next
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Uses the learned chunk size. Until some read has succeeded, a failure starts probing by
    ''' halving the size: 16 would try 8, 4, 2, 1 and then the one-byte form at 0. The first size
    ''' that works is stored, and a timeout stops the probing.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal bDatas() As Byte, ByVal iOffset As Integer) As Boolean
        Dim bResult As Boolean
        Dim iMaxEEPRomReadLen As Integer

        iMaxEEPRomReadLen = m_iMaxEEPRomReadWriteLen
        bResult = GetEEPROM(iMaxEEPRomReadLen, iAddress, iLength, bDatas, iOffset)
        If Not bResult AndAlso Not m_bIsSupportEEPRomReadLenChecked Then
            ' Only check if GetEEPROM not supported
            Do While iMaxEEPRomReadLen > 0
                If m_oGNetPlus.LastErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT Then
                    ' Stop if timeout
                    Exit Do
                End If
                iMaxEEPRomReadLen = iMaxEEPRomReadLen >> 1
                bResult = GetEEPROM(iMaxEEPRomReadLen, iAddress, iLength, bDatas, iOffset)

                If bResult Then
                    m_iMaxEEPRomReadWriteLen = iMaxEEPRomReadLen
                    Exit Do
                End If
            Loop
        End If

        ' While this flag stays set, later failures no longer trigger probing.
        If bResult Then
            m_bIsSupportEEPRomReadLenChecked = True
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Returns a new buffer of iLength bytes. Returns Nothing when the address is negative, the
    ''' length is not positive, or the read fails.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer) As Byte()
        Dim bResult() As Byte = Nothing

        If iAddress >= 0 AndAlso iLength > 0 Then
            ReDim bResult(iLength - 1)

            If Not GetEEPROM(iAddress, iLength, bResult, 0) Then
                bResult = Nothing
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Addresses are masked to 15 bits and bit 15 selects RAM: &amp;H8010 read from EEPROM becomes
    ''' &amp;H0010, and &amp;H0010 read from RAM becomes &amp;H8010.
    ''' </summary>
    Public Function GetEEPROM(ByVal bIsFromRAM As Boolean, ByVal iAddress As Integer, ByVal iLength As Integer) As Byte()
        iAddress = iAddress And &H7FFF
        If bIsFromRAM Then
            iAddress = &H8000 Or iAddress
        End If
        Return GetEEPROM(iAddress, iLength)
    End Function

    ''' <summary>
    ''' Bytes are combined little-endian unless bIsBigEndian reverses them first: 01 02 gives 513,
    ''' or 258 in big-endian. Only the first four bytes of the possibly reversed buffer count, and
    ''' shorter reads are zero-padded.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef iData As Integer, Optional ByVal bIsBigEndian As Boolean = False) As Boolean

        Dim bResult As Boolean
        Dim bBuffer() As Byte

        ReDim bBuffer(iLength - 1)
        bResult = GetEEPROM(iAddress, iLength, bBuffer, 0)
        If bResult Then
            ' Convert to BigEndian
            If bIsBigEndian AndAlso bBuffer.Length > 1 Then
                Array.Reverse(bBuffer)
            End If

            ReDim Preserve bBuffer(3)

            iData = BitConverter.ToInt32(bBuffer, 0)
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Decodes up to the first 0 or &amp;HFF byte with the system's default encoding, so bytes 41
    ''' 42 FF yield "AB". szData stays Nothing if the read fails.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef szData As String) As Boolean

        Dim bBuffer() As Byte
        Dim bResult As Boolean
        Dim iFor As Integer
        szData = Nothing

        ReDim bBuffer(iLength - 1)
        bResult = GetEEPROM(iAddress, iLength, bBuffer, 0)
        If bResult Then
            ' Convert to string
            iFor = iLength
            For i As Integer = 0 To iLength - 1 Step +1
                If bBuffer(i) = &HFF OrElse bBuffer(i) = 0 Then
                    iFor = i
                    Exit For
                End If
            Next

            szData = System.Text.Encoding.Default.GetString(bBuffer, 0, iFor)
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' A single-byte read that follows the learned chunk mode, sending a three-byte argument with
    ''' count 1 when a chunk size is set, but never probes.
    ''' </summary>
    Public Function GetEEPROM(ByVal iAddress As Integer, ByRef bData As Byte) As Boolean
        Dim bResult As Boolean = False
        Dim bArguments() As Byte

        With m_oGNetPlus
            If m_iMaxEEPRomReadWriteLen > 0 Then
                ReDim bArguments(2)
                bArguments(2) = 1
            Else
                ReDim bArguments(1)
            End If
            bArguments(0) = CType((iAddress >> 8) And &HFF, Byte)
            bArguments(1) = CType(iAddress And &HFF, Byte)

            If .Query(GNetPlus.GNetCommandConstants.IDS_GNET_READ, bArguments, -1, 0, 0, 0, -1) Then
                If .GetReplyValue(bData) Then
                    bResult = True
                End If
            End If
        End With

        Return bResult
    End Function

End Class
