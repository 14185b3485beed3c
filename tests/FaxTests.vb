Imports System.IO
Imports DAL.MFP4David_plus.DAL.David
Imports DAL.MFP4David_plus.DAL.Settings

Public Class FaxTests
    Private ReadOnly Root As String = Server.Root
    Private ReadOnly Users As New UserManager

    ''' <summary>
    ''' "MEIER" is stored in upper case so the first test shows that the owner match in
    ''' CreateTobitFax ignores case.
    ''' </summary>
    Public Sub New()
        Users.Add("nobody", "Niemand", False)
        Users.Add("MEIER", "Hans Meier", True)
    End Sub

    <Fact>
    Public Sub SendFaxWritesTheOrderAndThePagesIntoTheApiFolder()
        Dim Folder As String = Server.NewFolder()
        Server.WriteTif(Path.Combine(Folder, "fx1.tif"), 2)
        ' The reader turns "HP_SCANNER-meier" into owner "meier", as PrinterFileTests also checks.
        ' The two dial lines give NumberList two entries.
        File.WriteAllLines(Path.Combine(Folder, "fx1.hpf"), {"##UserName HP_SCANNER-meier", "##Filename fx1.tif", "##dial 0301", "##dial 0302", "##ScannerName HP 4345"})
        Dim ApiFolder As String = Api.LocateApi()

        ' SendFax sleeps ten seconds, then converts the pages, writes the order and deletes both
        ' inputs.
        Fax.SendFax(ApiFolder, Path.Combine(Folder, "fx1.hpf"), Users.Userlist)

        ' Two numbers give one @@NUMMERNLISTE line each. The two pages give fx1.001 and fx1.002,
        ' each followed by @@EOP. The order file has no extension and sits directly in the API
        ' folder, whose trailing backslash lets names be appended.
        Assert.Equal({"@@DataFormat Fax", "@@Subject Fax von HP 4345", "@@Owner Hans Meier", "@@Userhold Ja", "@@NUMMERNLISTE 0301", "@@NUMMERNLISTE 0302",
                      "@@APIImage " & ApiFolder & "fx1.001 DEL", "@@EOP", "@@APIImage " & ApiFolder & "fx1.002 DEL", "@@EOP"}, File.ReadAllLines(ApiFolder & "fx1"))
        Assert.True(File.Exists(ApiFolder & "fx1.001"))
        Assert.True(File.Exists(ApiFolder & "fx1.002"))
        ' Once the order is written, the .hpf and its tif are gone from the scan folder.
        Assert.Empty(Directory.GetFiles(Folder))
    End Sub

    <Fact>
    Public Sub SendFaxWithOneNumberAndAnUnknownOwner()
        Dim Folder As String = Server.NewFolder()
        Server.WriteTif(Path.Combine(Folder, "fx2.tif"), 1)
        File.WriteAllLines(Path.Combine(Folder, "fx2.hpf"), {"##UserName schulz", "##Filename fx2.tif", "##dial 0303"})
        Dim ApiFolder As String = Api.LocateApi()

        Fax.SendFax(ApiFolder, Path.Combine(Folder, "fx2.hpf"), Users.Userlist)

        ' "schulz" matches no user, so it is written unchanged with Userhold Nein. A single number
        ' uses @@NUMMER. Without ##ScannerName the subject stops after "Fax von ".
        Assert.Equal({"@@DataFormat Fax", "@@Subject Fax von ", "@@Owner schulz", "@@Userhold Nein", "@@NUMMER 0303",
                      "@@APIImage " & ApiFolder & "fx2.001 DEL", "@@EOP"}, File.ReadAllLines(ApiFolder & "fx2"))
    End Sub

    <Fact>
    Public Sub SendFaxRefusesAnImageOutsideTheFolderOfTheHpf()
        Dim Folder As String = Server.NewFolder()
        Dim Inner As String = Directory.CreateDirectory(Path.Combine(Folder, "in")).FullName
        Server.WriteTif(Path.Combine(Folder, "fx3.tif"), 1)
        ' "../fx3.tif" resolves to Folder, one level above the .hpf directory, so the prefix check
        ' in SendFax throws before any conversion.
        File.WriteAllLines(Path.Combine(Inner, "fx3.hpf"), {"##UserName meier", "##Filename ../fx3.tif", "##dial 0304"})

        Assert.Throws(Of IOException)(Sub() Fax.SendFax(Api.LocateApi(), Path.Combine(Inner, "fx3.hpf"), Users.Userlist))

        ' The throw comes before conversion and deletion, so both inputs stay and no order file is
        ' written.
        Assert.True(File.Exists(Path.Combine(Inner, "fx3.hpf")))
        Assert.True(File.Exists(Path.Combine(Folder, "fx3.tif")))
        Assert.False(File.Exists(Api.LocateApi() & "fx3"))
    End Sub
End Class
