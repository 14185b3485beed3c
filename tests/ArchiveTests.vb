Imports System.IO
Imports DAL.MFP4David_plus.DAL.David

Public Class ArchiveTests
    ''' <summary>
    ''' Reading Server.Root runs the module's Prepare first, so the "Archiv" folder and the
    ''' environment settings exist before any test here calls SaveDocument.
    ''' </summary>
    Private ReadOnly Root As String = Server.Root

    <Fact>
    Public Sub SaveDocumentFilesTheScanIntoTheArchive()
        Dim Folder As String = Server.NewFolder()
        File.WriteAllLines(Path.Combine(Folder, "scan1.hps"), {"ScannerModelName=HP 9250C", "MenuTagAnswer0=Rechnung", "MenuTagAnswer1=Meier"})
        Server.WriteTif(Path.Combine(Folder, "scan1.tif"), 1)

        ' SaveDocument waits five seconds before it looks for the image, so each test in this
        ' class takes at least that long.
        Document.SaveDocument("Archiv", Path.Combine(Folder, "scan1.hps"))

        ' Both menu answers are set, so the subject is "Rechnung, Meier" and not the file name;
        ' Single also proves that exactly one entry was filed.
        Dim Entry As String = Server.ArchiveEntries("Rechnung, Meier").Single()
        Dim Fields As String() = File.ReadAllLines(Path.Combine(Entry, "fields.txt"))
        Assert.Contains("SRFrom=HP 9250C", Fields)
        Assert.Contains("ExternalExtension=.tif", Fields)
        ' The archived attachment must be a byte-for-byte copy of the scan.
        Assert.Equal(File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "one.tif")), File.ReadAllBytes(Path.Combine(Entry, "scan1.tif")))
        ' After filing, both scan1.hps and scan1.tif are deleted.
        Assert.Empty(Directory.GetFiles(Folder))
    End Sub

    <Fact>
    Public Sub SaveDocumentTakesTheSubjectFromTheFileNameAndAPdf()
        Dim Folder As String = Server.NewFolder()
        File.WriteAllText(Path.Combine(Folder, "scan2.HPS"), "")
        File.WriteAllText(Path.Combine(Folder, "scan2.pdf"), "%PDF")

        Document.SaveDocument("Archiv", Path.Combine(Folder, "scan2.HPS"))

        ' The empty .HPS has no answers, so the subject falls back to the file name with ".HPS"
        ' removed. Only a pdf exists, so the tif and bmp lookups fall through to it. The missing
        ' model name gives the default sender.
        Dim Fields As String() = File.ReadAllLines(Path.Combine(Server.ArchiveEntries("scan2").Single(), "fields.txt"))
        Assert.Contains("SRFrom=HP MFP4David-plus", Fields)
        Assert.Contains("ExternalExtension=.pdf", Fields)
    End Sub

    <Fact>
    Public Sub SaveDocumentLeavesScansWithoutImageOrArchive()
        Dim Folder As String = Server.NewFolder()
        File.WriteAllText(Path.Combine(Folder, "scan3.hps"), "")
        ' With only the .hps present, SaveDocument returns False before it creates any archive
        ' entry.
        Assert.False(Document.SaveDocument("Archiv", Path.Combine(Folder, "scan3.hps")))
        Server.WriteTif(Path.Combine(Folder, "scan3.tif"), 1)

        ' Once the tif exists, an unknown archive makes GetArchive throw, and SaveDocument
        ' rethrows with the archive name in its message.
        Assert.Equal("Unbekannt konnte nicht gefunden werden.", Assert.Throws(Of Exception)(Function() Document.SaveDocument("Unbekannt", Path.Combine(Folder, "scan3.hps"))).Message)

        Assert.Empty(Server.ArchiveEntries("scan3"))
        ' Neither failure deletes anything, so the .hps and the .tif both remain.
        Assert.Equal(2, Directory.GetFiles(Folder).Length)
    End Sub
End Class
