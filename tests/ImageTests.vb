Imports System.IO
Imports DAL.MFP4David_plus.DAL.Image

Public Class ImageTests
    <Fact>
    Public Sub ConvertTIFtoBMPWritesOneBmpPerPage()
        Dim Folder As String = Server.NewFolder()
        Server.WriteTif(Path.Combine(Folder, "two.tif"), 2)
        ' The upper-case ".TIF" extension is accepted too.
        Server.WriteTif(Path.Combine(Folder, "one.TIF"), 1)

        ' The result is the page count of the source image.
        Assert.Equal(2, TifConverter.ConvertTIFtoBMP(Path.Combine(Folder, "two.tif"), Folder & "/"))
        Assert.Equal(1, TifConverter.ConvertTIFtoBMP(Path.Combine(Folder, "one.TIF"), Folder & "/"))

        ' Pages are named after the source without its extension plus ".001", ".002", and so on;
        ' CreateTobitFax builds the same names.
        Assert.Equal({"one.001", "two.001", "two.002"}, Directory.GetFiles(Folder, "*.00*").Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        Using Page As New Drawing.Bitmap(Path.Combine(Folder, "two.002"))
            ' The numbered files hold real bitmap data despite their numeric extensions.
            Assert.Equal(Drawing.Imaging.ImageFormat.Bmp, Page.RawFormat)
        End Using
    End Sub

    <Fact>
    Public Sub ConvertTIFtoBMPRefusesOtherTypes()
        ' The pdf does not exist, yet the type error comes first, so the extension is checked
        ' before the file is opened.
        Dim Ex As Exception = Assert.Throws(Of Exception)(Sub() TifConverter.ConvertTIFtoBMP(Path.Combine(Server.NewFolder(), "scan.pdf"), "/tmp/"))
        Assert.Equal("Datentyp des Sourcefiles ist ungültig", Ex.Message)
    End Sub
End Class
