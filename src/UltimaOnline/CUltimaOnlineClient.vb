' Finds a game client install folder from registry keys under HKLM, can write a chosen folder back
' to those keys, and compacts a paired index and data file. The parameterless constructor reads
' the registry through GetDefaultUoPath, which also sets the KR flag. WriteUoPath then picks one
' of four keys from the process bitness and that flag, so after the default constructor it writes
' to the key that was read. RebuildUoFile copies each live record into a new data file in index
' order, rewrites the offsets in the index, and replaces the old data file.
Imports Microsoft.Win32
Imports System.IO

Namespace UltimaOnline
Public Class CUltimaOnlineClient

    ''' <summary>
    ''' UO KR path for the 32-bit version of Windows.
    ''' </summary>
    Private Const UORegPath_KR_x86 As String = "SOFTWARE\Origin Worlds Online\Ultima Online\KR Legacy Beta"

    ''' <summary>
    ''' UO KR path for the 64-bit version of Windows.
    ''' </summary>
    Private Const UORegPath_KR_x64 As String = "SOFTWARE\Wow6432Node\Origin Worlds Online\Ultima Online\KR Legacy Beta"

    ''' <summary>
    ''' UO ML path for the 32-bit version of Windows.
    ''' </summary>
    Private Const UORegPath_UOML_x86 As String = "SOFTWARE\Origin Worlds Online\Ultima Online\1.0"

    ''' <summary>
    ''' UO ML path for the 64-bit version of Windows.
    ''' </summary>
    Private Const UORegPath_UOML_x64 As String = "SOFTWARE\Wow6432Node\Origin Worlds Online\Ultima Online\1.0"

    ''' <summary>
    ''' Stays Nothing when the default constructor finds no path in the registry.
    ''' </summary>
    Private xPath As DirectoryInfo = Nothing
    ''' <summary>
    ''' Only GetDefaultUoPath sets this. After the DirectoryInfo constructor it stays False, so
    ''' WriteUoPath targets the 1.0 keys.
    ''' </summary>
    Private xIsKingdomReborn As Boolean = False

    Public Sub New()

        ' An empty string means neither registry key gave a StartExePath.
        Dim DefaultUoPath As String = GetDefaultUoPath()
        If (DefaultUoPath <> "") Then
            xPath = New DirectoryInfo(DefaultUoPath)
        End If

    End Sub

    Public Sub New(ByVal Directory As DirectoryInfo)

        xPath = Directory

    End Sub

    Public ReadOnly Property Path() As DirectoryInfo
        Get
            Return xPath
        End Get
    End Property

    Public ReadOnly Property Is64Bit() As Boolean
        Get
            ' IntPtr.Size is 8 in a 64-bit process, so this reports the bitness of the running
            ' process, not of Windows.
            If ((IntPtr.Size >= 8)) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property IsKingdomReborn() As Boolean
        Get
            Return xIsKingdomReborn
        End Get
    End Property

    Public Sub WriteUoPath(ByVal Dir As DirectoryInfo)

        Dim UORegSettings As RegistryKey

        If (Not Me.Is64Bit) Then
            If (Me.IsKingdomReborn) Then
                ' CreateSubKey makes the key exist first, so the writable OpenSubKey after it can
                ' return a key.
                My.Computer.Registry.LocalMachine.CreateSubKey(UORegPath_KR_x86)
                UORegSettings = My.Computer.Registry.LocalMachine.OpenSubKey(UORegPath_KR_x86, True)
            Else
                My.Computer.Registry.LocalMachine.CreateSubKey(UORegPath_UOML_x86)
                UORegSettings = My.Computer.Registry.LocalMachine.OpenSubKey(UORegPath_UOML_x86, True)
            End If
        Else
            If (Me.IsKingdomReborn) Then
                My.Computer.Registry.LocalMachine.CreateSubKey(UORegPath_KR_x64)
                UORegSettings = My.Computer.Registry.LocalMachine.OpenSubKey(UORegPath_KR_x64, True)
            Else
                My.Computer.Registry.LocalMachine.CreateSubKey(UORegPath_UOML_x64)
                UORegSettings = My.Computer.Registry.LocalMachine.OpenSubKey(UORegPath_UOML_x64, True)
            End If
        End If

        ' xPath is updated only when a key was opened, so Path keeps its old value otherwise.
        If Not (UORegSettings Is Nothing) Then
            UORegSettings.SetValue("InstCDPath", Dir.FullName)
            UORegSettings.SetValue("StartExePath", Dir.FullName + "\uo.exe")
            UORegSettings.SetValue("PatchExePath", Dir.FullName + "\uopatch.exe")
            UORegSettings.SetValue("ExePath", Dir.FullName + "\client.exe")
            xPath = Dir
        End If

    End Sub

    Private Function GetDefaultUoPath() As String

        Dim RegSettings As RegistryKey
        Dim GamePath As String = ""

        ' The 1.0 key is tried first. The KR key is read only when that gave no path, and only a
        ' path found there sets the KR flag.
        If (Me.Is64Bit) Then

            RegSettings = My.Computer.Registry.LocalMachine.OpenSubKey(UORegPath_UOML_x64, False)

            If Not (RegSettings Is Nothing) Then
                GamePath = CStr(RegSettings.GetValue("StartExePath", ""))
            End If

            If (GamePath Is Nothing) OrElse (GamePath = "") Then
                RegSettings = My.Computer.Registry.LocalMachine.OpenSubKey(UORegPath_KR_x64, False)

                If Not (RegSettings Is Nothing) Then
                    GamePath = CStr(RegSettings.GetValue("StartExePath", ""))
                End If

                If Not (GamePath Is Nothing) AndAlso (GamePath <> "") Then
                    xIsKingdomReborn = True
                End If
            End If

        Else

            RegSettings = My.Computer.Registry.LocalMachine.OpenSubKey(UORegPath_UOML_x86, False)

            If Not (RegSettings Is Nothing) Then
                GamePath = CStr(RegSettings.GetValue("StartExePath", ""))
            End If

            If (GamePath Is Nothing) OrElse (GamePath = "") Then
                RegSettings = My.Computer.Registry.LocalMachine.OpenSubKey(UORegPath_KR_x86, False)

                If Not (RegSettings Is Nothing) Then
                    GamePath = CStr(RegSettings.GetValue("StartExePath", ""))
                End If

                If Not (GamePath Is Nothing) AndAlso (GamePath <> "") Then
                    xIsKingdomReborn = True
                End If
            End If

        End If

        If GamePath <> "" Then
            GamePath = Left(GamePath, Len(GamePath) - 7)
        End If

        ' This makes sure callers get an empty string rather than Nothing.
        If (GamePath Is Nothing) Then
            GamePath = ""
        End If

        Return GamePath

    End Function

    Public Sub RebuildUoFile(ByVal sourceidx As String, ByVal sourcemul As String)

        Dim outfile As System.IO.FileInfo = New System.IO.FileInfo(sourcemul)
        Dim idxfile As System.IO.FileInfo = New System.IO.FileInfo(sourceidx)

        Dim mulfs As FileStream = New System.IO.FileStream(sourcemul, System.IO.FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim newmulfs As FileStream = New System.IO.FileStream(sourcemul + "_2", System.IO.FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)

        Dim idxfs As FileStream = New System.IO.FileStream(sourceidx, System.IO.FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)

        Dim idxbr As BinaryReader = New System.IO.BinaryReader(idxfs)
        Dim idxbw As BinaryWriter = New System.IO.BinaryWriter(idxfs)

        Dim newmulbw As BinaryWriter = New System.IO.BinaryWriter(newmulfs)

        Dim mulbr As BinaryReader = New System.IO.BinaryReader(mulfs)

        Dim Ipos As Integer
        Dim Ilen As Integer
        Dim Iextra As Integer

        newmulbw.Seek(0, SeekOrigin.Begin)

        ' The index holds 12-byte entries made of three Int32 values: offset, length and extra. A
        ' 120-byte index gives entries 0 to 9, and any trailing partial entry is ignored.
        For i As Integer = 0 To CInt((idxfs.Length \ 12) - 1)
            idxfs.Seek((i * 12), SeekOrigin.Begin)
            Ipos = idxbr.ReadInt32
            Ilen = idxbr.ReadInt32
            Iextra = idxbr.ReadInt32
            ' An entry with offset -1 is left unchanged in the index, and no data is copied for
            ' it.
            If (Ipos <> -1) Then
                Dim data As Byte()

                mulfs.Seek(Ipos, SeekOrigin.Begin)
                data = mulbr.ReadBytes(Ilen)

                ' Reading the three fields moved the index position forward 12 bytes, so it seeks
                ' back to overwrite the same entry.
                idxfs.Seek(i * 12, SeekOrigin.Begin)
                ' The new offset is taken before the data is written, so this must stay ahead of
                ' newmulbw.Write.
                idxbw.Write(CInt(newmulfs.Position))
                idxbw.Write(Ilen)
                idxbw.Write(Iextra)

                newmulbw.Write(data)
            End If
        Next
        mulfs.Close()
        idxfs.Close()
        newmulfs.Close()
        ' The streams are closed first, then the original data file is deleted and the _2 file
        ' takes its name. RenameFile takes only the new file name, not a full path.
        outfile.Delete()
        My.Computer.FileSystem.RenameFile(newmulfs.Name, outfile.Name)

    End Sub

End Class
End Namespace
