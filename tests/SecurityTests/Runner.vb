Imports Xunit.Runners

''' <summary>
''' Runs this assembly's tests in the program's own application domain, with this program's
''' configuration file, and prints each failure and the totals. An argument limits the run to
''' the tests whose names contain it.
''' </summary>
Public Module Runner

    Private _done As New Threading.ManualResetEvent(False)
    Private _passed, _failed, _skipped As Integer

    Public Function Main(ByVal args As String()) As Integer
        Using run As AssemblyRunner = AssemblyRunner.WithoutAppDomain(GetType(Runner).Assembly.Location)
            If args.Length > 0 Then run.TestCaseFilter = Function(t) t.DisplayName.Contains(args(0))
            run.OnTestPassed = Sub(info) Threading.Interlocked.Increment(_passed)
            run.OnTestSkipped = Sub(info) Threading.Interlocked.Increment(_skipped)
            run.OnTestFailed = Sub(info)
                                   Threading.Interlocked.Increment(_failed)
                                   Console.WriteLine("FAILED {0}: {1}{2}{3}", info.TestDisplayName, info.ExceptionMessage, Environment.NewLine, info.ExceptionStackTrace)
                               End Sub
            run.OnExecutionComplete = Sub(info) _done.Set()
            run.Start(parallel:=False)
            _done.WaitOne()
            While run.Status <> AssemblyRunnerStatus.Idle
                Threading.Thread.Sleep(50)
            End While
        End Using
        Console.WriteLine("{0} passed, {1} failed, {2} skipped", _passed, _failed, _skipped)
        Return If(_failed = 0 AndAlso _passed > 0, 0, 1)
    End Function

End Module
