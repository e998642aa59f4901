' Defines a reusable text template stored under a class, from which live text objects are produced
' and into which existing text objects can be captured. GetTextObject creates a text object under
' a graphical element and copies every same-named property across through
' TransferValuesOnEquivalentProperties. GetTextTemplateFromTextObject goes the other way, copying
' position, value and a fixed list of style properties. Description and AddAtCreation are stored
' as class property values on the template.
Imports System.ComponentModel
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Linq.Enumerable
Imports WW.Cad.Drawing
Imports WW.Cad.Drawing.GL
Imports WW.Cad.IO
Imports WW.Cad.Geom

Public Class VeltaNoTextTemplate : Inherits VeltaNoTextObject

#Region " Constructors "

    Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Sub New(ByVal ParentClass As VeltaNoClass, Optional ByVal Name As String = "", Optional ByVal ClassName As String = "Text template")
        MyBase.New(ParentClass, ClassName)
        ' The creation flag is cleared before Name and Value are assigned. A new template's text
        ' defaults to its name.
        _InCreation = False
        If Name <> "" Then Me.Name = Name
        Value = Me.Name

        ' A construction point is created with this template as its owner, and the template is
        ' recorded as the session's last created object.
        Dim TextConstructionPoint As New VeltaNoConstructionPoint(Me)
        Session.LastCreatedObject = Me
    End Sub

    Public Property Description As String
        Get
            Return [Class].Item("Description").GetValue(Me)
        End Get
        Set(value As String)
            [Class].Item("Description").SetValue(Me, value)
        End Set
    End Property

    ''' <summary>
    ''' Always returns the name, whatever UseExtendedLabel is set to.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Read by the getter to decide whether the stored text must be re-read. The setter sets it to
    ''' False after each write.
    ''' </summary>
    Private _AddAtCreationCashed As Boolean = False
    Private _CashedAddAtCreation As Boolean
    Public Property AddAtCreation As Boolean
        Get
            If Not _AddAtCreationCashed Then
                Dim AddAtCreationText As String = [Class].Item("AddAtCreation").GetValue(Me)
                ' Any stored text other than cstVeltaNoTRUE, including an empty value, reads
                ' as False.
                If AddAtCreationText = cstVeltaNoTRUE Then
                    _CashedAddAtCreation = True
                Else
                    _CashedAddAtCreation = False
                End If
            End If
            Return _CashedAddAtCreation
        End Get
        Set(value As Boolean)
            ' Writes only when the value changes. The flag is stored as cstVeltaNoTRUE or
            ' cstVeltaNoFALSE text.
            If value <> Me.AddAtCreation Then
                Select Case value
                    Case True
                        [Class].Item("AddAtCreation").SetValue(Me, cstVeltaNoTRUE)
                    Case Else
                        [Class].Item("AddAtCreation").SetValue(Me, cstVeltaNoFALSE)
                End Select
                _AddAtCreationCashed = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a live text object under the given graphical element. The position is set first, and
    ''' then every property the template shares by clean name with the text object is copied over.
    ''' </summary>
    Public Overridable Function GetTextObject(ByVal ParentGraphicalElement As VeltaNoGraphicalElement) As VeltaNoTextObject
        Dim TextObject As New VeltaNoTextObject(ParentGraphicalElement)
        TextObject.InCreation = False
        TextObject.SetPosition(StoredPosition)
        TransferValuesOnEquivalentProperties(Me, TextObject)
        Return TextObject
    End Function

    ''' <summary>
    ''' Creates a new template under ParentClass, so it gets the default name and a construction
    ''' point, and then copies the position, raw value and style properties of the given text
    ''' object.
    ''' </summary>
    Public Shared Function GetTextTemplateFromTextObject(ByVal ParentClass As VeltaNoClass, ByVal TextObject As VeltaNoTextObject) As VeltaNoTextTemplate
        Dim TextTemplate As New VeltaNoTextTemplate(ParentClass)
        TextTemplate.StoredPosition = TextObject.StoredPosition
        TextTemplate.Value = TextObject.Class.Item("Value").GetValue(TextObject, False)
        TextTemplate.Color = TextObject.Color
        TextTemplate.Font = TextObject.Font
        TextTemplate.FontSize = TextObject.FontSize
        TextTemplate.Alignment = TextObject.Alignment
        TextTemplate.Bold = TextObject.Bold
        TextTemplate.Italic = TextObject.Italic
        TextTemplate.Strikeout = TextObject.Strikeout
        TextTemplate.Underlined = TextObject.Underlined
        TextTemplate.AllowRotate = TextObject.AllowRotate
        TextTemplate.ShouldDrawContour = TextObject.ShouldDrawContour
        TextTemplate.ContourColor = TextObject.ContourColor
        TextTemplate.ContourLineStyle = TextObject.ContourLineStyle
        TextTemplate.ContourLineWidth = TextObject.ContourLineWidth
        TextTemplate.Fill = TextObject.Fill
        TextTemplate.FillColor = TextObject.FillColor
        TextTemplate.OpaqueBackground = TextObject.OpaqueBackground
        TextTemplate.Angle = TextObject.Angle

        Return TextTemplate
    End Function

#End Region 'Constructors


#Region " Public methods "

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        ' Resets only the cached boolean to False. The getter decides from _AddAtCreationCashed
        ' whether to re-read the stored text.
        _CashedAddAtCreation = False
        Return True
    End Function

    Public Overrides Function GetFirstLevelDisplayedLabel() As String
        Return DisplayedLabel(False)
    End Function

#End Region 'Public methods


#Region " Private methods "
#Disable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code
#Disable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code
    ''' <summary>
    ''' Matches each source property definition to a destination definition by its clean name and
    ''' copies the value across. Properties without a counterpart are skipped, and an exception ends
    ''' the transfer with the values already copied left in place.
    ''' </summary>
    Private Shared Sub TransferValuesOnEquivalentProperties(ByVal SourceText As VeltaNoTextObject, ByVal DestinationText As VeltaNoTextObject)
        Try
            If SourceText Is Nothing Then Exit Sub
            If DestinationText Is Nothing Then Exit Sub
            If DestinationText.Class Is Nothing Then Exit Sub
            Dim DestinationTextAllProperties As VeltaNoDictionary = DestinationText.Class.GetAllPropertyDefinitions
            Dim GateAllProperties As VeltaNoDictionary = SourceText.Class.GetAllPropertyDefinitions
            For Each PropertyDefinitions As VeltaNoPropertyDefinition In GateAllProperties.List
                If DestinationTextAllProperties.ContainsKey(VeltaNoSetting.GetCleanName(PropertyDefinitions.Name)) Then
                    Dim DestinationTextPropertyDefinition As VeltaNoPropertyDefinition = TryCast(DestinationTextAllProperties.Item(VeltaNoSetting.GetCleanName(PropertyDefinitions.Name)), VeltaNoPropertyDefinition)
                    If Not DestinationTextPropertyDefinition Is Nothing Then
                        DestinationTextPropertyDefinition.SetValue(DestinationText, PropertyDefinitions.GetValue(SourceText))
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
#Enable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code
#Enable Warning BC42105 ' La fonction ne retourne pas une valeur sur tous les chemins du code

#End Region 'Private methods


End Class
