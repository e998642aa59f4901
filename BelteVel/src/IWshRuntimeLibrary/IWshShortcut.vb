' Declares a COM interop view of a Windows Script Host shortcut, exposing its full path,
' description, target and working directory, and a Save call that writes it.
Imports BelteVel
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Global.IWshRuntimeLibrary

    ''' <summary>
    ''' The GUID and TypeIdentifier attributes make this declaration equivalent to the COM interface
    ''' with that GUID, so each member binds through its listed dispatch ID.
    ''' </summary>
    <ComImport(), DefaultMember("FullName"), Guid("F935DC23-1CF0-11D0-ADB9-00C04FD58A0B"), TypeIdentifier()> _
    Public Interface IWshShortcut
        <DispId(0)> _
        ReadOnly Property FullName As <MarshalAs(UnmanagedType.BStr)> String
        <DispId(1001)> _
        Property Description As <MarshalAs(UnmanagedType.BStr)> String
        <DispId(1005)> _
        Property TargetPath As <MarshalAs(UnmanagedType.BStr)> String
        <DispId(1007)> _
        Property WorkingDirectory As <MarshalAs(UnmanagedType.BStr)> String
        <DispId(2001)> _
        Sub Save()
    End Interface
End Namespace
