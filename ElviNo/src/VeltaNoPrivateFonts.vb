''' <summary>
''' The fonts the program ships as files (Eurosti.ttf, Eurostib.ttf), loaded for the process.
''' Mono's GDI+ cannot make a Font from a family of a private collection, while the same family
''' found by its name can (adding the file registers it for the process); Families gives, for each
''' family, the form that makes a Font.
''' </summary>
Public Class VeltaNoPrivateFonts

    Private ReadOnly _Collection As New System.Drawing.Text.PrivateFontCollection
    Private _Families() As FontFamily

    Public Sub AddFontFile(ByVal FileName As String)
        _Collection.AddFontFile(FileName)
        _Families = Nothing
    End Sub

    Public ReadOnly Property Families As FontFamily()
        Get
            If _Families Is Nothing Then
                _Families = _Collection.Families
                For FamilyIndex As Integer = 0 To _Families.Length - 1
                    Try
                        Using TestFont As New Font(_Families(FamilyIndex), 10)
                            ' Mono fails here, when the font is first measured.
                            Dim MeasuredHeight As Integer = TestFont.Height
                        End Using
                    Catch ex As ArgumentException
                        Try
                            _Families(FamilyIndex) = New FontFamily(_Families(FamilyIndex).Name)
                        Catch NameException As ArgumentException
                        End Try
                    End Try
                Next
            End If
            Return _Families
        End Get
    End Property
End Class
