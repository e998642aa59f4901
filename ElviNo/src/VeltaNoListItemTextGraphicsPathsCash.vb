Imports ElviNo.VeltaNoGlobalStuff
Imports System.Drawing.Drawing2D

''' <summary>
''' Caches one outline per text for each source object. The cache owns these paths and disposes them
''' in ResetCashedValues.
''' </summary>
Public Class VeltaNoListItemTextGraphicsPathsCash
    Public Sub New(ByVal ParentListItem As VeltaNoListItem)
        _ParentListItem = ParentListItem
    End Sub

    Private _ParentListItem As VeltaNoListItem
    Private ReadOnly Property ParentListItem() As VeltaNoListItem
        Get
            Return _ParentListItem
        End Get
    End Property

    Private _CashedTextsPerSourceObjects As Dictionary(Of VeltaNoObject, Dictionary(Of VeltaNoTextObject, GraphicsPath))
    Private Property CashedTextsPerSourceObjects() As Dictionary(Of VeltaNoObject, Dictionary(Of VeltaNoTextObject, GraphicsPath))
        Get
            Return _CashedTextsPerSourceObjects
        End Get
        Set(ByVal value As Dictionary(Of VeltaNoObject, Dictionary(Of VeltaNoTextObject, GraphicsPath)))
            _CashedTextsPerSourceObjects = value
        End Set
    End Property


    ''' <summary>
    ''' Disposes every cached path and drops both dictionary levels. Paths handed out earlier become
    ''' unusable, so callers must not keep them across a reset.
    ''' </summary>
    Public Sub ResetCashedValues()
        'This is crucial: This object is disposable
        If CashedTextsPerSourceObjects Is Nothing Then Exit Sub

        For Each CurrentEntry As KeyValuePair(Of VeltaNoObject, Dictionary(Of VeltaNoTextObject, GraphicsPath)) In CashedTextsPerSourceObjects
            Dim RefTextGraphicsPaths As Dictionary(Of VeltaNoTextObject, GraphicsPath) = CurrentEntry.Value
            For Each CurrentTextGraphicsPath As KeyValuePair(Of VeltaNoTextObject, GraphicsPath) In RefTextGraphicsPaths
                Dim RefGraphicsPath As GraphicsPath = CurrentTextGraphicsPath.Value
                RefGraphicsPath.Dispose()
            Next
        Next

        CashedTextsPerSourceObjects = Nothing
    End Sub

    Public Function GetGraphicsPathForItemText(ByVal DisplayedText As VeltaNoTextObject) As GraphicsPath
        'We check we do have a SourceObject
        If ParentListItem.SourceObject Is Nothing Then Return New GraphicsPath

        'First initializing cash
        If CashedTextsPerSourceObjects Is Nothing Then CashedTextsPerSourceObjects = New Dictionary(Of VeltaNoObject, Dictionary(Of VeltaNoTextObject, GraphicsPath))

        Dim ResultingPath As GraphicsPath
        Dim RefGraphicsPaths As Dictionary(Of VeltaNoTextObject, GraphicsPath) = Nothing

        ' Keyed by the current source object. Entries for an earlier source object stay until the
        ' next reset.
        If CashedTextsPerSourceObjects.ContainsKey(ParentListItem.SourceObject) Then
            RefGraphicsPaths = CashedTextsPerSourceObjects.Item(ParentListItem.SourceObject)
        Else
            RefGraphicsPaths = New Dictionary(Of VeltaNoTextObject, GraphicsPath)
            CashedTextsPerSourceObjects.Add(ParentListItem.SourceObject, RefGraphicsPaths)
        End If

        ' A cached path is the same instance on every call. A caller that disposes it breaks later
        ' lookups.
        If RefGraphicsPaths.ContainsKey(DisplayedText) Then
            ResultingPath = RefGraphicsPaths.Item(DisplayedText)
        Else
            'We reset cashed values for any prior drawing check
            'Our aim when checking if the text is still on screen is to build a GraphicsPath withiut actually drawing.
            'While .GeneratedGraphicsPath(True) is cashed, we may need to ask for a new graphicsPath each time .GeneratedGraphicsPath(True) is called
            DisplayedText.ResetCashedValues(False, Nothing)

            'This algorithm clones cached existing GraphicsPaths but doesn't draw. It returns a new new GraphicsPath.
            Using RefClonePath As GraphicsPath = DisplayedText.GeneratedGraphicsPath(True, False)
                ' The generated path is disposed when the Using block ends, so only the clone is
                ' kept, owned by the cache.
                ResultingPath = CType(RefClonePath.Clone, GraphicsPath)
            End Using

            RefGraphicsPaths.Add(DisplayedText, ResultingPath)
        End If

        Return ResultingPath
    End Function

End Class
