' Stand-in for the non-graphical objects of WW.Cad.Model.Objects in the commercial DWG/DXF library
' WW.Cad.dll: the root dictionary and what the program puts in it (wipeout and raster-image
' variables), and the image definitions, with only the members the program calls.

Namespace WW.Cad.Model.Objects

    ''' <summary>An object of the drawing's OBJECTS section.</summary>
    Public MustInherit Class DxfObject
    End Class

    Public Class DxfDictionaryEntry
        Private ReadOnly _Name As String
        Private ReadOnly _Value As DxfObject

        Public Sub New(name As String, value As DxfObject)
            _Name = name
            _Value = value
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Friend ReadOnly Property Value As DxfObject
            Get
                Return _Value
            End Get
        End Property
    End Class

    Public Class DxfDictionaryEntryCollection
        Inherits System.Collections.ObjectModel.Collection(Of DxfDictionaryEntry)

        ''' <summary>The value of the first entry with this name (case ignored), or Nothing.</summary>
        Public Function GetFirstValue(name As String) As DxfObject
            For Each CurrentEntry In Me
                If String.Equals(CurrentEntry.Name, name, StringComparison.OrdinalIgnoreCase) Then Return CurrentEntry.Value
            Next
            Return Nothing
        End Function
    End Class

    Public Class DxfDictionary
        Inherits DxfObject

        Private ReadOnly _Entries As New DxfDictionaryEntryCollection

        Public ReadOnly Property Entries As DxfDictionaryEntryCollection
            Get
                Return _Entries
            End Get
        End Property

        Public Function GetValueByName(name As String) As DxfObject
            Return _Entries.GetFirstValue(name)
        End Function
    End Class

    ''' <summary>Drawing-wide settings of wipeouts (entry ACAD_WIPEOUT_VARS).</summary>
    Public Class DxfWipeoutVariables
        Inherits DxfObject

        ''' <summary>Whether the frame of each wipeout is drawn.</summary>
        Public Property DisplayFrame As Boolean = True
    End Class

    Public Enum ImageDisplayFrameFlag
        None = 0
        Display = 1
    End Enum

    ''' <summary>Drawing-wide settings of raster images (entry ACAD_IMAGE_VARS).</summary>
    Public Class DxfRasterVariables
        Inherits DxfObject

        Public Property ImageDisplayFrameFlag As ImageDisplayFrameFlag = ImageDisplayFrameFlag.Display
    End Class

    ''' <summary>An image file that IMAGE entities show.</summary>
    Public Class DxfImageDef
        Inherits DxfObject

        Private ReadOnly _Model As DxfModel

        Public Sub New(model As DxfModel)
            _Model = model
        End Sub

        ''' <summary>The image file's path, as written into the drawing.</summary>
        Public Property Filename As String = ""

        ''' <summary>The image's width (X) and height (Y) in pixels.</summary>
        Public Property Size As Size2D

        Public Property ImageIsLoaded As Boolean
    End Class

End Namespace
