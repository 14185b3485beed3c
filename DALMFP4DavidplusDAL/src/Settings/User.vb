Namespace Settings
    ''' <summary>
    ''' Maps an HP scanner user to a David user for fax orders. A Nothing HpName throws during the
    ''' owner lookup.
    ''' </summary>
    Public Class User
        Public Property HpName As String
        Public Property DavidName As String

        Public Property UserHold As Boolean

        Sub New(ByVal HpUserName As String, ByVal DavidUserName As String, ByVal UserHoldUser As Boolean)
            Me.HpName = HpUserName
            Me.DavidName = DavidUserName
            Me.UserHold = UserHoldUser
        End Sub
        Sub New()

        End Sub

    End Class
End Namespace
