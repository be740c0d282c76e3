' Stand-in for the SevenZip (SevenZipSharp) extractor, which no registry serves. It holds only the
' members that the updater calls and hands zip archives on to System.IO.Compression.
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression

Namespace SevenZip
    Public Class SevenZipExtractor
        Private ReadOnly archivePath As String

        Public Sub New(archiveFullName As String)
            archivePath = archiveFullName
        End Sub

        ''' <summary>
        ''' Keeps each entry's folders under the target folder; otherwise every file lands in it.
        ''' </summary>
        Public Property PreserveDirectoryStructure As Boolean

        ''' <summary>
        ''' The full names of the archive's entries, folders included.
        ''' </summary>
        Public ReadOnly Property ArchiveFileNames As IList(Of String)
            Get
                Using archive As ZipArchive = ZipFile.OpenRead(archivePath)
                    Dim names As New List(Of String)
                    For Each entry As ZipArchiveEntry In archive.Entries
                        names.Add(entry.FullName)
                    Next
                    Return names
                End Using
            End Get
        End Property

        ''' <summary>
        ''' Writes every entry under the folder, replacing files that are already there.
        ''' </summary>
        Public Sub ExtractArchive(directory As String)
            Using archive As ZipArchive = ZipFile.OpenRead(archivePath)
                For Each entry As ZipArchiveEntry In archive.Entries
                    Dim relative As String = If(PreserveDirectoryStructure, entry.FullName, entry.Name)
                    Dim target As String = Path.Combine(directory, relative.Replace("/"c, Path.DirectorySeparatorChar))
                    If entry.Name = "" Then
                        System.IO.Directory.CreateDirectory(target)
                    Else
                        System.IO.Directory.CreateDirectory(Path.GetDirectoryName(target))
                        entry.ExtractToFile(target, True)
                    End If
                Next
            End Using
        End Sub
    End Class
End Namespace
