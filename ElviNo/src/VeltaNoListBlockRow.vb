''' <summary>
''' Ties a row to its parent list block and one source object, and works out the row's height once
''' from the tallest text value the block reports.
''' </summary>
Public Class VeltaNoListBlockRow

    Public Sub New(ByVal ParentListBlock As VeltaNoListBlock, ByVal SourceObject As VeltaNoObject)
        _ParentListBlock = ParentListBlock
        _SourceObject = SourceObject
    End Sub


    Private _ParentListBlock As VeltaNoListBlock
    Public ReadOnly Property ParentListBlock() As VeltaNoListBlock
        Get
            Return _ParentListBlock
        End Get
    End Property

    Private _SourceObject As VeltaNoObject
    Public ReadOnly Property SourceObject() As VeltaNoObject
        Get
            Return _SourceObject
        End Get
    End Property


    ''' <summary>
    ''' Minus one marks the height as not yet computed, and this class never clears it once it is
    ''' set.
    ''' </summary>
    Private _CashedHeight As Integer = -1
    Public ReadOnly Property Height() As Integer
        Get
            If _CashedHeight < 0 Then
                ' For example, a tallest text of 350 gives a cached height of 550 once the 200 gap
                ' is added.
                _CashedHeight = ParentListBlock.GetTallestTextValue(Me)

                'A Length between Rows is kept
                _CashedHeight += 200
            End If
            Return _CashedHeight
        End Get
    End Property

End Class
