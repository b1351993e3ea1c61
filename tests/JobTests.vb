''' <summary>
''' One test a job of the program, started through Main.Main as the program itself starts them.
''' The console is one for the whole run, so every class that reads it shares this collection.
''' </summary>
<Collection("Console")>
Public Class JobTests

    ''' <summary>Calls Main with the arguments; returns its result and what it wrote to the console.</summary>
    Friend Shared Function Run(ParamArray args As String()) As (Code As Integer, Output As String)
        Dim saved As TextWriter = Console.Out
        Using writer As New StringWriter()
            Console.SetOut(writer)
            Try
                Dim code As Integer = Main.Main(args)
                Return (code, writer.ToString())
            Finally
                Console.SetOut(saved)
            End Try
        End Using
    End Function

    Friend Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    <Fact>
    Public Sub UsagePrintsTheSwitches()
        Dim result = Run("/?")
        Assert.Equal(0, result.Code)
        Assert.StartsWith("MIF2TeX.exe  [[SourceFile] [DestFile] [/K]]  |  [/S expression]", result.Output)
        Assert.Contains("  /S expression  Translates a single MIF equation expression", result.Output)
    End Sub

    <Fact>
    Public Sub OneExpressionIsTranslated()
        Dim result = Run("/S", "equal[char[E],times[char[m],power[char[c],num[2,""2""]]]]")
        Assert.Equal(0, result.Code)
        Assert.Equal("E = m c^2" & Environment.NewLine, result.Output)

        result = Run("/S")
        Assert.Equal(0, result.Code)
        Assert.Equal("", result.Output)
    End Sub

    ''' <summary>
    ''' Equation 7 needs every MIF escape, 8 goes on over an indented line, 9 is seen twice and frame
    ''' 10 holds no equation.
    ''' </summary>
    Private Shared ReadOnly Source As String() = {
        "<MIFFile 7.00>",
        " <ID 7>",
        " <MathFullForm `greaterthan[char[f,y,1],times[char[alpha],char[`]]]'",
        " >",
        " <ID 8>",
        " <MathFullForm `plus[char[a],",
        "    minus[char[b]]]'",
        " >",
        " <ID 9>",
        " <MathFullForm `char[x]'",
        " <ID 9>",
        " <MathFullForm `char[y]'",
        "  <AFrame 7>",
        "  <AFrame 8>",
        "  <AFrame 9>",
        "  <AFrame 10>"}

    <Fact>
    Public Sub FileFramesBecomeTeXStrings()
        Dim folder As String = NewFolder()
        File.WriteAllLines(Path.Combine(folder, "doc.mif"), Source)

        Assert.Equal(0, Run(Path.Combine(folder, "doc.mif")).Code)

        Assert.Equal({
            "<MIFFile 7.00>",
            " <ID 7>",
            "<MathFullForm `greaterthan[char[f,y,1],times[char[alpha],char[`]]]'",
            " >",
            " <ID 8>",
            "<MathFullForm `plus[char[a],minus[char[b]]]'",
            " >",
            " <ID 9>",
            "<MathFullForm `char[x]'",
            " <ID 9>",
            "<MathFullForm `char[y]'",
            "<String `$ f\q \> \\alpha \Q $'",
            "> #MIF eqn ID 7: greaterthan[char[f,y,1],times[char[alpha],char[`]]]",
            "<String `$ a -b $'",
            "> #MIF eqn ID 8: plus[char[a],minus[char[b]]]",
            "  <AFrame 9>",
            "  <AFrame 10>"}, File.ReadAllLines(Path.Combine(folder, "doc (parsed).mif")))

        ' A name with no extension takes the tag at its end.
        File.WriteAllLines(Path.Combine(folder, "doc"), Source)
        Assert.Equal(0, Run(Path.Combine(folder, "doc")).Code)
        Assert.Equal(File.ReadAllLines(Path.Combine(folder, "doc (parsed).mif")), File.ReadAllLines(Path.Combine(folder, "doc (parsed)")))
    End Sub

    ''' <summary>A DestFile that starts with "/" is read as a switch, so the names are relative.</summary>
    <Fact>
    Public Sub KeepSwitchWritesFrameLinesToo()
        Environment.CurrentDirectory = NewFolder()
        File.WriteAllLines("doc.mif", Source)

        Assert.Equal(0, Run("doc.mif", "out.mif", "/K").Code)

        Dim written As String() = File.ReadAllLines("out.mif")
        Assert.Equal(Source.Length + 3, written.Length)
        Assert.Equal({"> #MIF eqn ID 8: plus[char[a],minus[char[b]]]", "  <AFrame 8>"}, written.Skip(15).Take(2))
        Assert.False(File.Exists("doc (parsed).mif"))
    End Sub

    <Fact>
    Public Sub MissingSourceIsReported()
        Dim result = Run(Path.Combine(NewFolder(), "missing.mif"))
        Assert.Equal(-1, result.Code)
        Assert.StartsWith("An unexpected error occurred:" & Environment.NewLine, result.Output)
    End Sub

End Class
