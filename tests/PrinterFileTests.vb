Imports System.IO
Imports DAL.MFP4David_plus.DAL.MFP

Public Class PrinterFileTests
    <Fact>
    Public Sub HPFReadsTheFaxJob()
        Dim Folder As String = Server.NewFolder()
        ' The unknown key is ignored and the repeated dial line is kept, so NumberList holds
        ' duplicates in file order.
        File.WriteAllLines(Path.Combine(Folder, "fax.hpf"), {"##UserName HP_SCANNER-meier", "##Filename fax.tif", "##dial 0301", "##Unknown x", "##dial 0301", "##ScannerName HP 4345"})
        File.WriteAllLines(Path.Combine(Folder, "plain.hpf"), {"##UserName schulz"})

        Dim Job As New HPF(Folder, "fax.hpf")
        ' The "HP_SCANNER-" prefix is dropped from the owner.
        Assert.Equal("meier", Job.Owner)
        Assert.Equal("fax.tif", Job.Image)
        Assert.Equal({"0301", "0301"}, Job.NumberList)
        ' The subject is "Fax von " followed by the scanner name.
        Assert.Equal("Fax von HP 4345", Job.Subject)

        ' Without ##ScannerName the subject has no scanner.
        Dim Plain As New HPF(Folder, "plain.hpf")
        Assert.Equal("schulz", Plain.Owner)
        Assert.Equal("Fax von ", Plain.Subject)
    End Sub

    <Fact>
    Public Sub HPSReadsKeyValueLines()
        Dim Folder As String = Server.NewFolder()
        ' Keys and values are trimmed around "=", a line without "=" is skipped, and only the part
        ' between the first and second "=" is kept, so "a=b" yields "a".
        File.WriteAllLines(Path.Combine(Folder, "scan.hps"), {"ScannerModelName = HP 9250C", "no value here", " MenuTagAnswer0 =  Rechnung ", "MenuTagAnswer1=a=b", "NumberOfMenuTags=2"})

        Dim Scan As New HPS(Folder, "scan.hps")
        Assert.Equal("HP 9250C", Scan.ScannerModelName)
        Assert.Equal("Rechnung", Scan.MenuTagAnswer0)
        Assert.Equal("a", Scan.MenuTagAnswer1)
        ' FullFileName joins folder and name with a backslash, the same way CheckFile does.
        Assert.Equal(Folder & "\scan.hps", Scan.FullFileName)
    End Sub

    <Fact>
    Public Sub CheckFileAndStringClean()
        Dim Folder As String = Server.NewFolder()
        File.WriteAllText(Path.Combine(Folder, "a.hps"), "")
        Assert.Equal(Folder & "\a.hps", MFPHelper.CheckFile(Folder, "a.hps"))
        ' A folder that already ends in a backslash gets no second one.
        Assert.Equal(Folder & "\a.hps", MFPHelper.CheckFile(Folder & "\", "a.hps"))
        ' The exception's FileName carries the full joined path, not just the name.
        Assert.Equal(Folder & "\b.hps", Assert.Throws(Of FileNotFoundException)(Sub() MFPHelper.CheckFile(Folder, "b.hps")).FileName)
        ' The HPF constructor fails on a missing file with the same exception type that CheckFile
        ' throws.
        Assert.Throws(Of FileNotFoundException)(Function() New HPF(Folder, "b.hpf"))
        ' StringClean removes spaces only, so the tab stays.
        Assert.Equal(vbTab & "x", MFPHelper.StringClean("  " & vbTab & "x  "))
    End Sub
End Class
