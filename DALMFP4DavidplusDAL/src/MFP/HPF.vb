Namespace MFP
    ''' <summary>
    ''' Parsed contents of an .hpf fax job file.
    ''' </summary>
    Public Class HPF
        Public Property Subject As String
        Public Property Owner As String
        Public Property Image As String
        Public Property NumberList As New Generic.List(Of String)
        Public Property UserHold As Boolean
        Public Property ScannerName As String

        Public Sub ReadHPF(ByVal Path As String, ByVal FileName As String)
            Dim DocPath As String = MFPHelper.CheckFile(Path, FileName)

            Using sr As New IO.StreamReader(DocPath)

                Try
                    Dim line As String
                    Do While (sr.Peek() <> -1)
                        line = sr.ReadLine
                        ' Each Case calls IndexOf, so a Case matches only when its tag starts the
                        ' line. The first match wins, and unknown lines are ignored.
                        Select Case 0
                            Case line.IndexOf("##UserName")
                                ' Strips the "HP_SCANNER-" prefix when present, otherwise just the
                                ' tag.
                                Me.Owner = line.Replace("##UserName HP_SCANNER-", "")
                                Me.Owner = Me.Owner.Replace("##UserName ", "")
                            Case line.IndexOf("##Filename")
                                Me.Image = line.Replace("##Filename ", "")
                            Case line.IndexOf("##dial")
                                ' Every dial line adds a number; duplicates are kept.
                                Me.NumberList.Add(line.Replace("##dial ", ""))
                            Case line.IndexOf("##ScannerName")
                                Me.ScannerName = line.Replace("##ScannerName ", "")
                            Case Else

                        End Select

                    Loop

                    Me.Subject = "Fax von " & Me.ScannerName
                Finally
                    sr.Close()
                End Try
            End Using
        End Sub

        Sub New(ByVal Path As String, ByVal FileName As String)
            ReadHPF(Path, FileName)
        End Sub

    End Class
End Namespace
