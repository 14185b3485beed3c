Imports System.IO
Imports DAL.MFP4David_plus.DAL.David

Public Class LicenceTests
    ''' <summary>
    ''' Reading Server.Root runs Prepare, which sets the root, version 7 and the site id that the
    ''' Api calls read.
    ''' </summary>
    Private ReadOnly Root As String = Server.Root

    ''' <summary>Runs Body with one setting of the DvApi32 stand-in changed, and puts it back.</summary>
    Private Sub WithSetting(ByVal Name As String, ByVal Value As String, ByVal Body As Action)
        ' Old may be Nothing, and setting Nothing back removes the variable again.
        Dim Old As String = Environment.GetEnvironmentVariable(Name)
        Environment.SetEnvironmentVariable(Name, Value)
        Try
            Body()
        Finally
            Environment.SetEnvironmentVariable(Name, Old)
        End Try
    End Sub

    <Fact>
    Public Sub ErrorStateComesFromTheSiteIdAndCheckErrorRefusesOtherKeys()
        ' |123456 * 2 - 33243224|
        Assert.Equal("32996312", Api.ErrorState())
        ' The state value itself is not accepted as a key, and neither is an empty string.
        Assert.False(Api.CheckError("32996312"))
        Assert.False(Api.CheckError(""))
    End Sub

    <Fact>
    Public Sub ErrorStateBeforeVersion7ComesFromTheDescription()
        ' With a MajorVersion below 7, the state depends on the account description, so two
        ' descriptions must give different ten-character values.
        WithSetting("DVAPI32_VERSION", "6", Sub()
                                                  Environment.SetEnvironmentVariable("DVAPI32_DESCRIPTION", "Firma A")
                                                  Dim First As String = Api.ErrorState()
                                                  Environment.SetEnvironmentVariable("DVAPI32_DESCRIPTION", "Firma B")
                                                  Assert.NotEqual(First, Api.ErrorState())
                                                  Assert.Equal(10, First.Length)
                                              End Sub)
    End Sub

    <Fact>
    Public Sub ErrorStateFailsWithoutServerOrWithAShortSiteId()
        ' A root that does not exist makes Logon throw, and ErrorState reports that with its own
        ' connection message.
        WithSetting("DVAPI32_ROOT", Path.Combine(Root, "missing"), Sub() Assert.StartsWith("Verbindung zum David Server ist fehlgeschlagen", Assert.ThrowsAny(Of Exception)(Sub() Api.ErrorState()).Message))
        ' This six-character site id is shorter than the default seven-character one and is
        ' refused with the unsupported message.
        WithSetting("DVAPI32_SITEID", "123456", Sub() Assert.StartsWith("Dieses Programm wird von Ihren Computer nicht unterstützt", Assert.ThrowsAny(Of Exception)(Sub() Api.ErrorState()).Message))
        ' CheckError also needs the server and fails when the root is missing.
        WithSetting("DVAPI32_ROOT", Path.Combine(Root, "missing"), Sub() Assert.ThrowsAny(Of Exception)(Sub() Api.CheckError("1")))
    End Sub

    <Fact>
    Public Sub LocateApiIsTheApiFolderUnderTheRoot()
        ' SendFax appends order and page names directly to this path, which is why it ends in a
        ' backslash.
        Assert.Equal(Root & "\Apps\Faxware\Out\Api\", Api.LocateApi())
    End Sub
End Class
