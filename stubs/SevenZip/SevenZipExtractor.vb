' Stand-in for the SevenZip extraction library, which drives 7-Zip's native Windows 7z.dll and is
' not to be had here. Only the members that FrmDownload uses; SharpCompress does the unpacking.
Imports System.Threading
Imports SharpCompress.Archives.SevenZip
Imports SharpCompress.Common
Imports SharpCompress.Readers

Namespace SevenZip
    ''' <summary>
    ''' Unpacks a .7z archive on a worker thread and raises its events on the thread that began the
    ''' extraction (the window's thread), so that their handlers may touch controls.
    ''' </summary>
    Public Class SevenZipExtractor : Implements IDisposable

#Region "Variables"
        Private xArchivePath As String
        Private xContext As SynchronizationContext
#End Region

#Region "Events"
        Public Event FileExtractionStarted As EventHandler(Of FileInfoEventArgs)
        Public Event FileExtractionFinished As EventHandler(Of FileInfoEventArgs)
        Public Event Extracting As EventHandler(Of ProgressEventArgs)
        Public Event ExtractionFinished As EventHandler(Of EventArgs)
#End Region

#Region "Methods"
        ''' <summary>
        ''' SharpCompress needs no native library: the path is not used.
        ''' </summary>
        Public Shared Sub SetLibraryPath(ByVal LibraryPath As String)
        End Sub

        Public Sub New(ByVal ArchivePath As String)
            xArchivePath = ArchivePath
        End Sub

        ''' <summary>
        ''' The target folder must exist.
        ''' </summary>
        Public Sub BeginExtractArchive(ByVal Directory As String)
            xContext = If(SynchronizationContext.Current, New SynchronizationContext())
            Dim Worker As New Thread(Sub() ExtractArchive(Directory))
            Worker.IsBackground = True
            Worker.Start()
        End Sub

        Private Sub ExtractArchive(ByVal Directory As String)
            Using Archive As SevenZipArchive = SevenZipArchive.Open(xArchivePath)
                Dim Total As Integer = Enumerable.Count(Archive.Entries, Function(E) Not E.IsDirectory)
                Dim Done As Integer = 0

                Using Reader As IReader = Archive.ExtractAllEntries()
                    While Reader.MoveToNextEntry()
                        If Reader.Entry.IsDirectory Then Continue While

                        Dim Info As New FileInfoEventArgs(New ArchiveFileInfo With {.FileName = Reader.Entry.Key})
                        Post(Sub() RaiseEvent FileExtractionStarted(Me, Info))
                        Reader.WriteEntryToDirectory(Directory, New ExtractionOptions With {.ExtractFullPath = True, .Overwrite = True})
                        Done += 1

                        Dim Percent As New ProgressEventArgs(CByte(Done * 100 \ Total))
                        Post(Sub() RaiseEvent Extracting(Me, Percent))
                        Post(Sub() RaiseEvent FileExtractionFinished(Me, Info))
                    End While
                End Using
            End Using

            Post(Sub() RaiseEvent ExtractionFinished(Me, EventArgs.Empty))
        End Sub

        Private Sub Post(ByVal RaiseIt As Action)
            xContext.Post(Sub(State) RaiseIt(), Nothing)
        End Sub

        ''' <summary>
        ''' The archive is closed when the extraction ends: nothing is left to release.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
#End Region
    End Class

    Public Class ArchiveFileInfo
        Public FileName As String
    End Class

    Public Class FileInfoEventArgs : Inherits EventArgs
        Private xFileInfo As ArchiveFileInfo

        Public ReadOnly Property FileInfo() As ArchiveFileInfo
            Get
                Return xFileInfo
            End Get
        End Property

        Public Sub New(ByVal Info As ArchiveFileInfo)
            xFileInfo = Info
        End Sub
    End Class

    Public Class PercentDoneEventArgs : Inherits EventArgs
        Private xPercentDone As Byte

        Public ReadOnly Property PercentDone() As Byte
            Get
                Return xPercentDone
            End Get
        End Property

        Public Sub New(ByVal Percent As Byte)
            xPercentDone = Percent
        End Sub
    End Class

    Public Class ProgressEventArgs : Inherits PercentDoneEventArgs
        Public Sub New(ByVal Percent As Byte)
            MyBase.New(Percent)
        End Sub
    End Class
End Namespace
