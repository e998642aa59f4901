' Represents one column of a VeltaNoListBlock. The column keeps its header text, query and width
' in settings and derives its size and horizontal position from the parent list block and its
' sibling columns. For every row of the parent, it runs its query on the row's source object,
' word-wraps the text to the column width and turns it into a GraphicsPath. Measured and derived
' values are cached in private fields and cleared together by ResetCashedValues. A change of the
' Width or Header text setting resets the whole parent block, because sibling positions and
' wrapping depend on them. The resize handle is hit-tested and drawn through the list block's
' context transforms.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms


Public Class VeltaNoListBlockColumn
    Inherits VeltaNoObject

#Region "Construction"
    Public Sub New(BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)

    End Sub

    Public Sub New(Parent As VeltaNoListBlock, Optional HeaderText As String = "", Optional IsSystem As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional ForLoad As Boolean = False)
        MyBase.New(Parent, IsSystem, [ReadOnly])
        ' Header text is only written when base construction succeeded, because it is stored
        ' through the settings.
        If Me.CreationError Then Exit Sub

        Me.HeaderText = HeaderText

    End Sub

#End Region

    Protected Overrides Sub DefineSystemSettings()
        Me.AddSetting("Header text", VeltaNoSetting.Types.Text)   'Text to be displayed in the header row
        Me.AddSetting("Query", VeltaNoSetting.Types.Text)   'Query used to determine data to be displayed in the column
        Me.AddSetting("Width", VeltaNoSetting.Types.Measurement)   'Width of this column
    End Sub

    Private _CashedHeaderText As String
    Public Property HeaderText As String
        Get
            Try
                ' A failed read returns "" without caching it, so the next read tries the setting
                ' again.
                If Me._CashedHeaderText Is Nothing Then Me._CashedHeaderText = Me.GetSettingByName("Header text")(True)
            Catch ex As Exception
                Return ""
            End Try
            Return Me._CashedHeaderText
        End Get
        Set(value As String)
            Me.GetSettingByName("Header text")(True) = value
            ' Clearing the cache after writing makes the next read come from the setting's stored
            ' value.
            Me._CashedHeaderText = Nothing

        End Set
    End Property

    Private _CashedQuery As String
    Public Property Query As String
        Get
            ' Cached until the setter or ResetCashedValues clears it.
            If Me._CashedQuery Is Nothing Then Me._CashedQuery = Me.GetSettingByName("Query")(True)
            Return Me._CashedQuery
        End Get
        Set(value As String)
            Me.GetSettingByName("Query")(True) = value
            Me._CashedQuery = Nothing

        End Set
    End Property

    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return Me.HeaderText
        End Get
    End Property

    Public ReadOnly Property ParentListBlock As VeltaNoListBlock
        Get
            ' Nothing when the parent is not a VeltaNoListBlock; Width treats that case as a zero
            ' minimum width.
            Return TryCast(Me.Parent, VeltaNoListBlock)
        End Get
    End Property

    Private _CashedWidthSetting As VeltaNoSetting
    Private _CashedWidth As Integer
    Public Property Width As Integer
        Get

            ' _CashedWidthSetting doubles as the valid flag for _CashedWidth: while it is Nothing,
            ' the width is recomputed on every read.
            If Me._CashedWidthSetting Is Nothing Then

                Dim TextWidth As Integer = 0
                If Me.ParentListBlock Is Nothing Then
                    TextWidth = 0
                Else
                    ' The measured header text width plus 400 is a floor for the column width,
                    ' e.g. a header measuring 250 gives a floor of 650.
                    TextWidth = TextRenderer.MeasureText(Me.HeaderText, Me.ParentListBlock.HeaderFont).Width + 400
                End If

                Me._CashedWidthSetting = Me.GetSettingByName("Width")
                Try
                    ' A stored width that is not a number counts as 0, so the floor applies.
                    Me._CashedWidth = CType(Me._CashedWidthSetting(True), Integer)
                Catch ex As Exception
                    Me._CashedWidth = 0
                End Try

                ' Example: a stored "300" with a 650 floor gives 650, and a stored "900" gives
                ' 900. The setting itself keeps the unraised value.
                If Me._CashedWidth < TextWidth Then Me._CashedWidth = TextWidth
            End If

            Return Me._CashedWidth
        End Get
        Set(value As Integer)
            ' Writes the width as text, then drops the cached setting so the next read recomputes
            ' it, still raised to the header floor.
            Me._CashedWidthSetting = Me.GetSettingByName("Width")
            If Me._CashedWidthSetting Is Nothing = False Then
                Me._CashedWidthSetting(True) = value.ToString
                Me._CashedWidthSetting = Nothing

            End If
        End Set
    End Property

    Private _CashedHeaderHeight As Integer = -1
    Public ReadOnly Property HeaderHeight As Integer
        Get
            If Me._CashedHeaderHeight < 0 Then
                ' -1 marks the value as not yet measured; the height is the measured header text
                ' height plus 100.
                Me._CashedHeaderHeight = TextRenderer.MeasureText(Me.HeaderText, Me.ParentListBlock.HeaderFont).Height + 100
            End If
            Return Me._CashedHeaderHeight
        End Get
    End Property

    Private _CashedHeight As Integer = -1
    Public ReadOnly Property Height As Integer
        Get

            If Me._CashedHeight < 0 Then
                ' The total column height is the header height plus each row's height, e.g. a 120
                ' header and three rows of 200 give 720.
                Me._CashedHeight = Me.HeaderHeight
                For Each Row In Me.ParentListBlock.Rows
                    Me._CashedHeight += Row.Height
                Next
            End If

            Return Me._CashedHeight
        End Get
    End Property

    Private _CashedTextValues As Dictionary(Of VeltaNoListBlockRow, String)
    Private _CashedTextValuesGraphicsPaths As Dictionary(Of VeltaNoListBlockRow, GraphicsPath)
    Public ReadOnly Property TextValuesGraphicsPaths As Dictionary(Of VeltaNoListBlockRow, GraphicsPath)
        Get

            If Me._CashedTextValuesGraphicsPaths Is Nothing Then
                ' Both dictionaries are filled in the same pass over the parent's rows, so their
                ' keys match; a row listed twice would make Dictionary.Add throw.
                Me._CashedTextValues = New Dictionary(Of VeltaNoListBlockRow, String)
                Me._CashedTextValuesGraphicsPaths = New Dictionary(Of VeltaNoListBlockRow, GraphicsPath)
                For Each Row In Me.ParentListBlock.Rows
                    Dim CurrentValue As String = ""
                    ' GetTextValueGraphicsPath returns the path and passes the wrapped text back
                    ' through CurrentValue.
                    Me._CashedTextValuesGraphicsPaths.Add(Row, Me.GetTextValueGraphicsPath(Row, CurrentValue))
                    Me._CashedTextValues.Add(Row, CurrentValue)
                Next
            End If
            Return Me._CashedTextValuesGraphicsPaths
        End Get
    End Property

    Public ReadOnly Property TextValues As Dictionary(Of VeltaNoListBlockRow, String)
        Get
            ' ResetCashedValues drops only the path dictionary, so both fields are checked and
            ' reading the path property rebuilds the text values as a side effect.
            If (Me._CashedTextValues Is Nothing) OrElse (Me._CashedTextValuesGraphicsPaths Is Nothing) Then Dim value = Me.TextValuesGraphicsPaths
            Return Me._CashedTextValues
        End Get
    End Property

    Private _ResizeHandle As VeltaNoListBlockColumnResizeHandle
    Public ReadOnly Property ResizeHandle As VeltaNoListBlockColumnResizeHandle
        Get
            ' Created on first access; ResetCashedValues calls this too, so a reset creates the
            ' handle if none exists yet.
            If Me._ResizeHandle Is Nothing Then _ResizeHandle = New VeltaNoListBlockColumnResizeHandle(Me)
            Return Me._ResizeHandle
        End Get
    End Property

    Public Shared ResizeCursor As Cursor

    Private _RightCashed As Boolean = False
    Private _CashedRight As Integer

    Public ReadOnly Property Right As Integer
        Get
            ' Right is cumulative over the columns to the left. The first column's Right is its
            ' own width, and each later column adds its width to the previous column's Right,
            ' recursing back to the first. Widths of 500, 700 and 300 give 500, 1200 and 1500.
            If Me._RightCashed = False Then
                Try

                    Dim CurrentIndex As Integer = Me.ParentListBlock.Columns.List.IndexOf(Me)
                    If CurrentIndex = 0 Then
                        Me._CashedRight = Me.Width
                    Else
                        Dim PreviousColumn As VeltaNoListBlockColumn = CType(Me.ParentListBlock.Columns.List(CurrentIndex - 1), VeltaNoListBlockColumn)
                        Me._CashedRight = PreviousColumn.Right + Me.Width
                    End If
                    Me._RightCashed = True
                Catch ex As Exception
                    Me._CashedRight = 0
                End Try
            End If
            Return Me._CashedRight
        End Get
    End Property

    Public ReadOnly Property Left As Integer
        Get
            ' Example: the middle column above has Right 1200 and Width 700, so Left is 500.
            Return Me.Right - Me.Width
        End Get
    End Property

#Region "Cash handling"

    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' When the base reset returns False, none of this column's caches are cleared.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then Return False

        Me._CashedHeaderText = Nothing
        Me._CashedQuery = Nothing
        ' Dropping the cached setting is what forces Width to recompute; _CashedWidth itself is
        ' simply overwritten on the next read.
        Me._CashedWidthSetting = Nothing
        Me._CashedHeaderHeight = -1
        Me._CashedHeight = -1

        If Me._CashedTextValuesGraphicsPaths Is Nothing = False Then
            ' Each GraphicsPath is disposed before the dictionary is dropped, because the paths
            ' hold GDI+ resources.
            For Each Path In Me._CashedTextValuesGraphicsPaths
                Path.Value.Dispose()
            Next
            Me._CashedTextValuesGraphicsPaths.Clear()
            Me._CashedTextValuesGraphicsPaths = Nothing
        End If

        ' Clearing only the flag is enough, because Right recomputes and overwrites _CashedRight.
        Me._RightCashed = False

        Me.ResizeHandle.ResetCashedValues()

        Return True
    End Function

#End Region

    Private Function GetTextValueGraphicsPath(ByVal SourceRow As VeltaNoListBlockRow, ByRef ResultString As String) As GraphicsPath

        Dim TextValueGraphicsPath As New GraphicsPath

        ' Every early exit returns an empty path rather than Nothing and leaves ResultString
        ' unchanged, so callers can always store and draw the result.
        If Me.Query Is Nothing Then Return TextValueGraphicsPath
        If SourceRow Is Nothing Then Return TextValueGraphicsPath
        If SourceRow.SourceObject Is Nothing Then Return TextValueGraphicsPath

        Dim QueryResult As VeltaNoQueryResult = VeltaNoQueryResult.GetBlankQueryResult
        ' The query runs on the row's source object with a fresh blank result, which is removed
        ' once its value has been read.
        QueryResult = SourceRow.SourceObject.ExecuteQuery(Me.Query, QueryResult)
        Dim ResultValue As String = QueryResult(True)
        QueryResult.Remove()
        If ResultValue = "" Then Return TextValueGraphicsPath

        ' The cstNoSuchQueryError marker is stripped from the value, so an unknown query leaves
        ' only the remaining text, or nothing.
        ResultValue = ResultValue.Replace(cstNoSuchQueryError, "")

        ResultString = Me.GetWordWrappedValue(ResultValue)
        ' The wrapped text is laid out at the origin with the parent's font, style, size and
        ' string format.
        TextValueGraphicsPath.AddString(ResultString, Me.ParentListBlock.Font, CType(Me.ParentListBlock.FontStyle, Integer), Me.ParentListBlock.FontSize, New Point(0, 0), Me.ParentListBlock.StringFormat)

        Return TextValueGraphicsPath

    End Function

    Private Function GetWordWrappedValue(ByVal TextValue As String) As String
        Dim ResultString As String = TextValue
        'breaks the text in individual words
        Dim Words As String() = Split(ResultString, " ")
        ResultString = ""
        Dim CurrentValue As String = ""
        Dim WhiteSpacePrinted As Boolean = False
        For Each Word In Words
            If CurrentValue = "" Then
                'initialize the current wordwrapped segment
                CurrentValue = Word
            Else
                Dim NewValue As String = CurrentValue & " " & Word
                ' Wrapping is greedy against the column width minus 200. With width 1000 the limit
                ' is 800; if "alpha beta" measures 700 and "alpha beta gamma" measures 950, the
                ' result is "alpha beta" and "gamma" on two lines. A single word wider than the
                ' limit stays whole on its own line.
                If Me.GetStringWidth(NewValue) <= (Me.Width - 200) Then
                    'The new value is small enough to fit on the same row
                    CurrentValue = NewValue
                Else
                    'The new value is too long and should be printed on the next line
                    If ResultString <> "" Then ResultString &= vbCrLf
                    ResultString &= CurrentValue
                    CurrentValue = Word
                End If
            End If
        Next
        ' Flushes the last segment, which the loop never appends itself.
        If CurrentValue <> "" Then
            If ResultString <> "" Then ResultString &= vbCrLf
            ResultString &= CurrentValue
        End If

        Return ResultString
    End Function

    Private Function GetStringWidth(ByVal StringValue As String) As Integer

        Using DisplayFont As New Font(Me.ParentListBlock.Font, Me.ParentListBlock.FontSize)

            Using TextValueGraphicsPath = New GraphicsPath
                ' Measures with the same AddString call used for drawing, so wrapping decisions
                ' follow the rendered glyph bounds; the width also adds a contour offset on each
                ' side.
                TextValueGraphicsPath.AddString(StringValue, Me.ParentListBlock.Font, CType(Me.ParentListBlock.FontStyle, Integer), Me.ParentListBlock.FontSize, New Point(0, 0), Me.ParentListBlock.StringFormat)
                Return CInt(TextValueGraphicsPath.GetBounds.Width + 2 * VeltaNoTextObject.ContourOffSet)
            End Using
        End Using
    End Function

    Public Function IsMouseOverResizeHandle(ByVal GraphicalContext As VeltaNoDictionary, ByVal ScaledMousePosition As Point) As Boolean
        ' Only the first context entry is used; if it is not a graphical element, the mouse never
        ' counts as over the handle.
        Dim ActiveGraphicalElement As VeltaNoGraphicalElement = TryCast(GraphicalContext.List(0), VeltaNoGraphicalElement)
        If ActiveGraphicalElement Is Nothing Then Return False

        Dim Result As Boolean = False
        Using ResizeHandleGraphicsPath As New GraphicsPath
            ResizeHandleGraphicsPath.AddRectangle(Me.ResizeHandle.DisplayedArea)
            Dim SourceAngle As Integer = Me.ParentListBlock.GetContextAngle(GraphicalContext)
            Dim SourcePosition As Point = Me.ParentListBlock.GetContextPosition(GraphicalContext)
            Dim ConsolidatedScale As Single
            Me.ParentListBlock.GetScaleFactors(GraphicalContext, 1.0F, ConsolidatedScale)

            ' The handle rectangle goes through the same angle, position and scale transform as
            ' the list block, so the hit test runs against the transformed outline.
            Dim CurrentPath As GraphicsPath = Me.ParentListBlock.GetScaledAndTranslatedPath(ResizeHandleGraphicsPath, ConsolidatedScale, 1, SourceAngle, SourcePosition)
            If CurrentPath.IsVisible(ScaledMousePosition) Then Result = True

        End Using
        Return Result
    End Function

    Public Function GetColumnRectangle() As Rectangle
        Dim Result As New Rectangle
        ' The width includes the global ListBlockColumnMouseDelta.X divided by the block's Scale,
        ' e.g. width 800, delta 100 and scale 0.5 give 1000; a result below 0 becomes 1.
        Result.Width = Me.Width + CType(VeltaNoGlobalStuff.ListBlockColumnMouseDelta.X / Me.ParentListBlock.Scale, Integer)
        If Result.Width < 0 Then Result.Width = 1
        Result.Height = Me.Height
        Result.X = Me.Left
        ' The rectangle starts at Left, and its Y runs from -Height up to 0.
        Result.Y = -Me.Height
        Return Result
    End Function

    Public Sub DrawColumnResizeHandle(ByVal Context As VeltaNoDictionary, ByVal GraphicalDisplayGraphics As Graphics,
                                  ByVal ZoomRatio As Single, ByVal BackColor As Color, ByVal ForActiveView As Boolean, Optional ByVal DrawingAreaOffSet As Point = Nothing,
                                  Optional ByVal DrawParentGrouping As Boolean = True, Optional ByVal DrawConstructionPoints As Boolean = True,
                                  Optional ByVal ConsiderScale As Boolean = True,
                                  Optional ByVal SourceAngle As Integer = 0, Optional ByVal SourceScale As Single = 1,
                                  Optional ByVal SourcePosition As Point = Nothing, Optional ByVal MarginOffSet As Point = Nothing)


        Dim ActiveGraphicalElement As VeltaNoGraphicalElement = CType(Context.List.Item(0), VeltaNoGraphicalElement)
        GraphicalDisplayGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Works on a clone, so the shared ResizerPath is never passed to the transform calls.
        Dim SourceGraphicsPath As GraphicsPath = CType(VeltaNoListBlockColumnResizeHandle.ResizerPath.Clone, GraphicsPath)

        Dim CurrentAngle As Integer = Me.ParentListBlock.GetContextAngle(Context)
        Dim CurrentPosition As Point = Me.ParentListBlock.GetContextPosition(Context)
        CurrentPosition.Offset(SourcePosition)
        Dim CurrentConsolidatedScale As Single = Me.ParentListBlock.GetContextScale(Context)
        Dim CurrentDetailScale As Single = CurrentConsolidatedScale * ZoomRatio

        ' Shifts the position by Right horizontally and by minus the header height vertically,
        ' both in consolidated scale; e.g. Right 1200 at scale 0.5 moves it 600 across.
        CurrentPosition.Offset(CType(Me.Right * CurrentConsolidatedScale, Integer), CType(-Me.HeaderHeight * CurrentConsolidatedScale, Integer))

        ' The drawing area offset is divided by ZoomRatio before it is handed to the transform.
        Dim CurrentDrawingAreaOffSet As New Point(CType(DrawingAreaOffSet.X / ZoomRatio, Integer), CType(DrawingAreaOffSet.Y / ZoomRatio, Integer))
        Dim CurrentPath As GraphicsPath = Me.ParentListBlock.GetScaledAndTranslatedPath(SourceGraphicsPath, CurrentDetailScale, ZoomRatio, CurrentAngle, CurrentPosition, CurrentDrawingAreaOffSet)
        CurrentPath = Me.ParentListBlock.GetPathOffSetted(CurrentPath, ZoomRatio * ActiveGraphicalElement.Scale, MarginOffSet)

        GraphicalDisplayGraphics.DrawPath(Me.ParentListBlock.ContourPen(ZoomRatio), CurrentPath)

        CurrentPath.Dispose()

    End Sub

    Public Overrides Sub ResetAfterUndo(ByRef ResetObjectsSoFar As System.Collections.Generic.HashSet(Of String), Optional ByRef ProcessedObjects As VeltaNoDictionary = Nothing)
        MyBase.ResetAfterUndo(ResetObjectsSoFar, ProcessedObjects)

        ' Undo resets are passed up to the parent list block, so the block is reset along with the
        ' column.
        If Me.ParentListBlock Is Nothing = False Then Me.ParentListBlock.ResetAfterUndo(ResetObjectsSoFar, ProcessedObjects)

    End Sub

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As IVeltaNoValueHolder = Nothing)

        If ValueHolder Is Nothing = False Then
            ' Names are compared upper-cased, so "Header Text" matches the "Header text" setting.
            ' Either change resets the parent block and its children, because sibling positions
            ' and wrapped text depend on column width and header size.
            Select Case ValueHolder.Name.ToUpper
                Case "Width".ToUpper
                    Me.ParentListBlock.ResetCashedValues(True)
                Case "Header Text".ToUpper
                    Me.ParentListBlock.ResetCashedValues(True)
            End Select

        End If

        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)

    End Sub


End Class
