Imports System.Drawing
''' <summary>
''' Base of every exported shape. A record starts with the full type name, then the point count,
''' then one line each for X and Y of every point.
''' </summary>
Public MustInherit Class VeltaNoExportedObject


    ''' <summary>
    ''' GetObjectFromStream builds each type through this one-argument constructor before loading
    ''' it.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        'No hace falta nada
    End Sub

    Public Sub New(ByVal Points As List(Of System.Drawing.Point))
        ' Copies the list, so later changes to the caller's list do not reach this object.
        _Points = New List(Of Drawing.Point)(Points)
    End Sub

    'Puntos necesarios para dibujar el objeto
    Public ReadOnly Property Points As New List(Of System.Drawing.Point)

    Public Overridable Function SaveToFile(ByRef CurrentTextStream As IO.StreamWriter) As Boolean
        'Escribir el nombre de la clase
        CurrentTextStream.WriteLine(Me.GetType.FullName)
        'Escribir la cantidad de puntos
        CurrentTextStream.WriteLine(Points.Count.ToString())
        'Escribir lista de puntos
        Dim pt As Point
        For Each pt In _Points
            CurrentTextStream.WriteLine(pt.X.ToString())
            CurrentTextStream.WriteLine(pt.Y.ToString())
        Next
        Return True
    End Function

    Public Overridable Function LoadFromFile(ByRef CurrentTextStream As IO.StreamReader) As Boolean
        ' Reading starts at the point count because GetObjectFromStream has already consumed the
        ' type-name line. Points are appended, so the list should be empty here.
        Dim PointCount As Integer = CType(CurrentTextStream.ReadLine(), Integer)
        Dim i As Integer
        For i = 0 To PointCount - 1
            _Points.Add(New Point(CType(CurrentTextStream.ReadLine(), Integer), CType(CurrentTextStream.ReadLine(), Integer)))
        Next
        Return True
    End Function

    'Leemos el nombre de la clase
    'Creamos un objeto del tipo especificado con la bandera BlankObject
    'Retornamos el objeto
    Public Shared Function GetObjectFromStream(ByRef CurrentTextStream As IO.StreamReader) As VeltaNoExportedObject
        Dim args(0) As Object
        Dim oBj As New VeltaNoBlankObjectCreationFlag()
        args(0) = oBj
        Dim t As String = CurrentTextStream.ReadLine()
        ' The type name is matched case-insensitively and only within this assembly. Each class
        ' needs a constructor taking a single VeltaNoBlankObjectCreationFlag.
        Dim ExportedObject As VeltaNoExportedObject = CType(System.Reflection.Assembly.GetExecutingAssembly.CreateInstance(t, True, Reflection.BindingFlags.CreateInstance, Nothing, args, Nothing, Nothing), VeltaNoExportedObject)
        ExportedObject.LoadFromFile(CurrentTextStream)
        Return ExportedObject
    End Function

End Class
