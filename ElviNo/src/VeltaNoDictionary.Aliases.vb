Partial Public Class VeltaNoDictionary

    ''' <summary>The object stored under Key (Nothing when the key is absent), as Item(Key).</summary>
    Public ReadOnly Property ItemByKey(ByVal Key As String) As VeltaNoBaseObject
        Get
            Return Item(Key)
        End Get
    End Property

End Class
