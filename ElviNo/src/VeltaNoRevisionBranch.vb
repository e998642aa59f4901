' Models a revision branch as a revision that always reports Open, ignores status writes, shows no
' check box, and is labelled with its work ID. Its read-only state and whether a revision may be
' added depend on the first and last revisions beneath it. The branch turns read-only once its
' first revision is closed. It accepts a new revision when it has none or when its last one is
' closed.
Imports System.Windows.Forms
Imports RalraRia

Public Class VeltaNoRevisionBranch
    Inherits VeltaNoRevision

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject,
                   Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False,
                   Optional ByVal ClassName As String = "Revision branch")
        ' True goes to the base's FromDerivedClass slot, so the child-added event is raised here,
        ' after construction, unless a derived class asked to raise it itself.
        MyBase.New(Parent, IsSystem, [ReadOnly], True, ClassName)

        If Me.CreationError Then
            Exit Sub
        End If

        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    Public Overrides Property Status As VeltaNoRevision.RevisionStatus
        Get
            Return VeltaNoRevision.RevisionStatus.Open
        End Get
        Set(value As VeltaNoRevision.RevisionStatus)
        End Set
    End Property

    Public Overrides Function CheckBoxValue() As CheckBoxValues
        Return CheckBoxValues.None
    End Function

    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return Me.WorkIDProperty.GetValue(Me)
        End Get
    End Property

    Public Overrides Property [ReadOnly] As Boolean
        Get
            ' Select Case True takes the first matching case: with no first revision the branch is
            ' editable whatever the stored flag says, a closed first revision forces read-only,
            ' and otherwise the stored base flag applies.
            Select Case True
                Case Me.FirstRevision Is Nothing
                    Return False
                Case Me.IsFirstRevisionClosed
                    Return True
                Case Else
                    Return MyBase.ReadOnly
            End Select
        End Get
        Set(value As Boolean)
            ' The written flag only shows through the getter while a first revision exists and is
            ' not closed.
            MyBase.ReadOnly = value
        End Set
    End Property

    Private Function IsFirstRevisionClosed() As Boolean
        Select Case True
            Case Me.FirstRevision Is Nothing
                Return False
            Case Me.FirstRevision.Status = RevisionStatus.Closed
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' For example, a branch whose immediate list is empty returns True, and one whose last
    ''' revision is still open returns False.
    ''' </summary>
    Public Overrides Function CanAddRevision() As Boolean
        Dim ImmediateRevisionList As List(Of VeltaNoObject) = Me.GetImmediateRevisionList

        Select Case True
            Case ImmediateRevisionList.Count = 0
                Return True
            Case Me.LastRevision IsNot Nothing AndAlso Me.LastRevision.Status = RevisionStatus.Closed
                Return True
            Case Else
                Return False
        End Select
    End Function

End Class
