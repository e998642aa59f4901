''' <summary>
''' Captures the values used to order a connection: the index of its top-level graphical element in
''' a given list, stored as a string, and its most top-left point, with FinalIndex left for the
''' caller to set.
''' </summary>
Public Class VeltaNoConnectionSortingIndex

    ''' <summary>
    ''' Throws when the connection has no top-level element or that element is not in
    ''' TopLevelGraphicalElements, checked by ID. For example, an element third in the list gives
    ''' PageIndex "2".
    ''' </summary>
    Public Sub New(ByVal Connection As VeltaNoConnection, ByVal TopLevelGraphicalElements As VeltaNoDictionary)
        Dim RootGraphicalElement As VeltaNoGraphicalElement = Connection.TopLevelParentGraphicalElement
        If RootGraphicalElement Is Nothing Then Throw New Exception("VeltaNoConnectionSortingIndex.New: Connection does not have a top level graphical element.")
        If Not TopLevelGraphicalElements.ContainsKey(Connection.TopLevelParentGraphicalElement.ID) Then Throw New Exception("VeltaNoConnectionSortingIndex.New: Connection's top level graphical element not contained in list of top level graphical elements.")
        _CurrentConnection = Connection
        _PageIndex = TopLevelGraphicalElements.List.IndexOf(CurrentConnection.TopLevelParentGraphicalElement).ToString
        _TopLeftPosition = Connection.MostTopLeftPoint
    End Sub

    Private _CurrentConnection As VeltaNoConnection

    Public ReadOnly Property CurrentConnection() As VeltaNoConnection
        Get
            Return _CurrentConnection
        End Get
    End Property

    Private _PageIndex As String = ""

    Public Property PageIndex() As String
        Get
            Return _PageIndex
        End Get
        Set(ByVal Value As String)
            _PageIndex = Value
        End Set
    End Property

    Private _RootGraphicalElement As VeltaNoGraphicalElement

    Public ReadOnly Property RootGraphicalElement() As VeltaNoGraphicalElement
        Get
            Return _RootGraphicalElement
        End Get
    End Property

    Private _TopLeftPosition As VeltaNoConstructionPoint

    Public ReadOnly Property TopLeftPosition() As VeltaNoConstructionPoint
        Get
            Return _TopLeftPosition
        End Get
    End Property

    ''' <summary>
    ''' Empty until assigned through FinalIndex; nothing in this class computes it.
    ''' </summary>
    Private _FinalIndex As String = ""

    Public Property FinalIndex() As String
        Get
            Return _FinalIndex
        End Get
        Set(ByVal Value As String)
            _FinalIndex = Value
        End Set
    End Property


End Class
