Imports System.IO

Public Class ServiceTests
    Private ReadOnly Root As String = Server.Root
    ' OnStart finds its files beside the service's exe.
    Private ReadOnly Folder As String = Path.GetDirectoryName(GetType(HP_MFP4David_plus_Service.HP_MFP4David_plus_Service).Assembly.Location)

    Private Class Service
        Inherits HP_MFP4David_plus_Service.HP_MFP4David_plus_Service

        Public Sub Start()
            OnStart(New String() {})
        End Sub

        Public Sub Halt()
            OnStop()
        End Sub
    End Class

    Public Sub New()
        For Each Name As String In {"liz.xml", "log.txt", "log.txt.bak", "monitor.txt"}
            File.Delete(Path.Combine(Folder, Name))
        Next
    End Sub

    Private Function Log() As String
        Return File.ReadAllText(Path.Combine(Folder, "log.txt"))
    End Function

    <Fact>
    Public Sub StartRefusesAMissingOrWrongKey()
        Call New Service().Start()
        File.WriteAllText(Path.Combine(Folder, "liz.xml"), "12345")
        Call New Service().Start()

        Assert.Equal(2, Log().Split({"Lizenzkey ungültig"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("Lizenzkey ungültig", File.ReadAllText(Path.Combine(Folder, "monitor.txt")))
        Assert.DoesNotContain("Dienst gestartet", Log())
    End Sub

    <Fact>
    Public Sub StopIsLogged()
        Dim Svc As New Service
        Svc.Start()
        Svc.Halt()
        Assert.EndsWith("Dienst beendet" & Environment.NewLine, Log())
    End Sub

    <Fact>
    Public Sub LogRotatesAndMonitorKeepsTheNewestFirst()
        File.WriteAllText(Path.Combine(Folder, "log.txt"), New String("x"c, 1000001))
        Dim Svc As New Service
        Svc.Start()
        Svc.LogEintrag(New String("y"c, 6000))
        Svc.LogEintrag("dritter")

        Assert.Equal(1000001, New FileInfo(Path.Combine(Folder, "log.txt.bak")).Length)
        Dim Lines As String() = File.ReadAllLines(Path.Combine(Folder, "log.txt"))
        Assert.EndsWith("Lizenzkey ungültig", Lines.First())
        Assert.EndsWith("   dritter", Lines.Last())
        Dim Monitor As String = File.ReadAllText(Path.Combine(Folder, "monitor.txt"))
        Assert.EndsWith("   dritter", Monitor.Split({vbNewLine}, StringSplitOptions.None)(0))
        Assert.Equal(5005, Monitor.Length)
        Assert.EndsWith("y.....", Monitor)
    End Sub

    <Fact>
    Public Sub InstallUtilRegistersTheService()
        Dim Install As Process = Process.Start(New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe ""HP MFP4David-plus Service.exe""") With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Output As String = Install.StandardOutput.ReadToEnd()
        Install.WaitForExit()
        Assert.Equal(0, Install.ExitCode)
        Assert.Contains("OnAfterInstall", Output)
    End Sub
End Class
