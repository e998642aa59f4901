Partial Public Class VeltaNoCloningDictionary

    ''' <summary>The copy registered under the source object's ID, as ItemByID.</summary>
    Public ReadOnly Property Item(ByVal Key As String) As VeltaNoBaseObject
        Get
            Return ItemByID(Key)
        End Get
    End Property

End Class
