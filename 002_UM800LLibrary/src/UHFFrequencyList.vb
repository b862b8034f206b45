''' <summary>
''' A frequency profile: its ID, the hopping times and the channels.
''' </summary>
<DebuggerNonUserCode()> _
Public Class UHFFrequencyList
    Inherits List(Of UHFFrequency)

    ''' <summary>
    ''' The channel table holds at most 70 channels: EEPROM &amp;H28 to &amp;HFA, 3 bytes each.
    ''' </summary>
    Private Const MAX_FREQUENCY_COUNT As Integer = &H46

#Region "Enumeration"
    ''' <summary>
    ''' Each ID has the number of FrequencyLib's own profile ID, whose built-in table it shares.
    ''' The program's names are aliases. Japan is 11 (916.8~920.4 MHz), as the program labels
    ''' it; FrequencyLib's 952.4~953.6 MHz profile is Japan_952_4.
    ''' </summary>
    Public Enum FrequencyProfileIDConstants As Byte
        Europe = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Europe
        Japan_952_4 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Japan_952_4
        USA = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.USA
        China920 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.China_920_625
        China840 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.China_840_125
        China902 = China840
        Korea = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Korea
        Taiwan = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Taiwan_922_25
        Taiwan922 = Taiwan
        Brazil = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Brazil
        Uruguay = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Uruguay
        Israel = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Israel
        Japan_916_8 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Japan_916_8
        Japan = Japan_916_8
        Japan_920_4 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Japan_920_4
        JapanExpand3 = Japan_920_4
        Japan_916_8_923_2 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Japan_916_8_923_2
        JapanExpand2 = Japan_916_8_923_2
        Japan_916_8_922_2 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Japan_916_8_922_2
        JapanExpand1 = Japan_916_8_922_2
        Taiwan_920_25 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Taiwan_920_25
        Taiwan920 = Taiwan_920_25
        Thailand_920_4_LBT = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Thailand_920_4_LBT
        AUS_NZL_920_2 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.AUS_NZL_920_2
        Korea_917_3_922_7 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Korea_917_3_922_7
        Argentina_915_4 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Argentina_915_4
        Brazil_916_8 = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Brazil_916_8
        Malaysia_919_25_LBT = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.Malaysia_919_25_LBT
        USER_DEFINED = FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants.UserDefined
        UserDefinedBand = USER_DEFINED
    End Enum

    Public Enum SortOrderConstants
        Ascending
        DESCENDING
    End Enum
#End Region

    Private ReadOnly m_bProfileID As FrequencyProfileIDConstants
    Private ReadOnly m_iListeningTime As Integer
    Private ReadOnly m_iMaxAllocationTime As Integer
    Private ReadOnly m_iIdleTime As Integer

#Region "Constructor"
    ''' <summary>
    ''' The times default to FrequencyLib's profile defaults: listen 1, max-allocation 4000,
    ''' idle 0.
    ''' </summary>
    Public Sub New(ByVal bProfileID As FrequencyProfileIDConstants)
        MyClass.New(bProfileID, 1, 4000, 0)
    End Sub

    ''' <summary>
    ''' The times are the three words at EEPROM &amp;H20, &amp;H22 and &amp;H24.
    ''' </summary>
    Public Sub New(ByVal bProfileID As FrequencyProfileIDConstants, ByVal iListeningTime As Integer, ByVal iMaxAllocationTime As Integer, ByVal iIdleTime As Integer)
        m_bProfileID = bProfileID
        m_iListeningTime = iListeningTime
        m_iMaxAllocationTime = iMaxAllocationTime
        m_iIdleTime = iIdleTime
    End Sub
#End Region

#Region "Property"
    Public ReadOnly Property ProfileID As FrequencyProfileIDConstants
        Get
            Return m_bProfileID
        End Get
    End Property

    Public ReadOnly Property ListeningTime As Integer
        Get
            Return m_iListeningTime
        End Get
    End Property

    Public ReadOnly Property MaxAllocationTime As Integer
        Get
            Return m_iMaxAllocationTime
        End Get
    End Property

    Public ReadOnly Property IdleTime As Integer
        Get
            Return m_iIdleTime
        End Get
    End Property

    ''' <summary>
    ''' The channels as a new array.
    ''' </summary>
    Public Shadows ReadOnly Property Item As UHFFrequency()
        Get
            Return Me.ToArray()
        End Get
    End Property
#End Region

#Region "Static Function"
    Public Shared Function GetProfileMaxFrequencyCount(ByVal bProfileID As FrequencyProfileIDConstants) As Integer
        Return MAX_FREQUENCY_COUNT
    End Function

    ''' <summary>
    ''' The channels one after another, each as UHFFrequency.ToBytes(bIsForRegister): 3 bytes of
    ''' kHz and the RSSI byte.
    ''' </summary>
    Public Shared Function UHFFrequenciesToBytes(ByVal bIsForRegister As Boolean, ByVal oUHFFrequencyList As List(Of UHFFrequency)) As Byte()
        Dim oBytes As New List(Of Byte)
        For Each oFrequency As UHFFrequency In oUHFFrequencyList
            oBytes.AddRange(oFrequency.ToBytes(bIsForRegister))
        Next
        Return oBytes.ToArray()
    End Function

    ''' <summary>
    ''' A new list on every call, built from FrequencyLib's CreateDefaultProfile. An ID without
    ''' built-in channels gives an empty list.
    ''' </summary>
    Public Shared Function createFrequencyList(ByVal bProfileID As FrequencyProfileIDConstants) As UHFFrequencyList
        Dim oProfile As FrequencyLib.FrequencyProfile = FrequencyLib.FrequencyProfile.CreateDefaultProfile(CType(bProfileID, FrequencyLib.FrequencyProfile.FrequencyProfileIDConstants))
        If (oProfile Is Nothing) Then Return New UHFFrequencyList(bProfileID)
        Return oProfile.ToUHFFrequencyList()
    End Function

    Public Shared Function createFrequencyList(ByVal bProfileID As FrequencyProfileIDConstants, ByVal dblStartMHz As Double, ByVal dblEndMHz As Double, ByVal dblIncrementMHz As Double, ByVal iRSSIThreshHold As Integer) As UHFFrequencyList
        Return AddFrequencies(New UHFFrequencyList(bProfileID), dblStartMHz, dblEndMHz, dblIncrementMHz, iRSSIThreshHold)
    End Function

    Public Shared Function createFrequencyList(ByVal bProfileID As FrequencyProfileIDConstants, ByVal iListeningTime As Integer, ByVal iMaxAllocationTime As Integer, ByVal iIdleTime As Integer,
                                               ByVal dblStartMHz As Double, ByVal dblEndMHz As Double, ByVal dblIncrementMHz As Double, ByVal iRSSIThreshHold As Integer) As UHFFrequencyList
        Return AddFrequencies(New UHFFrequencyList(bProfileID, iListeningTime, iMaxAllocationTime, iIdleTime), dblStartMHz, dblEndMHz, dblIncrementMHz, iRSSIThreshHold)
    End Function

    ''' <summary>
    ''' Adds channels from start towards end in whole kHz. The increment may be negative. With a
    ''' zero increment, or one that points away from end, only the start channel is added.
    ''' </summary>
    Private Shared Function AddFrequencies(ByVal oList As UHFFrequencyList, ByVal dblStartMHz As Double, ByVal dblEndMHz As Double, ByVal dblIncrementMHz As Double, ByVal iRSSIThreshHold As Integer) As UHFFrequencyList
        Dim iStartKHz As Integer = CInt(dblStartMHz * 1000), iEndKHz As Integer = CInt(dblEndMHz * 1000), iIncrementKHz As Integer = CInt(dblIncrementMHz * 1000)
        If (Math.Sign(iIncrementKHz) <> Math.Sign(iEndKHz - iStartKHz)) OrElse (iIncrementKHz = 0) Then
            iEndKHz = iStartKHz : iIncrementKHz = 1
        End If
        For iKHz As Integer = iStartKHz To iEndKHz Step iIncrementKHz
            oList.Add(New UHFFrequency(iKHz / 1000, iRSSIThreshHold))
        Next
        Return oList
    End Function

    ''' <summary>
    ''' Sorts the list in place by frequency.
    ''' </summary>
    Public Shared Sub SortFrequencyList(ByVal oList As UHFFrequencyList, ByVal iSortOrder As SortOrderConstants)
        If iSortOrder = SortOrderConstants.DESCENDING Then
            oList.Sort(Function(X, Y) Y.FrequencyMHz.CompareTo(X.FrequencyMHz))
        Else
            oList.Sort(Function(X, Y) X.FrequencyMHz.CompareTo(Y.FrequencyMHz))
        End If
    End Sub
#End Region

End Class
