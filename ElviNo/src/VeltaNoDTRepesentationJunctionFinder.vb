''' <summary>
''' Keeps a running integer score per junction and remembers the highest-scoring one. Each call adds
''' IncrementValue to that junction's total, starting the total at the increment. Only a positive
''' increment can change MostProbableJunction, so zero or negative increments never move the leader,
''' even when they lower the leader's own total.
''' </summary>
Public Class VeltaNoDTRepesentationJunctionFinder
    Private ReadOnly Property JunctionsIndexes As New Dictionary(Of VeltaNoTerminalJunction, Integer)
    Public ReadOnly Property MostProbableJunction As VeltaNoTerminalJunction = Nothing

    Public Sub SetIndexForJunction(ByVal CurrentJunction As VeltaNoTerminalJunction, ByVal IncrementValue As Integer)
        If CurrentJunction Is Nothing Then Exit Sub

        Try
            If Not JunctionsIndexes.ContainsKey(CurrentJunction) Then
                JunctionsIndexes.Add(CurrentJunction, IncrementValue)
            Else
                JunctionsIndexes(CurrentJunction) += IncrementValue
            End If
            If IncrementValue > 0 Then
                If MostProbableJunction Is Nothing Then
                    _MostProbableJunction = CurrentJunction
                Else
                    ' The total must strictly exceed the leader's. If A holds 3 and B reaches 3, A
                    ' stays; B at 4 takes over.
                    If JunctionsIndexes.Item(CurrentJunction) > JunctionsIndexes.Item(MostProbableJunction) Then _
                    _MostProbableJunction = CurrentJunction
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
