' Holds a patch's name, numeric version, display version and file list; each CPatchFile keeps a
' back-reference to its owning patch, set in its constructor.
Option Strict On
Option Explicit On

Public Class CPatch
    Public Name As String
    Public Version As Integer
    Public VersionName As String
    Public Files As New List(Of CPatchFile)
End Class

Public Class CPatchFile
    Public Name As String
    Public Url As String

    Private xPatch As CPatch
    Public ReadOnly Property Patch() As CPatch
        Get
            Return xPatch
        End Get
    End Property

    Public Sub New(ByVal myPatch As CPatch)
        xPatch = myPatch
    End Sub
End Class
