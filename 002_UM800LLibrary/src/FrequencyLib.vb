''' <summary>
''' Models frequency profiles and converts them between several forms. A FrequencyProfile holds
''' timing and RSSI settings plus a FrequencyRangeList of start/end/increment entries in kHz. Those
''' ranges expand into a deduplicated FrequencyList of single frequencies, and a sorted
''' FrequencyList can be compressed back into ranges. Profiles convert to and from UHFFrequencyList,
''' and FrequencyProfileSet groups them with ROM numbers, saves the set as XML and stamps it with a
''' License string computed over its ToBytes output, so changing any ToBytes layout changes every
''' generated license. FrequencyProfileItem and FrequencyRangeItem wrap profiles and ranges for a
''' ComboBox and a ListView.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()> _
Public Class FrequencyLib

	''' <summary>
	''' Combo box entry that carries a FrequencyProfile; the base ComboBoxItem receives the
	''' profile's ID as value and a display text chosen by GetProfileDescription below.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	<System.Diagnostics.DebuggerDisplay("Name: {Profile.Name}, ListenTime: {Profile.ListenTime}, AllocationTime: {Profile.MaximumAllocationTime}, IdleTime: {Profile.IdleTime}, RSSIThreshold: {Profile.RSSIThreshold}")> _
	Public Class FrequencyProfileItem
		Inherits ComboBoxItem


		Public Sub New(ByVal bIsDefault As Boolean, ByVal oProfile As FrequencyProfile)
			' Passing Nothing as the description makes the display text fall back to the profile's
			' generated description.
			MyClass.New(bIsDefault, oProfile, Nothing)
		End Sub

		Public Sub New(ByVal oProfile As FrequencyProfile)
			MyClass.New(oProfile, Nothing)
		End Sub

		Public Sub New(ByVal bIsDefault As Boolean, ByVal oProfile As FrequencyProfile, ByVal szDescription As String)
			' The description helper is Shared because instance members cannot be called in the
			' arguments of MyBase.New; the profile is read here, so it must not be Nothing.
			MyBase.New(bIsDefault, oProfile.ProfileID, GetProfileDescription(oProfile, szDescription))

			m_oProfile = oProfile
		End Sub

		Public Sub New(ByVal oProfile As FrequencyProfile, ByVal szDescription As String)
			MyBase.New(oProfile.ProfileID, GetProfileDescription(oProfile, szDescription))

			m_oProfile = oProfile
		End Sub

		''' <summary>
		''' Uses the caller's text after trimming; Nothing, empty or all-blank text falls back to
		''' FrequencyProfile.GetProfileDescription, so the item always shows some text.
		''' </summary>
		Private Shared Function GetProfileDescription(ByVal oProfile As FrequencyProfile, ByVal szDescription As String) As String

			If szDescription IsNot Nothing Then
				szDescription = szDescription.Trim()
			End If

			If szDescription Is Nothing OrElse szDescription.Length = 0 Then
				szDescription = FrequencyProfile.GetProfileDescription(oProfile)
			End If

			Return szDescription
		End Function

#Region "Property"
		Public ReadOnly Property Profile() As FrequencyProfile
			Get
				Return m_oProfile
			End Get
		End Property

		''' <summary>
		''' Falls back to UserDefined when the item holds no profile, the same default the shared
		''' helpers below use for "nothing selected".
		''' </summary>
		Public ReadOnly Property ProfileID() As FrequencyProfile.FrequencyProfileIDConstants
			Get
				Dim iProfileID As FrequencyProfile.FrequencyProfileIDConstants = FrequencyProfile.FrequencyProfileIDConstants.UserDefined

				If m_oProfile IsNot Nothing Then
					iProfileID = m_oProfile.ProfileID
				End If

				Return iProfileID
			End Get
		End Property

#End Region

		Private m_oProfile As FrequencyProfile

#Region "Static Function"
		''' <summary>
		''' Yields UserDefined when the combo box is Nothing, nothing is selected, or the selected
		''' item is not a FrequencyProfileItem, so callers cannot tell those cases from a real
		''' UserDefined selection.
		''' </summary>
		Public Shared Function GetCurrentItemProfileID(ByVal oComboBox As System.Windows.Forms.ComboBox) As FrequencyProfile.FrequencyProfileIDConstants
			Dim iProfileID As FrequencyProfile.FrequencyProfileIDConstants = FrequencyProfile.FrequencyProfileIDConstants.UserDefined

			If oComboBox IsNot Nothing Then
				Dim oItem As FrequencyProfileItem = TryCast(oComboBox.SelectedItem, FrequencyProfileItem)

				If oItem IsNot Nothing Then
					iProfileID = oItem.ProfileID
				End If
			End If

			Return iProfileID
		End Function

		''' <summary>
		''' Returns Nothing in the same three cases where GetCurrentItemProfileID falls back to
		''' UserDefined.
		''' </summary>
		Public Shared Function GetCurrentItemProfile(ByVal oComboBox As System.Windows.Forms.ComboBox) As FrequencyProfile
			Dim oProfile As FrequencyProfile = Nothing

			If oComboBox IsNot Nothing Then
				Dim oItem As FrequencyProfileItem = TryCast(oComboBox.SelectedItem, FrequencyProfileItem)

				If oItem IsNot Nothing Then
					oProfile = oItem.Profile
				End If
			End If

			Return oProfile
		End Function

		''' <summary>
		''' Finds the first item whose profile matches by value through FrequencyProfile.IsEquals
		''' (timings, ID, name and expanded frequency set), not by reference; returns -1 for a
		''' Nothing combo box or profile or when no item matches.
		''' </summary>
		Public Shared Function IndexOf(ByVal oComboBox As System.Windows.Forms.ComboBox, ByVal oProfile As FrequencyProfile) As Integer
			Dim iIndex As Integer = -1

			If oComboBox IsNot Nothing AndAlso oProfile IsNot Nothing Then
				Dim i As Integer
				Dim oItem As FrequencyProfileItem

				With oComboBox
					For i = 0 To ((.Items.Count) - (1))
						oItem = TryCast(.Items.Item(i), FrequencyProfileItem)

						If oItem IsNot Nothing Then

							' IsEquals is called on the searched profile, so items holding no
							' profile simply compare unequal instead of being dereferenced.
							If oProfile.IsEquals(oItem.Profile) Then
								iIndex = i
								Exit For
							End If
						End If
					Next i
				End With
			End If

			Return iIndex
		End Function
#End Region

	End Class
		
	''' <summary>
	''' List view row for one range: column 0 is the row number, columns 1 to 3 show start, end and
	''' increment in MHz.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	<System.Diagnostics.DebuggerDisplay("Number: {Number}, Start: {Range.Start} KHz, End: {Range.End} KHz, Increment: {Range.Increment} KHz")> _
	Public Class FrequencyRangeItem
			Inherits System.Windows.Forms.ListViewItem

		Public Sub New(ByVal iNumber As Integer, ByVal oRange As FrequencyRange)
			' The Integer is converted to the item's text, so the first column shows the number.
			MyBase.New(iNumber)

			m_iNumber = iNumber
			m_oRange = oRange

			With Me.SubItems
				' Start and end are shown with three decimals, so 902750 kHz appears as "902.750".
				.Add(Format(oRange.StartMHz, "0.000"))
				.Add(Format(oRange.EndMHz, "0.000"))
				.Add(oRange.IncrementMHz)
			End With
		End Sub

#Region "Property"

		''' <summary>
		''' Changing the number also rewrites the first column text; setting the same value does
		''' nothing.
		''' </summary>
		Public Property Number() As Integer
			Get
				Return m_iNumber
			End Get
			Set(ByVal value As Integer)

				If value <> m_iNumber Then
					m_iNumber = value
					Me.Text = value
				End If
			End Set
		End Property

		''' <summary>
		''' The setter does not replace the held range object; it copies start, end and increment
		''' into it and refreshes only the sub-item columns whose value changed, so other holders of
		''' the same FrequencyRange object see the new values too.
		''' </summary>
		Public Property Range() As FrequencyRange
			Get
				Return m_oRange
			End Get
			Set(ByVal oRange As FrequencyRange)

				Dim bIsEquals As Boolean = False

				If m_oRange IsNot Nothing Then
					' With no held range the equality test is skipped and bIsEquals stays False,
					' so the copy below runs against m_oRange.
					bIsEquals = m_oRange.IsEquals(oRange)
				End If

				If bIsEquals = False Then

					With m_oRange

						If .Start <> oRange.Start Then
							.Start = oRange.Start
							Me.SubItems.Item(1).Text = .StartMHz
						End If

						If .End <> oRange.End Then
							.End = oRange.End
							Me.SubItems.Item(2).Text = .EndMHz
						End If

						If .Increment <> oRange.Increment Then
							.Increment = oRange.Increment
							Me.SubItems.Item(3).Text = .IncrementMHz
						End If

					End With
				End If

			End Set
		End Property
#End Region

		Private m_iNumber As Integer
		Private m_oRange As FrequencyRange
	End Class

	''' <summary>
	''' One frequency stored as whole kHz; only the KHz field is serialized because MHz is marked
	''' XmlIgnore.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	<System.Diagnostics.DebuggerDisplay("Frequency: {KHz} KHz")> _
	Public Class Frequency

		Public Sub New()
			MyClass.New(0)
		End Sub

		Public Sub New(ByVal iKHz As Integer)

			' Negative input is clamped to 0 kHz, so a Frequency never holds a negative value.
			If 0 > iKHz Then
				iKHz = 0
			End If

			KHz = iKHz
		End Sub

		Public Sub New(ByVal dblMHz As Double)
			' CInt rounds to the nearest integer, so small floating errors vanish: 865.7 MHz gives
			' 865700.0000000001, which becomes 865700 kHz.
			MyClass.New(CInt((dblMHz) * (1000)))
		End Sub

		Public KHz As Integer

#Region "Property"

		<System.Xml.Serialization.XmlIgnore()> _
		Public Property MHz() As Double
			Get
				' Division with / yields a Double, so 902750 kHz reads back as 902.75 MHz.
				Return (KHz) / (1000)
			End Get
			Set(ByVal value As Double)
				' The implicit Integer conversion rounds like CInt, and the result is clamped to 0
				' like the constructor.
				Dim iKHz As Integer = (value) * (1000)

				If 0 > iKHz Then
					iKHz = 0
				End If

				KHz = iKHz
			End Set
		End Property
#End Region

	End Class

	''' <summary>
	''' List of frequencies that stays free of duplicate kHz values through its own Add and
	''' AddRange, and can be sorted and compressed into ranges.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	<System.Diagnostics.DebuggerDisplay("Count: {Count}")> _
	Public Class FrequencyList
		Inherits List(Of Frequency)

#Region "Enumeration"

		''' <summary>
		''' None leaves order untouched; Random shuffles; Ascending and Descending order by kHz.
		''' </summary>
		Public Enum SortOrderConstants
			None
			Random
			Ascending
			Descending
		End Enum
#End Region

		''' <summary>
		''' Orders by kHz from low to high, with Nothing entries placed before any real frequency
		''' and two Nothing entries counted as equal.
		''' </summary>
		<System.Diagnostics.DebuggerNonUserCode()> _
		Public Class AscendingFrequencyComparer
			Implements IComparer(Of Frequency)

			Public Function Compare(ByVal X As Frequency, ByVal Y As Frequency) As Integer Implements System.Collections.Generic.IComparer(Of Frequency).Compare
				Dim iResult As Integer = 0

				If X Is Nothing Then

					If Y IsNot Nothing Then
						iResult = -1
					End If
				Else

					If Y Is Nothing Then
						iResult = 1
					Else
						' The kHz difference gives the sign directly, for example 902750 - 903250
						' = -500, so X sorts first.
						iResult = ((X.KHz) - (Y.KHz))
					End If
				End If

				Return iResult
			End Function

		End Class

		''' <summary>
		''' Mirror of the ascending comparer: higher kHz first, and Nothing entries placed after
		''' every real frequency.
		''' </summary>
		<System.Diagnostics.DebuggerNonUserCode()> _
		Public Class DescendingFrequencyComparer
			Implements IComparer(Of Frequency)

			Public Function Compare(ByVal X As Frequency, ByVal Y As Frequency) As Integer Implements System.Collections.Generic.IComparer(Of Frequency).Compare
				Dim iResult As Integer = 0

				If X Is Nothing Then

					If Y IsNot Nothing Then
						iResult = 1
					End If
				Else

					If Y Is Nothing Then
						iResult = -1
					Else
						iResult = ((Y.KHz) - (X.KHz))
					End If
				End If

				Return iResult
			End Function

		End Class

		''' <summary>
		''' Comparer whose result sign is random, used by the Random order of the binary insertion
		''' sort below.
		''' </summary>
		<System.Diagnostics.DebuggerNonUserCode()> _
		Public Class RandomFrequencyComparer
			Implements IComparer(Of Frequency)

			Public Sub New()
				m_oRandom = New Random()
			End Sub

			Public Function Compare(ByVal X As Frequency, ByVal Y As Frequency) As Integer Implements System.Collections.Generic.IComparer(Of Frequency).Compare
				Dim iMinimum As Integer, iMaximum As Integer

				If X.KHz < Y.KHz Then
					iMinimum = X.KHz : iMaximum = Y.KHz
				Else
					iMinimum = Y.KHz : iMaximum = X.KHz
				End If

				' Draws a value in [minimum, maximum) and subtracts the midpoint, so the sign
				' varies per call; for equal frequencies Next(min, min) returns min and the result
				' is 0.
				Return ((m_oRandom.Next(iMinimum, iMaximum)) - ((iMinimum + iMaximum) >> 1))
			End Function

			Private m_oRandom As Random
		End Class

		''' <summary>
		''' Linear search by kHz value, not by reference; Nothing entries are skipped and Nothing
		''' input returns -1.
		''' </summary>
		Public Function IndexOf(ByVal oFrequency As Frequency) As Integer
			Dim iIndex As Integer = -1

			If oFrequency IsNot Nothing Then
				Dim i As Integer
				Dim oItem As Frequency
				Dim iKHz As Integer = oFrequency.KHz

				With Me
					For i = 0 To ((.Count) - (1))
						oItem = .Item(i)

						If oItem IsNot Nothing Then

							If oItem.KHz = iKHz Then
								iIndex = i
								Exit For
							End If
						End If
					Next i
				End With
			End If

			Return iIndex
		End Function

		''' <summary>
		''' Shadows the base Add so that Nothing and any frequency whose kHz is already present are
		''' dropped silently; calls made through a List(Of Frequency) reference still reach the base
		''' Add and bypass this check.
		''' </summary>
		Public Shadows Sub Add(ByVal oFrequency As Frequency)

			If oFrequency IsNot Nothing AndAlso ((-1) = (IndexOf(oFrequency))) Then
				MyBase.Add(oFrequency)
			End If
		End Sub

		''' <summary>
		''' Routes every element through the deduplicating Add, so the first occurrence of each kHz
		''' value wins and keeps its position.
		''' </summary>
		Public Overloads Sub AddRange(ByVal oFrequencyList As IEnumerable(Of Frequency))

			If oFrequencyList IsNot Nothing Then
				Dim oFrequency As Frequency

				For Each oFrequency In oFrequencyList
					Add(oFrequency)
				Next
			End If
		End Sub

#Region "Load"

		Public Overridable Function ToFrequencyRangeList() As FrequencyRangeList
			Return ToFrequencyRangeList(Me)
		End Function

		''' <summary>
		''' Compresses frequencies into ranges: the input is copied (dropping duplicates) and sorted
		''' ascending, then consecutive values with the same spacing are grouped into one range.
		''' Example: 902750, 903250, 903750, 905000 gives (902750-903750 step 500) and the single
		''' point (905000-905000 step 0).
		''' </summary>
		Public Shared Function ToFrequencyRangeList(ByVal oFrequencyList As IEnumerable(Of Frequency)) As FrequencyRangeList
			Dim oList As New FrequencyRangeList()

			If oFrequencyList IsNot Nothing Then
				Dim oFrequencySortList As New FrequencyList()
				Dim oFrequency As Frequency, iPreviousKHz As Integer = (-1), iKHz As Integer, iCurrentKHz As Integer = 0, oRange As FrequencyRange = Nothing

				oFrequencySortList.AddRange(oFrequencyList)
				FrequencyList.SortFrequencyList(oFrequencySortList, FrequencyList.SortOrderConstants.Ascending)

				For Each oFrequency In oFrequencySortList
					iKHz = oFrequency.KHz

					' iCurrentKHz still holds the previous frequency here, so this subtraction
					' turns it into the gap to the current one.
					If oRange IsNot Nothing Then
						iCurrentKHz = iKHz - iCurrentKHz

						' A range with increment 0 has only one point so far; its second point
						' fixes the increment.
						If 0 = oRange.Increment Then
							oRange.End = iKHz
							oRange.Increment = iCurrentKHz

							' If the range just closed ended exactly one gap below this new pair,
							' its end point is taken as this range's start as well. Example: 100,
							' 200, 300, 350, 400 gives (100-300 step 100) and (300-400 step 50),
							' sharing 300; the later expansion drops the duplicate 300.
							If 0 <= iPreviousKHz AndAlso oRange.Start = iPreviousKHz + iCurrentKHz Then
								oRange.Start = iPreviousKHz
							End If

							iPreviousKHz = (-1)
						Else

							' Same gap as the range's step extends it; a different gap closes it,
							' remembers its end for the look-back above and starts a new range
							' with this frequency.
							If iCurrentKHz = oRange.Increment Then
								oRange.End = iKHz
							Else
								iPreviousKHz = oRange.End
								oList.Add(oRange)
								oRange = Nothing
							End If
						End If
					End If

					' A new range begins as a single point with increment 0, so the next frequency
					' decides its step.
					If oRange Is Nothing Then
						oRange = New FrequencyRange()
						oRange.Increment = 0
						oRange.End = iKHz
						oRange.Start = iKHz
					End If

					iCurrentKHz = iKHz
				Next

				' The last open range is never closed inside the loop, so it is added here; an
				' empty input leaves oRange Nothing and returns an empty list.
				If oRange IsNot Nothing Then
					oList.Add(oRange)
				End If

			End If

			Return oList
		End Function


#Region "Sort"

		''' <summary>
		''' Binary insertion sort driven by a comparer: for each element it searches the already
		''' ordered prefix for a position, then moves the element there with Remove and Insert.
		''' </summary>
		Public Shared Sub SortFrequencyList_New_need_debug(ByVal oFrequencyList As List(Of Frequency), ByVal oSortComparer As IComparer(Of Frequency))

			If oFrequencyList IsNot Nothing AndAlso oSortComparer IsNot Nothing Then
				Dim i As Integer, oItem1 As Frequency, oItem2 As Frequency, iCompareResult As Integer
				Dim iLow As Integer, iHigh As Integer, iMiddle As Integer

				With oFrequencyList

					For i = 1 To (.Count) - (1)
						iLow = 0 : iHigh = (i) - (1) : iMiddle = iHigh : oItem2 = .Item(i)

						Do
							oItem1 = .Item(iMiddle)
							iCompareResult = oSortComparer.Compare(oItem1, oItem2)

							' A negative result moves the search window up and a positive one
							' moves it down; an equal result stops the search at the current
							' middle.
							If 0 > iCompareResult Then
								iLow = (iMiddle) + (1)
							Else

								If 0 >= iCompareResult Then
									Exit Do
								Else
									iHigh = (iMiddle) - (1)
								End If
							End If

							If iHigh < iLow Then
								Exit Do
							End If

							iMiddle = (iLow + iHigh) >> 1
						Loop

						If 0 <= iCompareResult Then
							' Remove takes out the first entry that Equals this element; Frequency
							' does not override Equals, so that is the same object rather than any
							' entry with the same kHz.
							.Remove(oItem2)
							.Insert(iMiddle, oItem2)
						End If
					Next i

				End With
			End If
		End Sub

		''' <summary>
		''' Maps a sort order to a comparer; None and Ascending both use the ascending comparer
		''' here.
		''' </summary>
		Public Shared Sub SortFrequencyList_New_need_debug(ByVal oFrequencyList As List(Of Frequency), ByVal iSortOrder As FrequencyList.SortOrderConstants)
			Dim oSortComparer As IComparer(Of Frequency) = Nothing

			Select Case iSortOrder
				Case SortOrderConstants.Descending
					oSortComparer = New DescendingFrequencyComparer()

				Case SortOrderConstants.Random
					oSortComparer = New RandomFrequencyComparer()

				Case Else
					oSortComparer = New AscendingFrequencyComparer()
			End Select

			SortFrequencyList_New_need_debug(oFrequencyList, oSortComparer)
		End Sub


		''' <summary>
		''' Sorts the list in place; Nothing or None leaves it untouched. Random swaps each position
		''' with a random one, and the other orders use an exchange sort that compares kHz values
		''' and places the smallest (or largest) remaining value at each index in turn.
		''' </summary>
		Public Shared Sub SortFrequencyList(ByVal oFrequencyList As List(Of Frequency), ByVal iSortOrder As FrequencyList.SortOrderConstants)

			If oFrequencyList IsNot Nothing AndAlso ((iSortOrder) <> (FrequencyList.SortOrderConstants.None)) = True Then
				Dim oFrequency1 As Frequency, oFrequency2 As Frequency, bExchange As Boolean
				Dim i As Integer, j As Integer, iCount As Integer

				iCount = oFrequencyList.Count

				If iSortOrder = FrequencyList.SortOrderConstants.Random Then
					Dim oRandom As New Random, iMaximum As Integer = (iCount) - (1)

					For i = 0 To iMaximum
						j = oRandom.Next(0, iCount)

						' A position that picks itself gets one more draw; if the second draw also
						' hits i, this position is left in place.
						If i = j Then
							j = oRandom.Next(0, iCount)
						End If

						If i <> j Then
							oFrequency1 = oFrequencyList(i)
							oFrequency2 = oFrequencyList(j)
							' Both objects are removed first, then reinserted with the lower index
							' first, so each lands exactly where the other one was.
							oFrequencyList.Remove(oFrequency1)
							oFrequencyList.Remove(oFrequency2)

							If i > j Then
								oFrequencyList.Insert(j, oFrequency1)
								oFrequencyList.Insert(i, oFrequency2)
							Else
								oFrequencyList.Insert(i, oFrequency2)
								oFrequencyList.Insert(j, oFrequency1)
							End If
						End If
					Next i
				Else

					' Each outer pass compares position i with every later position, so after pass
					' i the correct value for index i is in place.
					For i = 0 To ((iCount) - (2))
						For j = ((i) + (1)) To ((iCount) - (1))
							oFrequency1 = oFrequencyList(i)
							oFrequency2 = oFrequencyList(j)
							bExchange = False


							If iSortOrder = FrequencyList.SortOrderConstants.Ascending Then

								If oFrequency1.KHz > oFrequency2.KHz Then
									bExchange = True
								End If
							Else

								If oFrequency1.KHz < oFrequency2.KHz Then
									bExchange = True
								End If
							End If

							If bExchange Then
								' i is always below j here, so inserting at i first and then at j
								' restores both positions with the two objects exchanged.
								oFrequencyList.Remove(oFrequency1)
								oFrequencyList.Remove(oFrequency2)
								oFrequencyList.Insert(i, oFrequency2)
								oFrequencyList.Insert(j, oFrequency1)
							End If
						Next
					Next

				End If

			End If
		End Sub

#End Region

#End Region

	End Class

	''' <summary>
	''' One named frequency profile: timing values, an RSSI threshold, a customization flag, the ID
	''' from the enumeration below and the ranges that define its frequencies; all data sits in
	''' public fields so XmlSerializer can store it.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	<System.Diagnostics.DebuggerDisplay("Name: {Name}, ListenTime: {ListenTime}, AllocationTime: {MaximumAllocationTime}, IdleTime: {IdleTime}, RSSIThreshold: {RSSIThreshold}")> Public Class FrequencyProfile

#Region "Constant"

		''' <summary>
		''' Passes the "ROM-T" prefix filter of FrequencyProfileSet, so it is accepted as a ROM
		''' number for the default and factory sets.
		''' </summary>
		Public Const ALL_ROM_NUMBER As String = "ROM-TXXXX"
		Public Const FACTORY_PROFILE_SET_NAME As String = "Factory Profile Set"
		Public Const DEFAULT_PROFILE_SET_NAME As String = "Default Profile Set"
#End Region

#Region "Enumeration"

		''' <summary>
		''' The Description attributes supply the display names read by GetProfileDescription(ID).
		''' UserDefined sits at &amp;HFE, away from the sequential IDs; undefined byte values map to
		''' UserDefined through ToProfileID.
		''' </summary>
		Public Enum FrequencyProfileIDConstants As Byte
			<System.ComponentModel.Description("Single Frequency")> SingleFrequency = 0
			<System.ComponentModel.Description("Europe 865.7~867.5 MHz")> Europe
			<System.ComponentModel.Description("Japan 952.4~953.6 MHz")> Japan_952_4
			<System.ComponentModel.Description("USA 902.75~927.25 MHz")> USA
			<System.ComponentModel.Description("China 920.625~924.375 MHz")> China_920_625
			<System.ComponentModel.Description("China 840.125~844.875 MHz")> China_840_125
			<System.ComponentModel.Description("Korea 917.3~920.3 MHz")> Korea
			<System.ComponentModel.Description("Taiwan 922.25~927.75 MHz")> Taiwan_922_25
			<System.ComponentModel.Description("Brazil 902.27~906.86, 915.5~927.92 MHz")> Brazil
			<System.ComponentModel.Description("Uruguay 916.25~927.25 MHz")> Uruguay
			<System.ComponentModel.Description("Israel 915.7~916.1 MHz")> Israel
			<System.ComponentModel.Description("Japan 916.8~920.4 MHz")> Japan_916_8
			<System.ComponentModel.Description("Japan 920.4~923.4 MHz")> Japan_920_4
			<System.ComponentModel.Description("Japan 916.8~923.2 MHz")> Japan_916_8_923_2
			<System.ComponentModel.Description("Japan 916.8~922.2 MHz")> Japan_916_8_922_2
			<System.ComponentModel.Description("Taiwan 920.25~927.75 MHz")> Taiwan_920_25
			<System.ComponentModel.Description("Custom: Thailand 920.4~922.6 MHz")> Thailand_920_4_LBT
			<System.ComponentModel.Description("Custom: Australia & New Zealand 920.2~923.2 MHz")> AUS_NZL_920_2
			<System.ComponentModel.Description("Custom: Korea 917.3~920.3, 920.9~922.7 MHz")> Korea_917_3_922_7
			<System.ComponentModel.Description("Argentina 915.4~925.2 MHz")> Argentina_915_4
			<System.ComponentModel.Description("Brazil 916.8~923.6 MHz")> Brazil_916_8
			<System.ComponentModel.Description("Malaysia 919.25~922.75 MHz")> Malaysia_919_25_LBT
			<System.ComponentModel.Description("User Defined")> UserDefined = &HFEUS
		End Enum
#End Region

#Region "Constructor"
		Public Sub New(ByVal bProfileID As FrequencyProfileIDConstants, ByVal iListenTime As Integer, ByVal iMaxAllocationTime As Integer, ByVal iIdleTime As Integer, ByVal iRSSIThreshold As Integer)
			' Name starts as the ID's description, so an unrenamed profile's name matches that
			' description, which GetProfileDescription(profile) relies on to omit the "(User
			' Defined)" suffix.
			Name = GetProfileDescription(bProfileID)
			IdleTime = iIdleTime
			ProfileID = bProfileID
			ListenTime = iListenTime
			RSSIThreshold = iRSSIThreshold
			MaximumAllocationTime = iMaxAllocationTime
		End Sub

		Public Sub New()
			' Parameterless constructor, also the one XmlSerializer needs; defaults are listen
			' time 1, allocation time 4000, idle time 0 and RSSI threshold -40.
			MyClass.New(FrequencyProfileIDConstants.UserDefined, 1, 4000, 0, -40)
		End Sub

		Protected Sub New(ByVal bProfileID As FrequencyProfileIDConstants)
			MyClass.New(bProfileID, 1, 4000, 0, -40)
		End Sub

#End Region

		''' <summary>
		''' Deep copy: the ranges are cloned one by one and Nothing entries are dropped; Name and
		''' IsCustomization are copied after construction because the constructor sets them itself.
		''' </summary>
		Public Overridable Function Clone() As FrequencyProfile
			Dim oProfile As New FrequencyProfile(Me.ProfileID, Me.ListenTime, Me.MaximumAllocationTime, Me.IdleTime, Me.RSSIThreshold)

			oProfile.IsCustomization = Me.IsCustomization
			oProfile.Name = Me.Name

			Dim oRange As FrequencyRange

			For Each oRange In FrequencyRanges

				If oRange IsNot Nothing Then
					oProfile.Add(oRange.Clone())
				End If
			Next

			Return oProfile
		End Function

#Region "Default"

		''' <summary>
		''' Builds the built-in profile for a region ID with its fixed timings and ranges given in
		''' MHz. SingleFrequency and UserDefined give a profile with constructor defaults and no
		''' ranges, and a numeric value outside the listed cases gives Nothing.
		''' </summary>
		Public Shared Function CreateDefaultProfile(ByVal bProfileID As FrequencyProfileIDConstants) As FrequencyProfile
			Dim oProfile As New FrequencyProfile(bProfileID)

			With oProfile
				.IsCustomization = False

				Select Case bProfileID
					Case FrequencyProfileIDConstants.Europe
						.IdleTime = 100
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 4000

						' 865.7 to 867.5 MHz step 0.6 becomes 865700 to 867500 kHz step 600, which
						' expands to 865700, 866300, 866900 and 867500.
						.Add(865.7, 867.5, 0.6)

					Case FrequencyProfileIDConstants.Japan_952_4
						.IdleTime = 100
						.ListenTime = 10
						.RSSIThreshold = -87
						.MaximumAllocationTime = 4000

						.Add(952.4, 953.6, 1.2)

					Case FrequencyProfileIDConstants.USA
						.IdleTime = 0
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 400

						.Add(902.75, 927.25, 0.5)

					Case FrequencyProfileIDConstants.China_920_625
						.IdleTime = 0
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 10000

						.Add(920.625, 924.375, 0.75)

					Case FrequencyProfileIDConstants.China_840_125
						.IdleTime = 0
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 10000

						.Add(840.125, 844.875, 0.25)

					Case FrequencyProfileIDConstants.Korea
						.IdleTime = 0
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 10000

						.Add(917.3, 920.3, 0.6)

					Case FrequencyProfileIDConstants.Taiwan_922_25
						.IdleTime = 0
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 400

						.Add(922.25, 927.75, 0.5)

					Case FrequencyProfileIDConstants.Brazil
						.IdleTime = 0
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 400

						' Two separate blocks with the same 270 kHz step; the profile's merged
						' range spans 902270 to 927920 kHz.
						.Add(902.27, 906.86, 0.27)
						.Add(915.5, 927.92, 0.27)

					Case FrequencyProfileIDConstants.Uruguay
						.IdleTime = 0
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 400

						.Add(916.25, 927.25, 0.5)

					Case FrequencyProfileIDConstants.Israel
						.IdleTime = 0
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 10000

						.Add(915.7, 916.1, 0.2)

					Case FrequencyProfileIDConstants.Japan_916_8
						.IdleTime = 100
						.ListenTime = 10
						.RSSIThreshold = -74
						.MaximumAllocationTime = 4000

						.Add(916.8, 920.4, 1.2)

					Case FrequencyProfileIDConstants.Japan_920_4
						.IdleTime = 100
						.ListenTime = 10
						.RSSIThreshold = -74
						.MaximumAllocationTime = 4000

						.Add(920.4, 923.4, 0.2)

					Case FrequencyProfileIDConstants.Japan_916_8_923_2
						.IdleTime = 100
						.ListenTime = 10
						.RSSIThreshold = -74
						.MaximumAllocationTime = 4000

						.Add(916.8, 919.2, 1.2)
						.Add(920.4, 923.2, 0.2)

					Case FrequencyProfileIDConstants.Japan_916_8_922_2
						.IdleTime = 100
						.ListenTime = 10
						.RSSIThreshold = -74
						.MaximumAllocationTime = 4000

						.Add(916.8, 919.2, 1.2)
						.Add(920.4, 922.2, 0.2)

					Case FrequencyProfileIDConstants.Taiwan_920_25
						.IdleTime = 0
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 400

						.Add(920.25, 927.75, 0.5)

					Case FrequencyProfileIDConstants.Thailand_920_4_LBT
						.IdleTime = 100
						.ListenTime = 10
						.RSSIThreshold = -74
						.MaximumAllocationTime = 4000

						.Add(920.4, 922.6, 0.2)
						' Profiles marked as customizations carry IsCustomization True, which
						' IsEquals and ToBytes both take into account.
						.IsCustomization = True

					Case FrequencyProfileIDConstants.AUS_NZL_920_2
						.IdleTime = 0
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 400

						.Add(920.2, 923.2, 0.2)
						.IsCustomization = True

					Case FrequencyProfileIDConstants.Korea_917_3_922_7
						.IdleTime = 0
						.ListenTime = 1
						.RSSIThreshold = -40
						.MaximumAllocationTime = 10000

						.Add(917.3, 920.3, 0.6)
						.Add(920.9, 922.7, 0.2)
						.IsCustomization = True

					Case FrequencyProfileIDConstants.Argentina_915_4
						.IdleTime = 0
						.ListenTime = 1
						' RSSIThreshold is not set for this region, so it keeps the constructor
						' default of -40.
						.MaximumAllocationTime = 400
						.Add(915.4, 925.2, 0.2)

					Case FrequencyProfileIDConstants.Brazil_916_8
						.IdleTime = 0
						.ListenTime = 1
						.MaximumAllocationTime = 400
						.Add(916.8, 923.6, 0.2)

					Case FrequencyProfileIDConstants.Malaysia_919_25_LBT
						.IdleTime = 100
						.ListenTime = 10
						.RSSIThreshold = -74
						.MaximumAllocationTime = 4000
						.Add(919.25, 922.75, 0.25)


					Case FrequencyProfileIDConstants.SingleFrequency

					Case FrequencyProfileIDConstants.UserDefined

					Case Else
						' Only reached for numeric values that match no named case, since every
						' enumeration member has a branch above.
						oProfile = Nothing

				End Select

			End With

			Return oProfile
		End Function

		<System.Xml.Serialization.XmlIgnore()> _
		Public ReadOnly Property IsUserDefined() As Boolean
			Get
				Return IsUserDefinedProfileID(Me.ProfileID)
			End Get
		End Property

		''' <summary>
		''' Treats SingleFrequency as user defined too, since neither ID has built-in ranges.
		''' </summary>
		Public Shared Function IsUserDefinedProfileID(ByVal bProfileID As FrequencyProfileIDConstants) As Boolean
			Dim bResult As Boolean = False


			Select Case bProfileID
				Case FrequencyProfileIDConstants.UserDefined, FrequencyProfileIDConstants.SingleFrequency
					bResult = True
			End Select

			Return bResult
		End Function

#End Region

		Public Function IsEquals(ByVal oProfile As FrequencyProfile) As Boolean
			Return Me.IsEquals(oProfile, False)
		End Function

		''' <summary>
		''' Compares by value. Each ElseIf branch is taken when its field differs, leaving the
		''' result False, so the frequency check runs only after idle, listen, RSSI, customization
		''' and allocation values all match, along with ID and name unless bIsProfileIDIgnore is
		''' True. The frequencies are compared as sorted sets, so (100-300 step 100) equals (100-200
		''' step 100) plus (300-300 step 0).
		''' </summary>
		Public Function IsEquals(ByVal oProfile As FrequencyProfile, ByVal bIsProfileIDIgnore As Boolean) As Boolean
			Dim bIsEquals As Boolean = False

			If oProfile IsNot Nothing Then

				With oProfile
					Dim bIsNotEquals As Boolean = False

					If bIsNotEquals = (.IdleTime = Me.IdleTime) Then

					ElseIf bIsNotEquals = (.ListenTime = Me.ListenTime) Then

					ElseIf bIsNotEquals = (.RSSIThreshold = Me.RSSIThreshold) Then

					ElseIf bIsNotEquals = (.IsCustomization = Me.IsCustomization) Then

					ElseIf bIsNotEquals = (.MaximumAllocationTime = Me.MaximumAllocationTime) Then

					ElseIf bIsNotEquals = (.ProfileID = Me.ProfileID OrElse bIsProfileIDIgnore = True) Then

					ElseIf bIsNotEquals = (String.Compare(.Name, Me.Name) = 0 OrElse bIsProfileIDIgnore = True) Then

					Else
						Dim oFrequencyList As FrequencyList = .ToFrequencyList()
						Dim oCurrentList As FrequencyList = Me.ToFrequencyList()
						Dim iCount As Integer = oFrequencyList.Count

						If iCount = oCurrentList.Count Then
							bIsEquals = True

							' Both lists are fresh expansions, so sorting them in place leaves the
							' profiles' own ranges untouched.
							FrequencyList.SortFrequencyList(oFrequencyList, FrequencyList.SortOrderConstants.Ascending)
							FrequencyList.SortFrequencyList(oCurrentList, FrequencyList.SortOrderConstants.Ascending)

							Dim i As Integer

							For i = 0 To ((iCount) - (1))

								If oFrequencyList.Item(i).KHz <> oCurrentList.Item(i).KHz Then

									bIsEquals = False
									Exit For
								End If
							Next i
						End If
					End If
				End With
			End If

			Return bIsEquals
		End Function

#Region "Convertor"
		''' <summary>
		''' Expands each range and concatenates the results through the deduplicating AddRange, so
		''' shared end points appear once; the order is range order followed by step order, not
		''' sorted.
		''' </summary>
		Public Shared Function ToFrequencyList(ByVal oRangeList As IEnumerable(Of FrequencyRange)) As FrequencyList
			Dim oList As New FrequencyList()

			If oRangeList IsNot Nothing Then
				Dim oRange As FrequencyRange

				For Each oRange In oRangeList

					If oRange IsNot Nothing Then
						oList.AddRange(oRange.ToFrequencyList())
					End If
				Next
			End If

			Return oList
		End Function

		Public Overridable Function ToFrequencyList() As FrequencyList
			Return ToFrequencyList(Me.FrequencyRanges)

		End Function

		''' <summary>
		''' The merged range is the outer envelope of all ranges (lowest start, highest end,
		''' smallest increment), not a list of its frequencies.
		''' </summary>
		Public Overridable Function GetMergeFrequencyRange() As FrequencyRange
			Return FrequencyRanges.GetMergeFrequencyRange()
		End Function

		''' <summary>
		''' Searches the range list by value with FrequencyRange.IsEquals; Nothing returns -1.
		''' </summary>
		Public Function IndexOf(ByVal oRange As UM800LLibrary.FrequencyLib.FrequencyRange) As Integer
			Dim iIndex As Integer = -1

			If oRange IsNot Nothing Then
				Dim i As Integer
				Dim oItem As UM800LLibrary.FrequencyLib.FrequencyRange

				With Me.FrequencyRanges
					For i = 0 To ((.Count) - (1))
						oItem = .Item(i)

						If oItem IsNot Nothing Then

							If oRange.IsEquals(oItem) Then
								iIndex = i
								Exit For
							End If
						End If
					Next i
				End With
			End If

			Return iIndex
		End Function

		Public Shadows Sub Add(ByVal iStart As Integer, ByVal iEnd As Integer, ByVal iIncrement As Integer)
			Add(New FrequencyRange(iStart, iEnd, iIncrement))
		End Sub

		Public Shadows Sub Add(ByVal dblStart As Double, ByVal dblEnd As Double, ByVal dblIncrement As Double)
			' MHz values are converted to kHz with CInt rounding, so 902.75 becomes 902750.
			Add(New FrequencyRange(CInt(dblStart * 1000), CInt(dblEnd * 1000), CInt(dblIncrement * 1000)))
		End Sub

		''' <summary>
		''' Rejects Nothing and any range equal by value to one already present; returns True only
		''' when the range was appended. The Sub overloads above discard this result.
		''' </summary>
		Public Shadows Function Add(ByVal oRange As UM800LLibrary.FrequencyLib.FrequencyRange) As Boolean
			Dim bResult As Boolean = False

			If oRange IsNot Nothing AndAlso -1 = IndexOf(oRange) Then
				bResult = True
				FrequencyRanges.Add(oRange)
			End If

			Return bResult
		End Function

		Public Sub AddRange(ByVal oRangeList As IEnumerable(Of UM800LLibrary.FrequencyLib.FrequencyRange))

			If oRangeList IsNot Nothing Then
				Dim oRange As FrequencyRange

				For Each oRange In oRangeList
					Add(oRange)
				Next
			End If
		End Sub

#Region "UHF"
		Public Overridable Function ToUHFFrequencyList() As UHFFrequencyList
			Return ToUHFFrequencyList(FrequencyList.SortOrderConstants.None)
		End Function

		''' <summary>
		''' Expands the ranges, orders them as requested (None keeps expansion order) and builds one
		''' UHFFrequency per frequency, each carrying the profile-wide RSSI threshold. The ID cast
		''' works by numeric value, so both enumerations must number their IDs the same way.
		''' </summary>
		Public Overridable Function ToUHFFrequencyList(ByVal iSortOrder As FrequencyList.SortOrderConstants) As UHFFrequencyList
			Dim oList As UHFFrequencyList, oFrequencyList As FrequencyList, oFrequency As Frequency, iRSSIThreshold As Integer = Me.RSSIThreshold

			oFrequencyList = Me.ToFrequencyList()

			oList = New UHFFrequencyList(CType(Me.ProfileID, UHFFrequencyList.FrequencyProfileIDConstants), Me.ListenTime, Me.MaximumAllocationTime, Me.IdleTime)

			FrequencyList.SortFrequencyList(oFrequencyList, iSortOrder)

			For Each oFrequency In oFrequencyList
				oList.Add(New UHFFrequency(oFrequency.MHz, iRSSIThreshold))
			Next

			Return oList
		End Function

		''' <summary>
		''' Rebuilds a profile from a UHFFrequencyList: the RSSI threshold comes from the first
		''' entry only (Integer.MinValue when the list is empty), the frequencies are deduplicated,
		''' sorted and compressed into ranges. The result is Nothing when re-expanding those ranges
		''' does not reproduce the same kHz list value by value.
		''' </summary>
		Public Shared Function CreateFromUHFFrequencyList(ByVal oUHFFrequencyList As UHFFrequencyList) As FrequencyProfile
			Dim oProfile As FrequencyProfile = Nothing

			If oUHFFrequencyList IsNot Nothing Then
				Dim oFrequencyList As New FrequencyList

				With oUHFFrequencyList
					Dim dblFrequency As Double, oUHFFrequency As UHFFrequency, iSize As Integer, iRSSIThreshold As Integer = Integer.MinValue

					iSize = .Count

					If 0 < iSize Then
						iRSSIThreshold = .Item(0).RSSIThreshHold
					End If

					oProfile = New FrequencyProfile(CType(.ProfileID, FrequencyProfileIDConstants), .ListeningTime, .MaxAllocationTime, .IdleTime, iRSSIThreshold)

					For Each oUHFFrequency In .Item
						dblFrequency = oUHFFrequency.FrequencyMHz
						' The frequency list's Add drops repeated kHz values, so duplicates in the
						' input do not make the round-trip check below fail.
						oFrequencyList.Add(New FrequencyLib.Frequency(dblFrequency))
					Next

				End With

				FrequencyList.SortFrequencyList(oFrequencyList, FrequencyList.SortOrderConstants.Ascending)

				Dim oRangeList As FrequencyRangeList = oFrequencyList.ToFrequencyRangeList()

				If oRangeList IsNot Nothing Then
					' Ranges go straight into FrequencyRanges, skipping the profile's duplicate
					' check; ranges from ToFrequencyRangeList can share an end point but are never
					' equal.
					oProfile.FrequencyRanges.AddRange(oRangeList)

					' Ranges are ascending and may overlap only at a shared end point that
					' deduplication removes, so a faithful compression re-expands into the same
					' sorted order.
					Dim oProfileFrequencyList As FrequencyList = oProfile.ToFrequencyList()

					If oProfileFrequencyList Is Nothing Then
						oProfile = Nothing
					ElseIf oProfileFrequencyList.Count <> oFrequencyList.Count Then
						oProfile = Nothing
					Else
						Dim i As Integer

						For i = 0 To ((oFrequencyList.Count) - (1))

							If oFrequencyList.Item(i).KHz <> oProfileFrequencyList.Item(i).KHz Then
								oProfile = Nothing
							End If
						Next i
					End If
				End If

			End If

			Return oProfile
		End Function

		''' <summary>
		''' Converts a raw byte to the enumeration, falling back to UserDefined for any value that
		''' is not a declared member.
		''' </summary>
		Public Shared Function ToProfileID(ByVal bValue As Byte) As FrequencyProfileIDConstants
			Dim bProfileID As FrequencyProfileIDConstants = FrequencyProfile.FrequencyProfileIDConstants.UserDefined

			If System.Enum.IsDefined(GetType(FrequencyProfileIDConstants), bValue) Then
				bProfileID = CType(bValue, FrequencyProfileIDConstants)
			End If

			Return bProfileID
		End Function
#End Region

		''' <summary>
		''' Serializes the profile for license hashing: the name as Encoding.Default bytes plus a 0
		''' terminator, the ID widened to a 4-byte Integer, one customization byte, four 4-byte
		''' integers (idle, listen, RSSI, allocation), then each expanded frequency as 4 bytes of
		''' kHz. With a Nothing name the whole header is omitted and only frequencies are written.
		''' </summary>
		Public Overridable Function ToBytes() As Byte()
			Dim oList As New List(Of Byte), oFrequencyList As FrequencyList, oFrequency As Frequency, szName As String = Me.Name

			If szName IsNot Nothing Then
				oList.AddRange(System.Text.Encoding.Default.GetBytes(szName))
				oList.Add(0)
				oList.AddRange(BitConverter.GetBytes(CInt(Me.ProfileID)))

				If Me.IsCustomization Then
					oList.Add(1)
				Else
					oList.Add(0)
				End If

				oList.AddRange(BitConverter.GetBytes(Me.IdleTime))
				oList.AddRange(BitConverter.GetBytes(Me.ListenTime))
				oList.AddRange(BitConverter.GetBytes(Me.RSSIThreshold))
				oList.AddRange(BitConverter.GetBytes(Me.MaximumAllocationTime))
			End If

			oFrequencyList = Me.ToFrequencyList()

			For Each oFrequency In oFrequencyList
				' The list holds no duplicate kHz values, so this lookup returns the loop's own
				' element.
				oList.AddRange(BitConverter.GetBytes(oFrequencyList.Item(oFrequencyList.IndexOf(oFrequency)).KHz))
			Next

			Return oList.ToArray()
		End Function

#End Region

#Region "Property"

		<System.Xml.Serialization.XmlIgnore()> _
		Public ReadOnly Property Description() As String
			Get
				Return GetProfileDescription(Me)
			End Get
		End Property

#End Region

#Region "Static Function"

		''' <summary>
		''' Starts from the ID's description. When the merged range starts above 0, SingleFrequency
		''' appends the start, for example "Single Frequency 902.75 MHz", and UserDefined is rebuilt
		''' from Name as "Name start~end MHz". "(User Defined)" is appended only when Name differs
		''' from that ID description. Nothing returns "(Null)", and a profile without ranges keeps
		''' the plain ID description.
		''' </summary>
		Public Shared Function GetProfileDescription(ByVal oProfile As FrequencyProfile) As String
			Dim bNoRepeat As Boolean = True
			Dim szDescription As String = Nothing

			If oProfile IsNot Nothing Then
				Dim iProfileID As FrequencyProfileIDConstants = oProfile.ProfileID
				szDescription = GetProfileDescription(iProfileID)
				Dim oFrequencyRange As FrequencyRange = oProfile.GetMergeFrequencyRange()

				' With no ranges the merged range is (0, 0, 0), so this test also skips profiles
				' without frequencies.
				If 0 < oFrequencyRange.Start Then

					Select Case iProfileID
						Case FrequencyProfileIDConstants.SingleFrequency

							szDescription &= (" " & CStr(oFrequencyRange.StartMHz) & " MHz")

						Case FrequencyProfileIDConstants.UserDefined
							bNoRepeat = False

					End Select

					If bNoRepeat = False Then
						Dim szName As String = oProfile.Name
						' bNoRepeat now records whether the name equals the "User Defined"
						' description, which decides the suffix below.
						bNoRepeat = (0 = String.Compare(szName, szDescription))
						szDescription = szName & " " & CStr(oFrequencyRange.StartMHz)

						' The "~end" part is added only for real spans; a one-point range shows
						' just its start.
						If oFrequencyRange.Start <> oFrequencyRange.End Then
							szDescription &= ("~" & CStr(oFrequencyRange.EndMHz))
						End If

						szDescription &= " MHz"

						If bNoRepeat = False Then
							szDescription &= " (User Defined)"
						End If

					End If

				End If

			Else
				szDescription = "(Null)"
			End If

			Return szDescription
		End Function

		''' <summary>
		''' Uses the member's Description attribute when present, otherwise its name; an undefined
		''' numeric value has no field, so its number string is returned.
		''' </summary>
		Public Shared Function GetProfileDescription(ByVal bProfileID As FrequencyProfileIDConstants) As String
			Dim szDescription As String = bProfileID.ToString()
			Dim oType As Type = bProfileID.GetType()
			Dim oMember As System.Reflection.FieldInfo = oType.GetField(szDescription)

			If oMember IsNot Nothing Then
				Dim oInfos As Attribute = Attribute.GetCustomAttribute(oMember, GetType(System.ComponentModel.DescriptionAttribute))

				If oInfos IsNot Nothing Then
					szDescription = DirectCast(oInfos, System.ComponentModel.DescriptionAttribute).Description
				End If
			End If

			Return szDescription
		End Function

#End Region

#Region "Public Field"
		''' <summary>
		''' The public fields below are what XmlSerializer writes and reads; the MHz and description
		''' properties are XmlIgnore or read-only and are not stored.
		''' </summary>
		Public Name As String
		Public IsCustomization As Boolean = False
		Public IdleTime As Integer
		Public ListenTime As Integer
		Public RSSIThreshold As Integer
		Public MaximumAllocationTime As Integer
		Public ProfileID As FrequencyProfileIDConstants
		Public FrequencyRanges As New FrequencyRangeList
#End Region

	End Class

	''' <summary>
	''' Named collection of profiles plus the ROM numbers it applies to, saved to and loaded from
	''' XML, with a License string that IsLicenseOK checks against the current content.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	<System.Diagnostics.DebuggerDisplay("Name: {Name}, Count: {Profiles.Count}")> Public Class FrequencyProfileSet

		Public Sub New()
			' Nothing as the name selects the "User Profile Set" default, and the omitted
			' ParamArray arrives as an empty array, so no ROM numbers are added.
			MyClass.New(Nothing)
		End Sub

		''' <summary>
		''' Defaults: License Nothing and IsFrequencyForceLock True. XmlSerializer creates the
		''' object through New() and then fills the fields found in the file, so these are the
		''' values for elements the file lacks.
		''' </summary>
		Public Sub New(ByVal szName As String, ByVal ParamArray szROMNumbers() As String)
			If szName Is Nothing Then szName = "User Profile Set"

			Name = szName
			License = Nothing
			IsFrequencyForceLock = True

			Dim szROMNumber As String

			If szROMNumbers IsNot Nothing Then

				For Each szROMNumber In szROMNumbers

					If szROMNumber IsNot Nothing AndAlso szROMNumber.StartsWith("ROM-T") Then
						AddROMNumber(szROMNumber)
					End If
				Next
			End If
		End Sub

#Region "Add"

#Region "ROM"
		''' <summary>
		''' Accepts only strings starting with "ROM-T" and skips ones already present; insertion
		''' order is kept, which matters because IsEquals compares ROM numbers position by position.
		''' </summary>
		Public Sub AddROMNumber(ByVal szROMNumber As String)

			If szROMNumber IsNot Nothing AndAlso szROMNumber.StartsWith("ROM-T") Then

				With Me.ROMNumbers

					If Not .Contains(szROMNumber) Then
						.Add(szROMNumber)
					End If
				End With
			End If
		End Sub

		Public Sub AddROMNumbers(ByVal szROMNumbers As IEnumerable(Of String))
			Dim szROMNumber As String

			For Each szROMNumber In szROMNumbers
				AddROMNumber(szROMNumber)
			Next

		End Sub
#End Region

		''' <summary>
		''' Returns the index of the first non-Nothing profile with this ID, or -1. The two
		''' enumeration types are compared by numeric value.
		''' </summary>
		Public Function IndexOf(ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Integer
			Dim iIndex As Integer = -1

			With Me.Profiles
				Dim oProfile As FrequencyProfile
				Dim i As Integer

				For i = 0 To ((.Count) - (1))
					oProfile = .Item(i)

					If oProfile IsNot Nothing Then

						If bProfileID = oProfile.ProfileID Then
							iIndex = i
							Exit For
						End If
					End If
				Next i
			End With

			Return iIndex
		End Function

		Public Overridable Function GetProfile(ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As FrequencyProfile
			Dim oProfile As FrequencyProfile = Nothing
			Dim iIndex As Integer = Me.IndexOf(bProfileID)

			If -1 <> iIndex Then
				oProfile = Profiles.Item(iIndex)
			End If

			Return oProfile
		End Function

		''' <summary>
		''' Adds the built-in profile only if no profile with this ID exists yet, so calling it
		''' twice is harmless; IDs for which CreateDefaultProfile returns Nothing add nothing.
		''' </summary>
		Public Overridable Sub AddDefaultProfile(ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants)

			If 0 > Me.IndexOf(bProfileID) Then
				Dim oProfile As FrequencyProfile = FrequencyProfile.CreateDefaultProfile(CType(bProfileID, FrequencyProfile.FrequencyProfileIDConstants))

				If oProfile IsNot Nothing Then
					Profiles.Add(oProfile)
				End If
			End If

		End Sub


		''' <summary>
		''' Adds 21 built-in profiles in a fixed order; each ID is cast by number to
		''' FrequencyProfile's enumeration. SingleFrequency and UserDefined are not included. The
		''' order matters because IsEquals compares profiles by position and GetProfileID returns
		''' the first match.
		''' </summary>
		Private Shared Function AppendDefaultSet(ByVal oProfileSet As FrequencyProfileSet) As FrequencyProfileSet

			If oProfileSet IsNot Nothing Then

				With oProfileSet
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Europe)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Japan_952_4)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.USA)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.China920)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.China840)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Korea)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Taiwan)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Brazil)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Uruguay)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Israel)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Japan_916_8)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Japan_920_4)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Japan_916_8_923_2)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Japan_916_8_922_2)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Taiwan_920_25)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Thailand_920_4_LBT)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.AUS_NZL_920_2)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Korea_917_3_922_7)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Argentina_915_4)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Brazil_916_8)
					.AddDefaultProfile(UHFFrequencyList.FrequencyProfileIDConstants.Malaysia_919_25_LBT)
				End With

			End If

			Return oProfileSet
		End Function

		Public Shared Function CreateDefaultSet() As FrequencyProfileSet
			' The default and factory sets hold identical profiles and ROM numbers and differ only
			' in Name.
			Return FrequencyProfileSet.AppendDefaultSet(New FrequencyProfileSet(FrequencyProfile.DEFAULT_PROFILE_SET_NAME, FrequencyProfile.ALL_ROM_NUMBER))
		End Function

		Public Shared Function CreateFactorySet() As FrequencyProfileSet
			Return FrequencyProfileSet.AppendDefaultSet(New FrequencyProfileSet(FrequencyProfile.FACTORY_PROFILE_SET_NAME, FrequencyProfile.ALL_ROM_NUMBER))
		End Function
#End Region

		''' <summary>
		''' Regenerates License with a new random seed just before writing, so the saved file always
		''' carries a license for its current content. ToBytes does not include License itself. Any
		''' exception returns False.
		''' </summary>
		Public Function SaveToXML(ByVal szFileName As String) As Boolean

			Try
				Dim oSerializer As New System.Xml.Serialization.XmlSerializer(GetType(FrequencyProfileSet))

				If oSerializer IsNot Nothing Then
					Me.License = GenerateLicense(Me, Nothing)

					Dim sw As New System.IO.StreamWriter(szFileName)
					oSerializer.Serialize(sw, Me)
					sw.Close()
					Return True
				End If
			Catch ex As Exception
				Return False
			End Try

		End Function

		''' <summary>
		''' Returns Nothing on any failure to open or parse. DTD processing is prohibited and no
		''' XmlResolver is set, so the reader refuses DTDs and resolves no external resources.
		''' </summary>
		Public Shared Function CreateFromXML(ByVal szFileName As String) As FrequencyProfileSet
			Dim oProfileSet As FrequencyProfileSet
			Dim sr As System.IO.StreamReader = Nothing

			Try
				sr = New System.IO.StreamReader(szFileName)
				Dim oXmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(FrequencyProfileSet))
				Dim oSettings As New System.Xml.XmlReaderSettings()

				oSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
				oSettings.XmlResolver = Nothing

				Dim oReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(sr, oSettings)

				oProfileSet = oXmlSerializer.Deserialize(oReader)

				oReader.Close()
				sr.Close()
			Catch ex As Exception
				oProfileSet = Nothing
			Finally
				If sr IsNot Nothing Then sr.Close()
			End Try

			Return oProfileSet
		End Function

		''' <summary>
		''' Order-sensitive comparison of ROM numbers, then of profiles position by position with
		''' FrequencyProfile.IsEquals. Name, License and IsFrequencyForceLock are not compared.
		''' </summary>
		Public Function IsEquals(ByVal oProfileSet As FrequencyProfileSet) As Boolean
			Dim bIsEquals As Boolean = False

			If oProfileSet IsNot Nothing Then
				Dim iCount As Integer, i As Integer

				With oProfileSet
					iCount = .ROMNumbers.Count

					If iCount = Me.ROMNumbers.Count Then
						bIsEquals = True

						For i = 0 To ((iCount) - (1))

							If 0 <> String.Compare(.ROMNumbers.Item(i), Me.ROMNumbers.Item(i)) Then
								bIsEquals = False
								Exit For
							End If
						Next
					End If

					If bIsEquals = True Then
						bIsEquals = False
						iCount = .Profiles.Count

						If iCount = Me.Profiles.Count Then
							bIsEquals = True
							Dim oProfile As FrequencyProfile, oCurrentProfile As FrequencyProfile

							For i = 0 To ((iCount) - (1))
								oProfile = .Profiles.Item(i)
								oCurrentProfile = Me.Profiles.Item(i)

								bIsEquals = oProfile.IsEquals(oCurrentProfile)

								If bIsEquals = False Then
									Exit For
								End If
							Next i
						End If
					End If

				End With
			End If

			Return bIsEquals
		End Function

		''' <summary>
		''' Finds the first profile in the set with the same settings and frequencies, ignoring ID
		''' and name, and returns that profile's ID. Without a match, a profile that expands to
		''' exactly one frequency is SingleFrequency and anything else is UserDefined.
		''' </summary>
		Public Overridable Function GetProfileID(ByVal oProfile As FrequencyProfile) As FrequencyProfile.FrequencyProfileIDConstants
			Dim iID As FrequencyProfile.FrequencyProfileIDConstants = FrequencyProfile.FrequencyProfileIDConstants.UserDefined
			Dim oDefaultProfile As FrequencyProfile

			For Each oDefaultProfile In Me.Profiles

				If oDefaultProfile.IsEquals(oProfile, True) Then
					iID = oDefaultProfile.ProfileID
					Exit For
				End If

			Next

			If iID = FrequencyProfile.FrequencyProfileIDConstants.UserDefined Then
				Dim oList As FrequencyList = oProfile.ToFrequencyList()

				If 1 = oList.Count Then
					iID = FrequencyProfile.FrequencyProfileIDConstants.SingleFrequency
				End If
			End If

			Return iID
		End Function

#Region "UHF"

		''' <summary>
		''' True only when every profile matches the list UHFFrequencyList.createFrequencyList
		''' builds for its ID: same idle, listen and allocation times, same ID, same sorted kHz
		''' values and the profile's RSSI threshold on every entry. An empty set returns False
		''' because the result starts False and no loop pass sets it.
		''' </summary>
		Public Shared Function IsSameAsDefaultUHFFrequencyList(ByVal oProfileSet As FrequencyProfileSet) As Boolean
			Dim bIsEquals As Boolean = False, oUHFList As UHFFrequencyList
			Dim oProfile As FrequencyProfile

			For Each oProfile In oProfileSet.Profiles
				bIsEquals = False
				oUHFList = UHFFrequencyList.createFrequencyList(CType(oProfile.ProfileID, UHFFrequencyList.FrequencyProfileIDConstants))

				With oProfile

					If .IdleTime <> oUHFList.IdleTime Then

					ElseIf .ListenTime <> oUHFList.ListeningTime Then

					ElseIf .MaximumAllocationTime <> oUHFList.MaxAllocationTime Then

					ElseIf .ProfileID <> oUHFList.ProfileID Then

					Else
						Dim oFList As FrequencyList = .ToFrequencyList()
						Dim iFSize As Integer = oFList.Count

						If iFSize = oUHFList.Count Then
							bIsEquals = True

							FrequencyList.SortFrequencyList(oFList, FrequencyList.SortOrderConstants.Ascending)
							UHFFrequencyList.SortFrequencyList(oUHFList, UHFFrequencyList.SortOrderConstants.Ascending)

							Dim i As Integer

							For i = 0 To ((iFSize) - (1))

								' The device-side MHz value is rounded back to kHz with CInt
								' before comparing, so 902.75 compares equal to 902750.
								If oFList.Item(i).KHz <> CInt(oUHFList.Item(i).FrequencyMHz * 1000) Then
									bIsEquals = False
									Exit For
								ElseIf .RSSIThreshold <> oUHFList.Item(i).RSSIThreshHold Then
									bIsEquals = False
									Exit For
								End If
							Next i
						Else
							' A count mismatch leaves bIsEquals False and ends the search at once.
							Exit For
						End If
					End If

				End With

				If bIsEquals = False Then
					Exit For
				End If
			Next

			Return bIsEquals
		End Function

#End Region

		''' <summary>
		''' Builds the license input: an Encoding.Default text header such as "Name: X,
		''' IsFrequencyForceLock: True, ROMNumbers: ROM-TXXXX, Profile: " followed by each profile's
		''' binary ToBytes. Any change to this text or to profile content changes the license.
		''' </summary>
		Public Function ToBytes() As Byte()
			Dim oSB As New System.Text.StringBuilder, oList As New List(Of Byte)

			With oSB
				.Append("Name: ")
				.Append(Me.Name)
				.Append(", IsFrequencyForceLock: ")

				If Me.IsFrequencyForceLock Then
					.Append("True")
				Else
					.Append("False")
				End If

				.Append(", ROMNumbers: ")
				Dim szROMNumber As String

				For Each szROMNumber In ROMNumbers
					.Append(szROMNumber)
					.Append(", ")
				Next

				.Append("Profile: ")
				oList.AddRange(System.Text.Encoding.Default.GetBytes(oSB.ToString()))
				.Remove(0, .Length)
			End With

			Dim oProfile As FrequencyProfile

			For Each oProfile In Profiles
				oList.AddRange(oProfile.ToBytes())
			Next

			Return oList.ToArray()
		End Function

		''' <summary>
		''' Recovers the seed from the first 8 hex characters and regenerates the license with the
		''' default password. Example, on a little-endian machine: seed &amp;H12345678 is written as
		''' bytes 78 56 34 12, so the license begins "78563412"; parsing gives &amp;H78563412, and
		''' reversing its bytes restores &amp;H12345678. The full regenerated string must match
		''' exactly.
		''' </summary>
		Public ReadOnly Property IsLicenseOK() As Boolean
			Get
				Dim bIsLicenseOK As Boolean = False

				If License IsNot Nothing AndAlso 8 < License.Length Then
					Dim iSeed As Integer

					If Integer.TryParse(License.Substring(0, 8), Globalization.NumberStyles.HexNumber, Nothing, iSeed) Then
						Dim bResults() As Byte = BitConverter.GetBytes(iSeed)
						System.Array.Reverse(bResults)
						iSeed = BitConverter.ToInt32(bResults, 0)
						Dim szNewLicense As String = GenerateLicense(Me, Nothing, iSeed)

						If szNewLicense.Length = License.Length AndAlso 0 = String.Compare(szNewLicense, License) Then
							bIsLicenseOK = True
						End If
					End If
				End If

				Return bIsLicenseOK
			End Get
		End Property

		Public Shared Function GenerateLicense(ByVal oProfileSet As FrequencyProfileSet, ByVal szPassword As String) As String
			' Next excludes its upper bound, so the seed is never Integer.MaxValue.
			Dim iSeed As Integer = (New Random()).Next(Integer.MinValue, Integer.MaxValue)

			Return GenerateLicense(oProfileSet, szPassword, iSeed)
		End Function

		''' <summary>
		''' Produces 512 uppercase hex characters. The 256-byte buffer starts with the seed's 4
		''' bytes, which are never overwritten so IsLicenseOK can read them back; bytes 4 to 255 are
		''' derived by mixing the seed with the password and the profile set's ToBytes data. A
		''' Nothing password selects the built-in default.
		''' </summary>
		Public Shared Function GenerateLicense(ByVal oProfileSet As FrequencyProfileSet, ByVal szPassword As String, ByVal iRandomValue As Integer) As String

			If szPassword Is Nothing Then
				szPassword = "<LICENSE_PASSWORD>"
			End If

			Dim bC As Byte(), bP As Byte(), i As Integer, j As Integer, k As Integer, iC As Integer = 0
			Dim bD As Byte() = Nothing, iSeed As Integer = iRandomValue, iIndex As Integer = 0

			bP = System.Text.Encoding.Default.GetBytes(szPassword)

			If oProfileSet IsNot Nothing Then
				bD = oProfileSet.ToBytes()
				iC = bD.Length
			End If

			bC = BitConverter.GetBytes(iRandomValue)

			' Extends the 4 seed bytes to 256 with zeros, so positions 4 to 255 start at 0 before
			' mixing.
			ReDim Preserve bC(255)


			' Data longer than 256 bytes: every data byte is mixed in once and the output position
			' wraps from 255 back to 4, so later bytes fold into earlier outputs through the XOR
			' with bC(j).
			If bC.Length < iC Then
				j = 4

				For i = 0 To ((iC) - (1))

					If bP.Length <= iIndex Then
						iIndex = 0
					End If

					' Shifts the seed right by 9 (arithmetic shift, so the sign bit is copied in)
					' and ORs in its low 9 bits moved to the top, then mixes in the position, a
					' password byte and a data byte.
					iSeed = ((iSeed >> 9) Or (iSeed << 23))
					iSeed = (iSeed Xor i Xor bP(iIndex) Xor bD(i))

					' Eight rounds of shift-right, XORing the fixed constant whenever the bit
					' shifted out was 1.
					For k = 0 To ((&H7) - (0))

						If 1 = (iSeed And 1) Then
							iSeed = ((iSeed >> 1) Xor &H4C11DB7)
						Else
							iSeed >>= 1
						End If

					Next k

					iSeed = iSeed Xor bC(j)
					' Masking with &HFF keeps the value in 0 to 255, so CByte cannot overflow.
					bC(j) = CByte(iSeed And &HFFUS)

					j = (j) + (1)

					If bC.Length <= j Then
						j = 4

					End If
				Next i
			Else
				' Data of 256 bytes or less: each output position from 4 to 255 is filled once and
				' the data index wraps to 0, so short data is cycled over all 252 positions.
				i = 0

				For j = 4 To ((bC.Length) - (1))

					If bP.Length <= iIndex Then
						iIndex = 0
					End If


					iSeed = ((iSeed >> 9) Or (iSeed << 23))
					iSeed = (iSeed Xor i Xor bP(iIndex) Xor bD(i))

					For k = 0 To ((&H7) - (0))

						If 1 = (iSeed And 1) Then
							iSeed = ((iSeed >> 1) Xor &H4C11DB7)
						Else
							iSeed >>= 1
						End If

					Next k

					iSeed = iSeed Xor bC(j)
					bC(j) = CByte(iSeed And &HFFUS)
					i = (i) + (1)

					If iC <= i Then
						i = 0
					End If
				Next j

			End If

			' BitConverter.ToString gives "AB-CD-..."; removing the dashes leaves two hex
			' characters per byte.
			Dim szResult As String = BitConverter.ToString(bC).Replace("-", "")

			Return szResult
		End Function

#Region "Public Field"

		Public Name As String
		Public License As String
		Public IsFrequencyForceLock As Boolean
		Public ROMNumbers As New List(Of String)
		Public Profiles As New List(Of FrequencyProfile)
#End Region

	End Class


	''' <summary>
	''' One block of frequencies in kHz, from Start to End in steps of Increment; only the kHz
	''' fields are serialized, the MHz properties being XmlIgnore.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	<System.Diagnostics.DebuggerDisplay("Start: {Start} KHz, End: {[End]} KHz, Increment: {Increment} KHz")> Public Class FrequencyRange

		Public Sub New(ByVal iStart As Integer, ByVal iEnd As Integer, ByVal iIncrement As Integer)
			Start = iStart
			Me.End = iEnd

			' A one-point range always gets increment 0, whatever step was passed.
			If iStart = iEnd Then
				iIncrement = 0
			End If

			Increment = iIncrement
		End Sub

		Public Sub New()
			MyClass.New(0, 0, 0)
		End Sub

#Region "Property"

		<System.Xml.Serialization.XmlIgnore()> _
		Public Property StartMHz() As Double
			Get
				Return (Start) / (1000)
			End Get
			Set(ByVal value As Double)
				' Assigning the Double to an Integer field rounds like CInt, so 902.75 gives
				' 902750.
				Start = (value) * (1000)
			End Set
		End Property

		<System.Xml.Serialization.XmlIgnore()> _
		Public Property EndMHz() As Double
			Get
				Return (Me.End) / (1000)
			End Get
			Set(ByVal value As Double)
				Me.End = (value) * (1000)
			End Set
		End Property

		<System.Xml.Serialization.XmlIgnore()> _
		Public Property IncrementMHz() As Double
			Get
				Return (Increment) / (1000)
			End Get
			Set(ByVal value As Double)
				Increment = (value) * (1000)
			End Set
		End Property
#End Region

#Region "Convertor"

		''' <summary>
		''' Expands the range into frequencies: increment 0 gives just Start, otherwise Start to End
		''' in steps. An End that the steps do not reach is appended, for example 1000 to 1250 step
		''' 100 gives 1000, 1100, 1200 and 1250.
		''' </summary>
		Public Function ToFrequencyList() As FrequencyList
			Dim oList As New FrequencyList, iLastKHz As Integer = Start, iIncrement As Integer = Increment

			If 0 = iIncrement Then
				oList.Add(New Frequency(Start))
			Else
				Dim iKHz As Integer

				For iKHz = Start To Me.End Step iIncrement
					oList.Add(New Frequency(iKHz))
					iLastKHz = iKHz
				Next iKHz
			End If

			' For a zero increment this also appends End when it differs from Start, so (1000,
			' 1250, 0) yields 1000 and 1250.
			If iLastKHz <> Me.End Then
				oList.Add(New Frequency(Me.End))
			End If

			Return oList
		End Function
#End Region

		''' <summary>
		''' Value equality on all three fields; Nothing is never equal.
		''' </summary>
		Public Function IsEquals(ByVal oRange As FrequencyRange) As Boolean
			Dim bIsEquals As Boolean = False

			If oRange IsNot Nothing Then

				With oRange
					If .Start = Me.Start AndAlso .End = Me.End AndAlso .Increment = Me.Increment Then
						bIsEquals = True
					End If
				End With
			End If
			Return bIsEquals
		End Function

		Public Overridable Function Clone() As FrequencyRange
			Return New FrequencyRange(Me.Start, Me.End, Me.Increment)
		End Function

#Region "Public Field"
		Public Start As Integer
		Public [End] As Integer
		Public Increment As Integer
#End Region

	End Class

	''' <summary>
	''' List of ranges that can report their merged envelope (lowest start, highest end, smallest
	''' increment).
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	<System.Diagnostics.DebuggerDisplay("Count: {Count}, Start: {Start} KHz, End: {[End]} KHz, Minimum Increment: {MinimumIncrement} KHz")> Public Class FrequencyRangeList
		Inherits List(Of FrequencyRange)

		''' <summary>
		''' Range count the cached merged range is keyed to; the cache is reused only while this
		''' equals Count.
		''' </summary>
		Private m_iMergeRangeCount As Integer

		Private m_oMergeFrequencyRange As FrequencyRange

		''' <summary>
		''' Positional comparison: same count and each range equal by value at the same index.
		''' </summary>
		Public Function IsEquals(ByVal oRangeList As FrequencyRangeList) As Boolean
			Dim bIsEquals As Boolean = False

			If oRangeList IsNot Nothing Then
				Dim i As Integer, iCount As Integer

				With oRangeList
					iCount = .Count

					If iCount = Me.Count Then
						bIsEquals = True

						For i = 0 To ((iCount) - (1))

							If .Item(i).IsEquals(Me.Item(i)) = False Then
								bIsEquals = False
								Exit For
							End If
						Next i
					End If

				End With
			End If

			Return bIsEquals
		End Function

		Private Function GetCacheMergeFrequencyRange() As FrequencyRange

			' Recomputes when no merged range is cached yet or when Count differs from
			' m_iMergeRangeCount.
			If m_oMergeFrequencyRange Is Nothing OrElse Me.Count <> m_iMergeRangeCount Then
				m_oMergeFrequencyRange = GetMergeFrequencyRange()
			End If

			Return m_oMergeFrequencyRange
		End Function

#Region "Property"

		<System.Xml.Serialization.XmlIgnore()> _
		Public ReadOnly Property Start() As Integer
			Get
				Dim iStart As Integer = (-1)

				' Setting the key to -1, which Count never equals, makes Start always recompute
				' the merged range.
				m_iMergeRangeCount = (-1)

				If GetCacheMergeFrequencyRange() IsNot Nothing Then
					iStart = m_oMergeFrequencyRange.Start
				End If

				Return iStart
			End Get
		End Property

		<System.Xml.Serialization.XmlIgnore()> _
		Public ReadOnly Property [End]() As Integer
			Get
				Dim iEnd As Integer = (-1)

				If GetCacheMergeFrequencyRange() IsNot Nothing Then
					iEnd = m_oMergeFrequencyRange.End
				End If

				Return iEnd
			End Get
		End Property

		<System.Xml.Serialization.XmlIgnore()> _
		Public ReadOnly Property MinimumIncrement() As Integer
			Get
				Dim iIncrement As Integer = (-1)

				If GetCacheMergeFrequencyRange() IsNot Nothing Then
					iIncrement = m_oMergeFrequencyRange.Increment
				End If

				Return iIncrement
			End Get
		End Property
#End Region

		''' <summary>
		''' Scans all non-Nothing ranges for the lowest start and highest end (swapping reversed
		''' ranges) and the smallest increment. Example: (916800-919200 step 1200) and
		''' (920400-923200 step 200) give (916800, 923200, 200). An empty list gives (0, 0, 0), and
		''' any one-point range makes the increment 0.
		''' </summary>
		Public Overridable Function GetMergeFrequencyRange() As FrequencyRange
			Dim iMaxEnd As Integer = 0, iMinStart As Integer = 0, iMinIncrement As Integer = 0

			If (0) < (Count) Then
				iMaxEnd = 0 : iMinStart = Integer.MaxValue : iMinIncrement = Integer.MaxValue
				Dim oRange As FrequencyRange

				For Each oRange In Me

					If oRange IsNot Nothing Then
						Dim iSmall As Integer, iBig As Integer

						With oRange
							iSmall = .Start

							If iSmall > .End Then
								iBig = iSmall : iSmall = .End
							Else
								iBig = .End
							End If

							If iMinIncrement > .Increment Then
								iMinIncrement = .Increment
							End If
						End With

						If iMinStart > iSmall Then
							iMinStart = iSmall
						End If

						If iMaxEnd < iBig Then
							iMaxEnd = iBig
						End If

					End If
				Next

			End If

			' The FrequencyRange constructor forces the increment to 0 when start and end
			' coincide.
			Return (New FrequencyRange(iMinStart, iMaxEnd, iMinIncrement))
		End Function

	End Class

End Class
