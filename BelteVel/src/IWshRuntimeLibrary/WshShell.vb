' Stand-in for the Windows Script Host shell object (COM class WScript.Shell of IWshRuntimeLibrary),
' which does not exist outside Windows. Only what the installer calls: CreateShortcut, and the
' shortcut's target, working folder, description and Save. Save writes the shortcut as a plain
' text file in the desktop-entry form, under the name the caller gives (for example
' "VeltaNo Electrical.lnk"), in place of the binary Windows shell link.
Namespace Global.IWshRuntimeLibrary

    Public Class WshShell

        ''' <summary>
        ''' Returns a new shortcut for PathLink. Nothing is written until Save.
        ''' </summary>
        Public Function CreateShortcut(ByVal PathLink As String) As Object
            Return New WshShortcut(PathLink)
        End Function

    End Class

    Public Class WshShortcut
        Implements IWshShortcut

        Private ReadOnly _FullName As String
        Private _Description As String = ""
        Private _TargetPath As String = ""
        Private _WorkingDirectory As String = ""

        Public Sub New(ByVal PathLink As String)
            _FullName = IO.Path.GetFullPath(PathLink)
        End Sub

        Public ReadOnly Property FullName As String Implements IWshShortcut.FullName
            Get
                Return _FullName
            End Get
        End Property

        Public Property Description As String Implements IWshShortcut.Description
            Get
                Return _Description
            End Get
            Set(value As String)
                _Description = value
            End Set
        End Property

        Public Property TargetPath As String Implements IWshShortcut.TargetPath
            Get
                Return _TargetPath
            End Get
            Set(value As String)
                _TargetPath = value
            End Set
        End Property

        Public Property WorkingDirectory As String Implements IWshShortcut.WorkingDirectory
            Get
                Return _WorkingDirectory
            End Get
            Set(value As String)
                _WorkingDirectory = value
            End Set
        End Property

        ''' <summary>
        ''' Writes the shortcut file, replacing one of the same name, with the paths in this host's
        ''' form. Like the Windows shell, it does not create a missing folder: that throws.
        ''' </summary>
        Public Sub Save() Implements IWshShortcut.Save
            IO.File.WriteAllText(FullName,
                                 "[Desktop Entry]" & vbLf &
                                 "Type=Application" & vbLf &
                                 "Name=" & IO.Path.GetFileNameWithoutExtension(FullName) & vbLf &
                                 "Comment=" & Description & vbLf &
                                 "Exec=""" & TargetPath.Replace("\"c, IO.Path.DirectorySeparatorChar) & """" & vbLf &
                                 "Path=" & WorkingDirectory.Replace("\"c, IO.Path.DirectorySeparatorChar) & vbLf)
        End Sub

    End Class

End Namespace
