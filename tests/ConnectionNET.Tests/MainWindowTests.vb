Imports System.Drawing
Imports Connection.NET.UltimaOnline

Public Class MainWindowTests
    <Fact>
    Public Sub StartListsTheShardsBesideTheProgramAndSelectsTheInstalledOne()
        Using Box As New Sandbox
            Box.AddShard("ShardA", "[SHARD]" & vbLf & "NAME=Alpha")
            Box.AddShard("ShardB", "[SHARD]" & vbLf & "NAME=Beta")
            ' A shard folder named Temp must be left out of the list.
            Box.AddShard("Temp", "[SHARD]" & vbLf & "NAME=Skipped")
            Dim Config As New CConnectionConfig
            ' Recording ShardB as installed before the window opens makes it the shard the window
            ' must select at start.
            Config.InstalledServerPath = "ShardB"

            Sandbox.OnWindowThread(Sub()
                                       Dim Main As New frmMain
                                       Main.Show()
                                       Assert.Equal(CConnectionConfig.Version, Main.lblVersion.Text)
                                       Assert.Equal({"Alpha", "Beta"}, Main.lstShard.Items.Cast(Of CShard).Select(Function(S) S.Name).OrderBy(Function(N) N))
                                       Assert.Equal("Beta", CType(Main.lstShard.SelectedItem, CShard).Name)
                                       Main.Close()
                                   End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutClientFolderTheStartAsksAndTheChosenFolderIsUsedFromThenOn()
        ' No client folder is written this time, and a patch server is needed for shard B's patch
        ' URL.
        Using Box As New Sandbox(WithClient:=False), Server As New PatchServer
            File.WriteAllText(Path.Combine(Server.Folder, "server.cnx"), "[b 1]")
            Box.AddShard("ShardA", "[SHARD]" & vbCrLf & "NAME=A")
            Box.AddShard("ShardB", String.Join(vbCrLf, "[SHARD]", "NAME=B", "SERIAL=b", "PATCHURL=" & Server.Url))
            Dim Answered As Integer = 0
            ' Takes only message boxes, found by the form type's name, says No and counts them;
            ' once it returns True, Answer unhooks it, so each registration answers a single box.
            Dim AnswerNo As Func(Of Form, Boolean) = Function(F)
                                                         If F.GetType().Name <> "MessageBoxForm" Then Return False
                                                         F.DialogResult = DialogResult.No
                                                         Answered += 1
                                                         Return True
                                                     End Function
            Sandbox.OnWindowThread(Sub()
                                       ' Hooked before Show, since the missing client folder is
                                       ' expected to be reported by a box during start-up.
                                       Sandbox.Answer(AnswerNo)
                                       Dim Main As New frmMain
                                       Main.Show()
                                       Assert.Contains("Impossible de trouvé le répertoire Ultima Online", Main.txtConsole.Text)
                                       ' B's newer patch, then Exécuter, Vérification and Désinstallation tell that the folder is unknown.
                                       Sandbox.Answer(AnswerNo)
                                       Main.lstShard.SelectedIndex = Main.lstShard.FindStringExact("B")
                                       Main.lstShard.SelectedIndex = Main.lstShard.FindStringExact("A")
                                       ' Typed as Object so that the button and the two menu items
                                       ' share one loop; PerformClick is then bound at run time.
                                       For Each Command As Object In {Main.cmdExecuter, Main.mnuVerif, Main.mnuUninstall}
                                           Sandbox.Answer(AnswerNo)
                                           Command.PerformClick()
                                       Next
                                       ' Five boxes: start-up, B's patch, and one per command; an
                                       ' unanswered sixth would block the window thread until
                                       ' OnWindowThread times out.
                                       Assert.Equal(5, Answered)
                                       ' Answering No to every box leaves the main window open.
                                       Assert.False(Main.IsDisposed)
                                       Main.Close()
                                   End Sub)

            ' The chosen folder is written, then read back through a new client object, which must
            ' see it.
            Call New CUltimaOnlineClient().WriteUoPath(New DirectoryInfo(Box.ClientDir))

            Assert.Equal(Box.ClientDir, New CUltimaOnlineClient().Path.FullName)
        End Using
    End Sub

    <Fact>
    Public Sub SelectingAShardShowsItsPictureAndEnablesTheButtons()
        Using Box As New Sandbox
            ' PICTURE names a file inside the shard folder; the 40 × 20 bitmap lets the test
            ' recognise it by its size.
            Dim Dir As String = Box.AddShard("ShardA", "[SHARD]" & vbLf & "PICTURE=logo.png" & vbLf & "WEBSITE=www.example.org")
            Using Logo As New Bitmap(40, 20)
                Logo.Save(Path.Combine(Dir, "logo.png"), Imaging.ImageFormat.Png)
            End Using

            Sandbox.WithMain(Sub(Main)
                                 Assert.Equal(New Size(40, 20), Main.pctLogo.Image.Size)
                                 Assert.True(Main.cmdExecuter.Enabled AndAlso Main.cmdSiteWeb.Enabled AndAlso Main.mnuViewConfig.Enabled)
                             End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub ViewConfigurationOpensTheShardCfgInNotepad()
        Using Box As New Sandbox
            Dim Dir As String = Box.AddShard("ShardA", "[SHARD]")
            Dim Marker As String = Path.Combine(Box.Root, "notepad.txt")
            Sandbox.WriteRecorder(Path.Combine(Box.Root, "notepad.exe"), Marker)
            Dim OldPath As String = Environment.GetEnvironmentVariable("PATH")
            ' Puts Box.Root first on PATH, ':' being the Unix separator, so the recorder named
            ' notepad.exe is found before any other.
            Environment.SetEnvironmentVariable("PATH", Box.Root & ":" & OldPath)

            Try
                Sandbox.WithMain(Sub(Main) Main.mnuViewConfig.PerformClick())
                Sandbox.WaitFor(Marker)
            Finally
                ' Restored in Finally so that a failing run does not leave later tests with the
                ' changed PATH.
                Environment.SetEnvironmentVariable("PATH", OldPath)
            End Try

            ' The recorder writes its arguments, a space and its working folder, so the shard.cfg
            ' path must be the first argument.
            Assert.StartsWith(Path.Combine(Dir, "shard.cfg") & " ", File.ReadAllText(Marker))
        End Using
    End Sub

    <Fact>
    Public Sub QuitClosesTheWindow()
        Using Box As New Sandbox
            Sandbox.OnWindowThread(Sub()
                                       Dim Main As New frmMain
                                       Main.Show()
                                       ' Quit must dispose of the window, not only hide it.
                                       Main.mnuClose.PerformClick()
                                       Assert.True(Main.IsDisposed)
                                   End Sub)
        End Using
    End Sub
End Class
