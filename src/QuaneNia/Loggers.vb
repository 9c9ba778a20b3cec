Namespace Global.Lorvavex.ADImport.Configuration

    ''' <summary>
    ''' Writes the program's progress to the console and to the main log file,
    ''' QuaneNia_yyyyMMdd_HHmmss.log in the LogFolder setting's folder.
    ''' </summary>
    Public Class ConsoleLogger

        Private Shared _log As IO.StreamWriter

        Public Shared Sub StartLogger()
            IO.Directory.CreateDirectory(LorvavexImportConfiguration.LogFolder)
            _log = New IO.StreamWriter(IO.Path.Combine(LorvavexImportConfiguration.LogFolder, String.Format("QuaneNia_{0:yyyyMMdd_HHmmss}.log", Now)), True)
        End Sub

        Public Shared Sub ConsoleWriteLine(ByVal format As String, ByVal ParamArray args As Object())
            Dim line As String = String.Format(format, args)
            Console.WriteLine(line)
            If _log IsNot Nothing Then _log.WriteLine("{0:yyyy-MM-dd HH:mm:ss} {1}", Now, line)
        End Sub

        Public Shared Sub FlushLogger()
            If _log IsNot Nothing Then _log.Flush()
        End Sub

    End Class

    ''' <summary>
    ''' Keeps every message of the import and the AD reader, and writes them to the detailed log,
    ''' QuaneNia_Detailed_yyyyMMdd_HHmmss.log in the LogFolder setting's folder, on Flush.
    ''' </summary>
    Public Class DetailedLogger
        Inherits Logger

        Private ReadOnly _file As String = IO.Path.Combine(LorvavexImportConfiguration.LogFolder, String.Format("QuaneNia_Detailed_{0:yyyyMMdd_HHmmss}.log", Now))
        Private ReadOnly _lines As New List(Of String)

        Public Overrides Sub WriteMessage(ByVal message As String)
            SyncLock _lines
                _lines.Add(String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}", Now, message))
            End SyncLock
        End Sub

        Public Sub Flush()
            IO.Directory.CreateDirectory(LorvavexImportConfiguration.LogFolder)
            SyncLock _lines
                IO.File.AppendAllLines(_file, _lines)
                _lines.Clear()
            End SyncLock
        End Sub

    End Class

End Namespace
