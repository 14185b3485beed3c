Imports System.IO
Imports DvApi32

Namespace David
    Public Class Document

        ''' <summary>
        ''' Files the scanned image that belongs to an .hps file into the named archive. Both files
        ''' are deleted afterwards.
        ''' </summary>
        Shared Function SaveDocument(ByVal Archive As String, ByVal HPSFullFileName As String) As Boolean
            Dim App As IApplication = CreateObject("DVOBJAPILib.DvISEApi", "")
            Dim acc As Account = App.Logon("", "", "", "", "", "AUTH")
            Dim HPSFileInfo As New FileInfo(HPSFullFileName)
            Dim DocFileinfo As FileInfo


            Dim DocumentName As String = HPSFileInfo.Directory.FullName & "\" & HPSFileInfo.Name
            ' Only the exact ".hps" and ".HPS" spellings are removed, anywhere in the path; ".Hps"
            ' is left as it is.
            DocumentName = DocumentName.Replace(".hps", "")
            DocumentName = DocumentName.Replace(".HPS", "")

            Threading.Thread.Sleep(5000)

            ' The image is looked up once, preferring tif, then bmp, then pdf.
            If System.IO.File.Exists(DocumentName & ".tif") = True Then
                DocFileinfo = New FileInfo(DocumentName & ".tif")
            ElseIf System.IO.File.Exists(DocumentName & ".bmp") = True Then
                DocFileinfo = New FileInfo(DocumentName & ".bmp")
            ElseIf System.IO.File.Exists(DocumentName & ".pdf") = True Then
                DocFileinfo = New FileInfo(DocumentName & ".pdf")
            Else
                ' No image found: returns False and creates no archive entry.
                acc.Logoff()
                Exit Function
            End If


            Dim NewSetting As New DAL.MFP.HPS(HPSFileInfo.Directory.FullName, HPSFileInfo.Name)

            If String.IsNullOrEmpty(NewSetting.ScannerModelName) Then
                NewSetting.ScannerModelName = "HP MFP4David-plus"
            End If


            Dim arch As DvApi32.Archive

            Try
                arch = acc.GetArchive(Archive)
            Catch ex As Exception
                acc.Logoff()
                Throw New Exception(Archive & " konnte nicht gefunden werden.")
            End Try

            Dim msg As MessageItem2 = arch.CreateArchiveEntry()

            msg.Fields("ExtDocType").Value = 2
            msg.Fields("ErrorNo").Value = 72


            ' If only one answer is set, the subject still gets the ", " separator.
            If String.IsNullOrEmpty(NewSetting.MenuTagAnswer0) And String.IsNullOrEmpty(NewSetting.MenuTagAnswer1) Then

                Dim Subject As String = HPSFileInfo.Name

                Subject = Subject.Replace(".HPS", "")
                Subject = Subject.Replace(".hps", "")

                msg.Fields("Subject").Value = Subject
            Else
                msg.Fields("Subject").Value = NewSetting.MenuTagAnswer0 & ", " & NewSetting.MenuTagAnswer1
            End If

            msg.Fields("SRFrom").Value = NewSetting.ScannerModelName
            msg.Fields("ExternalExtension").Value = DocFileinfo.Extension

            msg.Attachments.Add(DocFileinfo.FullName)

            msg.Save()

            ' Logs off before the deletes, so the wait loops below run without a server session.
            acc.Logoff()
            ' Retries only on IOException, once a second for up to a minute; then that exception, or
            ' any other at once, ends the function.
            Dim Versuche As Integer = 0
            While True
                Try
                    HPSFileInfo.Delete()
                    Exit While
                Catch ex As System.IO.IOException When Versuche < 60
                    Versuche += 1
                    Threading.Thread.Sleep(1000)
                End Try
            End While
            Versuche = 0
            While True
                Try
                    DocFileinfo.Delete()

                    Exit While
                Catch ex As System.IO.IOException When Versuche < 60
                    'Datei ist momentan nicht zum löschen freigegben
                    Versuche += 1
                    Threading.Thread.Sleep(1000)
                End Try
            End While
            Return True
        End Function

    End Class
End Namespace
