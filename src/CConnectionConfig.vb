' Keeps the currently installed server as a text file, CurInstalledSrv.cnx, in the Temp folder
' under the Ultima Online client path, so the value persists between runs. The getter and setter
' each find that path through a new CUltimaOnlineClient. When the client path or the file is
' missing, the getter returns an empty string, whereas the setter goes through GetTempFolder,
' which throws.
Option Strict On
Option Explicit On
Imports System.IO
Imports Connection.NET.UltimaOnline

Public Class CConnectionConfig

' Getters
Public Shared ReadOnly Property Version() As String
    Get
        Return Application.ProductVersion & " [RELEASE]"
    End Get
End Property

' Installed server path
Public Property InstalledServerPath() As String
    Get
        Dim UO As New CUltimaOnlineClient
        Dim Ret As String
        If UO.Path IsNot Nothing AndAlso File.Exists(UO.Path.FullName & "\Temp\CurInstalledSrv.cnx") Then
            Dim myStream As New FileStream(UO.Path.FullName & "\Temp\CurInstalledSrv.cnx", FileMode.Open, FileAccess.Read)
            Dim myReader As New StreamReader(myStream, True)

            ' ReadToEnd returns the whole stored text, with the reader picking the encoding from
            ' any byte order mark.
            Ret = myReader.ReadToEnd()
            myStream.Close()

            Return Ret
        Else
            Return ""
        End If
    End Get
    Set(ByVal Value As String)
        Dim myFolder As DirectoryInfo = GetTempFolder()
        ' An empty value clears the setting by deleting the file, so a later read returns an empty
        ' string.
        If Value <> "" Then
            If Not myFolder.Exists Then
                myFolder.Create()
            End If
            Dim u As Integer = FreeFile()
            FileOpen(u, myFolder.FullName & "\CurInstalledSrv.cnx", OpenMode.Output, OpenAccess.Write)
            Print(u, Value)
            FileClose(u)
        Else
            If myFolder.Exists Then
                If File.Exists(myFolder.FullName & "\CurInstalledSrv.cnx") Then
                    File.Delete(myFolder.FullName & "\CurInstalledSrv.cnx")
                End If
            End If
        End If
    End Set
End Property

' Used to get the temp directory
Public Function GetTempFolder() As DirectoryInfo
    Dim UO As New CUltimaOnlineClient
    If UO.Path Is Nothing Then Throw New Exception("Ultima Online is not installed properly.")
    Return New DirectoryInfo(UO.Path.FullName & "\Temp")
End Function

End Class
