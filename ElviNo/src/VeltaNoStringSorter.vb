''' <summary>
''' Orders strings naturally by splitting each one into alternating runs of digits and non-digits,
''' storing it along a tree of sorter nodes with one level per run. Add starts at the root: SetKey
''' cuts the next run, and AddToKeySort routes the string to a child keyed by that run, numerically
''' for digit runs and by SortedList's default string order otherwise. GetSortedList walks the tree
''' and lists, at each node, the strings that end there, then the numeric children in ascending
''' order, then the alphabetical ones. For example, A10, A9 and A come out as A, A9, A10.
''' </summary>
Public Class VeltaNoStringSorter

    Private _EndStrings As New List(Of String)

    ''' <summary>
    ''' Set by each SetKey call and read by the AddToKeySort call that follows it, so one node can
    ''' hold both numeric and alphabetical children.
    ''' </summary>
    Private _KeyType As KeyTypes = KeyTypes.None

    Private _NumericalKeySort As New SortedList(Of Integer, ElviNo.VeltaNoStringSorter)

    Private _AlphabeticalKeySort As New SortedList(Of String, ElviNo.VeltaNoStringSorter)

    Private Enum KeyTypes
        None
        Numerical
        Alphabetical
    End Enum

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates a child node; the full string is carried along unchanged while only the remainder is
    ''' split further.
    ''' </summary>
    Public Sub New(ByVal InitialValue As String,
                   ByVal Remainder As String)

        SetKey(Remainder, InitialValue)

    End Sub

    Function GetSortedList() As List(Of String)

        Dim ReturnList As New List(Of String)
        ReturnList.AddRange(EndStrings)
        For Each CurrentKey As KeyValuePair(Of Integer, ElviNo.VeltaNoStringSorter) In NumericalKeySort
            ReturnList.AddRange(CurrentKey.Value.GetSortedList)
        Next
        For Each CurrentKey As KeyValuePair(Of String, ElviNo.VeltaNoStringSorter) In AlphabeticalKeySort
            ReturnList.AddRange(CurrentKey.Value.GetSortedList)
        Next
        Return ReturnList
    End Function

    Private ReadOnly Property EndStrings As List(Of System.String)
        Get
            Return _EndStrings
        End Get
    End Property

    Private Property KeyType As KeyTypes
        Get
            Return _KeyType
        End Get
        Set(ByVal value As KeyTypes)
            _KeyType = value
        End Set
    End Property

    Private ReadOnly Property NumericalKeySort As SortedList(Of Integer, ElviNo.VeltaNoStringSorter)
        Get
            Return _NumericalKeySort
        End Get
    End Property

    Private ReadOnly Property AlphabeticalKeySort As SortedList(Of String, ElviNo.VeltaNoStringSorter)
        Get
            Return _AlphabeticalKeySort
        End Get
    End Property

    Sub Add(ByVal SourceString As String)
        SetKey(SourceString, SourceString)
    End Sub

    Private Sub SetKey(ByVal RemainderString As String,
                       ByVal InitialString As String)

        Dim CurrentChar As Char
        Dim CurrentKey As String
        Dim CurrentRemainder As String


        ' A fully consumed string ends at this node; the Contains check makes a repeated Add list
        ' the string only once.
        If RemainderString.Length = 0 Then
            If EndStrings.Contains(InitialString) = False Then
                EndStrings.Add(InitialString)
            End If
            Exit Sub
        End If

        CurrentChar = RemainderString.Substring(0, 1)

        Select Case Char.IsDigit(CurrentChar)
            Case True
                KeyType = KeyTypes.Numerical
            Case Else
                KeyType = KeyTypes.Alphabetical
        End Select

        Dim CharCount As Integer = 0

        CurrentKey = ""

        Do

            CurrentChar = RemainderString.Substring(CharCount, 1)

            Select Case KeyType
                Case KeyTypes.Numerical
                    If Char.IsDigit(CurrentChar) Then
                        CurrentKey += CurrentChar
                    Else
                        Exit Do
                    End If
                Case Else

                    If Char.IsDigit(CurrentChar) = False Then
                        CurrentKey += CurrentChar
                    Else
                        Exit Do
                    End If

            End Select

            CharCount += 1

            ' Accept a maximum of 7 digits to form number
            If KeyType = KeyTypes.Numerical And CharCount = 7 Then
                Exit Do
            End If

            If CharCount = RemainderString.Length Then
                Exit Do
            End If

        Loop

        If CurrentKey = "" Then
            EndStrings.Add(InitialString)
            Exit Sub
        End If

        ' The rest after the run goes to the child; for AB12 with key AB, the remainder is 12.
        CurrentRemainder = RemainderString.Substring(CurrentKey.Length, RemainderString.Length - CurrentKey.Length)

        AddToKeySort(CurrentKey, CurrentRemainder, InitialString)

    End Sub

    Private Sub AddToKeySort(ByVal CurrentKey As String,
                             ByVal ReminderString As String,
                             ByVal initialString As String)

        Select Case KeyType

            Case KeyTypes.Alphabetical

                Dim StringSorter As ElviNo.VeltaNoStringSorter = Nothing
                If AlphabeticalKeySort.ContainsKey(CurrentKey) Then
                    StringSorter = AlphabeticalKeySort(CurrentKey)
                    StringSorter.SetKey(ReminderString, initialString)
                Else
                    AlphabeticalKeySort.Add(CurrentKey, New ElviNo.VeltaNoStringSorter(initialString, ReminderString))
                End If

            Case Else

                ' Leading zeros are lost here, so A007 and A7 share the child for 7; both end
                ' there and are listed in the order they were added.
                Dim NumericalKey As Integer = CInt(CurrentKey)
                Dim StringSorter As ElviNo.VeltaNoStringSorter = Nothing
                If NumericalKeySort.ContainsKey(NumericalKey) Then
                    StringSorter = NumericalKeySort(NumericalKey)
                    StringSorter.SetKey(ReminderString, initialString)
                Else
                    NumericalKeySort.Add(NumericalKey, New ElviNo.VeltaNoStringSorter(initialString, ReminderString))
                End If

        End Select


    End Sub


End Class
