' Holds a hidden text object with two integer settings, the row top and bottom offsets, kept as
' class property values. Each getter fetches its property definition once and caches the converted
' value. Each setter writes the new value as a string and clears the cached definition, so the
' next read reloads it. ResetCashedValues and UpdateCashedProperty clear those caches when asked,
' and the latter also resets graphical caches.
Option Explicit On
Option Strict On
Option Infer Off

Public Class VeltaNoTitleBlockCoordinatesSettings
    Inherits VeltaNoTextObject

    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' Gives the object a construction point at 0,0 and records it as the session's last created
    ''' object.
    ''' </summary>
    Sub New(ByVal ParentObject As VeltaNoObject, Optional ByVal Name As String = "", Optional ByVal ClassName As String = "Text template")
        MyBase.New(ParentObject, ClassName)
        _InCreation = False

        If Name <> "" Then
            Me.Name(True) = Name

        End If
        ' When Name is empty, Value takes whatever name the base constructor assigned.
        Me.Value(True) = Me.Name(True)


        Dim Point As New VeltaNoConstructionPoint(Me, "Construction Point", 0, 0, False, False, False)
        VeltaNoGlobalStuff.Session.LastCreatedObject = Me
    End Sub

    ''' <summary>
    ''' A Nothing definition marks _CashedRowTopOffSet as stale; the next read reloads both.
    ''' </summary>
    Private _CashedRowTopOffSetPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedRowTopOffSet As Integer
    Public Property RowTopOffSet As Integer
        Get
            If _CashedRowTopOffSetPropertyDefinition Is Nothing Then
                _CashedRowTopOffSetPropertyDefinition = Me.[Class]("Row top offset", True)
                ' CInt throws if the stored value cannot convert to Integer.
                _CashedRowTopOffSet = CInt(_CashedRowTopOffSetPropertyDefinition.GetValue(Me, True))
            End If
            Return _CashedRowTopOffSet
        End Get
        Set(ByVal Value As Integer)
            ' Writes only when the cache is stale or the value differs: with 5 cached, setting 5
            ' does nothing, while setting 7 stores "7".
            If _CashedRowTopOffSetPropertyDefinition Is Nothing OrElse Value <> _CashedRowTopOffSet Then
                Me.[Class]("Row top offset", True).SetValue(Me, Value.ToString(), True, False)
                _CashedRowTopOffSetPropertyDefinition = Nothing
            End If
        End Set
    End Property

    Private _CashedRowBottomOffSetPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedRowBottomOffSet As Integer
    Public Property RowBottomOffSet As Integer
        Get
            If _CashedRowBottomOffSetPropertyDefinition Is Nothing Then
                _CashedRowBottomOffSetPropertyDefinition = Me.[Class]("Row bottom offset", True)
                _CashedRowBottomOffSet = CInt(_CashedRowBottomOffSetPropertyDefinition.GetValue(Me, True))
            End If
            Return _CashedRowBottomOffSet
        End Get
        Set(ByVal Value As Integer)
            If _CashedRowBottomOffSetPropertyDefinition Is Nothing OrElse Value <> _CashedRowBottomOffSet Then
                Me.[Class]("Row bottom offset", True).SetValue(Me, Value.ToString(), True, False)
                _CashedRowBottomOffSetPropertyDefinition = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' Always reports not displayed, and ignores any assignment.
    ''' </summary>
    Public Overrides Property Displayed() As Boolean
        Get
            Return False
        End Get
        Set(ByVal NewVisibility As Boolean)
        End Set
    End Property


    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' Own caches are cleared only after the base reset succeeds; a base failure is returned as
        ' is.
        If MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) = False Then
            Return False
        Else
            _CashedRowTopOffSetPropertyDefinition = Nothing
            _CashedRowBottomOffSetPropertyDefinition = Nothing

            Return True
        End If
    End Function

    Public Overrides Sub UpdateCashedProperty(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition)
        MyBase.UpdateCashedProperty(ReferencePropertyDefinition)
        ' Matches by reference identity, and only the first matching case runs.
        Select Case True
            Case ReferencePropertyDefinition Is _CashedRowTopOffSetPropertyDefinition
                _CashedRowTopOffSetPropertyDefinition = Nothing
                Me.ResetGraphicalCashes(False, Nothing)
            Case ReferencePropertyDefinition Is _CashedRowBottomOffSetPropertyDefinition
                _CashedRowBottomOffSetPropertyDefinition = Nothing
                Me.ResetGraphicalCashes(False, Nothing)
        End Select
    End Sub
End Class
