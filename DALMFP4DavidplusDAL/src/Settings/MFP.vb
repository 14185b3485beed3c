' Keeps two in-memory lists, one of user name pairs with a hold flag and one of work entries
' holding three strings, and writes each list to an XML file and reads it back. UserManager can
' also look up one user name from the other, while WorkManager only adds, removes and stores
' entries. Each load replaces the whole list with the file's contents, so items added before
' loading are lost.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Xml.Serialization

Namespace Settings
Public Class UserManager

    Private _Userlist As New List(Of User)
    ''' <summary>
    ''' The getter hands out the live list, so changes made through it are what sav later writes.
    ''' </summary>
    Public Property Userlist() As List(Of User)
        Get
            Return _Userlist
        End Get
        Set(ByVal value As List(Of User))
            _Userlist = value
        End Set
    End Property

    Public Sub Add(ByVal HpUserName As String, ByVal DavidUserName As String, ByVal UserHold As Boolean)
        _Userlist.Add(New User(HpUserName, DavidUserName, UserHold))
    End Sub

    Public Function Remove(ByVal RemoveUser As User) As Boolean
        Return _Userlist.Remove(RemoveUser)
    End Function
    ''' <summary>
    ''' Linear search in list order: with duplicate HpName entries the first match wins, and no
    ''' match returns vbNullString, which is Nothing.
    ''' </summary>
    Public Function GetDavidName(ByVal HPUserName As String) As String
        For Each CurrUser As User In _Userlist
            If CurrUser.HpName = HPUserName Then
                Return CurrUser.DavidName
            End If
        Next
        Return vbNullString
    End Function

    Public Sub sav(ByVal FullFileName As String)
        ' The writer is opened before Try, so a failure to open the file propagates unwrapped; an
        ' existing file is overwritten, not appended to.
        Dim writer As StreamWriter = New StreamWriter(FullFileName)
        Try
            Dim ser As XmlSerializer = New XmlSerializer(GetType(List(Of User)))
            ser.Serialize(writer, _Userlist)
        Catch ex As Exception
            ' The rethrow keeps the message but turns every error into a plain Exception, so
            ' callers must read InnerException to learn the real type.
            Throw New Exception(ex.Message, ex)
        Finally
            writer.Close()
        End Try
    End Sub

    Public Sub loading(ByVal FullFileName As String)
        Dim reader As StreamReader = New StreamReader(FullFileName)
        Try
            Dim ser As XmlSerializer = New XmlSerializer(GetType(List(Of User)))
            ' The list is only replaced after Deserialize succeeds, so a failed load leaves the
            ' previous contents in place.
            _Userlist = CType(ser.Deserialize(reader), List(Of User))
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            reader.Close()
        End Try
    End Sub
End Class

Public Class Work
    Private _Typ As String
    Private _Quelle As String
    Private _Ziel As String

    Public Property Typ() As String
        Get
            Return _Typ
        End Get
        Set(ByVal value As String)
            _Typ = value
        End Set
    End Property

    Public Property Quelle() As String
        Get
            Return _Quelle
        End Get
        Set(ByVal value As String)
            _Quelle = value
        End Set
    End Property

    Public Property Ziel() As String
        Get
            Return _Ziel
        End Get
        Set(ByVal value As String)
            _Ziel = value
        End Set
    End Property

    Public Sub New(ByVal WorkTyp As String, ByVal WorkQuelle As String, ByVal WorkZiel As String)
        _Typ = WorkTyp
        _Quelle = WorkQuelle
        _Ziel = WorkZiel
    End Sub

    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor to rebuild Work items when
    ''' WorkManager.loading reads a file.
    ''' </summary>
    Public Sub New()

    End Sub


End Class

Public Class WorkManager

    Private _WorkList As New List(Of Work)


    Public Sub Add(ByVal WorkTyp As String, ByVal WorkQuelle As String, ByVal WorkZiel As String)
        _WorkList.Add(New Work(WorkTyp, WorkQuelle, WorkZiel))
    End Sub
    Public Function Remove(ByVal WorkItem As Work) As Boolean
        Return _WorkList.Remove(WorkItem)
    End Function

    Public Sub save(ByVal FullFileName As String)
        Dim writer As StreamWriter = New StreamWriter(FullFileName)
        Try
            Dim ser As XmlSerializer = New XmlSerializer(GetType(List(Of Work)))
            ser.Serialize(writer, _WorkList)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            writer.Close()
        End Try
    End Sub

    Public Sub loading(ByVal FullFileName As String)
        Dim reader As StreamReader = New StreamReader(FullFileName)
        Try
            Dim ser As XmlSerializer = New XmlSerializer(GetType(List(Of Work)))
            ' A successful load discards every entry added earlier through Add.
            _WorkList = CType(ser.Deserialize(reader), List(Of Work))
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            reader.Close()
        End Try
    End Sub

    Public Property WorkList() As List(Of Work)
        Get
            Return _WorkList
        End Get
        Set(ByVal value As List(Of Work))
            _WorkList = value
        End Set
    End Property
End Class
End Namespace
