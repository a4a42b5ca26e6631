''' <summary>
''' Drives the add-shard path on the shared window thread: an Answer handler fills the add dialog
''' with a source folder, a name and a login and presses OK, then the main window selects the new
''' shard by name and runs it. The source's client.exe is a recorder script, so running the client
''' writes a marker file, which the test waits for before checking shard.cfg, login.cfg and the
''' client's working folder.
''' </summary>
Public Class AddShardTests
    <Fact>
    Public Sub NewShardIsCopiedBesideTheProgramAndItsLoginReachesLoginCfg()
        Using Box As New Sandbox
            Dim Source As String = Path.Combine(Box.Root, "source")
            Directory.CreateDirectory(Source)
            Dim Marker As String = Path.Combine(Box.Root, "client.txt")
            Sandbox.WriteRecorder(Path.Combine(Source, "client.exe"), Marker)
            Dim Target As String = Box.Beside("Nouveau")

            Sandbox.OnWindowThread(Sub()
                                       Sandbox.Answer(Function(F)
                                                          Dim Dialog As frmAjoutServeur = TryCast(F, frmAjoutServeur)
                                                          If Dialog Is Nothing Then Return False
                                                          Dialog.txtRepertoire.Text = Source
                                                          Dialog.txtServeur.Text = "Nouveau"
                                                          Dialog.txtLogin.Text = "127.0.0.1,2600"
                                                          Dialog.cmdOK.PerformClick()
                                                          Return True
                                                      End Function)
                                       Dim Main As New frmMain
                                       Main.Show()
                                       Main.mnuAjout.PerformClick()
                                       ' FindIndex gives -1 when no shard is named Nouveau, which
                                       ' leaves the list with no selection.
                                       Main.lstShard.SelectedIndex = Main.lstShard.Items.Cast(Of CShard).ToList().FindIndex(Function(S) S.Name = "Nouveau")
                                       Main.cmdExecuter.PerformClick()
                                   End Sub)
            ' WaitFor gives up quietly after about ten seconds, and then the asserts below fail.
            Sandbox.WaitFor(Marker)

            Assert.True(File.Exists(Path.Combine(Target, "shard.cfg")))
            Assert.Equal("LoginServer=127.0.0.1,2600", File.ReadAllLines(Box.ClientFile("login.cfg"))(0))
            Assert.EndsWith(Box.ClientDir & vbLf, File.ReadAllText(Marker))
        End Using
    End Sub
End Class
