Imports System.IO

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lays out the folder that plays the David server for the DvApi32 stand-in (an archive "Archiv"
''' and the API folder), points the stand-in at it, and writes the images the printer leaves.
''' </summary>
Public Module Server
    Public ReadOnly Root As String = Prepare()

    Private Function Prepare() As String
        Dim Folder As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(Folder, "Archiv"))
        Directory.CreateDirectory(Path.Combine(Folder, "Apps/Faxware/Out/Api"))
        Environment.SetEnvironmentVariable("DVAPI32_ROOT", Folder)
        Environment.SetEnvironmentVariable("DVAPI32_VERSION", "7")
        Environment.SetEnvironmentVariable("DVAPI32_SITEID", "123-456")
        Return Folder
    End Function

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ''' <summary>The folders of the entries in the archive "Archiv" whose fields.txt holds the Subject given.</summary>
    Public Function ArchiveEntries(ByVal Subject As String) As List(Of String)
        Return Directory.GetDirectories(Path.Combine(Root, "Archiv")).Where(Function(Entry) File.Exists(Path.Combine(Entry, "fields.txt")) AndAlso File.ReadAllLines(Path.Combine(Entry, "fields.txt")).Contains("Subject=" & Subject)).ToList()
    End Function

    ''' <summary>Copies the TIF of data/ with that many pages (1 or 2) to FileName.</summary>
    Public Sub WriteTif(ByVal FileName As String, ByVal Pages As Integer)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", If(Pages = 1, "one.tif", "two.tif")), FileName)
    End Sub
End Module
