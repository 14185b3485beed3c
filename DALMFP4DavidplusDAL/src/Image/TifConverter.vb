Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing

Namespace Image


    Public Class TifConverter

        ''' <summary>
        ''' Writes each TIF page as a BMP named "&lt;name&gt;.00&lt;page&gt;" and returns the page
        ''' count. Page 10 becomes ".0010".
        ''' </summary>
        Public Shared Function ConvertTIFtoBMP(ByVal FullFileName As String, ByVal NewFilePath As String) As Integer
            Dim AnzahlSeiten As Integer = 1
            Dim BaseName As String

            ' The extension is compared in lower case, so ".TIF" is accepted.
            If My.Computer.FileSystem.GetFileInfo(FullFileName).Extension.ToLower <> ".tif" Then Throw New Exception("Datentyp des Sourcefiles ist ungültig")
            If String.IsNullOrEmpty(NewFilePath) Then Throw New Exception("Es wurde kein Zielpfad angeben")
            If String.IsNullOrEmpty(FullFileName) Then Throw New Exception("Es wurde keine Quelldatei angeben")
            ' GDI+ takes the path as it is, so it gets the full path with the system's separators.
            NewFilePath = Path.GetFullPath(NewFilePath)

            ' GDI+ needs the stream to stay open for the Bitmap's whole lifetime, so it is closed
            ' only after the saves.
            Using ms As FileStream = File.Open(FullFileName, FileMode.Open, FileAccess.Read)
            Using bmp As Bitmap = Bitmap.FromStream(ms, False)
            If bmp.GetFrameCount(FrameDimension.Page) > 1 Then
                For AnzahlSeiten = 0 To bmp.GetFrameCount(FrameDimension.Page) - 1

                    bmp.SelectActiveFrame(FrameDimension.Page, AnzahlSeiten)
                    BaseName = My.Computer.FileSystem.GetFileInfo(FullFileName).Name.Replace(".tif", "")
                    BaseName = BaseName.Replace(".TIF", "")

                    bmp.Save(NewFilePath & BaseName & ".00" & CStr(AnzahlSeiten + 1), ImageFormat.Bmp)
                Next
            Else
                BaseName = My.Computer.FileSystem.GetFileInfo(FullFileName).Name.Replace(".tif", "")
                BaseName = BaseName.Replace(".TIF", "")

                bmp.Save(NewFilePath & BaseName & ".00" & AnzahlSeiten, ImageFormat.Bmp)
            End If

            End Using
            End Using

            ' After the loop, AnzahlSeiten equals the frame count, e.g. 3 for three frames; a
            ' single page returns 1.
            Return AnzahlSeiten

        End Function


    End Class
End Namespace
