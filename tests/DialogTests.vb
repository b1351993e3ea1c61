''' <summary>
''' Job 4: the built program, run by mono as its own process on the X display that the test run
''' has, driven with xdotool as a user would drive it.
''' </summary>
Public Class DialogTests

    Private Shared Function Start(program As String, arguments As String) As Process
        Return Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False})
    End Function

    ''' <summary>Waits a minute at most for the process, so that a window that never comes fails the test.</summary>
    Private Shared Function Finish(running As Process) As Integer
        If Not running.WaitForExit(60000) Then
            running.Kill()
            Assert.Fail("no answer from " & running.StartInfo.FileName & " " & running.StartInfo.Arguments)
        End If
        Return running.ExitCode
    End Function

    Private Shared Function StartProgram() As Process
        Return Start("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MIF2TeX.exe") & """")
    End Function

    <Fact>
    Public Sub ChosenFileIsConverted()
        Dim folder As String = JobTests.NewFolder()
        File.WriteAllLines(Path.Combine(folder, "doc.mif"), {"<ID 7>", "<MathFullForm `char[x]'", "<AFrame 7>"})
        Dim program As Process = StartProgram()

        Assert.Equal(0, Finish(Start("xdotool", "search --sync --onlyvisible --maxdepth 1 --name ^Open$ windowfocus --sync type --delay 20 " & Path.Combine(folder, "doc.mif"))))
        Assert.Equal(0, Finish(Start("xdotool", "key Return search --sync --onlyvisible --maxdepth 1 --name ^MIF2TeX$ windowfocus --sync key Return")))

        Assert.Equal(0, Finish(program))
        Assert.Equal({"<ID 7>", "<MathFullForm `char[x]'", "<String `$ x $'", "> #MIF eqn ID 7: char[x]"}, File.ReadAllLines(Path.Combine(folder, "doc (parsed).mif")))
    End Sub

    <Fact>
    Public Sub CancelWritesNothing()
        Dim folder As String = JobTests.NewFolder()
        File.WriteAllLines(Path.Combine(folder, "doc.mif"), {"<AFrame 7>"})
        Dim program As Process = StartProgram()

        Assert.Equal(0, Finish(Start("xdotool", "search --sync --onlyvisible --maxdepth 1 --name ^Open$ windowfocus --sync key Escape")))

        Assert.Equal(0, Finish(program))
        Assert.Equal({Path.Combine(folder, "doc.mif")}, Directory.GetFiles(folder))
    End Sub

End Class
