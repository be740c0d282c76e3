' Runs a whole update inside its constructor. It closes the program with the given process id,
' then unpacks the named archive from the updater's own folder into that folder. Last, it starts
' the named executable and ends the updater. Each step has its own Try, so a failed kill or
' extraction does not stop later steps. Errors from the first two steps appear only when
' debugging, but a failed launch is always shown.
Imports System.IO
Imports System.Windows
Imports SevenZip
Imports System.Reflection
Public Class UpdateEngine
    Public Sub New(pid As String, zipFileName As String, exeFileName As String)
        Try
            ' The pid string is converted to a number. A non-numeric or unknown id throws, which
            ' skips the kill and goes straight to the Catch.
            Process.GetProcessById(pid).Close()
            Dim running As Process = Process.GetProcessById(pid)
            running.Kill()
            ' Kill returns at once; the program's files stay locked until it has exited.
            running.WaitForExit()
        Catch ex As Exception
            If My.Application.isDebugging = True Then
                Try
                    MessageBox.Show(ex.Message)
                Catch ex1 As Exception

                End Try
            End If
        End Try
        Try
            Dim zipLocation, targetFolder As String
            ' The archive must sit next to the updater executable.
            zipLocation = Directory.GetParent(Assembly.GetExecutingAssembly.Location).FullName & "\" & zipFileName
            Dim ext As New SevenZipExtractor(zipLocation)
            ext.PreserveDirectoryStructure = True
            targetFolder = Directory.GetParent(Assembly.GetExecutingAssembly.Location).FullName
            Dim baseFolder As String = Path.GetFullPath(targetFolder).TrimEnd(Path.DirectorySeparatorChar)
            ' The trailing separator stops a sibling folder such as "C:\App2" from passing the
            ' prefix test for "C:\App".
            Dim basePath As String = baseFolder & Path.DirectorySeparatorChar
            ' Every entry is checked before anything is extracted. One entry such as "..\x.dll",
            ' which resolves to the parent folder, aborts the whole extraction.
            For Each entryName As String In ext.ArchiveFileNames
                Dim entryPath As String = Path.GetFullPath(Path.Combine(basePath, entryName))
                If Not entryPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) AndAlso
                   Not String.Equals(entryPath.TrimEnd(Path.DirectorySeparatorChar), baseFolder, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("Archive entry lies outside of the target folder: " & entryName)
                End If
            Next
            ext.ExtractArchive(targetFolder)
        Catch ex1 As Exception
            If My.Application.isDebugging = True Then
                Try
                    MessageBox.Show(ex1.Message)
                Catch ex2 As Exception
                    'Can do nothing
                End Try
            End If
        End Try
        ' Once this block finishes, End stops the updater, whether or not the launch worked.
        Try
            Dim targetExe As String
            targetExe = Directory.GetParent(Assembly.GetExecutingAssembly.Location).FullName & "\" & exeFileName
            Process.Start(targetExe)
        Catch ex2 As Exception
            MessageBox.Show(ex2.Message)
        End Try
        End
    End Sub
End Class
