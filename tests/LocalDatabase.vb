Imports System.IO
Imports System.Runtime.InteropServices
Imports Xunit

' The tests share the process-wide DataDirectory, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module LocalDatabase
    ''' <summary>
    ''' Copies the shipped DB\db.s3db to the place that the counter's config file names under
    ''' |DataDirectory|, a new one for each test.
    ''' </summary>
    Public Sub UseFreshCopy()
        Skip.IfNot(RuntimeInformation.ProcessArchitecture = Architecture.X64, "System.Data.SQLite's native file is served for x64 only.")
        Dim dataDirectory As String = Path.Combine(Path.GetTempPath(), "footfall-" & Guid.NewGuid().ToString("N"))
        AppDomain.CurrentDomain.SetData("DataDirectory", dataDirectory)
        Directory.CreateDirectory(Path.Combine(dataDirectory, "DB"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DB", "db.s3db"), Path.Combine(dataDirectory, "DB", "db.s3db"))
    End Sub
End Module
