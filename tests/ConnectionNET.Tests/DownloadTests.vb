Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The stand-in patch server of stubs/, on a free port of 127.0.0.1, serving a folder of patches.
''' </summary>
Public Class PatchServer : Implements IDisposable
    ''' <summary>
    ''' Each PatchServer gets its own temp folder; xUnit shares one instance among the DownloadTests
    ''' tests, so each test writes its own server.cnx over the last one.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "cnet-patches-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Url As String
    Private ReadOnly xServer As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' Binding to port 0 lets the system pick a free port, which is read back and released at
        ' once so the server script can take it.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Url = "http://127.0.0.1:" & Port
        ' Climbs five folders up from the test program's folder to the one that holds
        ' stubs/patch-server.sh.
        Dim Script As String = Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "..", "..", "..", "..", "stubs", "patch-server.sh"))
        ' Script, folder and port go on one command line that is split at spaces, so none of them
        ' may contain a space.
        xServer = Process.Start("sh", Script & " " & Folder & " " & Port)
        ' Waits up to about ten seconds, 100 tries 100 ms apart, for the server to accept a
        ' connection; if it never does, the loop ends quietly and the downloads fail later.
        For I As Integer = 1 To 100
            Try
                Using Client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch E As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Packs name, content pairs into Folder\Archive (a .7z).
    ''' </summary>
    Public Sub Pack(ByVal Archive As String, ParamArray Files() As String)
        ' The files go into a work folder such as p1a.7z.d inside Folder, and the archive is built
        ' one level up, straight into Folder, where the server serves it.
        Dim Work As String = Path.Combine(Folder, Archive & ".d")
        Directory.CreateDirectory(Work)
        Sandbox.WriteFiles(Work, Files)
        Dim Seven As New ProcessStartInfo("7z", "a -t7z ../" & Archive & " .") With {.WorkingDirectory = Work, .UseShellExecute = False, .RedirectStandardOutput = True}
        Process.Start(Seven).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        xServer.Kill()
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' As an IClassFixture, the PatchServer is built once for the class and handed to each test's
''' constructor.
''' </summary>
Public Class DownloadTests : Implements IClassFixture(Of PatchServer)
    Private ReadOnly xServer As PatchServer

    Public Sub New(ByVal Server As PatchServer)
        xServer = Server
    End Sub

    ''' <summary>
    ''' Presses a button of the download window once its console shows Text.
    ''' </summary>
    Private Shared Sub PressOnceShown(ByVal Text As String, ByVal Press As Func(Of FrmDownload, Button))
        ' The handler runs at each idle of the window thread and returns False until the download
        ' window's console holds Text, so the click comes only after that step is logged.
        Sandbox.Answer(Function(F)
                           Dim Download As FrmDownload = TryCast(F, FrmDownload)
                           If Download Is Nothing OrElse Not Download.txtConsole.Text.Contains(Text) Then Return False
                           Press(Download).PerformClick()
                           Return True
                       End Function)
    End Sub

    <Fact>
    Public Sub SelectingAShardWithNewerPatchesDownloadsUnpacksAndInstallsThem()
        xServer.Pack("p1a.7z", "art.mul", "patched art")
        xServer.Pack("p1b.7z", "readme.txt", "notes")
        xServer.Pack("p2.7z", "new.txt", "new file")
        ' Sections are named by serial and version; [other 3] belongs to another serial and points
        ' at an archive the server does not have, so the run can only succeed if it is skipped.
        File.WriteAllText(Path.Combine(xServer.Folder, "server.cnx"), String.Join(vbCrLf,
            "[dl 1]", "VERSION=Patch un", "FILE=" & xServer.Url & "/p1a.7z,p1a.7z", "FILE=" & xServer.Url & "/p1b.7z,p1b.7z",
            "[other 3]", "FILE=" & xServer.Url & "/missing.7z,missing.7z",
            "[dl 2]", "VERSION=Patch deux", "FILE=" & xServer.Url & "/p2.7z,p2.7z"))

        Using Box As New Sandbox
            ' Serial dl at version 0, so both dl patches are newer.
            Dim Dir As String = Box.AddShard("ShardDl", String.Join(vbCrLf, "[SHARD]", "NAME=Dl", "SERIAL=dl", "PATCHURL=" & xServer.Url, "[INTERNAL]", "VERSION=0"))
            File.WriteAllText(Box.ClientFile("art.mul"), "original")

            Sandbox.OnWindowThread(Sub()
                                       PressOnceShown("Terminé !", Function(D) D.cmdOK)
                                       Dim Main As New frmMain
                                       Main.Show()
                                       ' Selecting the shard is what starts the patching; the
                                       ' asserts after OnWindowThread expect it to be complete
                                       ' once this body returns.
                                       Main.lstShard.SelectedIndex = 0
                                       Assert.True(Main.cmdExecuter.Enabled)
                                       Main.Close()
                                   End Sub)

            ' Only the unpacked files and shard.cfg may be left in the shard folder, not the
            ' downloaded archives.
            Assert.Equal({"art.mul", "new.txt", "readme.txt", "shard.cfg"}, Directory.GetFiles(Dir).Select(Function(F) Path.GetFileName(F)).OrderBy(Function(N) N))
            Assert.Contains("VERSION=2", File.ReadAllLines(Path.Combine(Dir, "shard.cfg")))
            Assert.Equal("patched art", File.ReadAllText(Box.ClientFile("art.mul")))
            Assert.Equal("new file", File.ReadAllText(Box.ClientFile("new.txt")))
            Assert.Equal("ShardDl", New CConnectionConfig().InstalledServerPath)
        End Using
    End Sub

    <Fact>
    Public Sub AnnulerWhileUnpackingStopsThePatch()
        ' The 6,000,001 seeded random bytes become 8,000,004 Base64 characters, a file large
        ' enough that Annuler can be pressed while it unpacks; the fixed seed gives the same data
        ' on every run.
        Dim Random(6000000) As Byte
        Call New Random(1).NextBytes(Random)
        Dim Big As String = Convert.ToBase64String(Random)
        xServer.Pack("c1a.7z", "big.txt", Big)
        xServer.Pack("c1b.7z", "second.txt", "second")
        File.WriteAllText(Path.Combine(xServer.Folder, "server.cnx"), String.Join(vbCrLf,
            "[cancel 1]", "FILE=" & xServer.Url & "/c1a.7z,c1a.7z", "FILE=" & xServer.Url & "/c1b.7z,c1b.7z"))

        Using Box As New Sandbox
            Dim Dir As String = Box.AddShard("ShardCancel", String.Join(vbCrLf, "[SHARD]", "SERIAL=cancel", "PATCHURL=" & xServer.Url, "[INTERNAL]", "VERSION=0"))

            Sandbox.OnWindowThread(Sub()
                                       PressOnceShown("Décompression de big.txt", Function(D) D.cmdAnnuler)
                                       Dim Main As New frmMain
                                       Main.Show()
                                       Main.lstShard.SelectedIndex = 0
                                       ' Lets the unpacking end, and what would follow it run.
                                       Dim Until As Date = Now.AddSeconds(10)
                                       ' Waits up to 10 s for big.txt to reach full size; the
                                       ' Base64 text is ASCII, so its length in bytes equals
                                       ' Big.Length.
                                       While Now < Until AndAlso Not (File.Exists(Path.Combine(Dir, "big.txt")) AndAlso New FileInfo(Path.Combine(Dir, "big.txt")).Length = Big.Length)
                                           Application.DoEvents()
                                       End While
                                       ' Two more seconds of message pumping give the next archive
                                       ' time to start if cancelling did not stop it, so the
                                       ' asserts below mean something.
                                       Until = Now.AddSeconds(2)
                                       While Now < Until
                                           Application.DoEvents()
                                       End While
                                       Main.Close()
                                   End Sub)

            Assert.False(File.Exists(Path.Combine(Dir, "second.txt")))
            Assert.Contains("VERSION=0", File.ReadAllLines(Path.Combine(Dir, "shard.cfg")))
        End Using
    End Sub

    <Fact>
    Public Sub PatchListKeepsItsOwnSerialAndSkipsMissingVersions()
        File.WriteAllText(Path.Combine(xServer.Folder, "server.cnx"), String.Join(vbCrLf,
            "[list 1]", "VERSION=Un", "FILE=http://127.0.0.1/a.7z,a.7z",
            "[other 9]", "VERSION=Autre",
            "[list 3]", "VERSION=Trois"))
        ' At version 1, only [list 3] is newer; [other 9] has another serial, and version 2 is
        ' simply absent from the list.
        Dim Shard As New CShard With {.PatchUrl = xServer.Url, .Serial = "list", .Version = 1}

        Assert.Equal({1, 3}, Shard.Patchs.Select(Function(P) P.Version))
        Assert.Equal(3, Shard.LastPatchVersion)
        Assert.Equal("Trois", Shard.GetNextPatch().VersionName)
        Assert.Equal({"http://127.0.0.1/a.7z", "a.7z"}, {Shard.Patchs(0).Files(0).Url, Shard.Patchs(0).Files(0).Name})
        Shard.Version = 3
        Assert.Null(Shard.GetNextPatch())
    End Sub
End Class
