Namespace Settings
    ''' <summary>
    ''' Empty class; the user mapping for fax orders lives in User.
    ''' </summary>
    Public Class Settings

    End Class
End Namespace
