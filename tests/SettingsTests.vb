Imports System.IO
Imports DAL.MFP4David_plus.DAL.Settings

Public Class SettingsTests
    <Fact>
    Public Sub UserAndWorkFilesAreSavedAndLoaded()
        Dim Folder As String = Server.NewFolder()
        Dim Users As New UserManager
        Users.Add("meier", "Hans Meier", True)
        ' Duplicate names are kept in the list. GetDavidName returns the first match, so the
        ' lookup below gives "Hans Meier".
        Users.Add("meier", "Second", False)
        Users.Add("gone", "Gone", False)
        ' Remove returns True for an entry in the list. The third user is dropped before saving,
        ' so two are saved.
        Assert.True(Users.Remove(Users.Userlist(2)))
        Users.sav(Path.Combine(Folder, "User.xml"))
        Dim Work As New WorkManager
        Work.Add("doc", "/scan/doc", "Archiv")
        Work.Add("fax", "/scan/fax", "")
        Dim Gone As New DAL.MFP4David_plus.DAL.Settings.Work("doc", "/x", "y")
        ' A Work that is not in the list is not removed, and Remove returns False.
        Assert.False(Work.Remove(Gone))
        Work.save(Path.Combine(Folder, "Work.xml"))

        Dim LoadedUsers As New UserManager
        LoadedUsers.loading(Path.Combine(Folder, "User.xml"))
        Assert.Equal(2, LoadedUsers.Userlist.Count)
        Assert.Equal("Hans Meier", LoadedUsers.GetDavidName("meier"))
        Assert.True(LoadedUsers.Userlist(0).UserHold)
        ' A name with no user gives Nothing rather than an exception.
        Assert.Null(LoadedUsers.GetDavidName("gone"))
        Dim LoadedWork As New WorkManager
        LoadedWork.loading(Path.Combine(Folder, "Work.xml"))
        ' Order, and the empty target of the fax entry, survive saving and loading.
        Assert.Equal({"doc /scan/doc Archiv", "fax /scan/fax "}, LoadedWork.WorkList.Select(Function(w) w.Typ & " " & w.Quelle & " " & w.Ziel))
    End Sub

    <Fact>
    Public Sub AFailedLoadKeepsTheOldList()
        Dim Broken As String = Path.Combine(Server.NewFolder(), "broken.xml")
        ' The XML breaks off, so deserializing it fails.
        File.WriteAllText(Broken, "<ArrayOfWork><Work>")
        Dim Work As New WorkManager
        Work.Add("doc", "/scan/doc", "Archiv")
        Dim Users As New UserManager
        Users.Add("meier", "Hans Meier", True)

        ' A failed parse surfaces as Exception, while a missing file below surfaces as
        ' FileNotFoundException.
        Assert.Throws(Of Exception)(Sub() Work.loading(Broken))
        Assert.Throws(Of Exception)(Sub() Users.loading(Broken))
        Assert.Throws(Of FileNotFoundException)(Sub() Work.loading(Broken & ".missing"))

        ' After each failed load, the lists still hold the entries they had before.
        Assert.Equal("Archiv", Work.WorkList.Single().Ziel)
        Assert.Equal("Hans Meier", Users.Userlist.Single().DavidName)
    End Sub
End Class
