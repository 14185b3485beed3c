Namespace MFP
    ''' <summary>
    ''' Parsed key=value settings of an .hps scan file.
    ''' </summary>
    Public Class HPS

        Public Property ScannerModelName As String
        Public Property MenuTagAnswer0 As String
        Public Property MenuTagAnswer1 As String

        Private _FullFileName As String

        Public ReadOnly Property FullFileName() As String
            Get
                Return _FullFileName
            End Get
        End Property

        Private Sub ReadHPS(ByVal Path As String, ByVal Filename As String)

            Dim DocPath As String = MFPHelper.CheckFile(Path, Filename)
            _FullFileName = DocPath


            Using sr As New IO.StreamReader(DocPath)

                Dim s(2) As String
                Do While (sr.Peek() <> -1)
                    s(0) = sr.ReadLine

                    ' Only the text up to a second "=" is kept as the value; lines without "=" are
                    ' skipped.
                    s = s(0).Split("=")

                    If s.Length > 1 Then


                        s(0) = MFPHelper.StringClean(s(0))
                        Select Case s(0)
                            ' Recognised but deliberately ignored.
                            Case "NumberOfMenuTags"
                            Case "MenuTagAnswer0"

                                Me.MenuTagAnswer0 = MFPHelper.StringClean(s(1))

                            Case "MenuTagAnswer1"

                                Me.MenuTagAnswer1 = MFPHelper.StringClean(s(1))

                            Case "ScannerModelName"
                                ' A later line for the same key overwrites an earlier one.
                                Me.ScannerModelName = MFPHelper.StringClean(s(1))


                        End Select
                    End If
                Loop

            End Using
        End Sub

        Sub New(ByVal Path As String, ByVal FileName As String)
            ReadHPS(Path, FileName)
        End Sub

    End Class
End Namespace
