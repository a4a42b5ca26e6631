Imports System.IO

''' <summary>
''' Main window. It lists the shards, keeps the selected shard patched and writes the client's login
''' and config files. It then launches the game client and exits.
''' </summary>
Public Class frmMain

#Region "Variables"
    ''' <summary>
    ''' Holds the array returned by CShard.GetShards, in the same order as the items in lstShard.
    ''' Index k in Shards therefore matches SelectedIndex k. ReloadServers refills both together,
    ''' which keeps this match.
    ''' </summary>
    Dim Shards As CShard() = New CShard() {}
    ''' <summary>
    ''' Stays True until frmMain_Load has finished the folder checks and the list reload. While it
    ''' is True, lstShard_SelectedIndexChanged ignores the index resets made during loading and
    ''' starts no patch check or download.
    ''' </summary>
    Dim ApplicationLoading As Boolean = True
    ''' <summary>
    ''' Created in frmMain_Load. Its Path stays Nothing when the folder is not found and the user
    ''' answers No. The handlers that install, uninstall or launch call UltimaOnlineDirKnown before
    ''' touching it.
    ''' </summary>
    Dim DefaultClient As UltimaOnline.CUltimaOnlineClient
#End Region

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblVersion.Text = CConnectionConfig.Version
        AddMessage("-= Connection .NET " & CConnectionConfig.Version & " =-")
        DefaultClient = New UltimaOnline.CUltimaOnlineClient()

        ' Nothing means the client folder was not found. Yes opens the folder picker, No carries
        ' on with the folder unknown, and Cancel calls Application.Exit. The same three choices
        ' are offered below when the folder is known but missing on disk.
        If DefaultClient.Path Is Nothing Then
            Select Case MsgBox("Impossible de trouver le répertoire Ultima Online pour votre ordinateur (" & IIf(DefaultClient.Is64Bit, "x64", "x86") & "). " & vbNewLine & vbNewLine & _
                        "Voulez-vous indiquer l'endroit où se trouve Ultima Online sur votre ordinateur afin que l'application corrige le problème ?", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel)
                Case MsgBoxResult.Yes
                    SetUltimaOnlineDir()
                Case MsgBoxResult.No

                Case MsgBoxResult.Cancel
                    Application.Exit()
            End Select
        Else
            If Not DefaultClient.Path.Exists Then
                Select Case MsgBox("Le répertoire Ultima Online pour votre ordinateur (" & IIf(DefaultClient.Is64Bit, "x64", "x86") & ") semble invalide. " & vbNewLine & vbNewLine & _
                            "Voulez-vous le spécifier afin que Connection corrige ce problème ?", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel)
                    Case MsgBoxResult.Yes
                        SetUltimaOnlineDir()
                    Case MsgBoxResult.No

                    Case MsgBoxResult.Cancel
                        Application.Exit()
                End Select
            End If
        End If

        ' Path can still be Nothing after a No or a cancelled picker. Reading FullName then
        ' throws, and the error text is logged instead of the folder.
        Try
            AddMessage("Répertoire Ultima Online = " & DefaultClient.Path.FullName)
        Catch ex As Exception
            AddMessage("Impossible de trouvé le répertoire Ultima Online: " & ex.Message)
        End Try

        ReloadServers()

        ' InstalledServerPath holds the directory name of the last installed shard. An empty value
        ' leaves nothing selected.
        Dim oConfig As New CConnectionConfig
        Dim sInstalledServerPath As String = oConfig.InstalledServerPath
        ' Cleared before SelectedIndex is set, so restoring the saved shard does run
        ' lstShard_SelectedIndexChanged. That can start a patch check and a download right at
        ' startup.
        ApplicationLoading = False
        If sInstalledServerPath = "" Then
            lstShard.SelectedIndex = -1
        Else
            Dim k = 0
            Dim bFound As Boolean = False
            ' Matching ignores case and surrounding spaces, so a saved " MyShard " selects a shard
            ' whose folder is "myshard". The first match wins. k is a valid list index only
            ' because ReloadServers added the items in Shards order. With no match the selection
            ' is cleared.
            For Each item As CShard In Shards
                If item.Directory.Name.Trim.ToLower = sInstalledServerPath.Trim.ToLower Then
                    lstShard.SelectedIndex = k
                    bFound = True
                    Exit For
                End If
                k += 1
            Next
            If Not bFound Then
                lstShard.SelectedIndex = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same matching as the end of frmMain_Load, but ApplicationLoading is left unchanged. If it is
    ''' still True, the selection change runs no patch check.
    ''' </summary>
    Private Sub SelectDefaultServer()
        Dim oConfig As New CConnectionConfig
        Dim sInstalledServerPath As String = oConfig.InstalledServerPath
        If sInstalledServerPath = "" Then
            lstShard.SelectedIndex = -1
        Else
            Dim k = 0
            Dim bFound As Boolean = False
            For Each item As CShard In Shards
                If item.Directory.Name.Trim.ToLower = sInstalledServerPath.Trim.ToLower Then
                    lstShard.SelectedIndex = k
                    bFound = True
                    Exit For
                End If
                k += 1
            Next
            If Not bFound Then
                lstShard.SelectedIndex = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the selection and disables the launch and website buttons before replacing the list.
    ''' After loading, the reset to -1 runs the deselect branch of lstShard_SelectedIndexChanged.
    ''' </summary>
    Private Sub ReloadServers()

        lstShard.SelectedIndex = -1
        cmdExecuter.Enabled = False
        cmdSiteWeb.Enabled = False
        lstShard.BackColor = System.Drawing.Color.FromArgb(40, 40, 40)
        Shards = CShard.GetShards
        ' BeginUpdate and EndUpdate stop repainting while the items are cleared and added.
        ' DisplayMember makes the list show each CShard's Name property.
        lstShard.BeginUpdate()
        lstShard.DisplayMember = "Name"
        lstShard.Items.Clear()
        For Each Server As CShard In Shards
            ' Every newly loaded shard sends its SysMessage events to the console through
            ' ShardMessage.
            AddHandler Server.SysMessage, AddressOf ShardMessage
            lstShard.Items.Add(Server)
        Next
        lstShard.EndUpdate()

    End Sub

    Private Sub ShardMessage(ByVal sender As Object, ByVal e As ShardEventArgs)
        Me.AddMessage(e.Message)
    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Loads the shard's logo, then compares LastPatchVersion with the installed Version. If the
    ''' remote version is newer, the download window runs modally before the launch and uninstall
    ''' menus are enabled; for example, 5 against 3 downloads, while 3 against 3 only enables the
    ''' buttons. If LastPatchVersion throws, iShardVersion stays 0, so the download is skipped
    ''' whenever Version is 0 or more.
    ''' </summary>
    Private Sub lstShard_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstShard.SelectedIndexChanged
        If ApplicationLoading Then Exit Sub
        If lstShard.SelectedIndex >= 0 Then
            mnuViewConfig.Enabled = True
            Dim Shard As CShard = lstShard.SelectedItem
            Try
                If File.Exists(Shard.Directory.FullName & "\" & Shard.Picture) Then
                    ' The old image is disposed only after the new one is assigned, so the picture
                    ' box never holds a disposed image. Image.FromFile keeps the file locked until
                    ' its image is disposed.
                    Dim OldLogo As Image = pctLogo.Image
                    pctLogo.Image = Image.FromFile(Path.Combine(Shard.Directory.FullName, Shard.Picture))
                    If OldLogo IsNot Nothing Then OldLogo.Dispose()
                End If
                ' Lets the form repaint the new logo before the version check, which may be slow.
                Application.DoEvents()
            Catch ex As Exception
                MsgBox("Erreur lors de la lecture de l'image " & Shard.Directory.FullName & "\" & Shard.Picture & ". Details : " & ex.Message, MsgBoxStyle.Critical)
            End Try
            Dim iShardVersion As Integer = 0
            Try
                iShardVersion = Shard.LastPatchVersion
            Catch ex As Exception
                MsgBox("Une erreur est survenu pendant la tentative de vérification de la dernière version disponible du serveur " & Shard.Name & "." & vbNewLine & vbNewLine & "Raison : " & ex.Message, MsgBoxStyle.Critical)
            End Try
            If iShardVersion > Shard.Version Then
                ' With the folder unknown, the handler returns before any download. The launch and
                ' uninstall controls keep whatever state they had.
                If Not UltimaOnlineDirKnown() Then Exit Sub
                Try
                    ' ShowDialog blocks until the download window closes. The buttons are then
                    ' enabled whatever the window did, unless an exception escapes it.
                    Dim oDownload As New FrmDownload(Shard)
                    oDownload.frmParent = Me
                    If Shard.HtmlPatchUrl <> "" Then
                        oDownload.wbBrowser.Navigate(Shard.HtmlPatchUrl)
                    End If
                    oDownload.ShowDialog()
                    oDownload.Dispose()
                    cmdExecuter.Enabled = True
                    mnuUninstall.Enabled = True
                    If Shard.WebSite <> "" Then
                        cmdSiteWeb.Enabled = True
                    Else
                        cmdSiteWeb.Enabled = False
                    End If
                Catch ex As Exception
                    MsgBox("Une erreur est survenu pendant le téléchargement de la dernière version disponible du serveur " & Shard.Name & "." & vbNewLine & vbNewLine & "Raison : " & ex.Message, MsgBoxStyle.Critical)
                End Try
            Else
                cmdExecuter.Enabled = True
                mnuUninstall.Enabled = True
                If Shard.WebSite <> "" Then
                    cmdSiteWeb.Enabled = True
                Else
                    cmdSiteWeb.Enabled = False
                End If
            End If
        Else
            mnuUninstall.Enabled = False
            mnuViewConfig.Enabled = False
            cmdSiteWeb.Enabled = False
            cmdExecuter.Enabled = False
        End If
    End Sub

    Private Sub cmdSiteWeb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSiteWeb.Click
        Dim Shard As CShard = lstShard.SelectedItem
        Dim siteUri As Uri = Nothing
        If Not Uri.TryCreate(Shard.WebSite, UriKind.Absolute, siteUri) Then
            Uri.TryCreate("http://" & Shard.WebSite, UriKind.Absolute, siteUri)
        End If
        If siteUri IsNot Nothing AndAlso (siteUri.Scheme = Uri.UriSchemeHttp OrElse siteUri.Scheme = Uri.UriSchemeHttps) Then
            System.Diagnostics.Process.Start(siteUri.AbsoluteUri)
        End If
    End Sub

    ''' <summary>
    ''' Disables the button and shows the wait cursor during the work. It installs the shard when it
    ''' differs from the saved one, writes the login files and starts the client. The application
    ''' exits afterwards, even if StartApp only reported an error.
    ''' </summary>
    Private Sub cmdExecuter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExecuter.Click
        If Not UltimaOnlineDirKnown() Then Exit Sub
        Dim Shard As CShard = lstShard.SelectedItem
        cmdExecuter.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()
        Dim config As New CConnectionConfig
        ' Unlike the startup match, this is a plain comparison without Trim or ToLower. A saved
        ' name that differs only in case or spaces therefore causes a reinstall.
        If Shard.Directory.Name <> config.InstalledServerPath Then
            Shard.Install(DefaultClient)
        End If
        InitLogin(Shard)

        ' An empty Client runs client.exe. Otherwise Shard.Client is a file name inside the client
        ' folder.
        If Shard.Client = "" Then
            StartApp(New FileInfo(DefaultClient.Path.FullName & "\client.exe"))
        Else
            StartApp(New FileInfo(DefaultClient.Path.FullName & "\" & Shard.Client))
        End If
        Me.Cursor = Cursors.Default
        cmdExecuter.Enabled = True

        Application.Exit()
    End Sub

    ''' <summary>
    ''' Packs major and minor into one number. For example, 6.2 becomes 6 + 2/10 = 6.2, which
    ''' StartApp treats as Windows 8.
    ''' </summary>
    Private Function GetWindowsVersion() As Single
        Return Environment.OSVersion.Version.Major + (Environment.OSVersion.Version.Minor / 10)
    End Function

    Private Sub StartApp(ByVal ExeFilePath As FileInfo)

        Dim WindowsVersion As Single = GetWindowsVersion()
        Dim IsXPCompatibility As Boolean = False
        ' Only versions from 6.2 up to, but not including, 6.3 get the compatibility layer. Other
        ' versions launch unchanged.
        If WindowsVersion >= 6.2F AndAlso WindowsVersion < 6.3 Then ' Windows 8...
            IsXPCompatibility = True
            ' Writes the per-user WINXPSP3 layer under the executable's full path, and only when
            ' no value exists yet. A compatibility setting the user already chose is kept. A
            ' registry failure is shown, but the launch still goes on.
            Try
                ' Run as XP SP3 in windows 8
                If (My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers", ExeFilePath.FullName, "") = "") Then
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers", ExeFilePath.FullName, "WINXPSP3")
                End If
            Catch ex As Exception
                MsgBox("Error while writing to registry. -> " & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End Try
        End If

        Try
            If IsXPCompatibility Then
                AddMessage("Exécution (XPSP3) de '" & ExeFilePath.FullName & "'")
            Else
                AddMessage("Exécution de '" & ExeFilePath.FullName & "'")
            End If
            ' The working directory is the client folder, the same folder where InitLogin wrote
            ' login.cfg and uo.cfg. ErrorDialog lets Windows show its own dialog if the start
            ' fails.
            Dim oStartInfo As New System.Diagnostics.ProcessStartInfo(ExeFilePath.FullName)
            oStartInfo.WorkingDirectory = ExeFilePath.Directory.FullName
            oStartInfo.ErrorDialog = True
            System.Diagnostics.Process.Start(oStartInfo)
        Catch ex As Exception
            AddMessage("Erreur lors de l'éxécution de '" & ExeFilePath.FullName & "'")
            MsgBox("Erreur lors de l'éxécution de '" & ExeFilePath.FullName & "'. " & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites login.cfg on every launch as a single LoginServer line, then merges the shard's
    ''' UoCfgItems into uo.cfg. A failure in the first part does not stop the second.
    ''' </summary>
    Private Sub InitLogin(ByVal Shard As CShard)
        Try
            Dim intFileName As Integer = FreeFile()
            FileOpen(intFileName, DefaultClient.Path.FullName & "\login.cfg", OpenMode.Output)
            PrintLine(intFileName, "LoginServer=" & Shard.Login)
            FileClose(intFileName)
        Catch ex As Exception
            MsgBox("Unable to write '" & DefaultClient.Path.FullName & "\login.cfg'. Details " & ex.Message, MsgBoxStyle.Critical)
        End Try
        Try
            ' Only shards with UoCfgItems touch uo.cfg. Every line is read trimmed, including
            ' comments and blank lines, and rewritten in the same order. uo.cfg must already
            ' exist; opening a missing file throws, so the message box appears and nothing is
            ' written.
            If Shard.UoCfgItems.Count > 0 Then
                Dim items As New ArrayList
                Dim intFileName As Integer = FreeFile()
                FileOpen(intFileName, DefaultClient.Path.FullName & "\uo.cfg", OpenMode.Input, OpenAccess.Read, OpenShare.Shared, -1)
                While Not EOF(intFileName)
                    items.Add(LineInput(intFileName).Trim)
                End While
                FileClose(intFileName)
                Dim bItemsModified As Boolean = False
                For Each line As String In Shard.UoCfgItems
                    ' Each shard item is parsed by CScript.GetProperty and matched by name,
                    ' ignoring case, against every non-empty line not starting with ";". For
                    ' example, with "Width=800" in the file, an item "width=1024" replaces that
                    ' line with "width=1024". An item absent from the file is appended.
                    Dim PropertyToAdd As CScript.CProperty = CScript.GetProperty(line)
                    Dim bPropAlreadySet As Boolean = False
                    Dim iPosition As Integer = 0
                    Dim iLine As Integer = -1
                    ' If the name appears on several lines, iLine ends on the last line whose
                    ' value differs, and only that line is replaced. A matching line with the same
                    ' value still counts as set, so no duplicate is appended.
                    For Each item As String In items
                        If Not item.StartsWith(";") AndAlso item <> "" Then
                            Dim FileProperty As CScript.CProperty = CScript.GetProperty(item)
                            If PropertyToAdd.Name.ToLower = FileProperty.Name.ToLower Then
                                If PropertyToAdd.Value <> FileProperty.Value Then
                                    bItemsModified = True
                                    iLine = iPosition
                                End If
                                bPropAlreadySet = True
                            End If
                        End If
                        iPosition += 1
                    Next
                    If iLine >= 0 Then
                        items(iLine) = PropertyToAdd.Name & "=" & PropertyToAdd.Value
                        AddMessage(PropertyToAdd.Name & "=" & PropertyToAdd.Value & " -> UO.cfg")
                    End If
                    If Not bPropAlreadySet Then
                        items.Add(PropertyToAdd.Name & "=" & PropertyToAdd.Value)
                        bItemsModified = True
                        AddMessage(PropertyToAdd.Name & "=" & PropertyToAdd.Value & " -> UO.cfg")
                    End If
                Next
                intFileName = FreeFile()
                ' The file is rewritten only when a value was replaced or appended. Output mode
                ' truncates it before the kept and merged lines are written back.
                If bItemsModified Then
                    FileOpen(intFileName, DefaultClient.Path.FullName & "\uo.cfg", OpenMode.Output, OpenAccess.Write, OpenShare.Shared, -1)
                    For Each item As String In items
                        PrintLine(intFileName, item)
                    Next
                    FileClose(intFileName)
                    AddMessage("UO.cfg exported.")
                End If
            End If
        Catch ex As Exception
            MsgBox("Unable to write '" & DefaultClient.Path.FullName & "\uo.cfg'. Details " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs Shard.Install whatever the saved shard is, so the selected shard's files are rechecked
    ''' on demand.
    ''' </summary>
    Private Sub mnuVerif_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuVerif.Click
        If Not UltimaOnlineDirKnown() Then Exit Sub
        If lstShard.SelectedIndex >= 0 Then
            cmdExecuter.Enabled = False
            Dim Shard As CShard = lstShard.SelectedItem
            Shard.Install(DefaultClient)
            cmdExecuter.Enabled = True
            AddMessage("Vérification des fichiers terminé !")
        Else
            MsgBox("Vous devez avoir un serveur sélectionner pour vérifier ses fichiers.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
        End If
    End Sub

    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        System.Diagnostics.Process.Start("http://www.miratix.net/")
    End Sub

    ''' <summary>
    ''' Every console message goes through here. The TextChanged handler then scrolls to the new
    ''' line.
    ''' </summary>
    Public Sub AddMessage(ByVal message As String)
        txtConsole.Text &= message & vbNewLine
    End Sub

    ''' <summary>
    ''' Moving the caret to the end and calling ScrollToCaret keeps the newest line visible.
    ''' DoEvents lets the console repaint while long work, such as installs, runs on the UI thread.
    ''' </summary>
    Private Sub txtConsole_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtConsole.TextChanged
        If txtConsole.TextLength > 0 Then
            txtConsole.SelectionStart = txtConsole.TextLength
            txtConsole.ScrollToCaret()
            Application.DoEvents()
        End If
    End Sub

    Private Sub mnuUoDirChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUoDirChange.Click
        SetUltimaOnlineDir()
    End Sub

    ''' <summary>
    ''' The picker opens at the current folder when one is known. WriteUoPath stores the chosen
    ''' folder, and any error is shown instead of the confirmation.
    ''' </summary>
    Public Sub SetUltimaOnlineDir()
        If DefaultClient.Path IsNot Nothing AndAlso DefaultClient.Path.FullName <> "" Then
            fblUoDir.SelectedPath = DefaultClient.Path.FullName
        End If
        If fblUoDir.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Try
                DefaultClient.WriteUoPath(New DirectoryInfo(fblUoDir.SelectedPath))
                MsgBox("Le répertoire d'Ultima Online fut modifié pour '" & fblUoDir.SelectedPath & "'", MsgBoxStyle.Information)
            Catch ex As Exception
                MsgBox("Une erreur est survenue pendant la modification du répertoire UO. Détails : " & ex.Message, MsgBoxStyle.Critical)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' After a No to the question at start, the client's folder stays unknown until it is given.
    ''' </summary>
    Private Function UltimaOnlineDirKnown() As Boolean
        ' Only Nothing is rejected, so a folder that is known but missing on disk passes this
        ' check.
        If DefaultClient.Path IsNot Nothing Then Return True
        MsgBox("Le répertoire Ultima Online est inconnu. Indiquez-le par « Modification du répertoire Ultima Online ».", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
        Return False
    End Function

    ''' <summary>
    ''' Opens the shard's shard.cfg in Notepad. The menu is enabled only while a shard is selected.
    ''' </summary>
    Private Sub mnuViewConfig_Click(sender As System.Object, e As System.EventArgs) Handles mnuViewConfig.Click
        Dim Shard As CShard = lstShard.SelectedItem
        System.Diagnostics.Process.Start("notepad.exe", Path.Combine(Shard.Directory.FullName, "shard.cfg"))
    End Sub

    Private Sub mnuUninstall_Click(sender As System.Object, e As System.EventArgs) Handles mnuUninstall.Click
        If Not UltimaOnlineDirKnown() Then Exit Sub
        Dim Shard As CShard = lstShard.SelectedItem
        ' The shard is held in a local variable, so its Name is still available for the message
        ' after the selection is reset. The reset to -1 disables the buttons and menus through
        ' lstShard_SelectedIndexChanged.
        Shard.Uninstall(DefaultClient)
        lstShard.SelectedIndex = -1
        AddMessage("Déinstallation des fichiers du serveur """ & Shard.Name & """ terminé !")
    End Sub

    Private Sub mnuAjout_Click(sender As System.Object, e As System.EventArgs) Handles mnuAjout.Click
        Dim frmAjout As New frmAjoutServeur
        Dim frmResult = frmAjout.ShowDialog()
        ' Reloads the list only when the add dialog returns OK. The reload clears the current
        ' selection.
        If frmResult = Windows.Forms.DialogResult.OK Then
            ReloadServers()
        End If
    End Sub
End Class
