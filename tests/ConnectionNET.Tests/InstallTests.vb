Imports Connection.NET.UltimaOnline

Public Class InstallTests
    ''' <summary>
    ''' The lines are joined with vbLf; the [UO.CFG] section holds the settings the run must merge
    ''' into the client's uo.cfg.
    ''' </summary>
    Private Const ShardCfg As String = "[SHARD]" & vbLf & "NAME=Install" & vbLf & "LOGIN=127.0.0.1,2600" & vbLf & "[UO.CFG]" & vbLf & "WindowMode=on" & vbLf & "NewKey=5"

    ''' <summary>
    ''' A client folder with art.mul, which the shard changes, and same.txt, which it holds unchanged.
    ''' </summary>
    Private Shared Function NewShard(ByVal Box As Sandbox) As String
        ' art.mul exists in the client before the install, so it must be backed up; added.txt does
        ' not, so the install must leave a .del marker for it instead.
        File.WriteAllText(Box.ClientFile("art.mul"), "original")
        Dim Dir As String = Box.AddShard("ShardInstall", ShardCfg, "art.mul", "shard art", "added.txt", "added", "same.txt", "same")
        ' Copying makes same.txt identical in both folders, the case in which no backup may be
        ' taken.
        File.Copy(Path.Combine(Dir, "same.txt"), Box.ClientFile("same.txt"))
        Return Dir
    End Function

    <Fact>
    Public Sub ExecuteInstallsWritesLoginAndUoCfgStartsTheClientAndQuits()
        Using Box As New Sandbox
            NewShard(Box)
            ' WindowMode must take the shard's value, the commented ;NewKey line must stay
            ' untouched, and NewKey=5 must be appended at the end, as the last assert spells out.
            File.WriteAllLines(Box.ClientFile("uo.cfg"), {"WindowMode=off", ";NewKey=1", "Other=1"})
            Dim Marker As String = Path.Combine(Box.Root, "client.txt")
            Sandbox.WriteRecorder(Box.ClientFile("client.exe"), Marker)
            Dim Closed As Boolean

            Sandbox.WithMain(Sub(Main)
                                 Main.cmdExecuter.PerformClick()
                                 ' Read on the window thread just after the click: Executer is
                                 ' expected to close the main window itself.
                                 Closed = Main.IsDisposed
                             End Sub)
            Sandbox.WaitFor(Marker)

            Assert.True(Closed)
            Assert.EndsWith(Box.ClientDir & vbLf, File.ReadAllText(Marker))
            Assert.Equal("shard art", File.ReadAllText(Box.ClientFile("art.mul")))
            Assert.Equal("original", File.ReadAllText(Box.ClientFile("Temp/art.mul")))
            Assert.True(File.Exists(Box.ClientFile("Temp/added.txt.del")))
            Assert.Equal("ShardInstall", New CConnectionConfig().InstalledServerPath)
            Assert.Equal({"LoginServer=127.0.0.1,2600"}, File.ReadAllLines(Box.ClientFile("login.cfg")))
            Assert.Equal({"WindowMode=on", ";NewKey=1", "Other=1", "NewKey=5"}, File.ReadAllLines(Box.ClientFile("uo.cfg")))
        End Using
    End Sub

    <Fact>
    Public Sub VerificationInstallsTheSelectedShardAgain()
        Using Box As New Sandbox
            NewShard(Box)
            ' The first Vérification installs the shard; the file is then damaged, so the second
            ' one must bring the shard's version back while the backup keeps the first original.
            Sandbox.WithMain(Sub(Main) Main.mnuVerif.PerformClick())
            File.WriteAllText(Box.ClientFile("art.mul"), "damaged")

            Sandbox.WithMain(Sub(Main)
                                 Main.mnuVerif.PerformClick()
                                 Assert.Contains("Vérification des fichiers terminé !", Main.txtConsole.Text)
                             End Sub)

            Assert.Equal("shard art", File.ReadAllText(Box.ClientFile("art.mul")))
            Assert.Equal("original", File.ReadAllText(Box.ClientFile("Temp/art.mul")))
        End Using
    End Sub

    <Fact>
    Public Sub UninstallRestoresTheOriginalsAndForgetsTheShard()
        Using Box As New Sandbox
            NewShard(Box)
            Sandbox.WithMain(Sub(Main) Main.mnuVerif.PerformClick())

            Sandbox.WithMain(Sub(Main)
                                 Main.mnuUninstall.PerformClick()
                                 Assert.Equal(-1, Main.lstShard.SelectedIndex)
                             End Sub)

            Assert.Equal("original", File.ReadAllText(Box.ClientFile("art.mul")))
            Assert.False(File.Exists(Box.ClientFile("added.txt")))
            Assert.Equal("", New CConnectionConfig().InstalledServerPath)
        End Using
    End Sub

    <Fact>
    Public Sub BackupLeavesUnchangedFilesAloneAndAnUpdateTakesNone()
        Using Box As New Sandbox
            Dim Dir As String = NewShard(Box)
            Dim Client As New CUltimaOnlineClient()
            Dim Shard As CShard = CShard.GetShards().Single()
            Dim SameTime As Date = File.GetLastWriteTime(Box.ClientFile("same.txt"))
            ' A nested folder in the shard checks that the install copies subfolders and the
            ' uninstall removes their files.
            Directory.CreateDirectory(Path.Combine(Dir, "sub"))
            File.WriteAllText(Path.Combine(Dir, "sub", "p2b.txt"), "in sub")

            Sandbox.OnWindowThread(Sub() Shard.Install(Client))
            Assert.Equal("in sub", File.ReadAllText(Box.ClientFile("sub/p2b.txt")))
            File.WriteAllText(Path.Combine(Dir, "art.mul"), "shard art 2")
            ' The shard's art.mul changes between install and update; the client copy must follow
            ' it while the backup still holds the client's own original.
            Shard.Update(Client, True)

            Assert.Equal("shard art 2", File.ReadAllText(Box.ClientFile("art.mul")))
            Assert.Equal("original", File.ReadAllText(Box.ClientFile("Temp/art.mul")))
            Assert.False(File.Exists(Box.ClientFile("Temp/same.txt")) OrElse File.Exists(Box.ClientFile("Temp/same.txt.del")))
            Shard.Uninstall(Client)
            Assert.Equal("original", File.ReadAllText(Box.ClientFile("art.mul")))
            ' Uninstall must not rewrite same.txt, so even its write time stays the same.
            Assert.Equal(SameTime, File.GetLastWriteTime(Box.ClientFile("same.txt")))
            Assert.False(File.Exists(Box.ClientFile("sub/p2b.txt")))
        End Using
    End Sub

    ''' <summary>
    ''' Turns each Int32 into four bytes in the machine's byte order, the layout of the index and
    ''' verdata records built below.
    ''' </summary>
    Private Shared Function Ints(ParamArray Values() As Integer) As Byte()
        Return Values.SelectMany(Function(V) BitConverter.GetBytes(V)).ToArray()
    End Function

    <Fact>
    Public Sub VerdataAppendsHandledBlocksAndSkipsTheOthers()
        Using Box As New Sandbox
            File.WriteAllBytes(Box.ClientFile("art.mul"), {1, 2, 3, 4})
            ' Two index entries of three Int32 each: entry 0 at offset 0 with 4 bytes, and entry 1
            ' empty with offset -1.
            File.WriteAllBytes(Box.ClientFile("artidx.mul"), Ints(0, 4, 0, -1, 0, 0))
            File.WriteAllBytes(Box.ClientFile("statics0.mul"), {5})
            File.WriteAllBytes(Box.ClientFile("staidx0.mul"), Ints(-1, 0, 0))
            ' Four blocks: Art entry 1 (data at 84), Art entry 0 with data past the file's end, an unhandled file, Statics entry 0.
            File.WriteAllBytes(Box.ClientFile("verdata.mul"), Ints(4, 4, 1, 84, 4, 7, 4, 0, 500, 4, 0, 99, 0, 84, 4, 0, 2, 0, 84, 4, 0).Concat({9, 8, 7, 6}).ToArray())

            ' verdata.mul holds a count of 4 and four 20-byte records (file, entry, offset,
            ' length, last value), so the data begins at 4 + 4 × 20 = 84; three records point at
            ' the 4 bytes there and one points at offset 500, past the end.
            Dim Verdata As New CVerdata(New CUltimaOnlineClient(New DirectoryInfo(Box.ClientDir)))
            Verdata.PatchVerdata(Box.ClientDir)

            ' Handled blocks are appended: art.mul grows from 4 to 8 bytes and entry 1 becomes
            ' offset 4, length 4, with the record's 7 as its third value; statics0.mul grows from
            ' 1 byte, so its entry gets offset 1.
            Assert.Equal(New Byte() {1, 2, 3, 4, 9, 8, 7, 6}, File.ReadAllBytes(Box.ClientFile("art.mul")))
            Assert.Equal(Ints(0, 4, 0, 4, 4, 7), File.ReadAllBytes(Box.ClientFile("artidx.mul")))
            Assert.Equal(New Byte() {5, 9, 8, 7, 6}, File.ReadAllBytes(Box.ClientFile("statics0.mul")))
            Assert.Equal(Ints(1, 4, 0), File.ReadAllBytes(Box.ClientFile("staidx0.mul")))
            ' GetData reads the first record's 4 bytes at offset 84.
            Assert.Equal(New Byte() {9, 8, 7, 6}, Verdata.VerdataData(0).GetData(Box.ClientFile("verdata.mul")))
        End Using
    End Sub

    <Fact>
    Public Sub SaveAndSaveAsWriteTheChangedBlocksAndKeepThePatchData()
        Using Box As New Sandbox(WithClient:=False)
            ' One record (4, 1, 24, 2, 7): its data starts at 4 + 20 = 24 and is the 2 bytes 9, 8.
            File.WriteAllBytes(Box.ClientFile("verdata.mul"), Ints(1, 4, 1, 24, 2, 7).Concat({9, 8}).ToArray())
            Dim NewPath As String = Path.Combine(Box.Root, "new.mul")
            Dim Verdata As New CVerdata(New CUltimaOnlineClient(New DirectoryInfo(Box.ClientDir)))
            Verdata.VerdataData(0).Index = 3

            Verdata.SaveAs(Box.ClientFile("verdata.mul"), NewPath)

            Assert.Equal(3, CVerdata.GetVerdataInfo(NewPath).Single().Index)
            ' Only the record's second value changes, from 1 to 3; the data bytes are carried
            ' over.
            Assert.Equal(Ints(1, 4, 3, 24, 2, 7).Concat({9, 8}), File.ReadAllBytes(NewPath))
            Verdata.Save()
            ' Save is expected to write to the verdata.mul the object was loaded from, with the
            ' same bytes as SaveAs.
            Assert.Equal(File.ReadAllBytes(NewPath), File.ReadAllBytes(Box.ClientFile("verdata.mul")))
        End Using
    End Sub

    <Fact>
    Public Sub InstallAppliesTheShardsVerdataAndRebuildsOnlyThePatchedFiles()
        Using Box As New Sandbox
            File.WriteAllBytes(Box.ClientFile("art.mul"), {0, 1, 2})
            ' Entry 0 takes bytes 1 and 2 of art.mul at offset 1; byte 0 belongs to no entry;
            ' entry 1 is empty.
            File.WriteAllBytes(Box.ClientFile("artidx.mul"), Ints(1, 2, 0, -1, 0, 0))
            Dim Dir As String = Box.AddShard("ShardVerdata", "[SHARD]" & vbLf & "PATCHVERDATA=True")
            File.WriteAllBytes(Path.Combine(Dir, "verdata.mul"), Ints(1, 4, 1, 24, 2, 7).Concat({9, 8}).ToArray())

            CShard.GetShards().Single().Install(New CUltimaOnlineClient())

            ' The verdata block fills entry 1 with 9, 8 and the rebuild drops the unused byte 0:
            ' entry 0 moves to offset 0 and the new data follows at offset 2.
            Assert.Equal(New Byte() {1, 2, 9, 8}, File.ReadAllBytes(Box.ClientFile("art.mul")))
            Assert.Equal(Ints(0, 2, 0, 2, 2, 7), File.ReadAllBytes(Box.ClientFile("artidx.mul")))
            Assert.Equal(New Byte() {0, 1, 2}, File.ReadAllBytes(Box.ClientFile("Temp/art.mul")))
            ' The rebuilt art.mul is also kept in the shard folder, and both copies of verdata.mul
            ' are gone afterwards.
            Assert.Equal(File.ReadAllBytes(Box.ClientFile("art.mul")), File.ReadAllBytes(Path.Combine(Dir, "art.mul")))
            Assert.False(File.Exists(Box.ClientFile("verdata.mul")) OrElse File.Exists(Path.Combine(Dir, "verdata.mul")))
            Assert.Equal("ShardVerdata", New CConnectionConfig().InstalledServerPath)
        End Using
    End Sub

    <Fact>
    Public Sub RebuildUoFileKeepsEmptyEntriesAndCompactsTheData()
        Using Box As New Sandbox
            File.WriteAllBytes(Box.ClientFile("art.mul"), {0, 0, 5, 6, 0, 7, 8})
            File.WriteAllBytes(Box.ClientFile("artidx.mul"), Ints(-1, 0, 0, 5, 2, 1, 2, 2, 3))

            ' Entries are rewritten in index order: entry 1's bytes 7, 8 come first at offset 0
            ' and entry 2's 5, 6 follow at 2; the stray zeros are dropped, the empty entry keeps
            ' -1 and every third value stays.
            Call New CUltimaOnlineClient().RebuildUoFile(Box.ClientFile("artidx.mul"), Box.ClientFile("art.mul"))

            Assert.Equal(New Byte() {7, 8, 5, 6}, File.ReadAllBytes(Box.ClientFile("art.mul")))
            Assert.Equal(Ints(-1, 0, 0, 0, 2, 1, 2, 2, 3), File.ReadAllBytes(Box.ClientFile("artidx.mul")))
        End Using
    End Sub
End Class
