''' <summary>
''' Holds named string settings in a list where names match case-insensitively and ignoring
''' surrounding spaces, so adding an existing name replaces or updates that setting instead of
''' duplicating it. Settings can be loaded from an XML file in which each child of the root element
''' carries the name in its first child node and the value in its second. The collection exposes a
''' count, a positional indexer and enumeration over the underlying list.
''' </summary>
<Serializable()> _
Public Class VeltaNoSessionSetting

    Private _Name As String
    Private _Value As String
    Public Sub New()

    End Sub

    ''' <summary>
    ''' This constructor appends the new setting to the given list itself, with no duplicate-name
    ''' check. Add(String, String) relies on it to register new entries.
    ''' </summary>
    Public Sub New(ByVal SettingName As String, ByVal SettingValue As String, ByVal SettingList As List(Of VeltaNoSessionSetting))
        _Name = SettingName
        _Value = SettingValue

        SettingList.Add(Me)

    End Sub

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property


End Class


<Serializable()> _
Public Class VeltaNoSessionSettings
    Implements ICollection

    Private _Settings As List(Of VeltaNoSessionSetting)

    Public Sub New()
        _Settings = New List(Of VeltaNoSessionSetting)
    End Sub

    Public Sub New(ByVal XMLFilePath As String)

        _Settings = New List(Of VeltaNoSessionSetting)
        InitaliseFromXML(XMLFilePath)

    End Sub

    ''' <summary>
    ''' The index follows list order, which is insertion order, except that a setting replaced
    ''' through Add(VeltaNoSessionSetting) moves to the end.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As VeltaNoSessionSetting
        Get
            Return (Settings(Index))
        End Get
    End Property

    Private ReadOnly Property Settings() As List(Of VeltaNoSessionSetting)
        Get
            Return _Settings
        End Get
    End Property

    ''' <summary>
    ''' Replacing removes the old object and appends the new one, so the setting changes position in
    ''' the index order.
    ''' </summary>
    Public Overloads Sub Add(ByVal CurrentSetting As VeltaNoSessionSetting)

        Dim CurrentFound As VeltaNoSessionSetting

        CurrentFound = GetSetting(CurrentSetting.Name)
        If CurrentFound IsNot Nothing Then
            Settings.Remove(CurrentFound)
        End If

        Settings.Add(CurrentSetting)

    End Sub

    ''' <summary>
    ''' Unlike the object overload, an existing setting keeps its object and position, and only its
    ''' value changes.
    ''' </summary>
    Public Overloads Sub Add(ByVal SettingName As String, ByVal SettingValue As String)
        Dim CurrentFound As VeltaNoSessionSetting

        CurrentFound = GetSetting(SettingName)
        If CurrentFound Is Nothing Then
            CurrentFound = New VeltaNoSessionSetting(SettingName, SettingValue, Settings)
        Else
            CurrentFound.Value = SettingValue
        End If
    End Sub

    ''' <summary>
    ''' Returns DefaultValue when no name matches. For example, GetSettingValue("Theme", "Light")
    ''' returns Light until Add(" theme ", "Dark") is called, and Dark afterwards.
    ''' </summary>
    Public Function GetSettingValue(ByVal SettingName As String, ByVal DefaultValue As String) As String
        Dim CurrentFound As VeltaNoSessionSetting

        GetSettingValue = DefaultValue

        CurrentFound = GetSetting(SettingName)
        If CurrentFound IsNot Nothing Then
            GetSettingValue = CurrentFound.Value
        End If

    End Function

    ''' <summary>
    ''' Linear search over trimmed upper-case names that returns the first match or Nothing. A
    ''' Nothing name in the list or in the argument throws NullReferenceException.
    ''' </summary>
    Private Function GetSetting(ByVal SettingName As String) As VeltaNoSessionSetting
        For Each VeltaNoSessionSetting_Current As VeltaNoSessionSetting In Settings
            If VeltaNoSessionSetting_Current.Name.Trim.ToUpper = SettingName.Trim.ToUpper Then
                Return VeltaNoSessionSetting_Current
            End If
        Next

        GetSetting = Nothing
    End Function

    Private Sub InitaliseFromXML(ByVal FilePath As String)

        Dim VeltaNoSessionSettingsXMLDoc As Xml.XmlDocument
        Dim SessionSettingXMLNode As Xml.XmlNode
        Dim CurrentNode As Xml.XmlNode

        Try
            VeltaNoSessionSettingsXMLDoc = ReadFromXML(FilePath)

            SessionSettingXMLNode = VeltaNoSessionSettingsXMLDoc.DocumentElement

            ' Each child of the root needs at least two child nodes, otherwise reading InnerText
            ' on the missing node throws and the exception propagates. Repeated names keep the
            ' last value.
            For i As Integer = 0 To SessionSettingXMLNode.ChildNodes.Count - 1
                CurrentNode = SessionSettingXMLNode.ChildNodes(i)
                Me.Add(CurrentNode.ChildNodes(0).InnerText, CurrentNode.ChildNodes(1).InnerText)
            Next

        Catch ex As Exception
            ' Re-throw exeption
            Throw ex
        End Try


    End Sub

    Private Shared Function ReadFromXML(ByVal FilePath As String) As Xml.XmlDocument
        ' A missing file raises a plain Exception naming the path before any parsing is attempted.
        If IO.File.Exists(FilePath) = False Then Throw New Exception("An error occured trying to load from XML." & vbNewLine & _
                                                                     "Error detail:" & vbNewLine & _
                                                                     "The file " & FilePath & " does not seem to exist.")

        Dim VeltaNoSessionSettingsDoc As New Xml.XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities that the file
        ' references.
        VeltaNoSessionSettingsDoc.XmlResolver = Nothing

        Try
            VeltaNoSessionSettingsDoc.Load(FilePath)
        Catch ex As Exception
            ' Re-throw exeption
            Throw ex
        End Try

        Return (VeltaNoSessionSettingsDoc)
    End Function

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return Settings.Count
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the live list, so adding a setting during a For Each invalidates the enumerator.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Settings.GetEnumerator
    End Function
End Class
