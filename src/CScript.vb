' Parses script lines by testing prefixes, stripping // comments and splitting name/value pairs
' into CProperty.
Option Strict On
Option Explicit On

Public Class CScript
    Public Shared Function FirstPartIs(ByVal line As String, ByVal part As String) As Boolean
        Return (Left(line, Len(part)) = part)
    End Function

    Public Shared Function RemoveComments(ByVal line As String) As String
        ' Lines containing :// are kept whole unless they start with //; otherwise text from the
        ' first // is cut, so "a=1 // x" gives "a=1 ".
        Return If((InStr(line, "://") <> 0 And Left(line, 2) <> "//"), line, If((InStr(line, "//") <> 0), Left(line, line.IndexOf("//")), line))
    End Function

    Public Shared Function GetProperty(ByVal line As String) As CProperty
        Dim isName As Boolean = True
        Dim name As String = ""
        Dim value As String = ""

        ' Name collects letters, digits and dots up to the first space or =, dropping other
        ' characters; everything after goes into Value, so "Url = x" gives Name "Url" and Value "=
        ' x".
        For Each c As Char In line
            If (Char.IsLetter(c) OrElse Char.IsNumber(c) OrElse c = ".") AndAlso isName Then
                name &= c.ToString()
            ElseIf (c = " " OrElse c = "=") AndAlso isName Then
                isName = False
            ElseIf Not isName Then
                value &= c.ToString()
            End If
        Next

        Dim retour As New CProperty
        With retour
            .Name = name
            .Value = value
        End With
        Return retour
    End Function

    Public Class CProperty
        Public Name As String
        Public Value As String
    End Class
End Class
