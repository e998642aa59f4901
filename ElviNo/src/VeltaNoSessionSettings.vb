' Stores named string settings for a session and loads them from an XML file. Names match without
' regard to case or surrounding spaces. Both Add overloads replace an existing setting of the same
' name, so each name appears at most once when settings go through this class. Loading reads each
' child of the document element as a name node followed by a value node, and renames three older
' setting names to their current ones before adding them.
Option Strict On

Imports System.Xml
Imports System.IO

<Serializable()> _
Public Class VeltaNoSessionSetting

#Region "Contained Objects"

#End Region

#Region "Contained properties"
    Private _Name As String
    Private _Value As String
#End Region

#Region "Exposed Properties "

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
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
#End Region

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Appends itself to SettingList without checking for an existing name. Duplicates are avoided
    ''' only by going through VeltaNoSessionSettings.Add.
    ''' </summary>
    Public Sub New(ByVal SettingName As String, ByVal SettingValue As String, ByVal SettingList As List(Of VeltaNoSessionSetting))
        _Name = SettingName
        _Value = SettingValue
        SettingList.Add(Me)
    End Sub

#Region "Methods"

#End Region


End Class

<Serializable()> _
Public Class VeltaNoSessionSettings
    Implements ICollection

#Region "Contained types"

#End Region

#Region "Contained objects"

    ''' <summary>
    ''' Kept in insertion order, which GetEnumerator and the indexer expose.
    ''' </summary>
    Private _Settings As New List(Of VeltaNoSessionSetting)
#End Region

#Region "Exposed properties"

    Default Public ReadOnly Property Item(ByVal Index As Integer) As VeltaNoSessionSetting
        Get
            Return Me.Settings.Item(Index)
        End Get
    End Property

    Private ReadOnly Property Settings() As List(Of VeltaNoSessionSetting)
        Get
            Return _Settings
        End Get
    End Property
#End Region

#Region "Public methods"

#End Region

#Region "Private methods"

#End Region

#Region "Shared methods"

#End Region

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Any failure to find or parse the file propagates out of the constructor.
    ''' </summary>
    Public Sub New(ByVal XMLFilePath As String)
        InitaliseFromXML(XMLFilePath)
    End Sub

    ''' <summary>
    ''' The old setting is removed and the new one appended, so replacing a setting moves it to the
    ''' end: [A, B] plus a new A gives [B, A].
    ''' </summary>
    Public Sub Add(ByVal CurrentSetting As VeltaNoSessionSetting)
        Dim TempSetting = Me.GetSetting(CurrentSetting.Name)
        If TempSetting IsNot Nothing Then
            Settings.Remove(TempSetting)
        End If
        Me.Settings.Add(CurrentSetting)
    End Sub

    ''' <summary>
    ''' Updating keeps the setting's place in the list, while a new name is appended by the
    ''' VeltaNoSessionSetting constructor.
    ''' </summary>
    Public Sub Add(ByVal SettingName As String, ByVal SettingValue As String)
        Dim TempSetting = Me.GetSetting(SettingName)
        If TempSetting Is Nothing Then
            TempSetting = New VeltaNoSessionSetting(SettingName, SettingValue, Me.Settings)
        Else
            TempSetting.Value = SettingValue
        End If
    End Sub

    Public Function GetSettingValue(ByVal SettingName As String, ByVal DefaultValue As String) As String
        ' The default is returned only when no setting matches; a stored Nothing value is returned
        ' as is.
        Dim TempValue As String = DefaultValue
        Dim TempSetting = Me.GetSetting(SettingName)
        If TempSetting IsNot Nothing Then
            TempValue = TempSetting.Value
        End If
        Return TempValue
    End Function

    Private Function GetSetting(ByVal SettingName As String) As VeltaNoSessionSetting
        Dim TempSessionSetting As VeltaNoSessionSetting = Nothing
        For Each TempSetting In Me.Settings
            ' Example: " theme " matches "THEME". ToUpper uses the current culture.
            If TempSetting.Name.Trim.ToUpper = SettingName.Trim.ToUpper Then
                Return TempSetting
            End If
        Next
        Return Nothing
    End Function

    Private Sub InitaliseFromXML(ByVal FilePath As String)
        Try
            Dim TempXML = ReadFromXML(FilePath)
            Dim MainNode = TempXML.DocumentElement
            For Index As Integer = 0 To MainNode.ChildNodes.Count - 1
                Dim CurrentNode = MainNode.ChildNodes(Index)
                ' Each node must have a name node and a value node as its first two children, or
                ' the loop throws and loading stops.
                Dim SettingName As String = CurrentNode.ChildNodes(0).InnerText.Trim.ToUpper
                ' Older names are rewritten in the loaded document, not in the file, and the
                ' current name is the one that gets stored.
                If SettingName = "Default Environments Path".ToUpper Then
                    CurrentNode.ChildNodes(0).InnerText = "Current Environments Path"
                ElseIf SettingName = "Default Library".ToUpper Then
                    CurrentNode.ChildNodes(0).InnerText = "Current symbol library"
                ElseIf SettingName = "Default Environment".ToUpper Then
                    CurrentNode.ChildNodes(0).InnerText = "Current Environment"
                End If
                ' A name that appears twice in the file keeps the later value, because Add updates
                ' in place.
                Me.Add(CurrentNode.ChildNodes(0).InnerText, CurrentNode.ChildNodes(1).InnerText)
            Next
        Catch ex As Exception
            ' Rethrowing with Throw ex restarts the exception's stack trace here.
            Throw ex
        End Try
    End Sub

    Public Shared Function ReadFromXML(ByVal FilePath As String) As XmlDocument
        ' A missing file is reported with its own message before loading is attempted. Other read
        ' or parse errors come from XmlDocument.Load.
        If Not File.Exists(FilePath) Then Throw New Exception("An error occured trying to load from XML." & vbCrLf & _
        "Error detail:" & vbCrLf & _
        "The file " & FilePath & " does not seem to exist.")
        Dim TempXmlDoc As XmlDocument
        TempXmlDoc = New XmlDocument
        Try
            'I let the next opration try to raise exception if the file cannot be loaded
            TempXmlDoc.Load(FilePath)
        Catch ex As Exception
            Throw ex
        End Try
        Return TempXmlDoc
    End Function


#Region "Interfaces"

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo

    End Sub

    Public ReadOnly Property Count As Integer Implements System.Collections.ICollection.Count
        Get
            Return Me.Settings.Count
        End Get
    End Property


    Public ReadOnly Property IsSynchronized As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            ' SyncRoot below is the inner list's own root object.
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return DirectCast(Me.Settings, System.Collections.ICollection).SyncRoot
        End Get
    End Property

    ''' <summary>
    ''' Yields VeltaNoSessionSetting objects in insertion order.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.Settings.GetEnumerator
    End Function
#End Region

End Class
