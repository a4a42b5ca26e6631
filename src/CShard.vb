Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Holds one connection's settings, read from a shard.cfg file by GetShards. It installs that
''' connection's files into a client directory. Before an existing client file is overwritten, it is
''' moved to a Temp folder under the client path. A ".del" marker is left for each file that did not
''' exist before. Uninstall uses these backups and markers to put the client directory back.
''' </summary>
Public Class CShard

#Region "Properties"
#Region "Public"
    ''' <summary>
    ''' GetNextPatch compares this against patch versions, and SaveVersion writes it back into
    ''' shard.cfg.
    ''' </summary>
    Public Property Version As Integer
        Get
            Return xVersion
        End Get
        Set(ByVal value As Integer)
            xVersion = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return xName
        End Get
        Set(ByVal value As String)
            xName = value
        End Set
    End Property

    Public Property Login As String
        Get
            Return xLogin
        End Get
        Set(ByVal value As String)
            xLogin = value
        End Set
    End Property

    Public Property Client As String
        Get
            Return xClient
        End Get
        Set(ByVal value As String)
            xClient = value
        End Set
    End Property

    ''' <summary>
    ''' LoadPatch keeps only the server.cnx sections whose first header token equals this value,
    ''' ignoring case and surrounding spaces.
    ''' </summary>
    Public Property Serial As String
        Get
            Return xSerial
        End Get
        Set(ByVal value As String)
            xSerial = value
        End Set
    End Property

    ''' <summary>
    ''' LoadPatch appends "/server.cnx" to this base address. An empty value means no download and
    ''' an empty patch list.
    ''' </summary>
    Public Property PatchUrl As String
        Get
            Return xPatchUrl
        End Get
        Set(ByVal value As String)
            xPatchUrl = value
        End Set
    End Property

    Public Property HtmlPatchUrl As String
        Get
            Return xHtmlPatchUrl
        End Get
        Set(ByVal value As String)
            xHtmlPatchUrl = value
        End Set
    End Property

    Public Property Picture As String
        Get
            Return xPicture
        End Get
        Set(ByVal value As String)
            xPicture = value
        End Set
    End Property

    ''' <summary>
    ''' Root of the files to install. Verification_Rep maps each source path to the client by
    ''' replacing this FullName with the client path, so every source file must lie under it.
    ''' </summary>
    Public Property Directory As DirectoryInfo
        Get
            Return xDirectory
        End Get
        Set(ByVal value As DirectoryInfo)
            xDirectory = value
        End Set
    End Property

    Public Property WebSite As String
        Get
            Return xWebSite
        End Get
        Set(ByVal value As String)
            xWebSite = value
        End Set
    End Property

    ''' <summary>
    ''' When true, Verification_Rep applies a verdata.mul found in a source directory to the client
    ''' files.
    ''' </summary>
    Public Property PatchVerdata As Boolean
        Get
            Return xPatchVerdata
        End Get
        Set(ByVal value As Boolean)
            xPatchVerdata = value
        End Set
    End Property

    ''' <summary>
    ''' Loads on first read. LoadPatch stores an empty array before downloading, so a failed
    ''' download is cached as an empty list and is not retried on later reads.
    ''' </summary>
    Public ReadOnly Property Patchs As CPatch()
        Get
            If xPatchs Is Nothing Then LoadPatch()

            Return xPatchs
        End Get
    End Property

    ''' <summary>
    ''' Highest patch version, starting from 0. For versions 3, 7 and 5 it returns 7, and with no
    ''' patches it returns 0.
    ''' </summary>
    Public ReadOnly Property LastPatchVersion() As Integer
        Get
            LastPatchVersion = 0
            For Each P As CPatch In Patchs
                LastPatchVersion = Math.Max(LastPatchVersion, P.Version)
            Next
        End Get
    End Property

    ''' <summary>
    ''' Raw lines of the [uo.cfg] section in file order, with comments removed and trimmed.
    ''' </summary>
    Public ReadOnly Property UoCfgItems As List(Of String)
        Get
            Return xUoCfgItems
        End Get
    End Property

    ''' <summary>
    ''' Built on first read and cached, so later changes to Directory or to the disk do not show
    ''' here. A missing Directory gives an empty array.
    ''' </summary>
    Public ReadOnly Property ShardFiles As FileInfo()
        Get
            If xShardFiles Is Nothing Then
                If Directory Is Nothing Then
                    xShardFiles = New FileInfo() {}
                Else
                    xShardFiles = GetFilesListFromDirectory(Directory, True)
                End If
            End If

            Return xShardFiles
        End Get
    End Property
#End Region

#Region "Private"
    ''' <summary>
    ''' These initial values remain when shard.cfg omits the matching key.
    ''' </summary>
    Private xVersion As Integer = 0
    Private xName As String = "Connection"
    Private xLogin As String = "127.0.0.1,2593"
    Private xClient As String = "client.exe"
    Private xSerial As String = "patch"
    Private xPatchUrl As String = ""
    Private xHtmlPatchUrl As String = ""
    Private xPicture As String = ""
    Private xDirectory As DirectoryInfo
    Private xWebSite As String = ""
    Private xPatchVerdata As Boolean = False
    ''' <summary>
    ''' Nothing marks the patch list as not loaded yet, which the Patchs getter uses to trigger
    ''' LoadPatch.
    ''' </summary>
    Private xPatchs() As CPatch = Nothing
    Private xUoCfgItems As New List(Of String)
    Private xShardFiles As FileInfo() = Nothing
#End Region
#End Region

#Region "Methods"
#Region "Public"
    ''' <summary>
    ''' Returns the patch with the smallest version above Version, or Nothing if none exists.
    ''' Example: Version 4 and patches 3, 6 and 9 give a minimum seeded at 9, lowered to 6, so patch
    ''' 6 is returned. With duplicate versions, Array.Find returns the first one in the list.
    ''' </summary>
    Public Function GetNextPatch() As CPatch
        Dim NextPatchVersion As Integer = Version + 1
        Dim NextPatch As CPatch = Nothing
        Dim NextPatchExist As Boolean = False
        ' Every candidate is at most the last version, so seeding with it never yields a minimum
        ' above a real candidate.
        Dim MinPatchVersion As Integer = LastPatchVersion

        For Each P As CPatch In Patchs
            If P.Version >= Version + 1 Then
                MinPatchVersion = Math.Min(P.Version, MinPatchVersion)
                NextPatchExist = True
            End If
        Next

        If NextPatchExist Then NextPatch = Array.Find(Patchs, Function(P As CPatch) P.Version = MinPatchVersion)

        Return NextPatch
    End Function

    ''' <summary>
    ''' Lists Dir's own files first, then each subdirectory's files depth-first when
    ''' IncludeSubDirectory is true.
    ''' </summary>
    Private Function GetFilesListFromDirectory(ByVal Dir As DirectoryInfo, ByVal IncludeSubDirectory As Boolean) As FileInfo()
        Dim Files() As FileInfo = New FileInfo() {}

        For Each F As FileInfo In Dir.GetFiles()
            ' Setting the upper bound to the old length grows the array by one, and the new slot
            ' is at UBound.
            ReDim Preserve Files(Files.Length)
            Files(UBound(Files)) = F
        Next

        If IncludeSubDirectory Then
            For Each DirChild As DirectoryInfo In Dir.GetDirectories
                Dim Cfiles() As FileInfo = GetFilesListFromDirectory(DirChild, IncludeSubDirectory)

                For Each cF As FileInfo In Cfiles
                    ReDim Preserve Files(Files.Length)
                    Files(UBound(Files)) = cF
                Next
            Next
        End If

        Return Files
    End Function

    ''' <summary>
    ''' Compares only size and last write time, not content. The copy routines set the destination's
    ''' write time to the source's, so a copied file compares equal on the next run.
    ''' </summary>
    Private Function IsSameFile(ByVal File1 As FileInfo, File2 As FileInfo) As Boolean
        If Not File1.Length = File2.Length Then Return False
        If Not File1.LastWriteTime = File2.LastWriteTime Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns the MD5 digest of the file's content. The Using blocks close the stream and the
    ''' hasher even if reading throws.
    ''' </summary>
    Private Function GetFileCRC(File As FileInfo) As Byte()
        Using Hasher As MD5 = MD5.Create()
            Using Stream = File.OpenRead()
                Return Hasher.ComputeHash(Stream)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Scans each subdirectory of the startup path for a shard.cfg and builds one CShard per
    ''' readable file. A file that fails to parse shows a message and is skipped. A failure while
    ''' listing directories returns the shards gathered so far.
    ''' </summary>
    Public Shared Function GetShards() As CShard()
        Dim Shards() As CShard = New CShard() {}

        Try
            Dim DirInfo As New DirectoryInfo(Application.StartupPath)

            For Each CurDir As DirectoryInfo In DirInfo.GetDirectories()
                Dim ShardCfg As New FileInfo(CurDir.FullName & "\shard.cfg")

                If ShardCfg.Exists Then
                    Dim ReadSection As FileSection = FileSection.None

                    ' A folder named temp (any case) is skipped, so it is never read as a
                    ' connection, even if it holds a shard.cfg.
                    If CurDir.Name.ToLower = "temp" Then
                        Continue For
                    End If

                    ' FreeFile gives an unused file number. Both the success and failure paths
                    ' close it.
                    Dim O As Integer = FreeFile()
                    Try
                        FileOpen(O, ShardCfg.FullName, OpenMode.Input, OpenAccess.Default, OpenShare.Default)
                        Dim Line As String
                        Dim NewShard As CShard = New CShard

                        NewShard.Directory = CurDir

                        While Not EOF(O)
                            Line = LineInput(O)
                            Line = CScript.RemoveComments(Line).Trim

                            ' Headers are matched by substring in this order, so a header
                            ' containing both "internal" and "shard" becomes Internal. An
                            ' unrecognised header keeps the previous section active. Lines before
                            ' any header fall under None and are ignored.
                            If Line.StartsWith("[") Then
                                If Line.ToLower.IndexOf("internal") >= 0 Then
                                    ReadSection = FileSection.Internal
                                ElseIf Line.ToLower.IndexOf("shard") >= 0 Then
                                    ReadSection = FileSection.Shard
                                ElseIf Line.ToLower.IndexOf("uo.cfg") >= 0 Then
                                    ReadSection = FileSection.UoCfg
                                End If
                            ElseIf (Line.Contains(" ")) OrElse (Line.Contains("=")) Then
                                Dim Prop As CScript.CProperty = CScript.GetProperty(Line)

                                Select Case ReadSection
                                    Case FileSection.Internal
                                        Select Case Prop.Name.Trim.ToLower
                                            Case "version"
                                                ' The string is converted implicitly to Integer.
                                                ' Non-numeric text throws, which the Catch below
                                                ' turns into a message and the shard is left out.
                                                NewShard.xVersion = Prop.Value.Trim
                                        End Select
                                    Case FileSection.Shard
                                        Select Case Prop.Name.Trim.ToLower
                                            Case "client"
                                                NewShard.xClient = Prop.Value.Trim
                                            Case "name"
                                                NewShard.xName = Prop.Value.Trim
                                            Case "version"
                                                NewShard.xVersion = Prop.Value.Trim
                                            Case "login"
                                                NewShard.xLogin = Prop.Value.Trim
                                            Case "patchurl"
                                                NewShard.xPatchUrl = Prop.Value.Trim
                                            Case "picture"
                                                NewShard.xPicture = Prop.Value.Trim
                                            Case "serial"
                                                NewShard.xSerial = Prop.Value.Trim
                                            Case "website"
                                                NewShard.xWebSite = Prop.Value.Trim
                                            Case "htmlpatchurl"
                                                NewShard.xHtmlPatchUrl = Prop.Value.Trim
                                            Case "patchverdata"
                                                ' Implicit conversion accepts "True", "False" or
                                                ' numeric text. Any other text throws and drops the
                                                ' shard.
                                                NewShard.xPatchVerdata = Prop.Value.Trim

                                        End Select
                                    Case FileSection.UoCfg
                                        NewShard.UoCfgItems.Add(Line)
                                End Select
                            End If
                        End While

                        FileClose(O)
                        ' The shard is appended only after its whole file parsed without error.
                        ReDim Preserve Shards(Shards.Length)
                        Shards(UBound(Shards)) = NewShard
                    Catch E As Exception
                        FileClose(O)
                        MsgBox("Erreur lors de la lecture du fichier " & ShardCfg.FullName & ". Raison : " & E.Message)
                    End Try
                End If
            Next
        Catch E As Exception
            MsgBox("Erreur lors de la lecture des répertoires de Connection depuis " & Application.StartupPath & ". Raison : " & E.Message)
        End Try

        Return Shards
    End Function

    ''' <summary>
    ''' Downloads server.cnx into the startup path and reads it line by line. A header such as
    ''' "[patch 12]" starts a patch, "version=" sets its display name and "file=" adds a file. The
    ''' downloaded copy is deleted after a successful parse.
    ''' </summary>
    Private Sub LoadPatch()
        ' The array is set before parsing because the Patchs getter, used below, would call
        ' LoadPatch again while xPatchs is still Nothing.
        xPatchs = New CPatch() {}

        Dim CurPatch As CPatch = Nothing

        If (xPatchUrl <> "") Then
            Dim O As Integer
            Dim Line As String

            Try
                Dim DwUrl As String = xPatchUrl & "/server.cnx"
                Dim DwDest As String = Application.StartupPath & "\server.cnx"
                Dim WebClient As New System.Net.WebClient

                WebClient.DownloadFile(DwUrl, DwDest)

                O = FreeFile()
                FileOpen(O, Application.StartupPath & "\server.cnx", OpenMode.Input, OpenAccess.Default, OpenShare.Default)

                Do While Not EOF(O)
                    Line = LineInput(O).Trim()

                    If CScript.FirstPartIs(Line, "[") Then
                        ' Header tokens are split on single spaces, so "[patch 12]" gives "patch"
                        ' and "12". A header needs a name and a version separated by one space.
                        Dim TextLine() As String = Line.Split(" "c)

                        TextLine(0) = TextLine(0).Replace("[", "")
                        TextLine(1) = TextLine(1).Replace("]", "")

                        ' Each header closes the patch being built. A header for another serial
                        ' leaves CurPatch Nothing, so that section's version and file lines are
                        ' skipped.
                        If CurPatch IsNot Nothing Then
                            ReDim Preserve xPatchs(Patchs.Length)
                            xPatchs(UBound(Patchs)) = CurPatch
                            CurPatch = Nothing
                        End If

                        If TextLine(0).Trim.ToLower = xSerial.Trim.ToLower Then
                            CurPatch = New CPatch

                            CurPatch.Version = CInt(TextLine(1))
                            CurPatch.Name = TextLine(0)
                        End If
                    ElseIf Line.ToLower.StartsWith("version=") AndAlso (CurPatch IsNot Nothing) Then
                        If CurPatch IsNot Nothing Then
                            ' Mid is 1-based, so starting at 9 skips the eight characters of
                            ' "version="; "version=1.2b" gives "1.2b".
                            CurPatch.VersionName = Mid(Line, 9).Trim
                        End If
                    ElseIf Line.ToLower.StartsWith("file=") AndAlso (CurPatch IsNot Nothing) Then
                        ' Starting at 6 skips "file=". The rest is split on commas into the URL
                        ' before the first comma and the name after it, so "file=U,data\a.mul"
                        ' gives Url "U" and Name "data\a.mul".
                        Dim FileLine As String = Mid(Line, 6)
                        Dim FileInfo() As String = FileLine.Split(","c)
                        Dim F As New CPatchFile(CurPatch)

                        F.Name = FileInfo(1)
                        F.Url = FileInfo(0)

                        CurPatch.Files.Add(F)
                    End If
                Loop

                ' The last patch has no following header to close it, so it is added here at end
                ' of file.
                If CurPatch IsNot Nothing Then
                    ReDim Preserve xPatchs(Patchs.Length)
                    xPatchs(UBound(Patchs)) = CurPatch
                    CurPatch = Nothing
                End If

                FileClose(O)
                File.Delete(Application.StartupPath & "\server.cnx")
            Catch E As Exception
                ' O is still 0 when the download fails before FreeFile, which never returns 0, so
                ' no close is attempted then.
                If O > 0 Then FileClose(O)
                MsgBox(E.Message, MsgBoxStyle.Critical)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rewrites shard.cfg in place, keeping every line except those starting with "version=" (any
    ''' case), which become "VERSION=" plus the current Version. The match applies in every section,
    ''' and Directory must be set.
    ''' </summary>
    Public Sub SaveVersion()
        Dim ShardFile As Integer
        Dim Line As String
        Dim NewContent As New List(Of String)

        ShardFile = FreeFile()

        FileOpen(ShardFile, xDirectory.FullName & "\shard.cfg", OpenMode.Input, OpenAccess.Default, OpenShare.Default)
        While Not EOF(ShardFile)
            Line = LineInput(ShardFile)

            ' Only lines with no leading spaces match, because the first eight characters are
            ' compared as they are.
            If Left(Line.ToLower, 8) = "version=" Then Line = "VERSION=" & xVersion

            NewContent.Add(Line)
        End While

        FileClose(ShardFile)
        ' The file number is free again after FileClose, so it is reused to reopen the file for
        ' writing, which truncates it.
        FileOpen(ShardFile, xDirectory.FullName & "\shard.cfg", OpenMode.Output, OpenAccess.Default, OpenShare.Default)

        For Each Line In NewContent
            PrintLine(ShardFile, Line)
        Next

        FileClose(ShardFile)
    End Sub

    ''' <summary>
    ''' Restores backups from both Temp locations: the one beside the connection folders, then the
    ''' one under the client path. It then sets InstalledServerPath to an empty string.
    ''' </summary>
    Public Sub Uninstall(ByVal UoClient As UltimaOnline.CUltimaOnlineClient)
        If System.IO.Directory.Exists(Directory.Parent.FullName & "\Temp") Then RestoreTempDir(UoClient.Path, New DirectoryInfo(Directory.Parent.FullName & "\Temp"))
        If System.IO.Directory.Exists(UoClient.Path.FullName & "\Temp") Then RestoreTempDir(UoClient.Path, New DirectoryInfo(UoClient.Path.FullName & "\Temp"))

        Dim UConfig As New CConnectionConfig

        UConfig.InstalledServerPath = ""
    End Sub

    ''' <summary>
    ''' With IsUpdate true, changed client files are overwritten without a backup, so Temp keeps the
    ''' copies taken at install time.
    ''' </summary>
    Public Sub Update(ByVal UoClient As UltimaOnline.CUltimaOnlineClient, IsUpdate As Boolean)
        Verification_Rep(Directory, UoClient.Path, UoClient, IsUpdate)
    End Sub

    ''' <summary>
    ''' Uninstall runs first so any earlier install's backups go back and Temp is emptied before new
    ''' backups are made. The connection's folder name is recorded only if both steps finish without
    ''' throwing.
    ''' </summary>
    Public Sub Install(ByVal UoClient As UltimaOnline.CUltimaOnlineClient)
        Try
            Uninstall(UoClient)
            Update(UoClient, False)

            Dim UConfig As New CConnectionConfig
            UConfig.InstalledServerPath = Directory.Name
        Catch ex As Exception
            MsgBox("Error during install of the server " & Name & " to " & UoClient.Path.FullName & ". " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a path by string replacement of the directory prefix. C:\UO\art.mul with Temp
    ''' C:\UO\Temp gives C:\UO\Temp\art.mul.
    ''' </summary>
    Private Function ConvertUoFile_2_TmpFile(ByVal UOFile As FileInfo, ByVal TempDir As DirectoryInfo, ByVal UoDir As DirectoryInfo) As FileInfo
        Return New FileInfo(UOFile.FullName.Replace(UoDir.FullName, TempDir.FullName))
    End Function

    Private Function ConvertTmpFile_2_UoFile(ByVal TmpFile As FileInfo, ByVal TempDir As DirectoryInfo, ByVal UoDir As DirectoryInfo) As FileInfo
        Return New FileInfo(TmpFile.FullName.Replace(TempDir.FullName, UoDir.FullName))
    End Function

    ''' <summary>
    ''' Moves the backup back if the client file is missing or differs, otherwise deletes the
    ''' backup. Either way the backup file is gone afterwards.
    ''' </summary>
    Private Sub RestoreTempFile(ByVal TmpFile As FileInfo, ByVal UoDir As DirectoryInfo, ByVal TempDir As DirectoryInfo)
        Dim UoFile As FileInfo = ConvertTmpFile_2_UoFile(TmpFile, TempDir, UoDir)

        If Not UoFile.Directory.Exists Then UoFile.Directory.Create()
        If Not UoFile.Exists OrElse Not IsSameFile(UoFile, TmpFile) Then
            RaiseEvent SysMessage(Me, New ShardEventArgs("Restauration du fichier " & UoFile.Name & "..."))

            If UoFile.Exists Then UoFile.Delete()
            TmpFile.MoveTo(UoFile.FullName)
        Else : TmpFile.Delete()
        End If
    End Sub

    ''' <summary>
    ''' A ".del" marker means the file did not exist before install, so its client counterpart is
    ''' deleted along with the marker. Files ending in ".cnx" are left alone, and every other file
    ''' is restored.
    ''' </summary>
    Private Sub RestoreTempDir(ByVal UoDir As DirectoryInfo, ByVal TempDir As DirectoryInfo)
        If TempDir.Exists Then
            Dim Files() As FileInfo = GetFilesListFromDirectory(TempDir, True)
            If Files.Length > 0 Then
                Dim Ext As String

                For Each F As FileInfo In Files
                    Ext = F.Extension.ToLower

                    If Ext = ".del" Then
                        ' Removing the extension turns Temp\maps\new.mul.del into
                        ' Temp\maps\new.mul, which then maps to the client's maps\new.mul.
                        Dim FileName As String = F.FullName.Replace(F.Extension, "")
                        Dim FileToDeleteName As String = FileName.Replace(TempDir.FullName, UoDir.FullName)

                        If File.Exists(FileToDeleteName) Then
                            RaiseEvent SysMessage(Me, New ShardEventArgs("Suppression du fichier " & FileToDeleteName & "..."))
                            File.Delete(FileToDeleteName)
                        End If

                        F.Delete()
                    ElseIf Ext <> ".cnx" Then
                        RestoreTempFile(F, UoDir, TempDir)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Subdirectories are handled before this directory's own files. UoDir is passed down unchanged
    ''' because destinations are mapped from Me.Directory, not from SrcDir. Files that are absent or
    ''' differ are copied. Existing ones are backed up first on install, and missing ones get a
    ''' ".del" marker.
    ''' </summary>
    Private Sub Verification_Rep(ByVal SrcDir As DirectoryInfo, ByVal UoDir As DirectoryInfo, UoClient As UltimaOnline.CUltimaOnlineClient, ByVal IsUpdate As Boolean)
        For Each SubSrcDir As DirectoryInfo In SrcDir.GetDirectories()
            Verification_Rep(SubSrcDir, UoDir, UoClient, IsUpdate)
        Next

        ' Backups always go to the client root's Temp, whatever the recursion depth.
        Dim TempDir As New DirectoryInfo(UoDir.FullName & "\Temp")
        Dim SrcVerdata As New FileInfo(SrcDir.FullName & "\verdata.mul")
        Dim NewFiles As New List(Of FileInfo)
        Dim NewDests As New List(Of FileInfo)

        For Each SrcFile As FileInfo In SrcDir.GetFiles
            Dim DestFile As FileInfo = New FileInfo(Replace(SrcFile.FullName, Me.Directory.FullName, UoDir.FullName))

            If (Not DestFile.Exists) OrElse (Not IsSameFile(DestFile, SrcFile)) Then
                NewDests.Add(DestFile)
                NewFiles.Add(SrcFile)
            End If
        Next

        Dim DestUoFiles As New List(Of FileInfo)

        If NewFiles.Count > 0 Then
            For I As Integer = 0 To NewFiles.Count - 1
                Dim SrcFile As FileInfo = NewFiles(I)
                Dim DestFile As FileInfo = NewDests(I)

                Try
                    Dim TempFile As String = Replace(DestFile.FullName, UoDir.FullName, TempDir.FullName)
                    Dim FileToMove As New FileInfo(TempFile)

                    ' An existing differing file is moved to Temp only on install. On update it is
                    ' simply overwritten.
                    If DestFile.Exists Then
                        If (Not IsSameFile(SrcFile, DestFile)) AndAlso Not IsUpdate Then
                            DestUoFiles.Add(DestFile)

                            BackupFile(TempDir, UoDir, DestFile)
                        End If
                    Else
                        If Not FileToMove.Directory.Exists Then FileToMove.Directory.Create()

                        ' The empty marker is created only once, and Dispose releases the handle
                        ' Create opens.
                        Dim NewF As New FileInfo(FileToMove.FullName & ".del")

                        If Not NewF.Exists Then NewF.Create().Dispose()
                    End If

                    RaiseEvent SysMessage(Me, New ShardEventArgs("Copie de " & SrcFile.Name & " vers " & DestFile.Directory.FullName))

                    If Not DestFile.Directory.Exists Then DestFile.Directory.Create()
                    File.Copy(SrcFile.FullName, DestFile.FullName, True)
                    ' Matching the source's write time makes IsSameFile true on the next run, so
                    ' the file is not copied again.
                    File.SetLastWriteTime(DestFile.FullName, SrcFile.LastWriteTime)
                Catch E As Exception
                    MsgBox("Erreur lors de la copie du fichier '" & SrcFile.FullName & "' vers '" & DestFile.FullName & "'. Message: " & E.Message, MsgBoxStyle.Critical)
                End Try
            Next
        End If

        If PatchVerdata AndAlso SrcVerdata.Exists Then
            Dim CVerdata As New UltimaOnline.CVerdata(New UltimaOnline.CUltimaOnlineClient(UoDir))
            Dim VerdataFiles As List(Of FileInfo) = CVerdata.GetFileToBePatched()

            ' On update, originals are put back from Temp so the verdata is applied to unpatched
            ' files. On install, files not yet backed up in this pass are copied to Temp instead.
            If IsUpdate Then
                RaiseEvent SysMessage(Me, New ShardEventArgs("Restauration des fichiers original avant la patch du verdata..."))

                For Each VerdataFile As FileInfo In VerdataFiles
                    Dim TempFile As FileInfo = ConvertUoFile_2_TmpFile(VerdataFile, TempDir, UoDir)

                    If TempFile.Exists Then RestoreTempFile(TempFile, UoDir, TempDir)
                Next
            Else
                For Each Verd As FileInfo In VerdataFiles
                    Dim FoundInUOFiles As Boolean = False

                    ' Files in DestUoFiles were already moved to Temp this pass. Copying them now
                    ' would overwrite the real original with the just-installed copy.
                    For Each UoFile As FileInfo In DestUoFiles
                        If UoFile.FullName.ToUpper() = Verd.FullName.ToUpper() Then
                            FoundInUOFiles = True
                            Exit For
                        End If
                    Next

                    If Not FoundInUOFiles Then
                        ' Copying rather than moving leaves the file in place for PatchVerdata to
                        ' modify.
                        BackupFile(TempDir, UoDir, Verd, False)
                        DestUoFiles.Add(Verd)
                    End If
                Next
            End If

            RaiseEvent SysMessage(Me, New ShardEventArgs("Patch du verdata.mul vers les fichiers..."))

            CVerdata.PatchVerdata(UoDir.FullName)

            ' After patching, each affected index and data pair is rebuilt and copied into SrcDir
            ' with the same write time. The source then matches the client, and a later update
            ' will not copy the unpatched version back.
            If Array.Exists(CVerdata.VerdataData, Function(V) V.FileID = UltimaOnline.CVerdata.TFileID.Art) Then
                RaiseEvent SysMessage(Me, New ShardEventArgs("Défragmentation du fichier art.mul..."))
                UoClient.RebuildUoFile(UoClient.Path.FullName & "\artidx.mul", UoClient.Path.FullName & "\art.mul")
                CopyToServerDir(New FileInfo(UoClient.Path.FullName & "\artidx.mul"), SrcDir, UoClient)
                CopyToServerDir(New FileInfo(UoClient.Path.FullName & "\art.mul"), SrcDir, UoClient)
            End If

            If Array.Exists(CVerdata.VerdataData, Function(V) V.FileID = UltimaOnline.CVerdata.TFileID.GumpArt) Then
                RaiseEvent SysMessage(Me, New ShardEventArgs("Défragmentation du fichier gumpart.mul..."))
                UoClient.RebuildUoFile(UoClient.Path.FullName & "\gumpidx.mul", UoClient.Path.FullName & "\gumpart.mul")
                CopyToServerDir(New FileInfo(UoClient.Path.FullName & "\gumpidx.mul"), SrcDir, UoClient)
                CopyToServerDir(New FileInfo(UoClient.Path.FullName & "\gumpart.mul"), SrcDir, UoClient)
            End If

            If Array.Exists(CVerdata.VerdataData, Function(V) V.FileID = UltimaOnline.CVerdata.TFileID.AnimMul) Then
                RaiseEvent SysMessage(Me, New ShardEventArgs("Défragmentation du fichier anim.mul..."))
                UoClient.RebuildUoFile(UoClient.Path.FullName & "\anim.idx", UoClient.Path.FullName & "\anim.mul")
                CopyToServerDir(New FileInfo(UoClient.Path.FullName & "\anim.idx"), SrcDir, UoClient)
                CopyToServerDir(New FileInfo(UoClient.Path.FullName & "\anim.mul"), SrcDir, UoClient)
            End If

            ' Both copies of the verdata are removed, so later runs find no source verdata.mul and
            ' skip this whole step.
            CVerdata.File.Delete()
            SrcVerdata.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Maps a client path to ServerDir by prefix replacement, so a file at the client root lands
    ''' directly in ServerDir. The write time is copied so IsSameFile treats both files as equal.
    ''' </summary>
    Private Sub CopyToServerDir(ByVal UoSrcFile As FileInfo, ByVal ServerDir As DirectoryInfo, ByVal UoClient As UltimaOnline.CUltimaOnlineClient)
        Dim DestFile As String = UoSrcFile.FullName.Replace(UoClient.Path.FullName, ServerDir.FullName)

        RaiseEvent SysMessage(Me, New ShardEventArgs("Copie du fichier " & UoSrcFile.Name & " dans le répertoire du serveur..."))

        File.Copy(UoSrcFile.FullName, DestFile, True)
        File.SetLastWriteTime(DestFile, UoSrcFile.LastWriteTime)
    End Sub

    ''' <summary>
    ''' Temp mirrors the client tree. By default the file is moved, so it disappears from the client
    ''' until the caller copies a replacement. With MoveFile false it is copied with its write time
    ''' kept.
    ''' </summary>
    Private Sub BackupFile(ByVal TempDir As DirectoryInfo, ByVal UoDir As DirectoryInfo, ByVal UoFile As FileInfo, Optional MoveFile As Boolean = True)
        If Not TempDir.Exists Then TempDir.Create()

        Dim TempFile As String = Replace(UoFile.FullName, UoDir.FullName, TempDir.FullName)
        Dim FileToMove As New FileInfo(TempFile)

        If Not FileToMove.Directory.Exists Then System.IO.Directory.CreateDirectory(FileToMove.Directory.FullName)

        RaiseEvent SysMessage(Me, New ShardEventArgs("Backup de " & UoFile.Name & " vers " & TempDir.FullName))

        If MoveFile Then
            File.Move(UoFile.FullName, TempFile)
        Else
            File.Copy(UoFile.FullName, FileToMove.FullName, True)
            File.SetLastWriteTime(FileToMove.FullName, UoFile.LastWriteTime)
        End If
    End Sub
#End Region
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised with a progress text before each file operation. Handlers run on the thread doing the
    ''' work.
    ''' </summary>
    Public Event SysMessage(ByVal sender As Object, ByVal e As ShardEventArgs)
#End Region

    ''' <summary>
    ''' None is the state before the first header, so lines seen under it are ignored.
    ''' </summary>
    Private Enum FileSection As Byte
        None = 0
        Internal = 1
        Shard = 2
        UoCfg = 3
    End Enum
End Class
