' Stand-in for the David server's DvApi32 COM API: only the members this project calls.
' A folder plays the server; its settings come from environment variables:
'   DVAPI32_ROOT        the server's root folder (Logon fails when it is not there)
'   DVAPI32_VERSION     MajorVersion
'   DVAPI32_SITEID      the site id (SiteInformation.SiteID)
'   DVAPI32_DESCRIPTION the account's Description
' An archive is a folder under the root; Save writes each entry into a folder of its own there.
Imports System.Collections.Generic
Imports System.IO

Public Enum DvLoginOptions
    dvLoginOpt_UnattendedMode = 1
End Enum

Public Interface IApplication
    Function Logon(Optional ByVal Server As String = "", Optional ByVal User As String = "", Optional ByVal Password As String = "", Optional ByVal Domain As String = "", Optional ByVal Options As String = "", Optional ByVal Mode As String = "") As Account
    ReadOnly Property MajorVersion As Integer
End Interface

Public Interface DavidAPI
    Property LoginOptions As DvLoginOptions
End Interface

Public Interface ISiteInformation
    ReadOnly Property SiteID As String
End Interface

<Runtime.InteropServices.ProgId("DVOBJAPILib.DvISEApi")>
Public Class DvISEApi
    Implements IApplication, DavidAPI

    Public Property LoginOptions As DvLoginOptions Implements DavidAPI.LoginOptions

    Public ReadOnly Property MajorVersion As Integer Implements IApplication.MajorVersion
        Get
            Return CInt(Environment.GetEnvironmentVariable("DVAPI32_VERSION"))
        End Get
    End Property

    Public Function Logon(Optional ByVal Server As String = "", Optional ByVal User As String = "", Optional ByVal Password As String = "", Optional ByVal Domain As String = "", Optional ByVal Options As String = "", Optional ByVal Mode As String = "") As Account Implements IApplication.Logon
        Dim Root As String = Environment.GetEnvironmentVariable("DVAPI32_ROOT")
        If String.IsNullOrEmpty(Root) OrElse Not Directory.Exists(Root) Then Throw New IOException("David server not reachable: " & Root)
        Return New Account(Root)
    End Function
End Class

Public Class Account
    Implements ISiteInformation

    Public ReadOnly Property DavidRoot As String

    Sub New(ByVal Root As String)
        DavidRoot = Root
    End Sub

    Public ReadOnly Property Description As String
        Get
            Return Environment.GetEnvironmentVariable("DVAPI32_DESCRIPTION")
        End Get
    End Property

    Public ReadOnly Property SiteInformation As Object
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property SiteID As String Implements ISiteInformation.SiteID
        Get
            Return Environment.GetEnvironmentVariable("DVAPI32_SITEID")
        End Get
    End Property

    Public Function GetArchive(ByVal Name As String) As Archive
        Dim Folder As String = Path.Combine(DavidRoot, Name)
        If Not Directory.Exists(Folder) Then Throw New DirectoryNotFoundException(Folder)
        Return New Archive(Folder)
    End Function

    Public Sub Logoff()
    End Sub
End Class

Public Class Archive
    Private ReadOnly _Folder As String

    Sub New(ByVal Folder As String)
        _Folder = Folder
    End Sub

    Public Function CreateArchiveEntry() As MessageItem2
        Return New MessageItem2(_Folder)
    End Function
End Class

Public Class Field
    Public Property Value As Object
End Class

Public Class MessageItem2
    Private ReadOnly _Folder As String
    Private ReadOnly _Fields As New Dictionary(Of String, Field)

    Public ReadOnly Property Attachments As New List(Of String)

    Sub New(ByVal Folder As String)
        _Folder = Folder
    End Sub

    Public ReadOnly Property Fields(ByVal Name As String) As Field
        Get
            If Not _Fields.ContainsKey(Name) Then _Fields(Name) = New Field
            Return _Fields(Name)
        End Get
    End Property

    ''' <summary>Writes the entry as a folder in the archive: fields.txt (Name=Value lines) and a copy of each attachment.</summary>
    Public Sub Save()
        Dim Entry As String = Directory.CreateDirectory(Path.Combine(_Folder, Guid.NewGuid().ToString("N"))).FullName
        Dim Lines As New List(Of String)
        For Each Item As KeyValuePair(Of String, Field) In _Fields
            Lines.Add(Item.Key & "=" & Convert.ToString(Item.Value.Value))
        Next
        File.WriteAllLines(Path.Combine(Entry, "fields.txt"), Lines)
        For Each Attachment As String In Attachments
            File.Copy(Attachment, Path.Combine(Entry, Path.GetFileName(Attachment)))
        Next
    End Sub
End Class
