''' <summary>
''' Collects the valid connection points that sit at one spot and classifies how their orthogonal
''' connections branch from it, then offers candidate orientation codes for that shape. The
''' constructor keeps only points that pass IsValid(False, False). Verify trims the list to the
''' points sharing the most common top-level graphical object. ConnectionPointsConfiguration,
''' PossibleOrientations and RelativePosition all read the current list, so their results change
''' whenever it is trimmed.
''' </summary>
Public Class VeltaNoOrientableConnectionPoints

    Public Sub New(ByVal ConnectionPointList As List(Of VeltaNoConnectionPoint))
        For Each CP As VeltaNoConnectionPoint In ConnectionPointList
            If CP.IsValid(False, False) Then
                OverlappingConnectionPoints.Add(CP)
            End If
        Next
    End Sub

    ''' <summary>
    ''' This is an all-or-nothing check: each point's top-level element index is compared with the
    ''' first point's, and one mismatch empties the whole list instead of dropping only that point.
    ''' </summary>
    Private Sub VerifyCoherence()
        'The list of overlapping connection points should contain connection points belong to the same GraphicalElement
        'This test verifies it
        Dim CurrentIndex As String = ""
        Dim Coherent As Boolean = True
        For Each CP As VeltaNoConnectionPoint In OverlappingConnectionPoints
            If CurrentIndex = "" Then
                CurrentIndex = CP.Index(CP.TopLevelParentGraphicalElement)
            Else
                If CurrentIndex <> CP.Index(CP.TopLevelParentGraphicalElement) Then
                    Coherent = False
                    Exit For
                End If
            End If
        Next
        If Coherent = False Then
            OverlappingConnectionPoints.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Values are decimal numbers whose four digits act as flags summed by
    ''' ConnectionPointsConfiguration: thousands means a branch toward larger Y, hundreds toward
    ''' smaller X, tens toward smaller Y and units toward larger X. HorizontalDown is 0111 with its
    ''' leading zero dropped.
    ''' </summary>
    Public Enum ConnectionPointsConfigurations
        None = 0  '0000   #
        VerticalRight = 1011 ' #1011
        VerticalLeft = 1110 ' #1110   
        HorizontalUp = 1101 ' #1101   
        HorizontalDown = 111 ' #0111      
        All = 1111  '1111
        CrossPoint = All
        NoData = None
        ''' <summary>
        ''' ConnectionPointsConfiguration never returns Intersection; it returns only digit sums,
        ''' All or None.
        ''' </summary>
        Intersection = -1
    End Enum
    Private _OverlappingConnectionPoints As New List(Of VeltaNoConnectionPoint)
    Public ReadOnly Property OverlappingConnectionPoints() As List(Of VeltaNoConnectionPoint)
        Get
            Return _OverlappingConnectionPoints
        End Get
    End Property
    ''' <summary>
    ''' Exactly four points return All without checking directions, and fewer than three return
    ''' None. Any exception also yields None, so the getter does not throw.
    ''' </summary>
    Public ReadOnly Property ConnectionPointsConfiguration() As ConnectionPointsConfigurations
        Get
            Try

                'Test special conditions
                If OverlappingConnectionPoints.Count = 4 Then Return ConnectionPointsConfigurations.All
                If OverlappingConnectionPoints.Count < 3 Then Return ConnectionPointsConfigurations.None

                'Configuration tests
                Dim Cder As Integer = 0
                For Each CP As VeltaNoConnectionPoint In OverlappingConnectionPoints
                    ' A single non-orthogonal connection makes the whole result None.
                    If CP.ParentConnectionObject.IsOrthogonal = False Then
                        Return ConnectionPointsConfigurations.None
                    End If
                    Dim OtherOrientedCP As VeltaNoConnectionPoint = CP.ParentConnectionObject.GetOtherConnectionPoint(CP)

                    'Orientation test
                    Select Case CP.Position(CP.TopLevelParentGraphicalElement, False, True, 0).Y = OtherOrientedCP.Position(CP.TopLevelParentGraphicalElement, False, True, 0).Y

                        Case True
                            'HorizontalConnection
                            Select Case CP.Position(CP.TopLevelParentGraphicalElement, False, True, 0).X < OtherOrientedCP.Position(CP.TopLevelParentGraphicalElement, False, True, 0).X

                                Case True
                                    Cder += 1
                                Case False
                                    Cder += 100
                            End Select
                        Case False
                            'VerticalConnection
                            Select Case CP.Position(CP.TopLevelParentGraphicalElement, False, True, 0).Y > OtherOrientedCP.Position(CP.TopLevelParentGraphicalElement, False, True, 0).Y

                                Case True
                                    Cder += 10
                                Case False
                                    Cder += 1000
                            End Select
                    End Select
                Next
                ' A sum that matches no member, such as 102 from two branches toward larger X and
                ' one toward smaller X, is cast unchanged and matches no case in
                ' PossibleOrientations.
                Return CType(Cder, ConnectionPointsConfigurations)

            Catch ESCE As Exception
                Return ConnectionPointsConfigurations.None
            End Try
        End Get
    End Property
    ''' <summary>
    ''' This throws on an empty list, since item 0 is read unchecked.
    ''' </summary>
    Public ReadOnly Property RelativePosition() As Point
        Get
            Return OverlappingConnectionPoints.Item(0).Position(OverlappingConnectionPoints.Item(0).TopLevelParentGraphicalElement, False, True, 0)
        End Get
    End Property

    ''' <summary>
    ''' Each three-branch shape gives three codes, All gives twelve, and 0 is always appended last,
    ''' so None or an unmatched value returns only {0}.
    ''' </summary>
    Public Function PossibleOrientations() As List(Of Integer)
        Dim PossibleOrientationsList As New List(Of Integer)
        Select Case ConnectionPointsConfiguration
            Case ConnectionPointsConfigurations.HorizontalDown
                PossibleOrientationsList.Add(1100)
                PossibleOrientationsList.Add(1010)
                PossibleOrientationsList.Add(110)
            Case ConnectionPointsConfigurations.HorizontalUp
                PossibleOrientationsList.Add(110000)
                PossibleOrientationsList.Add(10010)
                PossibleOrientationsList.Add(100010)
            Case ConnectionPointsConfigurations.VerticalLeft
                PossibleOrientationsList.Add(11000)
                PossibleOrientationsList.Add(10001)
                PossibleOrientationsList.Add(1001)
            Case ConnectionPointsConfigurations.VerticalRight
                PossibleOrientationsList.Add(100100)
                PossibleOrientationsList.Add(100001)
                PossibleOrientationsList.Add(101)
            Case ConnectionPointsConfigurations.All
                PossibleOrientationsList.Add(11010)
                PossibleOrientationsList.Add(1101)
                PossibleOrientationsList.Add(100110)
                PossibleOrientationsList.Add(110001)
                PossibleOrientationsList.Add(10101)
                PossibleOrientationsList.Add(101001)
                PossibleOrientationsList.Add(10110)
                PossibleOrientationsList.Add(101010)
                PossibleOrientationsList.Add(11100)
                PossibleOrientationsList.Add(101100)
                PossibleOrientationsList.Add(110100)
                PossibleOrientationsList.Add(111000)
        End Select
        PossibleOrientationsList.Add(0) 'No Orientation
        Return PossibleOrientationsList
    End Function

    Public Sub Verify()
        'Verify that the overlapping connection point collection is correct or make it correct by removing unvalid elements
        'The most represented ParentGraphicalElement is kept.

        Dim RepresentedGraphicalElements As New Dictionary(Of String, Integer)
        ' Groups are formed by the index of TopLevelParentGraphicalObject, not the
        ' TopLevelParentGraphicalElement used by the other members.
        For Each CP As VeltaNoConnectionPoint In OverlappingConnectionPoints
            If Not RepresentedGraphicalElements.ContainsKey(CP.Index(CP.TopLevelParentGraphicalObject)) Then
                RepresentedGraphicalElements.Add(CP.Index(CP.TopLevelParentGraphicalObject), 0)
            End If
            RepresentedGraphicalElements(CP.Index(CP.TopLevelParentGraphicalObject)) += 1
        Next

        'Dtermine most represented
        Dim TopGraphicalElement As String = ""
        Dim TopNumber As Integer = 0
        For Each kvp As KeyValuePair(Of String, Integer) In RepresentedGraphicalElements
            ' Because the test is strictly greater-than, a tie keeps the first group reached in
            ' dictionary order. With counts A = 2 and B = 1, A is kept.
            If kvp.Value > TopNumber Then
                TopGraphicalElement = kvp.Key
                TopNumber = kvp.Value
            End If
        Next

        'Remove every one else
        For i As Integer = OverlappingConnectionPoints.Count - 1 To 0 Step -1
            ' The loop walks backwards so that Remove does not shift points not yet visited. Each
            ' discarded point is unlinked from its OrientedConnection before it is removed from
            ' the list.
            Dim CP As VeltaNoConnectionPoint = OverlappingConnectionPoints.ToList.Item(i)
            If CP IsNot Nothing Then
                If CP.Index(CP.TopLevelParentGraphicalObject) <> TopGraphicalElement Then
                    CP.UnlinkFrom(CP.OrientedConnection, VeltaNoRelationalLink.LinkDirections.NONE, "", True)
                    OverlappingConnectionPoints.Remove(CP)
                End If
            End If
        Next

    End Sub

End Class
