' Sets up a server entry in a dialog. Browsing picks a source folder, takes the server name from
' an executable there and the login address from its login.cfg. OK copies the whole folder tree
' under the application's startup folder, named after the server, with a progress bar sized by a
' prior recursive file count. If the copy has no shard.cfg, OK writes one.
Imports System.IO
Public Class frmAjoutServeur

    Private Sub cmdBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click

        Dim OpenDialog As New FolderBrowserDialog

        If OpenDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim MyDir As New DirectoryInfo(OpenDialog.SelectedPath)
            Dim MyFile As FileInfo
            Dim MyLoginFile As FileInfo
            Dim MyFileStream As FileStream
            Dim MyStreamReader As StreamReader
            Dim sLine As String
            Dim nCommentStart As Integer
            Dim nCharArray() As Char
            txtRepertoire.Text = MyDir.FullName

            ' When several executables exist, each pass overwrites the box, so the last one listed
            ' wins.
            For Each MyFile In MyDir.GetFiles("*.exe")
                ' Cuts from the first occurrence of the extension to the end, e.g. "client.exe"
                ' gives "client".
                txtServeur.Text = MyFile.Name.Remove(MyFile.Name.IndexOf(MyFile.Extension), MyFile.Name.Length - MyFile.Name.IndexOf(MyFile.Extension))
            Next

            MyLoginFile = New FileInfo(MyDir.FullName & "\login.cfg")
            If MyLoginFile.Exists = True Then
                MyFileStream = MyLoginFile.OpenRead()
                MyStreamReader = New StreamReader(MyFileStream)

                Do Until MyStreamReader.EndOfStream = True
                    sLine = MyStreamReader.ReadLine
                    ' Text after the first '#' or ';' is treated as a comment and dropped before
                    ' matching.
                    nCharArray = New Char() {"#"c, ";"c}
                    nCommentStart = sLine.IndexOfAny(nCharArray)

                    If nCommentStart >= 0 Then
                        sLine = sLine.Substring(0, nCommentStart)
                    End If

                    If sLine.Trim <> "" Then
                        ' The match ignores case. A later matching line replaces an earlier value.
                        If sLine.ToLower.StartsWith("loginserver") Then
                            ' Takes everything after the first '='. With no '=', IndexOf gives -1,
                            ' so the whole line is kept.
                            txtLogin.Text = sLine.Substring(sLine.IndexOf("=") + 1, sLine.Length - (sLine.IndexOf("=") + 1))
                        End If
                    End If
                Loop

                MyFileStream.Close()
                MyFileStream.Dispose()
            End If

        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        If txtServeur.Text.Trim = "" Then
            MsgBox("Veuillez spécifier un nom de serveur.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        If txtLogin.Text.Trim = "" Then
            MsgBox("Veuillez spécifier une adresse et un port de login (Exemple: 203.0.113.45,2595).", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' Both buttons are disabled during the copy because DoEvents in CopyFolder keeps the form
        ' responsive to clicks.
        cmdOK.Enabled = False
        cmdCancel.Enabled = False

        Dim nSize As Integer
        Dim ToDir As New DirectoryInfo(Application.StartupPath & "\" & txtServeur.Text)
        Dim FromDir As New DirectoryInfo(txtRepertoire.Text)

        ' The count must match the one increment per file in CopyFolder, so the bar ends exactly
        ' at Maximum.
        nSize = FileCount(FromDir)

        ProgressBar1.Visible = True
        ProgressBar1.Maximum = nSize

        CopyFolder(FromDir, ToDir)

        ' An existing shard.cfg from the source folder is kept untouched.
        If System.IO.File.Exists(ToDir.FullName & "\shard.cfg") = False Then
            Using StreamWriter As New StreamWriter(ToDir.FullName & "\shard.cfg", True)
                StreamWriter.WriteLine("[SHARD]")
                StreamWriter.WriteLine("//Nom du serveur")
                StreamWriter.WriteLine("NAME=" & txtServeur.Text)
                StreamWriter.WriteLine("")
                StreamWriter.WriteLine("//Login du shard (Exemple : 127.0.0.1,2593)")
                StreamWriter.WriteLine("LOGIN=" & txtLogin.Text)
                StreamWriter.WriteLine("")
                StreamWriter.WriteLine("//Nom unique du serveur dans les fichiers de patch distant (Uniquement pour les patchs)")
                StreamWriter.WriteLine("SERIAL=" & txtServeur.Text)
                ' Writes one CLIENT block for each executable in the destination, so two
                ' executables give two CLIENT lines.
                For Each MyFile As FileInfo In ToDir.GetFiles("*.exe")
                    StreamWriter.WriteLine("")
                    StreamWriter.WriteLine("//Client utilisé")
                    StreamWriter.WriteLine("CLIENT=" & MyFile.Name)
                Next
            End Using
        End If

        lblStatus.Text = ""
        Me.DialogResult = Windows.Forms.DialogResult.OK

        Me.Close()

    End Sub

    ''' <summary>
    ''' Recursively sums files at every depth. For example, 3 files at the root and 2 in one
    ''' subfolder gives 5. Folders themselves are not counted.
    ''' </summary>
    Private Function FileCount(ByVal Dir As DirectoryInfo) As Integer
        Dim Result As Integer

        Result += Dir.GetFiles.Length

        For Each MyDir As DirectoryInfo In Dir.GetDirectories
            Result += FileCount(MyDir)
        Next

        Return Result

    End Function

    ''' <summary>
    ''' Depth-first copy: the files at each level are copied before descending into subfolders, and
    ''' each missing destination folder is created first.
    ''' </summary>
    Private Sub CopyFolder(ByVal SrcFolder As DirectoryInfo, ByVal DestFolder As DirectoryInfo)
        If Not DestFolder.Exists Then
            DestFolder.Create()
        End If

        For Each MyFile As FileInfo In SrcFolder.GetFiles
            lblStatus.Text = "Copie du fichier " & MyFile.FullName & vbCrLf & "vers " & DestFolder.FullName & "\" & MyFile.Name
            ' DoEvents before and after each copy lets the label and bar repaint on the UI thread.
            Application.DoEvents()
            ' The True argument overwrites files already present in the destination.
            MyFile.CopyTo(DestFolder.FullName & "\" & MyFile.Name, True)
            ProgressBar1.Value += 1
            Application.DoEvents()
        Next

        For Each MyFolder As DirectoryInfo In SrcFolder.GetDirectories
            Dim DestSubFolder As New DirectoryInfo(DestFolder.FullName & "\" & MyFolder.Name)

            CopyFolder(MyFolder, DestSubFolder)
        Next
    End Sub
End Class
