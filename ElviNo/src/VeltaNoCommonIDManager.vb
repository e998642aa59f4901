''' <summary>
''' Hands out one common ID per source ID. The first request for a source ID generates a new ID via
''' VeltaNoBaseObject.GenerateSubID and stores it, and every later request with the same source ID
''' on this instance returns that stored value.
''' </summary>
Public Class VeltaNoCommonIDManager
    Public Sub New()

    End Sub

    Private _ExistingCommonIDs As New Dictionary(Of String, String)

    Private ReadOnly Property ExistingCommonIDs() As Dictionary(Of String, String)
        Get
            Return _ExistingCommonIDs
        End Get
    End Property

    Public Function GetCorrespondingCommonID(ByVal SourceID As String) As String
        GetCorrespondingCommonID = ""
        If ExistingCommonIDs.ContainsKey(SourceID) Then
            GetCorrespondingCommonID = ExistingCommonIDs(SourceID)
        Else
            GetCorrespondingCommonID = VeltaNoBaseObject.GenerateSubID
            ExistingCommonIDs.Add(SourceID, GetCorrespondingCommonID)
        End If
    End Function
End Class
