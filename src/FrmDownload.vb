Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports SevenZip

Public Class FrmDownload

    ''' <summary>
    ''' Name of the single file each download is written to, beside the executable; every patch file
    ''' reuses it, so it is deleted after each extraction and on closing.
    ''' </summary>
    Private Const TempFileName As String = "temp.7z"

    Public frmParent As frmMain

    ''' <summary>
    ''' Set when the update run begins in the first activation, but nothing in this class reads it
    ''' afterwards.
    ''' </summary>
    Private Started As Boolean = False
    ''' <summary>
    ''' Set by the cancel button and checked after each extraction, so the file-by-file chain stops
    ''' instead of starting the next download.
    ''' </summary>
    Private Canceled As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so the shard's SysMessage notifications are echoed to the console while
    ''' it installs or updates.
    ''' </summary>
    Private WithEvents xShard As CShard = Nothing

    ''' <summary>
    ''' Guards the update run so it starts on the first activation only, not each time the window
    ''' regains focus.
    ''' </summary>
    Private IsActivated As Boolean = False

    Private WithEvents _WebClient As WebClient = New WebClient()

    ''' <summary>
    ''' Tracks progress through the current patch: Nothing means no file of the patch has been
    ''' started yet, and the extraction handler uses its Patch to resume the chain.
    ''' </summary>
    Private xCurrentFile As CPatchFile

    ''' <summary>
    ''' Lives from the end of a download to the end of its extraction; the completion handler
    ''' detaches its events and disposes it.
    ''' </summary>
    Private archive As SevenZipExtractor = Nothing

    Public Sub New(ByVal _Shard As CShard)
        MyBase.New()

        'Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

        'Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        xShard = _Shard
    End Sub

    ReadOnly Property Shard() As CShard
        Get
            Return xShard
        End Get
    End Property

    ''' <summary>
    ''' DoEvents lets the console repaint while long synchronous steps, such as installing the shard
    ''' files, are still running.
    ''' </summary>
    Public Sub AddMessage(ByVal message As String)
        txtConsole.Text &= message & vbCrLf
        Application.DoEvents()
    End Sub

    Private Sub FrmDownload_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Activated fires every time the form gains focus, so the flag keeps the download chain
        ' from being started twice.
        If Not IsActivated Then
            'Peut-être défini sur FALSE lors du développement
            IsActivated = True

            Application.DoEvents()
            'Temps que maj en cours
            cmdOK.Enabled = False
            cmdAnnuler.Enabled = True
            Started = True
            AddMessage("Bienvenue sur le système de patch de Connection.NET !")
            DownloadPatchs()
        End If
    End Sub

    ''' <summary>
    ''' Advances one step in the chain: it finds the index of xCurrentFile in the patch, then either
    ''' downloads the following file or, after the last one, records the patch version and moves to
    ''' the next patch.
    ''' </summary>
    Private Sub DownloadPatch(ByVal Patch As CPatch)
        Dim i, wCurrentFileIndex As Integer
        wCurrentFileIndex = -1
        i = 0
        For Each wPatchFile As CPatchFile In Patch.Files
            If wPatchFile Is xCurrentFile Then
                'On retient l'index du fichier du patch courant
                wCurrentFileIndex = i
            End If
            i += 1
        Next

        ' With no current file the index stays -1, so the else branch starts file 0; an empty
        ' patch gives Count-1 = -1, which matches, and the patch is marked done at once.
        If i = -1 OrElse wCurrentFileIndex = Patch.Files.Count - 1 Then
            'Plus de fichier à télécharger pour ce patch, patch suivant
            xCurrentFile = Nothing
            ' The version is saved before asking for the next patch, so a later interruption
            ' resumes after this patch.
            xShard.Version = Patch.Version
            xShard.SaveVersion()
            DownloadNextPatch()
        Else
            'Fichier suivant du patch courant
            xCurrentFile = Patch.Files.Item(wCurrentFileIndex + 1)
            DownloadFile(xCurrentFile)
        End If

    End Sub

    Private Sub DownloadFile(ByVal PatchFile As CPatchFile)
        If PatchFile.Name <> "" Then
            AddMessage("Téléchargement de " & PatchFile.Name)
        Else
            AddMessage("Téléchargement de " & PatchFile.Url)
        End If

        ProgressBar1.Value = 0
        ProgressBar1.Maximum = 100
        Application.DoEvents()


        Dim wFilePath As String = Application.StartupPath & "\" & TempFileName
        ' Returns at once; the chain continues in DownloadFileCompleted, then in the extraction
        ' handlers, which call DownloadPatch again.
        _WebClient.DownloadFileAsync(New Uri(PatchFile.Url), wFilePath)
    End Sub

    ''' <summary>
    ''' When the shard returns another patch, this starts it; when none is left, it copies the files
    ''' into the client directory and re-enables OK.
    ''' </summary>
    Private Sub DownloadNextPatch()
        Dim wSaveV As Integer = Shard.Version
        Dim wPatch As CPatch = Shard.GetNextPatch
        Dim wLastV As Integer = wSaveV

        If Not wPatch Is Nothing Then
            AddMessage(vbCrLf & "-= " & wPatch.VersionName & " =-")
            DownloadPatch(wPatch)
        End If

        If wPatch Is Nothing Then
            If wLastV > wSaveV Then
                'On sauvegarde la version... par précaution
                Shard.Version = wLastV
                Shard.SaveVersion()
            End If

            AddMessage("------------------------------")
            AddMessage("Mise à jour des fichiers vers votre répertoire Ultima Online...")
            Dim wUO As New UltimaOnline.CUltimaOnlineClient
            Dim wConnectionConfig As New CConnectionConfig
            Dim wInstalledServerPath As String = wConnectionConfig.InstalledServerPath
            If wInstalledServerPath Is Nothing Then wInstalledServerPath = ""
            ' A case- and space-insensitive match with the configured installed server path
            ' chooses an update of the existing install over a new installation.
            If Shard.Directory.Name.Trim.ToLower = wInstalledServerPath.Trim.ToLower Then
                AddMessage("Mise à jour des fichiers du serveur " & Shard.Name & "...")
                Shard.Update(wUO, True)
            Else
                AddMessage("Installation des fichiers du serveur " & Shard.Name & "...")
                Shard.Install(wUO)
            End If

            AddMessage("Terminé !")
            cmdOK.Enabled = True
            cmdAnnuler.Enabled = False
        End If

    End Sub

    Private Sub DownloadPatchs()
        Dim wLastV As Integer = Shard.Version
        Dim wEncours As Boolean = False
        Try
            ' This extra GetNextPatch call only decides whether anything is pending; if not, the
            ' buttons are reset below and no download starts.
            If Not Shard.GetNextPatch Is Nothing Then
                DownloadNextPatch()
                wEncours = True
            End If
        Catch ex As Exception
            MsgBox("Une erreur est survenu pendant le téléchargement de la dernière version disponible du serveur " & Shard.Name & "." & _
             vbCrLf & vbCrLf & _
             "Raison : " & ex.Message, MsgBoxStyle.Critical)

        End Try

        ' When the chain did not start or failed, OK must be re-enabled here; otherwise the final
        ' step of DownloadNextPatch does it.
        If Not wEncours Then
            cmdOK.Enabled = True
            cmdAnnuler.Enabled = False
        End If
    End Sub

    Private Sub txtConsole_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtConsole.TextChanged
        If txtConsole.TextLength > 0 Then
            ' Moving the caret to the end and scrolling keeps the newest console line visible.
            txtConsole.SelectionStart = txtConsole.TextLength
            txtConsole.ScrollToCaret()

            Application.DoEvents()
        End If
    End Sub


    ''' <summary>
    ''' The flag is set before CancelAsync so that an extraction finishing later does not start
    ''' another download.
    ''' </summary>
    Private Sub cmdAnnuler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnnuler.Click
        Canceled = True
        _WebClient.CancelAsync()
        TryDel()
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
        frmParent.Show()
    End Sub


    Sub TryDel()
        Try
            If File.Exists(Application.StartupPath & "\" & TempFileName) Then
                File.Delete(Application.StartupPath & "\" & TempFileName)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        TryDel()
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
        frmParent.Show()
    End Sub

    Private Sub Archive_FileExtractionCompleted(ByVal sender As Object, ByVal e As FileInfoEventArgs)

    End Sub

    ''' <summary>
    ''' Runs when the whole archive has been extracted: it detaches the four handlers so the
    ''' disposed extractor holds no link to the form, deletes temp.7z so the next file can reuse the
    ''' name, then resumes the chain.
    ''' </summary>
    Private Sub Archive_ExtractionCompleted(ByVal sender As Object, ByVal e As EventArgs)
        ProgressBar1.Value = 0

        RemoveHandler archive.FileExtractionStarted, AddressOf Archive_FileExtractionStarted
        RemoveHandler archive.Extracting, AddressOf Archive_Extracting
        RemoveHandler archive.FileExtractionFinished, AddressOf Archive_FileExtractionCompleted
        RemoveHandler archive.ExtractionFinished, AddressOf Archive_ExtractionCompleted
        archive.Dispose()
        archive = Nothing

        TryDel()

        ProgressBar1.Value = 0
        If Canceled Then Exit Sub
        DownloadPatch(xCurrentFile.Patch)
    End Sub

    Private Sub Archive_FileExtractionStarted(ByVal sender As Object, ByVal e As FileInfoEventArgs)
        AddMessage("Décompression de " & e.FileInfo.FileName & "...")
    End Sub

    Private Sub Archive_Extracting(ByVal sender As Object, ByVal e As ProgressEventArgs)
        ProgressBar1.Maximum = 100
        ' The progress arguments are cast to the percent-done type, so the bar works on a 0–100
        ' scale here.
        ProgressBar1.Value = CType(e, PercentDoneEventArgs).PercentDone

        Application.DoEvents()
    End Sub

    ReadOnly Property Is64Bit() As Boolean
        Get
            ' IntPtr is 8 bytes in a 64-bit process, which decides the 7z.dll folder, because the
            ' native library must match the process.
            If IntPtr.Size >= 8 Then
                Return True
            Else : Return False
            End If
        End Get
    End Property

    Private Sub _WebClient_DownloadFileCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs) Handles _WebClient.DownloadFileCompleted
        ' On an error or a cancellation the handler returns without extracting, so the chain stops
        ' here and only the cancel button is left to close the form.
        If e.Error IsNot Nothing Then
            'handle error scenario
            MsgBox(e.Error.Message, MsgBoxStyle.Critical)
            cmdAnnuler.Enabled = True
            Exit Sub
        End If
        If e.Cancelled Then
            'handle cancelled scenario
            cmdAnnuler.Enabled = True
            Exit Sub
        End If

        Dim wDLFile As String = Application.StartupPath & "\" & TempFileName
        Application.DoEvents()

        'Uncompress !
        Dim wLibPath As String = ""
        If Is64Bit Then
            wLibPath = Application.StartupPath & "\libs\x64\7z.dll"
        Else
            wLibPath = Application.StartupPath & "\libs\x86\7z.dll"
        End If
        If Not File.Exists(wLibPath) Then
            MsgBox("Could not find the 7z library on " & wLibPath, MsgBoxStyle.Critical)
            Exit Sub
        End If


        'Extraction du 7Z via 7-Zip
        Try
            ' The native library path is set before the extractor is created.
            SevenZipExtractor.SetLibraryPath(wLibPath)

            'Fin d'extraction, temp.7z => dossier du shard
            archive = New SevenZipExtractor(wDLFile)


            AddHandler archive.FileExtractionStarted, AddressOf Archive_FileExtractionStarted
            AddHandler archive.Extracting, AddressOf Archive_Extracting
            AddHandler archive.FileExtractionFinished, AddressOf Archive_FileExtractionCompleted
            AddHandler archive.ExtractionFinished, AddressOf Archive_ExtractionCompleted

            ' Extraction is asynchronous into the shard directory; Archive_ExtractionCompleted
            ' takes over when it ends.
            archive.BeginExtractArchive(Shard.Directory.FullName)

        Catch ex As Exception
            If archive IsNot Nothing Then archive.Dispose()
            archive = Nothing
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Divides by 1024 until the value drops below 1024 or the last unit is reached, then keeps two
    ''' decimals; for example, 1536 becomes 1.5 and gives "1.50 KB".
    ''' </summary>
    Function format_filesize(ByVal size As Long) As String

        Dim sizes As String() = {"bytes", "KB", "MB", "GB", "TB", "PB", "EB", "ZB", "YB"}
        Dim order_int As Integer
        Dim order_size As Decimal = CDec(size)

        While order_int < sizes.Length - 1 AndAlso order_size >= 1024
            order_size = 100 * order_size / 1024 / 100.0
            order_int = order_int + 1
        End While

        Dim rounded As String = ""
        Dim rounded2 As Single = Math.Round(order_size, 2)

        rounded = FormatNumber(rounded2, 2, TriState.False) & " " & sizes(order_int)
        Return rounded
    End Function

    Private Sub _WebClient_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs) Handles _WebClient.DownloadProgressChanged
        If e.TotalBytesToReceive > 0 Then
            ' The maximum is set to the bar width, so each pixel is a step; for example, with a
            ' width of 300 and 50 of 200 bytes received, the value is 75.
            ProgressBar1.Maximum = ProgressBar1.Width
            ProgressBar1.Value = CInt(e.BytesReceived / e.TotalBytesToReceive * ProgressBar1.Maximum)

            Dim tempMsg As String = " " & format_filesize(e.BytesReceived) & " of " & format_filesize(e.TotalBytesToReceive)

            ' The label text is replaced only when it changes, which avoids redrawing it on every
            ' progress event.
            If tempMsg <> lblProgress.Text Then
                lblProgress.Text = tempMsg
            End If

        Else
            'filesize unknown
            lblProgress.Text = ": " & Format(e.BytesReceived, "#,###,###") & " bytes"
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Forwards messages raised by the shard during Install or Update to the console.
    ''' </summary>
    Private Sub xShard_SysMessage(ByVal sender As Object, ByVal e As ShardEventArgs) Handles xShard.SysMessage
        AddMessage(e.Message)
    End Sub

    Private Sub FrmDownload_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
End Class
