' Shared helpers for WinForms controls: sizing a container to fit its children, pushing a font
' onto child controls, walking up the parent chain to find the enclosing container, view or form,
' drawing a rounded grey border, building rectangular regions for grid items, and scaling images.
' The methods share no state and can be called in any order. The only internal call is from the
' border drawing to GetRoundedRectangleGraphicsPath, which hands the work to
' VeltaNoCommonControlTools. The three parent walks match types differently: exact type for the
' container, TryCast for the view, and exact type or subclass for the form.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces
Imports System.Drawing.Drawing2D

Public Class VeltaNoControlDisplayTools

#Region "Public Methods"

    'Sets the width and height of a control based on its contents, for autosizing objects (especially containers)
    Public Shared Sub SizeControlBasedOnContent(ByVal ContainerControl As Control, Optional ByVal Initialising As Boolean = False)
        ' Both maxima start at zero, so a container with no counted children shrinks to 0x0. Only
        ' right and bottom edges are measured and no padding is added. Example: children at (10,5)
        ' sized 100x20 and at (0,40) sized 50x30 give a width of 110 and a height of 70.
        Dim MaxWidth As Integer
        Dim MaxHeight As Integer
        For Each Walker As Control In ContainerControl.Controls
            ' Initialising counts hidden children too, for use before the controls are shown. Or
            ' is not short-circuit, but both operands are plain Booleans.
            If (Walker.Visible Or Initialising) Then
                Dim CheckWidth As Integer = Walker.Location.X + Walker.Width
                If MaxWidth < CheckWidth Then
                    MaxWidth = CheckWidth
                End If
                Dim CheckHeight As Integer = Walker.Location.Y + Walker.Height
                If MaxHeight < CheckHeight Then
                    MaxHeight = CheckHeight
                End If
            End If
        Next
        ' Because the maxima never drop below zero, a child at a negative location only
        ' contributes its far edge and can never make the container smaller than zero.
        ContainerControl.Width = MaxWidth
        ContainerControl.Height = MaxHeight
    End Sub

    Public Shared Sub SetFontForSubControls(ByVal ParentControl As Control, ByVal CurrentFont As Font)
        ' Only the direct children in Controls get the font. The parent itself and deeper
        ' descendants are not visited by this loop.
        For Each Walker As Control In ParentControl.Controls
            Walker.Font = CurrentFont
        Next
    End Sub

    ''' <summary>
    ''' Recursive upward search. It returns Nothing when the argument is Nothing, when the top of
    ''' the chain is reached without an exact match, or when any exception is thrown along the way.
    ''' </summary>
    Public Shared Function GetVeltaNoContainer(ByVal ChildObject As Control) As VeltaNoContainer
        Try
            If ChildObject Is Nothing Then
                Return Nothing
            End If
            Dim Result As VeltaNoContainer = Nothing
            If ChildObject.Parent IsNot Nothing Then
                ' Only an exact VeltaNoContainer matches. Subclasses are passed over and the
                ' search moves up to their parents.
                If ChildObject.Parent.GetType Is GetType(VeltaNoContainer) Then
                    Result = CType(ChildObject.Parent, VeltaNoContainer)
                Else
                    Result = GetVeltaNoContainer(ChildObject.Parent)
                End If
            End If
            Return Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetRoundedRectangleGraphicsPath(ByVal area As Rectangle, ByVal radius As Integer) As GraphicsPath
        Return VeltaNoCommonControlTools.GetRoundedRectangleGraphicsPath(area, radius)
    End Function

    'For drawing uiItems, controls that are containers etc.
    Public Shared Sub DrawRoundedRectangleInsideLine(ByVal ControlGraphics As Graphics, ByVal CurrentControl As Control, Optional ByVal LineColor As Color = Nothing)
        ' The rectangle is two pixels smaller than the control, so a 1-pixel pen keeps the right
        ' and bottom edges inside the client area. For example, a 100x50 control gives a 98x48
        ' path starting at (0,0). The corner radius is fixed at 4.
        Dim CurrentRect As Rectangle = New Rectangle(0, 0, CurrentControl.Width - 2, CurrentControl.Height - 2)
        Dim RoundedPath As System.Drawing.Drawing2D.GraphicsPath = GetRoundedRectangleGraphicsPath(CurrentRect, 4)
        RoundedPath.CloseFigure()
        Dim UseLineColor As Color
        ' Leaving out LineColor gives Color.Empty, so the default border is opaque mid-grey.
        If LineColor.IsEmpty Then
            UseLineColor = Color.FromArgb(255, 128, 128, 128)
        Else
            UseLineColor = LineColor
        End If
        Using Borderpen As System.Drawing.Pen = New Pen(UseLineColor, 1)
            Try
                ' The caller's Graphics keeps the antialias mode after this call, because the
                ' previous mode is not restored.
                ControlGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                ControlGraphics.DrawPath(Borderpen, RoundedPath)
            Catch ex As Exception
                'Some versions of windows 7 container graphics do not draw smooth modes correctly
            End Try
        End Using
        ' The path is created here and disposed here. The pen is released by the Using block.
        RoundedPath.Dispose()
    End Sub

    Public Shared Function GetGridItemRegion(ByVal GridItem As IVeltaNoTreeViewItem) As Region
        ' Pads the item by two pixels on each side. Example: Left 10, Top 20, Right 50, Bottom 30
        ' gives a rectangle at (8,18) sized 44x14.
        Dim rect As Rectangle = New Rectangle(GridItem.Left - 2, GridItem.Top - 2, GridItem.Right - GridItem.Left + 4, GridItem.Bottom - GridItem.Top + 4)
        Return New Region(rect)
    End Function

    Public Shared Function GetGridItemRegion(ByVal GridItemArea As Rectangle) As Region
        ' Copies the rectangle as is, with none of the padding that the item overload adds.
        Return New Region(New Rectangle(GridItemArea.Left, GridItemArea.Top, GridItemArea.Width, GridItemArea.Height))
    End Function

    ' Resize an image to fit in the given size
    Public Shared Function ResizeImage(ByVal image As System.Drawing.Image, ByVal size As Size, Optional ByVal preserveAspectRatio As Boolean = True) As System.Drawing.Image
        Dim newWidth As Integer
        Dim newHeight As Integer
        If preserveAspectRatio Then
            Dim originalWidth As Integer = image.Width
            Dim originalHeight As Integer = image.Height
            ' The smaller of the two ratios is used so that both sides fit inside the requested
            ' size. Example: a 400x200 image into 100x100 gives ratios of 0.25 and 0.5, so it uses
            ' 0.25 and produces 100x50. Images can be scaled up as well as down.
            Dim percentWidth As Single = CSng(size.Width) / CSng(originalWidth)
            Dim percentHeight As Single = CSng(size.Height) / CSng(originalHeight)
            Dim percent As Single = If(percentHeight < percentWidth, percentHeight, percentWidth)
            ' CInt rounds to the nearest integer. If a side rounds to zero, the Bitmap constructor
            ' throws.
            newWidth = CInt((originalWidth * percent))
            newHeight = CInt((originalHeight * percent))
        Else
            newWidth = size.Width
            newHeight = size.Height
        End If
        Dim newImage As System.Drawing.Image = New Bitmap(newWidth, newHeight)
        Using graphicsHandle As Graphics = Graphics.FromImage(newImage)
            graphicsHandle.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight)
        End Using
        ' Returns a new Bitmap that the caller must dispose. The source image is left unchanged.
        Return newImage
    End Function

    'Walks up the parents of a control to find the view that holds it
    Public Shared ReadOnly Property GetViewForVeltaNoControl(ByVal CurrentVeltaNoControl As Control) As VeltaNoView
        Get
            If CurrentVeltaNoControl.Parent Is Nothing Then
                Return Nothing
            End If
            ' Starts at the parent, so a VeltaNoView passed in is not returned for itself.
            Dim Walker As Control = CurrentVeltaNoControl.Parent
            ' The loop ends only by returning, either the first VeltaNoView found or Nothing at
            ' the top of the chain. TryCast means subclasses of VeltaNoView match too.
            Do
                Dim CurrentView As VeltaNoView = TryCast(Walker, VeltaNoView)
                If CurrentView IsNot Nothing Then
                    Return CurrentView
                End If
                If Walker.Parent Is Nothing Then
                    Return Nothing
                End If
                Walker = Walker.Parent
            Loop
        End Get
    End Property

    Public Shared Function GetParentVeltaNoForm(ByVal ChildControl As Control) As VeltaNoForm
        Dim Result As VeltaNoForm = Nothing
        ' Starts at the parent, so a form passed in is not returned for itself. A Nothing argument
        ' throws here, unlike GetVeltaNoContainer.
        Dim Walker As Control = ChildControl.Parent
        While Walker IsNot Nothing
            ' Matches the exact type or any subclass. Or evaluates both sides, which is harmless
            ' here.
            If Walker.GetType Is GetType(VeltaNoForm) Or Walker.GetType.IsSubclassOf(GetType(VeltaNoForm)) Then
                Return CType(Walker, VeltaNoForm)
            End If
            If Walker.Parent Is Nothing Then
                Exit While
            End If
            Walker = Walker.Parent
        End While
        Return Result
    End Function

#End Region 'Public Methods

End Class
