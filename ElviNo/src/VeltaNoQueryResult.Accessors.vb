''' <summary>
''' Other names under which callers read and write the result text. They all go through the
''' default property ResultString.
''' </summary>
Partial Public Class VeltaNoQueryResult

    ''' <summary>
    ''' Each member here reads the formatted result text, and each setter stores the value
    ''' unformatted. Members without a flag always read with the prefix and suffix. The others pass
    ''' the caller's flag on. ResultString ignores its index when setting, so the flag given to any
    ''' setter here has no effect.
    ''' </summary>
    Public Property Result As String
        Get
            Return ResultString(True)
        End Get
        Set(ByVal NewValue As String)
            ' A stored value is formatted again when read. So text that was read with its prefix
            ' and suffix and written back gains them a second time.
            ResultString(True) = NewValue
        End Set
    End Property

    ''' <summary>
    ''' The flag defaults to True, so Value with no argument reads the same text as Result.
    ''' </summary>
    Public Property Value(Optional ByVal IncludePrefixAndSuffix As Boolean = True) As String
        Get
            Return ResultString(IncludePrefixAndSuffix)
        End Get
        Set(ByVal NewValue As String)
            ResultString(IncludePrefixAndSuffix) = NewValue
        End Set
    End Property

    Public Property ValueString(ByVal IncludePrefixAndSuffix As Boolean) As String
        Get
            Return ResultString(IncludePrefixAndSuffix)
        End Get
        Set(ByVal NewValue As String)
            ResultString(IncludePrefixAndSuffix) = NewValue
        End Set
    End Property

    Public Property Item(ByVal IncludePrefixAndSuffix As Boolean) As String
        Get
            Return ResultString(IncludePrefixAndSuffix)
        End Get
        Set(ByVal NewValue As String)
            ResultString(IncludePrefixAndSuffix) = NewValue
        End Set
    End Property

    ''' <summary>
    ''' The result as displayed: display type, format, prefix and suffix applied.
    ''' </summary>
    Public ReadOnly Property DisplayedString As String
        Get
            Return ResultString(True)
        End Get
    End Property

    Public Property SetValue(ByVal IncludePrefixAndSuffix As Boolean) As String
        Get
            Return ResultString(IncludePrefixAndSuffix)
        End Get
        Set(ByVal NewValue As String)
            ResultString(IncludePrefixAndSuffix) = NewValue
        End Set
    End Property

    ''' <summary>
    ''' Despite the name, this reads and stores the result text, exactly like ValueString.
    ''' </summary>
    Public Property RequestedType(ByVal IncludePrefixAndSuffix As Boolean) As String
        Get
            Return ResultString(IncludePrefixAndSuffix)
        End Get
        Set(ByVal NewValue As String)
            ResultString(IncludePrefixAndSuffix) = NewValue
        End Set
    End Property

    Public Property SingleResult As String
        Get
            Return ResultString(True)
        End Get
        Set(ByVal NewValue As String)
            ResultString(True) = NewValue
        End Set
    End Property

    ''' <summary>
    ''' This reads one string, like SingleResult. It does not join the objects in ResultList.
    ''' </summary>
    Public Property MultipleResults As String
        Get
            Return ResultString(True)
        End Get
        Set(ByVal NewValue As String)
            ResultString(True) = NewValue
        End Set
    End Property

End Class
