Namespace MFP
    Public Class MFPHelper

        Public Shared Function StringClean(ByVal value As String) As String
            ' Trims only space characters, not tabs or line breaks.
            Return value.Trim(" ")
        End Function


        ''' <summary>
        ''' Joins path and name with a backslash, then throws FileNotFoundException with the full
        ''' path if the file is missing.
        ''' </summary>
        Public Shared Function CheckFile(ByVal Path As String, ByVal Filename As String) As String
            If Path.EndsWith("\") = False Then
                Path = Path & "\"
            End If

            If IO.File.Exists(Path & Filename) = False Then
                Throw New IO.FileNotFoundException("FileNotFound", Path & Filename)
            Else
                Return Path & Filename
            End If
        End Function
    End Class
End Namespace
