Imports System.IO

''' <summary>Runs one of the library's own TestMode checks (its Main) with the console captured and an
''' empty standard input, and returns what it printed.</summary>
Public Module SelfCheck
    Private ReadOnly ConsoleLock As New Object()

    Public Function RunMain(main As Action) As String
        SyncLock ConsoleLock
            Dim oldOut = Console.Out, oldIn = Console.In
            Dim sw As New StringWriter()
            Try
                Console.SetOut(sw)
                Console.SetIn(New StringReader(""))
                main()
            Finally
                Console.SetOut(oldOut)
                Console.SetIn(oldIn)
            End Try
            Return sw.ToString()
        End SyncLock
    End Function

    ''' <summary>Fails with the [FAIL] lines of a check's output, if there are any.</summary>
    Public Sub AssertNoFail(output As String)
        Dim fails = output.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.Contains("[FAIL]")).ToList()
        Assert.True(fails.Count = 0, String.Join(vbLf, fails))
        Assert.Contains("PASS", output)
    End Sub
End Module
