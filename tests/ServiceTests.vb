Imports System.IO

Public Class ServiceTests
    Private ReadOnly Root As String = Server.Root
    ' OnStart finds its files beside the service's exe.
    Private ReadOnly Folder As String = Path.GetDirectoryName(GetType(HP_MFP4David_plus_Service.HP_MFP4David_plus_Service).Assembly.Location)

    ''' <summary>
    ''' Wraps OnStart and OnStop so the tests can call them directly without a service controller.
    ''' </summary>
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
        ' Each test starts without a key file, log, backup or monitor file, so the counts read
        ' from log.txt only see that test's entries.
        For Each Name As String In {"liz.xml", "log.txt", "log.txt.bak", "monitor.txt"}
            File.Delete(Path.Combine(Folder, Name))
        Next
    End Sub

    Private Function Log() As String
        Return File.ReadAllText(Path.Combine(Folder, "log.txt"))
    End Function

    <Fact>
    Public Sub StartRefusesAMissingOrWrongKey()
        ' The first start finds no liz.xml and the second finds an invalid key. Each must log the
        ' refusal once, and neither may log the start message.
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
        ' The missing key still refuses the start, but Halt must leave the stop message as the
        ' last line of the log.
        Svc.Start()
        Svc.Halt()
        Assert.EndsWith("Dienst beendet" & Environment.NewLine, Log())
    End Sub

    <Fact>
    Public Sub LogRotatesAndMonitorKeepsTheNewestFirst()
        ' The log is one character over a million. The test expects it to be moved unchanged to
        ' log.txt.bak, and the refused start to be the first line of the new log.
        File.WriteAllText(Path.Combine(Folder, "log.txt"), New String("x"c, 1000001))
        Dim Svc As New Service
        Svc.Start()
        ' The 6000-character entry is longer than the monitor keeps, which the length check below
        ' relies on.
        Svc.LogEintrag(New String("y"c, 6000))
        Svc.LogEintrag("dritter")

        Assert.Equal(1000001, New FileInfo(Path.Combine(Folder, "log.txt.bak")).Length)
        Dim Lines As String() = File.ReadAllLines(Path.Combine(Folder, "log.txt"))
        Assert.EndsWith("Lizenzkey ungültig", Lines.First())
        Assert.EndsWith("   dritter", Lines.Last())
        Dim Monitor As String = File.ReadAllText(Path.Combine(Folder, "monitor.txt"))
        ' monitor.txt puts the newest entry first.
        Assert.EndsWith("   dritter", Monitor.Split({vbNewLine}, StringSplitOptions.None)(0))
        ' The monitor text is cut to 5000 characters and "....." is appended, which gives 5005 and
        ' ends in the long entry's y's.
        Assert.Equal(5005, Monitor.Length)
        Assert.EndsWith("y.....", Monitor)
    End Sub

    <Fact>
    Public Sub InstallUtilRegistersTheService()
        ' Runs installutil in the exe folder. Exit code 0 and "OnAfterInstall" in the output show
        ' that the installer class was found and ran.
        Dim Install As Process = Process.Start(New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe ""HP MFP4David-plus Service.exe""") With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Output As String = Install.StandardOutput.ReadToEnd()
        Install.WaitForExit()
        Assert.Equal(0, Install.ExitCode)
        Assert.Contains("OnAfterInstall", Output)
    End Sub

    <Fact>
    Public Sub StartenHandlesWaitingScansAndNewFaxes()
        Dim Work As String = Server.NewFolder()
        Dim DocFolder As String = Directory.CreateDirectory(Path.Combine(Work, "doc")).FullName
        Dim FaxFolder As String = Directory.CreateDirectory(Path.Combine(Work, "fax")).FullName
        Dim Jobs As New DAL.MFP4David_plus.DAL.Settings.WorkManager
        ' Work.xml lists a doc folder filed into "Archiv" and a fax folder with an empty target.
        Jobs.Add("doc", DocFolder, "Archiv")
        Jobs.Add("fax", FaxFolder, "")
        ' A folder that is not there is skipped.
        Jobs.Add("doc", Path.Combine(Work, "offline"), "Archiv")
        Jobs.save(Path.Combine(Work, "Work.xml"))
        Dim Users As New DAL.MFP4David_plus.DAL.Settings.UserManager
        Users.Add("meier", "Hans Meier", False)
        Users.sav(Path.Combine(Work, "User.xml"))
        ' waiting.hps exists before Starten runs, so it checks that files already present are
        ' picked up.
        Server.WriteTif(Path.Combine(DocFolder, "waiting.tif"), 1)
        File.WriteAllText(Path.Combine(DocFolder, "waiting.hps"), "")
        Dim OrderFile As String = Path.Combine(Root, "Apps/Faxware/Out/Api/dropped")

        ' Without OnStart, Starten reads its files from the current folder; the handlers log there
        ' too, so it is left there.
        Environment.CurrentDirectory = Work
        Call New Service().Starten()
        ' These files appear only after Starten, so they must be picked up by watching the
        ' folders.
        Server.WriteTif(Path.Combine(DocFolder, "dropped.tif"), 1)
        File.WriteAllText(Path.Combine(DocFolder, "dropped.hps"), "ScannerModelName=HP 9250C")
        Server.WriteTif(Path.Combine(FaxFolder, "dropped.tif"), 1)
        ' "meier" matches the saved user, so the order file must name Hans Meier as owner.
        File.WriteAllLines(Path.Combine(FaxFolder, "dropped.hpf"), {"##UserName meier", "##Filename dropped.tif", "##dial 0305"})
        ' Both files are deleted once they have been handled.
        Dim Deadline As Date = Now.AddSeconds(60)
        ' Polls every half second for up to 60 seconds until both folders are empty. SaveDocument
        ' and SendFax each sleep before working, so this takes several seconds.
        Do Until Directory.GetFiles(DocFolder).Length + Directory.GetFiles(FaxFolder).Length = 0 OrElse Now > Deadline
            Threading.Thread.Sleep(500)
        Loop

        ' Each scan is found and filed once, whatever events its file raised.
        Assert.Single(Server.ArchiveEntries("waiting"))
        ' Exactly one entry per subject shows that a scan raising more than one file event is
        ' still filed only once.
        Assert.Single(Server.ArchiveEntries("dropped"))
        Assert.Contains("@@Owner Hans Meier", File.ReadAllLines(OrderFile))
        Dim Log As String = File.ReadAllText(Path.Combine(Work, "log.txt"))
        Assert.Contains("Dienst gestartet", Log)
        ' Splitting on the message gives two parts, so the dropped .hps must be logged as found
        ' exactly once.
        Assert.Equal(2, Log.Split({"Datei gefunden: " & Path.Combine(DocFolder, "dropped.hps")}, StringSplitOptions.None).Length)
    End Sub
End Class
