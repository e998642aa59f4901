''' <summary>
''' Holds an importer column's index, kept as a string, together with its name; both are fixed at
''' construction.
''' </summary>
Public Class VeltaNoStoredIOImporterColumnIndex

    Private _ColumnIndex As String = ""

    Private _ColumnName As String = ""

    Public Sub New(ByVal ColumnIndex As String,
                   ByVal ColumnName As String)
        _ColumnIndex = ColumnIndex
        _ColumnName = ColumnName
    End Sub

    Public ReadOnly Property ColumnIndex As String
        Get
            Return _ColumnIndex
        End Get
    End Property

    Public ReadOnly Property ColumnName As String
        Get
            Return _ColumnName
        End Get
    End Property

    ''' <summary>
    ''' Only space characters are removed; other whitespace stays.
    ''' </summary>
    Public ReadOnly Property CleanColumnName As String
        Get
            Return ColumnName.Replace(" ", "")
        End Get
    End Property


End Class
