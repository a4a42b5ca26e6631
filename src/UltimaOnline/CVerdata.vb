Imports System.IO
Namespace UltimaOnline
Public Class CVerdata
    
    ' Types of flags. They are used later to show which block the data is supposed to go in.
    Public Enum TFileID
        ''' <summary>
        ''' Each entry's first Int32 is taken as this enum as it stands, so a number not listed here
        ''' still loads. Patching only handles the IDs mapped in its Select Case and skips the rest.
        ''' </summary>
        Map0 = 0
        Statidx = 1
        Statics = 2
        ArtIdx = 3
        Art = 4
        AnimIdx = 5
        AnimMul = 6
        SoundIdx = 7
        Sound = 8
        TexIdx = 9
        TexMap = 10
        GumpIdx = 11
        GumpArt = 12
        MultiIdx = 13
        Multi = 14
        SkillsIdx = 15
        Skills = 16
        TileData = 30
        AnimData = 31
    End Enum

    ' The structure of verdata (20 bytes)
    Public Structure TVerdataInfo

        ' File ID
        ' int offset 0
        Public FileID As TFileID

        ' Block Index (uint)
        ' int offset 4
        Public Index As Integer

        ' Lookup (uint)
        ' int offset 8
        Public Lookup As Integer

        ' Length 
        ' int offset 12
        Public Length As Integer

        ' Extra
        ' int offset 16
        Public Extra As Integer

        ' Extracts the data of this block from the given file
        Public Function GetData(ByVal mulPath As String) As Byte()
            ' Checked before the buffer is sized; a zero Length gives an empty array.
            If Length < 0 Then Throw New InvalidDataException("The block has a negative length.")
            Dim buffer(Length - 1) As Byte
            Dim FileIn As Integer = FreeFile()
            FileOpen(FileIn, mulPath, OpenMode.Binary, OpenAccess.Default, OpenShare.Default)
            ' Lookup is the 0-based offset of the data, as PatchVerdata reads it, and Seek counts
            ' from 1, so Lookup 0 with Length 10 reads the first 10 bytes. CLng keeps Lookup +
            ' Length from overflowing Integer.
            If Me.Lookup < 0 OrElse CLng(Me.Lookup) + Length > LOF(FileIn) Then
                FileClose(FileIn)
                Throw New InvalidDataException("The block lies outside the file.")
            End If
            Seek(FileIn, Me.Lookup + 1)
            FileGet(FileIn, buffer)
            FileClose(FileIn)
            Return buffer
        End Function

    End Structure

    ''' <summary>
    ''' The block is a structure, so handlers get a copy and changing it leaves VerdataData alone.
    ''' </summary>
    Public Class PatchedEventArgs : Inherits EventArgs
        Private xVerdataBlock As TVerdataInfo
        ReadOnly Property Block() As TVerdataInfo
            Get
                Return xVerdataBlock
            End Get
        End Property
        Public Sub New(ByVal VerdataBlock As TVerdataInfo)
            Me.xVerdataBlock = VerdataBlock
        End Sub
    End Class

    ''' <summary>
    ''' The constructor never leaves this as Nothing. It stays empty when verdata.mul is missing.
    ''' </summary>
    Public VerdataData() As TVerdataInfo = {} ' Holds info on each verdata block patch

    ''' <summary>
    ''' Based on the verdata.mul file, obtains all art objects handled by this file.
    ''' </summary>
    Public Function GetHandledArt() As List(Of Integer)
        Dim HandledArt As New List(Of Integer)
        For Each vBlock As TVerdataInfo In Me.VerdataData
            If vBlock.FileID = CVerdata.TFileID.Art Then
                ' An Art block with Index &H4005 gives 5. An index below &H4000 gives a negative
                ' number.
                HandledArt.Add(vBlock.Index - &H4000) ' 0x4000 (16384)
            End If
        Next vBlock
        Return HandledArt
    End Function

    ''' <summary>
    ''' Saves the changes you've done to the verdata file.
    ''' </summary>
    Public Sub Save()
        Dim UOClient As CUltimaOnlineClient = Me.UoClient
        If Not IO.File.Exists(UOClient.Path.FullName & "\verdata.mul") Then Exit Sub
        Dim fFile As Integer = FreeFile()
        FileOpen(fFile, UOClient.Path.FullName & "\verdata.mul", OpenMode.Binary, OpenAccess.Default, OpenShare.Default)
        Dim fPerBlock As CVerdata.TVerdataInfo
        ' Reading the 4-byte count moves the position to byte offset 4. The blocks then overwrite
        ' the existing entries from there, and the stored count is not written.
        FileGet(fFile, VerdataData.Length)
        For Each fPerBlock In VerdataData
            FilePut(fFile, fPerBlock)
        Next fPerBlock
        FileClose(fFile)
    End Sub


    ''' <summary>
    ''' Saves the changes you've done to the verdata file to another file.
    ''' </summary>
    ''' <param name="oldPath">The path where the original verdata.mul is stored (need to grab mul patch)</param>
    ''' <param name="newPath">The path of the new verdata.mul file</param>
    Public Sub SaveAs(ByVal oldPath As String, ByVal newPath As String)
        ' The new file starts as the original, which holds the count and the patch data.
        IO.File.Copy(oldPath, newPath, True)
        Dim fFile As Integer = FreeFile()
        FileOpen(fFile, newPath, OpenMode.Binary, OpenAccess.Default, OpenShare.Default)
        Dim fPerBlock As CVerdata.TVerdataInfo
        ' As in Save, blocks are written from byte offset 4, after the count.
        FileGet(fFile, VerdataData.Length)
        For Each fPerBlock In VerdataData
            FilePut(fFile, fPerBlock)
        Next fPerBlock
        FileClose(fFile)
    End Sub

    ''' <summary>
    ''' Reads and returns all the data stored in a verdata.mul file.
    ''' </summary>
    ''' <param name="verdataPath">The path of the verdata.mul file.</param>
    ''' <returns>All the information about every verdata block patch.</returns>
    Public Shared Function GetVerdataInfo(ByVal verdataPath As String) As TVerdataInfo()

        Dim VerdataBlocks As Integer
        Dim blockIndex As Integer

        Dim verdataFile As Integer = FreeFile()
        FileOpen(verdataFile, verdataPath, OpenMode.Binary, OpenAccess.Default, OpenShare.Default)

        ' How many files were patched
        FileGet(verdataFile, VerdataBlocks)
        ' Caps the count at what the file can hold: a 104-byte file gives (104 - 4) \ 20 = 5
        ' blocks. A negative count becomes 0, which gives an empty array.
        Dim maxBlocks As Long = Math.Max(0L, (LOF(verdataFile) - 4) \ 20)
        If VerdataBlocks < 0 Then VerdataBlocks = 0
        If VerdataBlocks > maxBlocks Then VerdataBlocks = CInt(maxBlocks)


        Dim retData(VerdataBlocks - 1) As TVerdataInfo

        ' Gets the data from verdata.mul and puts it into retData
        For blockIndex = 0 To (VerdataBlocks - 1)
            ' Get the data
            FileGet(verdataFile, retData(blockIndex))
        Next

        FileClose(verdataFile)

        ' Return the array with all the data
        Return retData
    End Function


    ' This event will be invoked each time a file is patched.
    Public Event BlockPatched(ByVal sender As Object, ByVal e As PatchedEventArgs)

    ''' <summary>
    ''' Obtains all FileInfo objects that will be patched based on verdata.mul evaluation.
    ''' </summary>
    ''' <returns>A list with FileInfo objects to be patched</returns>
    Public Function GetFileToBePatched() As List(Of FileInfo)
        Dim Files As List(Of FileInfo)
        Dim Files2Patch As New List(Of String)
        Dim mul, idx As String
        For Each PerBlock As TVerdataInfo In VerdataData
            mul = "" : idx = ""
            Select Case PerBlock.FileID
                Case TFileID.Art : mul = "art.mul" : idx = "artidx.mul"
                Case TFileID.AnimMul : mul = "anim.mul" : idx = "anim.idx"
                Case TFileID.GumpArt : mul = "gumpart.mul" : idx = "gumpidx.mul"
                Case TFileID.Statics : mul = "statics0.mul" : idx = "staidx0.mul"
                Case TFileID.Skills : mul = "skills.mul" : idx = "skills.idx"
                Case TFileID.TexMap : mul = "texmaps.mul" : idx = "texidx.mul"
                Case TFileID.Multi : mul = "multi.mul" : idx = "multi.idx"
            End Select
            If mul <> "" Then
                Dim Tidx As String = UoClient.Path.FullName & "\" & idx
                Dim Tmul As String = UoClient.Path.FullName & "\" & mul
                ' Each path is added once, idx before mul, however many blocks point at it.
                If Not Files2Patch.Contains(Tidx) Then Files2Patch.Add(Tidx)
                If Not Files2Patch.Contains(Tmul) Then Files2Patch.Add(Tmul)
            End If
        Next PerBlock

        ' Convert to FileInfo
        Files = New List(Of FileInfo)
        For Each fin As String In Files2Patch
            Files.Add(New FileInfo(fin))
        Next fin
        Return Files
    End Function

    ''' <summary>
    ''' Based on the given path, it will patch all that can be patched by verdata.mul
    ''' </summary>
    ''' <param name="UOPath">The path where we can find the files that will be patched.</param>
    Public Sub PatchVerdata(ByVal UOPath As String)

        ' Obtain all verdata blocks and loop through it.
        Dim VerdataOrigin As New IO.FileStream(File.FullName, _
            IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Dim VerdataBlock As TVerdataInfo

        For Each VerdataBlock In VerdataData
            Dim mul, idx As String
            mul = "" : idx = ""
            Select Case VerdataBlock.FileID
                Case TFileID.Art : mul = "art.mul" : idx = "artidx.mul"
                Case TFileID.AnimMul : mul = "anim.mul" : idx = "anim.idx"
                Case TFileID.GumpArt : mul = "gumpart.mul" : idx = "gumpidx.mul"
                Case TFileID.Statics : mul = "statics0.mul" : idx = "staidx0.mul"
                Case TFileID.Skills : mul = "skills.mul" : idx = "skills.idx"
                Case TFileID.TexMap : mul = "texmaps.mul" : idx = "texidx.mul"
                Case TFileID.Multi : mul = "multi.mul" : idx = "multi.idx"
            End Select
            ' Blocks with an unmapped FileID, negative fields or data past the end of verdata.mul
            ' are skipped without raising BlockPatched.
            If mul <> "" AndAlso VerdataBlock.Index >= 0 AndAlso VerdataBlock.Lookup >= 0 AndAlso _
                    VerdataBlock.Length >= 0 AndAlso _
                    CLng(VerdataBlock.Lookup) + VerdataBlock.Length <= VerdataOrigin.Length Then

                ' Extract data and patch idx and mul
                Dim mulFile As New FileStream(UOPath & "\" & mul, FileMode.Open, _
                        FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim idxFile As New FileStream(UOPath & "\" & idx, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim idxFileWrite As New BinaryWriter(idxFile)
                Dim mulFileWrite As New BinaryWriter(mulFile)
                Dim verdataReader As New BinaryReader(VerdataOrigin)
                ' Each index entry is 12 bytes (offset, length, extra as Int32), so Index 10
                ' starts at byte 120.
                idxFile.Seek(CLng(VerdataBlock.Index) * 12, SeekOrigin.Begin)
                mulFile.Seek(0, SeekOrigin.End) ' Seek the end of the file
                VerdataOrigin.Seek(VerdataBlock.Lookup, SeekOrigin.Begin) ' Seek where the data is stored
                Dim data() As Byte = verdataReader.ReadBytes(VerdataBlock.Length)
                ' The position is taken before the data is written, so it is the start of the
                ' appended block. Writing the data first would point the entry past it.
                idxFileWrite.Write(CType(mulFile.Position, Int32)) ' Write where the data starts
                idxFileWrite.Write(VerdataBlock.Length) ' How many bytes to read (all file)
                idxFileWrite.Write(VerdataBlock.Extra) ' Write extra (usually "-1")
                mulFileWrite.Write(data) ' Write to mul
                ' Both files are closed before the event is raised, so handlers can open them.
                mulFile.Close() : idxFile.Close()
                RaiseEvent BlockPatched(Me, New PatchedEventArgs(VerdataBlock)) ' File was patched (eh!, block)
            End If

        Next VerdataBlock

        VerdataOrigin.Close()
    End Sub

    Private xUoClient As CUltimaOnlineClient
    Public ReadOnly Property UoClient() As CUltimaOnlineClient
        Get
            Return xUoClient
        End Get
    End Property

    Public Sub New(ByVal UltimaOnlineClient As CUltimaOnlineClient)
        Me.xUoClient = UltimaOnlineClient
        ' Must be set before LoadVerdata, which reads xFile.
        Me.xFile = New FileInfo(UltimaOnlineClient.Path.FullName + "\verdata.mul")
        LoadVerdata()
    End Sub

    Private xFile As FileInfo
    ReadOnly Property File() As FileInfo
        Get
            Return xFile
        End Get
    End Property

    Private Sub LoadVerdata()
        If Not IO.File.Exists(Me.xFile.FullName) Then Exit Sub
        Dim VerdataBlocks As Integer ' How many files were patched
        Dim blockIndex As Integer
        Dim verdataFile As Integer = FreeFile()
        FileOpen(verdataFile, Me.xFile.FullName, OpenMode.Binary, OpenAccess.Default, OpenShare.Default)
        FileGet(verdataFile, VerdataBlocks)
        ' Same clamp as GetVerdataInfo, so a short or corrupt header never reads past the end of
        ' the file.
        Dim maxBlocks As Long = Math.Max(0L, (LOF(verdataFile) - 4) \ 20)
        If VerdataBlocks < 0 Then VerdataBlocks = 0
        If VerdataBlocks > maxBlocks Then VerdataBlocks = CInt(maxBlocks)
        ' A count of 0 gives an empty array.
        ReDim Preserve Me.VerdataData(VerdataBlocks - 1)
        Dim tmpVInfoHolder As CVerdata.TVerdataInfo
        ' Gets the data from verdata.mul and puts it into VerdataData
        For blockIndex = 0 To (VerdataBlocks - 1)
            ' Get the data
            tmpVInfoHolder = New CVerdata.TVerdataInfo
            FileGet(verdataFile, tmpVInfoHolder)
            ' Add data to the verdata array
            Me.VerdataData(blockIndex) = tmpVInfoHolder
        Next
        FileClose(verdataFile)
    End Sub

End Class

End Namespace
