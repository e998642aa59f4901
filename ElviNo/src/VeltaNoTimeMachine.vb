' Keeps dated copies of object files in the environment's time-machine folder, along with an XML
' index. The index has one element per copy, named after the copy file and holding class name,
' icon, source last-write ticks and original path. Store copies a file and appends its entry
' unless a copy of the same full path is at most eight minutes old, then writes the index through
' SaveToXml. ChildrenStoredFile turns index elements into VeltaNoTimeMachineStoredFile objects,
' and RemoveOldArchives prunes copies per source path. The index, its root and the stored-file
' list are cached lazily; ClearloadedStoredFiles drops the last two so the next read reconciles
' folder and index again.
Imports System.Xml

Partial Public Class VeltaNoTimeMachine
    Inherits VeltaNoObject

    ''' <summary>
    ''' Created as a system, read-only child of the environment; the environment's changed flag is
    ''' reset before the child-added event is raised on it.
    ''' </summary>
    Public Sub New(ByVal ParentEnvironment As VeltaNoEnvironment)
        MyBase.New(ParentEnvironment, True, True)
        ParentEnvironment.ResetObjectHasChanged()
        Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub
    ''' <summary>
    ''' Nothing when the parent is not an environment; the members below dereference it without a
    ''' check.
    ''' </summary>
    Private ReadOnly Property ParentEnvironment As VeltaNoEnvironment
        Get
            Return TryCast(Parent, VeltaNoEnvironment)
        End Get
    End Property
    Private _StoredFilesInfo As XmlDocument = Nothing
    ''' <summary>
    ''' Set only when loading the index throws and never cleared on this instance. While True,
    ''' SaveToXml writes nothing and FilesStoredElement deletes no unindexed copies.
    ''' </summary>
    Private _StoredFilesInfoLoadFailed As Boolean = False
    ''' <summary>
    ''' Loaded once. An index file that fails to load is left on disk and replaced in memory by an
    ''' empty document; copies are then kept and the index file is not overwritten. The index path is
    ''' joined without a separator, unlike the copy paths.
    ''' </summary>
    Private ReadOnly Property StoredFilesInfo As XmlDocument
        Get
            If _StoredFilesInfo Is Nothing Then
                Try
                    ' A missing index file is not a failure: the flag stays False and an empty
                    ' index with a fresh root is built below.
                    If IO.File.Exists(ParentEnvironment.TimeMachinesPath & cstFilesInfoFilePath) Then
                        _StoredFilesInfo = New XmlDocument
                        _StoredFilesInfo.Load(ParentEnvironment.TimeMachinesPath & cstFilesInfoFilePath)
                    End If
                Catch ex As Exception
                    _StoredFilesInfoLoadFailed = True
                    _StoredFilesInfo = Nothing
                End Try
                If _StoredFilesInfo Is Nothing Then
                    _StoredFilesInfo = New XmlDocument
                    ' The new root is also cached in _FilesStoredElement, so a later
                    ' FilesStoredElement get skips the folder reconciliation until
                    ' ClearloadedStoredFiles resets that field.
                    _FilesStoredElement = _StoredFilesInfo.CreateElement(cstFilesInfoDocumentElementName)
                    _StoredFilesInfo.AppendChild(_FilesStoredElement)
                End If
            End If
            Return _StoredFilesInfo
        End Get
    End Property
    Private _FilesStoredElement As XmlElement = Nothing
    ''' <summary>
    ''' On first use, or after ClearloadedStoredFiles, reconciles index and folder. Entries whose
    ''' copy file is missing are dropped, then files with no entry are deleted. When a pass runs
    ''' against an index that started empty because no index file existed, every other file in the
    ''' folder has no entry and is deleted.
    ''' </summary>
    Private ReadOnly Property FilesStoredElement As XmlElement
        Get
            If _FilesStoredElement Is Nothing Then
                _FilesStoredElement = StoredFilesInfo.DocumentElement

                If _FilesStoredElement Is Nothing Then
                    _FilesStoredElement = _StoredFilesInfo.CreateElement(cstFilesInfoDocumentElementName)
                End If

                ' Walks backwards so that removing a child does not shift the indices still to be
                ' visited. Each entry name is taken as a file name inside the time-machine folder.
                For Index As Integer = _FilesStoredElement.ChildNodes.Count - 1 To 0 Step -1
                    Dim _ChildXmlElement As Xml.XmlNode = StoredFilesInfo.DocumentElement.ChildNodes(Index)
                    If Not IO.File.Exists(ParentEnvironment.TimeMachinesPath & IO.Path.DirectorySeparatorChar & _ChildXmlElement.Name) Then
                        StoredFilesInfo.DocumentElement.RemoveChild(_ChildXmlElement)
                    End If
                Next

                IO.Directory.CreateDirectory(ParentEnvironment.TimeMachinesPath)
                For Each _StoredFilePath As String In IO.Directory.EnumerateFiles(ParentEnvironment.TimeMachinesPath)
                    ' The index file itself is skipped by a substring test on its full path.
                    ' _FileIsOrphan becomes True when an entry name matches the file name without
                    ' extension; only files left False are deleted, and delete failures are
                    ' ignored.
                    If Not _StoredFilePath.Contains(cstFilesInfoFilePath) Then
                        Dim _FileName As String = IO.Path.GetFileNameWithoutExtension(_StoredFilePath)
                        Dim _FileIsOrphan As Boolean = False
                        For Each _XmlNode As Xml.XmlNode In StoredFilesInfo.DocumentElement.ChildNodes
                            If _XmlNode.Name.Trim = _FileName Then _FileIsOrphan = True : Exit For
                        Next
                        If Not _FileIsOrphan AndAlso Not _StoredFilesInfoLoadFailed Then
                            Try
                                IO.File.Delete(_StoredFilePath)
                            Catch exFile As Exception
                            End Try
                        End If
                    End If
                Next
            End If
            Return _FilesStoredElement
        End Get
    End Property
    ''' <summary>
    ''' Excluded from saving; the index and copies are written by Store and SaveToXml instead.
    ''' </summary>
    Public Overrides Function ShouldBeSaved() As Boolean
        Return False
    End Function
    Public Overrides ReadOnly Property IconName As String
        Get
            Return "TimeMachineSmall"
        End Get
    End Property
    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return "Time machine"
        End Get
    End Property
    Private _CashedChildrenStoredFile As VeltaNoDictionary
    ''' <summary>
    ''' Built on first get. ClearloadedStoredFiles detaches loaded stored-file children and drops
    ''' the cached root, so FilesStoredElement reconciles again. One object is then made per index
    ''' element, reusing a loaded child with the same name. Elements whose object reports
    ''' CreationError, or whose handling throws, are left out of the list but stay in the index.
    ''' </summary>
    Public ReadOnly Property ChildrenStoredFile As VeltaNoDictionary
        Get
            If _CashedChildrenStoredFile Is Nothing Then
                ClearloadedStoredFiles()
                _CashedChildrenStoredFile = New VeltaNoDictionary
                For Each ChildElement As XmlElement In FilesStoredElement.ChildNodes
                    Try
                        Dim _TimeMachineStoredFile As VeltaNoTimeMachineStoredFile = GetStoredFileLoaded(ChildElement)
                        If _TimeMachineStoredFile Is Nothing Then
                            _TimeMachineStoredFile = New VeltaNoTimeMachineStoredFile(Me, ChildElement)
                        End If
                        If Not _TimeMachineStoredFile.CreationError Then
                            _CashedChildrenStoredFile.Add(_TimeMachineStoredFile, "")
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
            Return _CashedChildrenStoredFile
        End Get
    End Property
    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property AllowCutCopyPaste As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Shared by every time machine in the process; the property hands out the same list instance,
    ''' so changes made through it are seen by all instances.
    ''' </summary>
    Private Shared _FilesRestored As New List(Of String)
    Public Shared ReadOnly Property FilesRestored As List(Of String)
        Get
            Return _FilesRestored
        End Get
    End Property
    ''' <summary>
    ''' The copy name is "_" plus a new GUID and also serves as the index element name. Nothing
    ''' happens when the object has no file path, its file does not exist or a recent copy already
    ''' exists. Any failure inside shows a message instead of throwing.
    ''' </summary>
    Public Sub Store(SourceObject As VeltaNoObject)
        Dim _StoredFileName As String = "_" & Guid.NewGuid.ToString
        If SourceObject Is Nothing OrElse SourceObject.FilePath.Trim = "" Then Return
        If Not IO.File.Exists(SourceObject.GetFullFilePath()) Then Return
        Try
            If Not StoredFilesInfo Is Nothing AndAlso
                    Not FilesStoredElement Is Nothing AndAlso
                    ShouldSaveToTimeMachine(SourceObject) Then
                ' The entry is appended to the in-memory index before the file is copied. If the
                ' copy throws, the entry stays in memory and SaveToXml is not reached for this
                ' call.
                Dim _NewStoredFile As XmlElement = StoredFilesInfo.CreateElement(_StoredFileName)
                FilesStoredElement.AppendChild(_NewStoredFile)
                Dim _ClassElement As XmlElement = StoredFilesInfo.CreateElement(cstStoredFileClassName)
                _ClassElement.InnerText = GetFileToStoreClassName(SourceObject)
                _NewStoredFile.AppendChild(_ClassElement)
                Dim _IconElement As XmlElement = StoredFilesInfo.CreateElement(cstStoredFileIconName)
                _IconElement.InnerText = SourceObject.IconName
                _NewStoredFile.AppendChild(_IconElement)
                Dim _UpdateDateElement As XmlElement = StoredFilesInfo.CreateElement(cstStoredFileLastUpdateDate)
                ' Records the source file's last write time as ticks, not the moment of copying.
                _UpdateDateElement.InnerText = System.IO.File.GetLastWriteTime(SourceObject.GetFullFilePath()).Ticks.ToString
                _NewStoredFile.AppendChild(_UpdateDateElement)
                Dim _PathElement As XmlElement = StoredFilesInfo.CreateElement(cstStoredFilePath)
                _PathElement.InnerText = SourceObject.FilePath
                _NewStoredFile.AppendChild(_PathElement)
                IO.Directory.CreateDirectory(ParentEnvironment.TimeMachinesPath)
                IO.File.Copy(SourceObject.GetFullFilePath(), ParentEnvironment.TimeMachinesPath & IO.Path.DirectorySeparatorChar & _StoredFileName, True)
                Dim _NewTimeMachineFile As VeltaNoTimeMachineStoredFile = New VeltaNoTimeMachineStoredFile(Me, _NewStoredFile)
                ' Only an already built list is extended; otherwise the next ChildrenStoredFile
                ' get builds the object from this index entry.
                If Not _CashedChildrenStoredFile Is Nothing Then
                    _CashedChildrenStoredFile.Add(_NewTimeMachineFile, "")
                End If
                SaveToXml()
            End If
        Catch ex As Exception
            ParentEnvironment.Session.ShowMessage("An error occured trying to save time machine file information for this file." & vbCrLf & vbCrLf &
                                               "Error detail: " & ex.Message, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand)
        End Try
    End Sub
    ''' <summary>
    ''' Finds the youngest copy of the same full path, compared trimmed and case-insensitively, by
    ''' age Now minus LastUpdate. Returns True when there is no such copy, when the youngest is over
    ''' eight minutes old, or when anything throws. Example: copies aged 3 and 20 minutes give a
    ''' minimum of 3, so False; a single copy aged 9 minutes gives True.
    ''' </summary>
    Private Function ShouldSaveToTimeMachine(SourceObject As VeltaNoObject) As Boolean
        Try
            If SourceObject Is Nothing OrElse SourceObject.FilePath.Trim = "" Then Return False
            Dim _TimeMachineMinimumDelay As TimeSpan = New TimeSpan
            For Each StoredFile As VeltaNoTimeMachineStoredFile In GetStoredFiles()
                If StoredFile.GetFullFilePath(StoredFile.StoredFilePath).Trim.ToUpper = SourceObject.GetFullFilePath().Trim.ToUpper Then
                    ' Zero ticks marks no match yet, so a copy whose age is exactly zero counts as
                    ' no copy.
                    If _TimeMachineMinimumDelay.Ticks = 0 Then
                        _TimeMachineMinimumDelay = Now - StoredFile.LastUpdate
                    Else
                        Dim _Tmp As TimeSpan = Now - StoredFile.LastUpdate
                        If _Tmp < _TimeMachineMinimumDelay Then
                            _TimeMachineMinimumDelay = _Tmp
                        End If
                    End If
                End If
            Next
            Select Case True
                Case _TimeMachineMinimumDelay.Ticks = 0
                    Return True
                Case _TimeMachineMinimumDelay > New TimeSpan(0, 8, 0)
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Writes the whole index through VeltaNoFileSystem.SaveToXML; a False return is reported with
    ''' a message rather than an exception.
    ''' </summary>
    Public Sub SaveToXml()
        If _StoredFilesInfoLoadFailed Then Return
        If Not VeltaNoFileSystem.SaveToXML(StoredFilesInfo, ParentEnvironment.TimeMachinesPath & cstFilesInfoFilePath) Then
            ParentEnvironment.Session.ShowMessage("An error occured trying to save time machine file information.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand)
        End If
    End Sub
    ''' <summary>
    ''' Work objects are checked first: one with a class gives that class's name, and one without
    ''' falls through to cstClassNameUndefined. An environment gives cstEnvironmentClassName, and
    ''' anything else gives cstClassNameUndefined.
    ''' </summary>
    Private Function GetFileToStoreClassName(SourceObject As VeltaNoObject) As String
        Dim _WorkObject As VeltaNoWorkObject = TryCast(SourceObject, VeltaNoWorkObject)
        Dim _Environment As VeltaNoEnvironment = TryCast(SourceObject, VeltaNoEnvironment)
        Dim _Result As String = cstClassNameUndefined
        Select Case True
            Case _WorkObject IsNot Nothing
                If Not _WorkObject.[Class] Is Nothing Then
                    Return _WorkObject.[Class].Name
                End If
            Case _Environment IsNot Nothing
                Return cstEnvironmentClassName
        End Select
        Return _Result
    End Function
    ''' <summary>
    ''' Groups copies whose full path matches SourceFilePath case-insensitively, keyed by
    ''' LastUpdate. Of copies sharing a timestamp, only the first is considered and the rest are
    ''' never pruned here. Dates are walked newest first, and Remove is called on each copy past the
    ''' sixth or more than five whole days old. Example: eight copies made today lose the two
    ''' oldest; a copy aged 5 days 23 hours has Days = 5 and is kept.
    ''' </summary>
    Private Sub MakeSureFileCountIsMaxedOutForThisObject(ByVal SourceFilePath As String)
        If SourceFilePath.Trim = "" Then Return
        Dim _FilesToHandle As New SortedList(Of DateTime, VeltaNoTimeMachineStoredFile)
        Dim _AllStoredFiles As List(Of VeltaNoObject) = GetStoredFiles()
        For Each _StoredFile As VeltaNoTimeMachineStoredFile In _AllStoredFiles
            If GetFullFilePath(_StoredFile.StoredFilePath).Trim.ToUpper = GetFullFilePath(SourceFilePath).Trim.ToUpper Then
                If Not _FilesToHandle.ContainsKey(_StoredFile.LastUpdate) Then
                    _FilesToHandle.Add(_StoredFile.LastUpdate, _StoredFile)
                End If
            End If
        Next
        Dim _ListOfDates As List(Of Date) = New List(Of Date)(_FilesToHandle.Keys)
        _ListOfDates.Sort()
        _ListOfDates.Reverse()
        For Index As Integer = 0 To _FilesToHandle.Count - 1
            Dim _Key As Date = _ListOfDates(Index)
            If Index > 5 OrElse (Now - _Key).Days > 5 Then
                If _FilesToHandle.ContainsKey(_Key) Then
                    _FilesToHandle(_Key).Remove()
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' ResetCashedValues(True) runs first, then each distinct stored path, trimmed and upper-cased,
    ''' is pruned once. Casing does not matter because the pruning compares upper-cased full paths.
    ''' </summary>
    Public Sub RemoveOldArchives()
        Dim _AllFilesStored As List(Of String) = New List(Of String)
        ResetCashedValues(True)
        For Each _TimeMachineStoredFile As VeltaNoTimeMachineStoredFile In ChildrenStoredFile.List
            If Not _AllFilesStored.Contains(_TimeMachineStoredFile.StoredFilePath.Trim.ToUpper) Then
                _AllFilesStored.Add(_TimeMachineStoredFile.StoredFilePath.Trim.ToUpper)
            End If
        Next
        For Each _StoredFilePath As String In _AllFilesStored
            MakeSureFileCountIsMaxedOutForThisObject(_StoredFilePath)
        Next
    End Sub
    ''' <summary>
    ''' The case label is the upper-cased name GETSTOREDFILES; every other query goes to the base
    ''' evaluation.
    ''' </summary>
    Public Overrides Function EvaluateQuery(BaseQuery As String, QueryParameters As VeltaNoQueryParameters, QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Select Case BaseQuery
            Case "GetStoredFiles".ToUpper
                QueryResult.ResultList = GetStoredFiles()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function
    ''' <summary>
    ''' Returns stored files in the order VeltaNoSortedDictionary.List gives for their FileName
    ''' keys; reading ChildrenStoredFile may rebuild the list and reconcile the folder first.
    ''' </summary>
    Private Function GetStoredFiles() As List(Of VeltaNoObject)
        Dim _Result As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        Dim _SortedDictionary As VeltaNoSortedDictionary = New VeltaNoSortedDictionary
        For Each _TimeMachineStoredFile As VeltaNoTimeMachineStoredFile In ChildrenStoredFile.List
            _SortedDictionary.Add(_TimeMachineStoredFile.FileName, _TimeMachineStoredFile)
        Next
        For Each _TimeMachineStoredFile As VeltaNoTimeMachineStoredFile In _SortedDictionary.List
            _Result.Add(_TimeMachineStoredFile)
        Next
        Return _Result
    End Function
    ''' <summary>
    ''' Walks Children from the end, so that detaching an item, if it removes it from Children,
    ''' leaves the indices still to visit valid. Any exception is swallowed, and one thrown while
    ''' detaching leaves both caches in place.
    ''' </summary>
    Public Sub ClearloadedStoredFiles()
        Try
            For Index As Integer = Children.Count - 1 To 0 Step -1
                Dim _TimeMachineStoredFile As VeltaNoTimeMachineStoredFile = TryCast(Children.List(Index), VeltaNoTimeMachineStoredFile)
                If Not _TimeMachineStoredFile Is Nothing Then
                    _TimeMachineStoredFile.RemoveParent(Me, False)
                End If
            Next
            _CashedChildrenStoredFile = Nothing
            _FilesStoredElement = Nothing
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Trimmed, case-insensitive match of a child's FileName against the element name; Nothing when
    ''' no loaded child matches.
    ''' </summary>
    Private Function GetStoredFileLoaded(StoredFileInfo As XmlElement) As VeltaNoTimeMachineStoredFile
        For Each _VeltaNoObject As VeltaNoObject In Children.List
            Dim _StoredFile As VeltaNoTimeMachineStoredFile = TryCast(_VeltaNoObject, VeltaNoTimeMachineStoredFile)
            If Not _StoredFile Is Nothing Then
                If _StoredFile.FileName.Trim.ToUpper = StoredFileInfo.Name.Trim.ToUpper Then
                    Return _StoredFile
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' A copy matches when the upper-cased FilePath contains its stored path, so stored "Docs\Plan"
    ''' also matches "Docs\Plan2.xml". _LastDate starts at the default Date, so any match with a
    ''' later date wins and ties keep the earlier copy in name order. No match or any exception
    ''' gives Nothing.
    ''' </summary>
    Public Function GetLatestStoredFile(FilePath As String) As VeltaNoTimeMachineStoredFile
        Try
            Dim _LastDate As Date
            Dim _Result As VeltaNoTimeMachineStoredFile = Nothing
            For Each _StoredFile As VeltaNoTimeMachineStoredFile In GetStoredFiles()
                If FilePath.Trim.ToUpper.Contains(_StoredFile.StoredFilePath.Trim.ToUpper) Then
                    If _StoredFile.LastUpdate > _LastDate Then
                        _Result = _StoredFile
                        _LastDate = _StoredFile.LastUpdate
                    End If
                End If
            Next
            Return _Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the entry by StoredFileName among all descendants of the root and acts only on the
    ''' first hit. The index change stays in memory, since SaveToXml is not called here. A failed
    ''' delete of the copy file shows a message, and the object is still detached.
    ''' </summary>
    Public Sub RemoveStoredFile(StoredFileToRemove As VeltaNoTimeMachineStoredFile)
        Dim _XmlNodeList As Xml.XmlNodeList = StoredFilesInfo.DocumentElement.GetElementsByTagName(StoredFileToRemove.StoredFileName)
        If _XmlNodeList.Count > 0 Then
            Dim _FileInfo As Xml.XmlElement = TryCast(_XmlNodeList(0), Xml.XmlElement)
            If Not _FileInfo Is Nothing Then
                StoredFilesInfo.DocumentElement.RemoveChild(_FileInfo)
                Dim _StoredFileName As String = StoredFileToRemove.StoredFileName
                Dim _StoredFilePath As String = ParentEnvironment.TimeMachinesPath & IO.Path.DirectorySeparatorChar & _StoredFileName
                If IO.File.Exists(_StoredFilePath) Then
                    Try
                        IO.File.Delete(_StoredFilePath)
                    Catch ex As Exception
                        ParentEnvironment.Session.ShowMessage("An error occured trying to delete obsolete files from time machine.<br><br>Error detail:" & ex.Message, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand)
                    End Try
                End If
                StoredFileToRemove.RemoveParent(Me, True)
            End If
        End If
    End Sub
End Class
