''' <summary>
''' The installer runs without a program session. VeltaNoButton, which BelteVel compiles from
''' GalveLix's source (see BelteVel.vbproj, where the name ElviNo stands for BelteVel), reads
''' ElviNo.VeltaNoGlobalStuff.Session to translate its prompts; here Session stays Nothing, so each
''' button shows its prompt ID as it is.
''' </summary>
Public NotInheritable Class VeltaNoGlobalStuff
    Public Shared Property Session As Object
End Class
