' Stores chosen properties of Windows Forms controls through the Visual Basic
' GetSetting/SaveSetting functions, grouped into named sections under one application name.
' Callers register controls with the chainable AddControl/AddControls overloads, which find or
' create a SectionEntry and store one SettingsEntry per control. LoadSettings and SaveSettings
' then walk every section and every entry. For each entry they resolve a key name (the control's
' Name, or an explicit key whose "[{0}]" suffix is numbered by a fresh KeyNameGenerator) and a
' property name (through GetPropertyName), then move the value with reflection and
' Convert.ChangeType. Numbered keys depend on the order in which a section's entries are
' enumerated, so load and save resolve the same keys only when that order matches.
Imports System.Windows.Forms

<DebuggerNonUserCode()> _
Public Class MySettings

    Public ReadOnly Property AppName As String
        Get
            Return Me.m_szAppName
        End Get
    End Property

    ''' <summary>
    ''' The name is passed as the application argument to every GetSetting and SaveSetting call, so
    ''' all sections of one instance share it.
    ''' </summary>
    Public Sub New(szAppName As String)
        Me.m_szAppName = szAppName
    End Sub

    Public Sub LoadSettings()
        For Each oSection As SectionEntry In Me.SectionList
            LoadSectionSettings(oSection)
        Next oSection
    End Sub

    Public Sub SaveSettings()
        For Each oSection As SectionEntry In Me.m_oSectionList
            SaveSectionSettings(oSection)
        Next oSection
    End Sub

    ''' <summary>
    ''' Creating the generator here makes numbering restart for each section, so three controls
    ''' registered with key "Opt[{0}]" read Opt[0], Opt[1] and Opt[2], in the order the dictionary
    ''' yields them.
    ''' </summary>
    Protected Sub LoadSectionSettings(oSection As SectionEntry)
        Dim oKeyNameGenerator As New KeyNameGenerator
        Dim szSectionName As String = oSection.Name
        For Each oEntry As SettingsEntry In oSection.SettingsList.Values
            Dim oControl As Control = oEntry.Control
            Dim szKeyName As String = oEntry.KeyName
            Dim szPropertyName As String = oEntry.PropertyName

            ' With no explicit key the control's Name is used; explicit keys without a trailing
            ' "[{0}]" come back from the generator unchanged.
            If szKeyName Is Nothing Then
                szKeyName = oControl.Name
            Else
                szKeyName = oKeyNameGenerator.GetNextKeyName(szKeyName)
            End If

            ' Überprüfen, ob die Eigenschaft existiert
            ' und verwendbar ist
            szPropertyName = GetPropertyName(oControl, szPropertyName)
            If szPropertyName Is Nothing Then Continue For

            ' A missing key returns the Nothing default, and an empty value is skipped too, so the
            ' control keeps its current value.
            Dim szValue As String = GetSetting(AppName, szSectionName, szKeyName, Nothing)
            If String.IsNullOrEmpty(szValue) Then Continue For

            ' GetPropertyName returns only a name, and a name taken from DefaultPropertyAttribute
            ' is not checked against the type, so the property is looked up again and must be
            ' writable.
            Dim oProperty As Reflection.PropertyInfo = oControl.GetType().GetProperty(szPropertyName)

            If oProperty IsNot Nothing AndAlso oProperty.CanWrite Then
                ' Failed conversions or setters are ignored, for example "abc" for an Integer
                ' SelectedIndex, and the remaining entries still load.
                Try
                    Dim oValue As Object = Convert.ChangeType(szValue, oProperty.PropertyType)
                    oProperty.SetValue(oControl, oValue, Nothing)
                Catch ex As Exception

                End Try
            End If

        Next oEntry
    End Sub

    ''' <summary>
    ''' Keys and property names are resolved exactly as in LoadSectionSettings, so a saved value is
    ''' written under the key that loading will read.
    ''' </summary>
    Protected Sub SaveSectionSettings(oSection As SectionEntry)
        Dim oKeyNameGenerator As New KeyNameGenerator
        Dim szSectionName As String = oSection.Name
        For Each oEntry As SettingsEntry In oSection.SettingsList.Values
            Dim oControl As Control = oEntry.Control
            Dim szKeyName As String = oEntry.KeyName
            Dim szPropertyName As String = oEntry.PropertyName

            If szKeyName Is Nothing Then
                szKeyName = oControl.Name
            Else
                szKeyName = oKeyNameGenerator.GetNextKeyName(szKeyName)
            End If

            ' Überprüfen, ob die Eigenschaft existiert
            ' und verwendbar ist
            szPropertyName = GetPropertyName(oControl, szPropertyName)
            If szPropertyName Is Nothing Then Continue For

            Dim oProperty As Reflection.PropertyInfo = oControl.GetType().GetProperty(szPropertyName)
            If oProperty IsNot Nothing AndAlso oProperty.CanRead Then
                ' The property value is turned into text through Convert, so Checked = True is
                ' stored as "True", which loading converts back to Boolean.
                Dim szValue As String = CStr(Convert.ChangeType(oProperty.GetValue(oControl, Nothing), GetType(String)))
                SaveSetting(AppName, szSectionName, szKeyName, szValue)
            End If
        Next oEntry
    End Sub

    ''' <summary>
    ''' Order matters because the first name the control's type has wins. A ComboBox has both
    ''' SelectedIndex and Text, so SelectedIndex is chosen, and a CheckBox gets Checked rather than
    ''' Text.
    ''' </summary>
    Protected Overridable Function CreateDefaultPropertyNameOrderList() As List(Of String)
        ' Zu prüfende Eigenschaften, die gesetzt werden
        ' sollen
        Dim szPropertyNamesArray() As String = {"SelectedIndex", "Checked", "Value", "Text"}
        Dim oList As New List(Of String)
        oList.AddRange(szPropertyNamesArray)
        Return oList
    End Function

    ''' <summary>
    ''' The list is built on first use and cached; a subclass can set m_szPropertyNameOrderList
    ''' beforehand or override CreateDefaultPropertyNameOrderList to change it.
    ''' </summary>
    Protected ReadOnly Property PropertyNameOrderList As List(Of String)
        Get
            Dim oList As List(Of String) = Me.m_szPropertyNameOrderList
            If oList Is Nothing Then
                oList = CreateDefaultPropertyNameOrderList()
                Me.m_szPropertyNameOrderList = oList
            End If
            Return oList
        End Get
    End Property

    ''' <summary>
    ''' An explicit name is kept only if the control's type has such a property. Otherwise the first
    ''' match from PropertyNameOrderList is used, then the DefaultPropertyAttribute name. Nothing is
    ''' returned when none is found, and callers skip that entry.
    ''' </summary>
    Protected Function GetPropertyName(oControl As Control, szPropertyName As String) As String
        Dim oProperty As Reflection.PropertyInfo = Nothing

        If Not String.IsNullOrEmpty(szPropertyName) Then
            oProperty = oControl.GetType().GetProperty(szPropertyName)
        End If

        If oProperty Is Nothing Then
            szPropertyName = Nothing

            ' Zu prüfende Eigenschaften, die gesetzt werden
            ' sollen
            Dim oControlType As Type = oControl.GetType()
            Dim szEachPropertyName As String
            For Each szEachPropertyName In Me.PropertyNameOrderList
                oProperty = oControlType.GetProperty(szEachPropertyName)
                If oProperty IsNot Nothing Then
                    szPropertyName = szEachPropertyName
                    Exit For
                End If
            Next szEachPropertyName

            If oProperty Is Nothing Then
                ' Eigenschaft für das Control auslesen, die als DefaultProperty
                ' gekennzeichnet ist
                Try
                    Dim oAttribute As System.ComponentModel.DefaultPropertyAttribute = DirectCast(Attribute.GetCustomAttribute(oControlType, GetType(System.ComponentModel.DefaultPropertyAttribute)), System.ComponentModel.DefaultPropertyAttribute)
                    If oAttribute IsNot Nothing Then
                        szPropertyName = oAttribute.Name
                    End If
                Catch ex As Exception
                    szPropertyName = Nothing
                End Try
            End If

        End If

        Return szPropertyName
    End Function

    ''' <summary>
    ''' Sections are found by a linear search on their name, so repeated registrations for one name
    ''' add to the same SectionEntry instead of creating duplicates.
    ''' </summary>
    Protected Function AddSection(szName As String) As SectionEntry
        Dim oSectionEntry As SectionEntry = Nothing
        For Each oEachSectionEntry As SectionEntry In SectionList
            If oEachSectionEntry.Name = szName Then
                oSectionEntry = oEachSectionEntry
                Exit For
            End If
        Next oEachSectionEntry

        If oSectionEntry Is Nothing Then
            oSectionEntry = New SectionEntry(szName)
            Me.SectionList.Add(oSectionEntry)
        End If
        Return oSectionEntry
    End Function

    ''' <summary>
    ''' Passing Nothing for both property and key means the property is detected automatically and
    ''' the key becomes the control's Name.
    ''' </summary>
    Public Function AddControl(szSectionName As String, oControl As Control) As MySettings
        Dim szDummy As String = Nothing
        Return AddControl(szSectionName, szDummy, szDummy, oControl)
    End Function

    Public Function AddControls(szSectionName As String, ParamArray oControls() As Control) As MySettings
        Dim szDummy As String = Nothing
        Return AddControls(szSectionName, szDummy, szDummy, oControls)
    End Function

    Public Function AddControl(szSectionName As String, szPropertyName As String, szKeyName As String, oControl As Control) As MySettings
        AddSection(szSectionName).AddControl(szPropertyName, szKeyName, oControl)
        Return Me
    End Function

    ''' <summary>
    ''' Every control gets the same property and key text. Only a key ending in "[{0}]" is numbered
    ''' apart per control during load and save.
    ''' </summary>
    Public Function AddControls(szSectionName As String, szPropertyName As String, szKeyName As String, ParamArray oControls() As Control) As MySettings
        For Each oEachControl As Control In oControls
            AddControl(szSectionName, szPropertyName, szKeyName, oEachControl)
        Next oEachControl
        Return Me
    End Function

    <DebuggerNonUserCode()> _
    Protected Class SectionEntry

        Private m_szName As String
        Private m_oSettingsList As Dictionary(Of Control, SettingsEntry)

        Public Sub New(szName As String)
            Me.m_szName = szName
            Me.m_oSettingsList = New Dictionary(Of Control, SettingsEntry)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Me.m_szName
            End Get
        End Property

        Public ReadOnly Property SettingsList As Dictionary(Of Control, SettingsEntry)
            Get
                Return Me.m_oSettingsList
            End Get
        End Property

        Public Function AddControl(oControl As Control) As SectionEntry
            Dim szDummy As String = Nothing
            Return AddControl(szDummy, szDummy, oControl)
        End Function

        ''' <summary>
        ''' Registering a control again replaces its earlier entry, so the last property and key
        ''' given for it win.
        ''' </summary>
        Public Function AddControl(szPropertyName As String, szKeyName As String, oControl As Control) As SectionEntry
            Dim oEntry As New SettingsEntry(szPropertyName, szKeyName, oControl)

            With Me.SettingsList
                If .ContainsKey(oControl) Then
                    .Item(oControl) = oEntry
                Else
                    .Add(oControl, oEntry)
                End If
            End With
            Return Me
        End Function

        Public Function AddControls(ParamArray oControls() As Control) As SectionEntry
            Dim szDummy As String = Nothing
            Return AddControls(szDummy, szDummy, oControls)
        End Function

        ''' <summary>
        ''' A prefix "Opt" becomes the template "Opt[{0}]", which KeyNameGenerator turns into
        ''' Opt[0], Opt[1] and so on. A Nothing prefix leaves each control keyed by its Name.
        ''' </summary>
        Public Function AddControls(szPropertyName As String, szKeyPrefixName As String, ParamArray oControls() As Control) As SectionEntry
            For Each oEachControl As Control In oControls
                Dim szKeyName As String = Nothing
                If szKeyPrefixName IsNot Nothing Then
                    szKeyName = szKeyPrefixName & "[{0}]"
                End If
                AddControl(szPropertyName, szKeyName, oEachControl)
            Next oEachControl
            Return Me
        End Function

    End Class

    <DebuggerNonUserCode()> _
    Protected Class SettingsEntry

        Private m_szKeyName As String
        Private m_oControl As Control
        Private m_szPropertyName As String

        Public Sub New(oControl As Control)
            Me.New(Nothing, Nothing, oControl)
        End Sub

        Public Sub New(szPropertyName As String, szKeyName As String, oControl As Control)
            Me.m_oControl = oControl
            Me.m_szKeyName = szKeyName
            Me.m_szPropertyName = szPropertyName
        End Sub

        Public ReadOnly Property KeyName As String
            Get
                Return Me.m_szKeyName
            End Get
        End Property

        Public ReadOnly Property Control As Control
            Get
                Return Me.m_oControl
            End Get
        End Property

        Public ReadOnly Property PropertyName As String
            Get
                Return Me.m_szPropertyName
            End Get
        End Property

    End Class

    <DebuggerNonUserCode()> _
    Protected Class KeyNameGenerator

        ''' <summary>
        ''' Maps each key template to the index that its next call will use.
        ''' </summary>
        Private m_oKeyCounts As New Dictionary(Of String, Integer)

        ''' <summary>
        ''' On the first call for "Opt[{0}]" the index 0 is used and 1 is stored, giving "Opt[0]";
        ''' the next call gives "Opt[1]". Keys not ending in "[{0}]" are returned as they are,
        ''' without counting.
        ''' </summary>
        Public Function GetNextKeyName(szKeyName As String) As String
            If szKeyName IsNot Nothing AndAlso szKeyName.EndsWith("[{0}]") Then
                Dim iIndex As Integer = 0
                If Not m_oKeyCounts.ContainsKey(szKeyName) Then
                    m_oKeyCounts.Add(szKeyName, 0)
                Else
                    iIndex = m_oKeyCounts(szKeyName)
                End If
                m_oKeyCounts(szKeyName) = iIndex + 1
                szKeyName = String.Format(szKeyName, iIndex)
            End If
            Return szKeyName
        End Function

        ''' <summary>
        ''' After clearing, the next call for every template starts again at index 0.
        ''' </summary>
        Public Sub ResetAll()
            m_oKeyCounts.Clear()
        End Sub

    End Class

    Private ReadOnly m_szAppName As String
    Private m_oSectionList As New List(Of SectionEntry)
    ''' <summary>
    ''' Protected so a subclass can preset the list; while it is Nothing, PropertyNameOrderList
    ''' fills it with the default list on first access.
    ''' </summary>
    Protected m_szPropertyNameOrderList As List(Of String) = Nothing

    Protected ReadOnly Property SectionList As List(Of SectionEntry)
        Get
            Return Me.m_oSectionList
        End Get
    End Property

End Class
