Imports System.IO
Imports System.Threading
Imports DAL.MFP4David_plus.DAL.Settings
Imports DAL.MFP4David_plus.DAL

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class HP_MFP4David_plus_Service
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' One watcher per entry of _Worker.WorkList, in the same order; OnChangedOrRenamed depends on
    ''' that index match.
    ''' </summary>
    Dim _FileWatcher As New List(Of System.IO.FileSystemWatcher)
    Private _Worker As New WorkManager
    Private _Users As New UserManager
    ''' <summary>
    ''' The files being handled right now; further events for one of them are skipped.
    ''' </summary>
    Dim _DateienInArbeit As New HashSet(Of String)

    Dim StartThread As New System.Threading.Thread(AddressOf Me.Starten)
    Dim DavidApiVerzeichnis As String
    Dim Arbeitsverzeichnis As String
#Region " Vom Windows Dienst Component Designer generierter Code "

    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ' Der Vorgang ist der Haupteinstiegspunkt des Prozesses.
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Innerhalb eines Services-Arrays können mehrere Windows-Dienste ausgeführt werden.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New HP_MFP4David_plus_Service}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Erforderlich durch den Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "HP MFP4David-plus Service"
    End Sub

    ' Die Dispose-Überschreibung bereinigt die vom Dienst verwendeten Komponenten korrekt.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Start Event des Dienstes, prüft den Lizenzkey und beendet den Dienst, wenn er ungültig ist
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        Arbeitsverzeichnis = System.Reflection.Assembly.GetExecutingAssembly.Location
        ' The executable must keep exactly this file name; the Replace leaves the folder with its
        ' trailing separator, which every path below relies on.
        Arbeitsverzeichnis = Arbeitsverzeichnis.Replace("HP MFP4David-plus Service.exe", "")
        If (File.Exists(Arbeitsverzeichnis & "liz.xml")) Then
            ' A key counts as valid only if CheckError returns True for the full text of liz.xml,
            ' so a missing file is refused the same way.
            If david.Api.CheckError(File.ReadAllText(Arbeitsverzeichnis & "liz.xml")) = False Then
                LogEintrag("Lizenzkey ungültig")
                Me.EventLog.WriteEntry("Lizenzkey ungültig", EventLogEntryType.Error)
                ' Exit straight after Stop so that the worker thread is never started.
                Me.Stop()
                Exit Sub
            End If
        Else
            LogEintrag("Lizenzkey ungültig")
            Me.EventLog.WriteEntry("Lizenzkey ungültig", EventLogEntryType.Error)
            Me.Stop()
            Exit Sub
        End If

        ' The work runs on its own thread so that OnStart returns to the service control manager
        ' quickly.
        StartThread.Start()
    End Sub

    ''' <summary>
    ''' Service soll nun beendet werden
    ''' </summary>
    Protected Overrides Sub OnStop()

        LogEintrag("Dienst beendet")
        StartThread.Abort()
    End Sub

    ''' <summary>
    ''' Event [Changed] wurde ausgelöst, es wurde eine Datei erstellt (Gescannt)
    ''' </summary>
    Public Sub OnChanged(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)

        OnChangedOrRenamed(sender, e.FullPath)
    End Sub

    ''' <summary>
    ''' Event [OnRenamed] wurde ausgelöst
    ''' </summary>
    Public Sub OnRenamed(ByVal sender As Object, ByVal e As System.IO.RenamedEventArgs)

        ' A watched file renamed to another name, such as the temporary name in Starten, is no scan.
        If Not e.Name.ToLower Like CType(sender, System.IO.FileSystemWatcher).Filter Then Exit Sub
        OnChangedOrRenamed(sender, e.FullPath)
    End Sub

    ''' <summary>
    ''' Eine Datei wurde gefunden, abarbeiten
    ''' </summary>
    Public Sub OnChangedOrRenamed(ByVal sender As Object, ByVal sDatei As String)

        SyncLock _DateienInArbeit
            If Not _DateienInArbeit.Add(sDatei) Then Exit Sub
        End SyncLock
        Try
            'Laufwerk und Ziel Finden
            Dim ilaufVar As Integer
            Dim iWatcher As Integer = -1

            For ilaufVar = 0 To _FileWatcher.Count - 1
                ' The watcher's index is also the index of its Work entry, because Starten adds
                ' exactly one watcher per entry, in order.
                If _FileWatcher(ilaufVar) Is sender Then iWatcher = ilaufVar : Exit For
            Next

            LogEintrag("Datei gefunden: " & sDatei)

            If iWatcher <> -1 Then

                ' Any Typ other than "doc" is sent as a fax.
                If _Worker.WorkList(iWatcher).Typ = "doc" Then
                    MFP4David_plus.DAL.David.Document.SaveDocument(_Worker.WorkList(iWatcher).Ziel, sDatei)
                Else 'fax
                    David.Fax.SendFax(david.Api.LocateApi, sDatei, _Users.Userlist)
                End If
            Else
                LogEintrag("Kein Handler gefunden (Datei wird nicht verarbeitet): " & sDatei)
            End If

        Catch ex As Exception
            ' A failed file is logged to the event log only and is not retried.
            Me.EventLog.WriteEntry(ex.Message, EventLogEntryType.Error)
        Finally
            SyncLock _DateienInArbeit
                _DateienInArbeit.Remove(sDatei)
            End SyncLock
        End Try

    End Sub

    ''' <summary>
    ''' Start des Dienstes
    ''' lädt Benutzer und Aufgaben, überwacht die Quellverzeichnisse
    ''' und stößt die Verarbeitung bereits vorhandener Dateien an
    ''' </summary>
    Public Sub Starten()

        Me.EventLog.WriteEntry("Start des Dienstes")
        LogEintrag("Dienst gestartet ")

        If File.Exists(Arbeitsverzeichnis & "User.xml") Then
            _Users.loading(Arbeitsverzeichnis & "User.xml")
        End If

        If File.Exists(Arbeitsverzeichnis & "Work.xml") Then
            _Worker.loading(Arbeitsverzeichnis & "Work.xml")

            ' Without Work.xml no folder is watched, and the service stays running idle.
            For Each Work As DAL.MFP4David_plus.DAL.Settings.Work In _Worker.WorkList

                Try
                If Work.Typ = "doc" Then
                    ' Archive folders react to *.hps files, fax folders to *.hpf files.
                    _FileWatcher.Add(New System.IO.FileSystemWatcher(Work.Quelle, "*.hps"))
                Else
                    _FileWatcher.Add(New System.IO.FileSystemWatcher(Work.Quelle, "*.hpf"))
                End If
                Catch ex As Exception
                    ' A missing or unreachable folder gets a watcher that is never enabled, so the
                    ' indexes still match, and the other folders are watched.
                    LogEintrag("Verzeichnis wird nicht überwacht: " & Work.Quelle & " -> " & ex.Message)
                    _FileWatcher.Add(New System.IO.FileSystemWatcher)
                    Continue For
                End Try

                If _FileWatcher.Count <> 0 Then

                    ' A new file usually raises Created and then Changed; OnChangedOrRenamed skips
                    ' those that come while the file is being handled. Reading a file raises none.
                    AddHandler _FileWatcher(_FileWatcher.Count - 1).Changed, AddressOf OnChanged
                    AddHandler _FileWatcher(_FileWatcher.Count - 1).Created, AddressOf OnChanged
                    AddHandler _FileWatcher(_FileWatcher.Count - 1).Renamed, AddressOf OnRenamed
                    _FileWatcher(_FileWatcher.Count - 1).NotifyFilter = (NotifyFilters.LastWrite Or NotifyFilters.FileName Or NotifyFilters.DirectoryName)
                    ' Watchers are enabled before the renames below so that those renames are
                    ' seen.
                    _FileWatcher(_FileWatcher.Count - 1).EnableRaisingEvents = True

                End If
            Next


            ' Renaming each existing file away and back raises Renamed, so files already waiting
            ' at start are handled like new scans.
            Try

                For Each Work As DAL.MFP4David_plus.DAL.Settings.Work In _Worker.WorkList
                    Dim sDatei As String
                    Dim FileListe() As String = System.IO.Directory.GetFiles(Work.Quelle, "*.hps")
                    For Each sDatei In FileListe
                        My.Computer.FileSystem.RenameFile(sDatei, System.IO.Path.GetFileName(sDatei) & "_")
                        My.Computer.FileSystem.RenameFile(sDatei & "_", System.IO.Path.GetFileName(sDatei))
                    Next

                    Dim sDateiF As String
                    Dim FileListeF() As String = System.IO.Directory.GetFiles(Work.Quelle, "*.hpf")
                    For Each sDateiF In FileListeF
                        My.Computer.FileSystem.RenameFile(sDateiF, System.IO.Path.GetFileName(sDateiF) & "_")
                        My.Computer.FileSystem.RenameFile(sDateiF & "_", System.IO.Path.GetFileName(sDateiF))
                    Next

                Next
            Catch ex As Exception
                ' One failing folder or file stops the renames for all remaining entries.
                LogEintrag("error 4 ->" & ex.Message)
            End Try
        End If

    End Sub

    ' Watcher events log from several threads at once, so one entry is written at a time.
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)> _
    Public Sub LogEintrag(ByVal sLogEintrag As String)

        sLogEintrag = (Now.ToShortDateString & " " & Now.ToLongTimeString & "   " & sLogEintrag)

        Try
            Dim sLogDatei As String
            sLogDatei = Arbeitsverzeichnis & "log.txt"
            ' The log is rotated at 1,000,000 bytes, and only one older copy (.bak) is kept. If
            ' the rotation fails, the entry is appended to the large file anyway.
            If File.Exists(sLogDatei) = True AndAlso FileLen(sLogDatei) > 1000000 Then
                Try
                    File.Delete(sLogDatei & ".bak")
                    File.Move(sLogDatei, sLogDatei & ".bak")
                Catch ex As Exception

                End Try
            End If
            Dim swLogFile As StreamWriter = New StreamWriter(sLogDatei, True)

            swLogFile.WriteLine(sLogEintrag)
            swLogFile.Close()

        Catch ex As Exception
            ' If the log file cannot be written, the error goes to the event log instead.
            Me.EventLog.WriteEntry(ex.Message, EventLogEntryType.Error)
        End Try

        'Monitordatei
        Try
            Dim MonitorTXT As String = ""
            If File.Exists(Arbeitsverzeichnis & "monitor.txt") Then
                MonitorTXT = File.ReadAllText(Arbeitsverzeichnis & "monitor.txt")
            End If
            ' Newest entry first; the file is kept to 5000 characters plus ".....", so at most
            ' 5005, and the cut may fall inside an entry.
            MonitorTXT = sLogEintrag & vbNewLine & MonitorTXT
            If MonitorTXT.Length > 5000 Then
                MonitorTXT = MonitorTXT.Substring(0, 5000) & "....."
            End If
            File.WriteAllText(Arbeitsverzeichnis & "monitor.txt", MonitorTXT)
        Catch ex As Exception
            Me.EventLog.WriteEntry(ex.Message, EventLogEntryType.Error)
        End Try

    End Sub

End Class
