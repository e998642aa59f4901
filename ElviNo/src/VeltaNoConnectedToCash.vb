''' <summary>
''' Caches, per terminal strip side, a list of VeltaNoObject results and a string whose items are
''' joined by cstReturnStringSeparator, so both can be read back later without recomputing. The two
''' caches are independent dictionaries keyed by side; setters replace any earlier value, getters
''' fall back to empty results, and Clear resets both.
''' </summary>
Public Class VeltaNoConnectedToCash

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Item delimiter inside stored strings; GetFormatedReturnString swaps it for the caller's
    ''' separator.
    ''' </summary>
    Public Const cstReturnStringSeparator As String = "|"

    Private _ReturnStrings As New Dictionary(Of VeltaNoTerminalStrip.Sides, String)
    Private _ReturnLists As New Dictionary(Of VeltaNoTerminalStrip.Sides, List(Of VeltaNoObject))


    Private ReadOnly Property ReturnStrings() As Dictionary(Of VeltaNoTerminalStrip.Sides, String)
        Get
            Return _ReturnStrings
        End Get
    End Property

    Private ReadOnly Property ReturnLists() As Dictionary(Of VeltaNoTerminalStrip.Sides, List(Of VeltaNoObject))
        Get
            Return _ReturnLists
        End Get
    End Property

    Public Function AreSideReturnValuesCashed(ByVal Side As VeltaNoTerminalStrip.Sides) As Boolean
        ' Only the list cache is checked, so a side that has just a string stored reports False.
        Return ReturnLists.ContainsKey(Side)
    End Function

    Public Sub SetReturnList(ByVal Side As VeltaNoTerminalStrip.Sides, ByVal SourceList As List(Of VeltaNoObject))
        ' Removing first lets a repeat call overwrite, since Dictionary.Add throws on an existing
        ' key.
        If ReturnLists.ContainsKey(Side) Then ReturnLists.Remove(Side)
        ReturnLists.Add(Side, SourceList)
    End Sub

    Public Sub SetReturnString(ByVal Side As VeltaNoTerminalStrip.Sides, ByVal SourceString As String)
        If ReturnStrings.ContainsKey(Side) Then ReturnStrings.Remove(Side)
        ReturnStrings.Add(Side, SourceString)
    End Sub

    Public Function GetFormatedReturnString(ByVal Side As VeltaNoTerminalStrip.Sides, Optional ByVal Separator As String = vbCrLf) As String
        GetFormatedReturnString = ""
        If ReturnStrings.ContainsKey(Side) Then GetFormatedReturnString = ReturnStrings(Side)
        ' For stored "A|B" and the default separator the result is "A", CrLf, "B"; a side with no
        ' string gives "".
        Return GetFormatedReturnString.Replace(cstReturnStringSeparator, Separator)
    End Function

    Public Function GetCashedReturnList(ByVal Side As VeltaNoTerminalStrip.Sides) As List(Of VeltaNoObject)
        ' An uncached side gets a new empty list, never Nothing; a cached side returns the stored
        ' list object itself, so edits to it change the cache.
        GetCashedReturnList = New List(Of VeltaNoObject)
        If ReturnLists.ContainsKey(Side) Then GetCashedReturnList = ReturnLists(Side)
    End Function

    Public Sub Clear()
        ReturnLists.Clear()
        ReturnStrings.Clear()
    End Sub
End Class
