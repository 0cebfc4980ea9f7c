Imports System.IO

''' <summary>The data folder of the running stand-in server (stubs/standin).</summary>
Public Module StandIn
    Public ReadOnly Property Folder As String = If(Environment.GetEnvironmentVariable("STANDIN_DIR"), "/tmp/sbt-standin")

    ''' <summary>Gives the update server a stable release with this version and installer.</summary>
    Public Sub SetRelease(version As String, installer As Byte())
        File.WriteAllBytes(Path.Combine(Folder, "test-installer.bin"), installer)
        File.WriteAllText(Path.Combine(Folder, "releases.json"),
            "{""stable"":{""version"":""" & version & """,""notes"":""Test release"",""minSupportedVersion"":""1.0.0"",""installer"":""test-installer.bin""}}")
    End Sub
End Module
