Namespace David
    Public Class Fax
        ''' <summary>
        ''' Writes a fax order file with no extension into the API directory. It is named after the
        ''' .hpf file.
        ''' </summary>
        Private Shared Sub CreateTobitFax(ByVal HPfInfo As DAL.MFP.HPF, ByVal ApiVerzeichnis As String, ByVal FullFileNameHPF As String, ByVal SeitenAnzahl As Integer, ByVal Users As List(Of Settings.User))
            Dim Name As String = My.Computer.FileSystem.GetFileInfo(FullFileNameHPF).Name.Replace(".hpf", "")
            Name = Name.Replace(".HPF", "")
            Dim SW As New IO.StreamWriter(ApiVerzeichnis & Name)


            SW.WriteLine("@@DataFormat Fax")
            SW.WriteLine("@@Subject " & HPfInfo.Subject)
            Dim DavidUser As Settings.User = Nothing
            For i As Integer = 0 To Users.Count - 1
                ' Case-insensitive match against the HP owner; the first match wins. An unmatched
                ' owner, or none, is written unchanged and gets Userhold Nein.
                If Users(i).HpName.ToLower = LCase(HPfInfo.Owner) Then
                    DavidUser = Users(i)
                    Exit For
                End If
            Next

            If DavidUser Is Nothing Then
                SW.WriteLine("@@Owner " & HPfInfo.Owner)
                SW.WriteLine("@@Userhold Nein")
            Else
                SW.WriteLine("@@Owner " & DavidUser.DavidName)
                SW.WriteLine("@@Userhold " & IIf(DavidUser.UserHold, "Ja", "Nein"))
            End If


            ' One number gives @@NUMMER, several give one @@NUMMERNLISTE line each, and none
            ' writes no number line.
            For i As Integer = 0 To HPfInfo.NumberList.Count - 1
                If HPfInfo.NumberList.Count > 1 Then
                    SW.WriteLine("@@NUMMERNLISTE " & HPfInfo.NumberList(i))
                Else
                    SW.WriteLine("@@NUMMER " & HPfInfo.NumberList(i))
                End If
            Next

            For i As Integer = 1 To SeitenAnzahl
                ' These names must match the ones ConvertTIFtoBMP writes. For example "scan.tif"
                ' with 2 pages gives scan.001 and scan.002.
                SW.WriteLine("@@APIImage " & ApiVerzeichnis & HPfInfo.Image.Replace(".tif", "").Replace(".TIF", "") & ".00" & i.ToString() & " DEL")
                SW.WriteLine("@@EOP")
            Next

            SW.Close()

        End Sub

        Public Shared Sub SendFax(ByVal DavidApiVerzeichnis As String, ByVal FullFileNameHPF As String, ByVal Userlist As List(Of Settings.User))
            Threading.Thread.Sleep(10000)


            Dim fi As New IO.FileInfo(FullFileNameHPF)
            Dim HPFSetting As New DAL.MFP.HPF(fi.Directory.FullName, fi.Name)

            Dim ImageFullFileName As String = My.Computer.FileSystem.GetFileInfo(FullFileNameHPF).DirectoryName & "\" & HPFSetting.Image

            ' The trailing separator keeps a sibling folder with the same prefix, such as "C:\in2"
            ' for "C:\in", from passing.
            Dim HPFDirectory As String = IO.Path.GetFullPath(fi.Directory.FullName).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            ' Rejects image names such as "..\x.tif" that resolve outside the .hpf directory.
            If Not IO.Path.GetFullPath(ImageFullFileName).StartsWith(HPFDirectory, StringComparison.OrdinalIgnoreCase) Then
                Throw New IO.IOException("Der Bildpfad liegt außerhalb des Verzeichnisses der Faxdatei: " & HPFSetting.Image)
            End If

            Dim SeitenAnzahl As Integer
            ' Conversion runs first because the order needs the page count. If it fails, the .hpf
            ' and TIF are kept.
            SeitenAnzahl = DAL.Image.TifConverter.ConvertTIFtoBMP(ImageFullFileName, DavidApiVerzeichnis)

            CreateTobitFax(HPFSetting, DavidApiVerzeichnis, FullFileNameHPF, SeitenAnzahl, Userlist)
            My.Computer.FileSystem.DeleteFile(FullFileNameHPF)
            My.Computer.FileSystem.DeleteFile(ImageFullFileName)

        End Sub
    End Class
End Namespace
