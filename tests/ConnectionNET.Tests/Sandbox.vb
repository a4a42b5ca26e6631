Imports System.Threading
Imports Microsoft.Win32
Imports Connection.NET.UltimaOnline

''' <summary>
''' A client folder of the test's own, written to Mono's registry (kept in a folder of the tests'
''' own), and shard folders beside the program; all removed afterwards.
''' </summary>
Public Class Sandbox : Implements IDisposable
    Private Const ClientKey As String = "SOFTWARE\Wow6432Node\Origin Worlds Online"

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "cnet-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly ClientDir As String = Path.Combine(Root, "uo")
    Private ReadOnly xShardDirs As New List(Of String) From {Path.Combine(Application.StartupPath, "Temp")}

    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "cnet-registry-" & Guid.NewGuid().ToString("N")))
    End Sub

    Public Sub New(Optional ByVal WithClient As Boolean = True)
        Directory.CreateDirectory(ClientDir)
        Registry.LocalMachine.DeleteSubKeyTree(ClientKey, False)
        If WithClient Then Call New CUltimaOnlineClient().WriteUoPath(New DirectoryInfo(ClientDir))
    End Sub

    ''' <summary>
    ''' A shard folder beside the program with its shard.cfg and files given as name, content.
    ''' </summary>
    Public Function AddShard(ByVal Name As String, ByVal Cfg As String, ParamArray Files() As String) As String
        Dim Dir As String = Beside(Name)
        Directory.CreateDirectory(Dir)
        File.WriteAllText(Path.Combine(Dir, "shard.cfg"), Cfg)
        WriteFiles(Dir, Files)
        Return Dir
    End Function

    ''' <summary>
    ''' Writes files given as name, content pairs into Dir.
    ''' </summary>
    Public Shared Sub WriteFiles(ByVal Dir As String, ByVal Files() As String)
        For I As Integer = 0 To Files.Length - 1 Step 2
            File.WriteAllText(Path.Combine(Dir, Files(I)), Files(I + 1))
        Next
    End Sub

    ''' <summary>
    ''' A folder beside the program, removed afterwards.
    ''' </summary>
    Public Function Beside(ByVal Name As String) As String
        xShardDirs.Add(Path.Combine(Application.StartupPath, Name))
        Return xShardDirs.Last()
    End Function

    Public Function ClientFile(ByVal Name As String) As String
        Return Path.Combine(ClientDir, Name)
    End Function

    ''' <summary>
    ''' An executable script that writes its arguments and working folder to Marker.
    ''' </summary>
    Public Shared Sub WriteRecorder(ByVal ScriptPath As String, ByVal Marker As String)
        File.WriteAllText(ScriptPath, "#!/bin/sh" & vbLf & "echo ""$@ $(pwd)"" > '" & Marker & "'" & vbLf)
        Process.Start("chmod", "+x " & ScriptPath).WaitForExit()
    End Sub

    Public Shared Sub WaitFor(ByVal FilePath As String)
        For I As Integer = 1 To 100
            If File.Exists(FilePath) AndAlso New FileInfo(FilePath).Length > 0 Then Exit Sub
            Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Runs Body on the one window thread of the tests: under Mono, the window synchronization
    ''' context posts to the thread that made the first window, for the whole process.
    ''' </summary>
    Public Shared Sub OnWindowThread(ByVal Body As Action)
        Dim Failure As Exception = Nothing
        Dim Done As New ManualResetEventSlim
        SyncLock xWork
            If xWindowThread Is Nothing Then
                xWindowThread = New Thread(Sub()
                                               For Each Work As Action In xWork.GetConsumingEnumerable()
                                                   Work()
                                               Next
                                           End Sub)
                xWindowThread.IsBackground = True
                xWindowThread.SetApartmentState(ApartmentState.STA)
                xWindowThread.Start()
            End If
        End SyncLock
        xWork.Add(Sub()
                      Try
                          Body()
                      Catch E As Exception
                          Failure = E
                      End Try
                      Done.Set()
                  End Sub)
        If xBlocked OrElse Not Done.Wait(60000) Then
            xBlocked = True
            Throw New TimeoutException("The window thread is blocked (a message box?).")
        End If
        If Failure IsNot Nothing Then Throw New Exception(Failure.Message, Failure)
    End Sub

    ''' <summary>
    ''' On the window thread, opens the main window, selects its first shard and hands it to Act.
    ''' </summary>
    Public Shared Sub WithMain(ByVal Act As Action(Of frmMain))
        OnWindowThread(Sub()
                           Dim Main As New frmMain
                           Main.Show()
                           Main.lstShard.SelectedIndex = 0
                           Act(Main)
                           If Not Main.IsDisposed Then Main.Close()
                       End Sub)
    End Sub

    Private Shared ReadOnly xWork As New Concurrent.BlockingCollection(Of Action)
    Private Shared xWindowThread As Thread
    Private Shared xBlocked As Boolean

    ''' <summary>
    ''' Answers a modal window that the program opens: each time the window thread goes idle, Act
    ''' is given each open form until it returns True.
    ''' </summary>
    Public Shared Sub Answer(ByVal Act As Func(Of Form, Boolean))
        Dim Check As EventHandler = Nothing
        Check = Sub()
                    If Application.OpenForms.Cast(Of Form).ToList().Any(Function(F) F.Visible AndAlso Act(F)) Then RemoveHandler Application.Idle, Check
                End Sub
        AddHandler Application.Idle, Check
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Dir As String In xShardDirs.Append(Root)
            If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        Next
        Registry.LocalMachine.DeleteSubKeyTree(ClientKey, False)
    End Sub
End Class
