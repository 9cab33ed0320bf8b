<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' main keeps its state in Shared fields and works in the current folder: each test runs in a new
' folder that holds a copy of the shipped templates.
Public Class SamplesDictionaryBaseTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this keeps the folder that was current before
    ''' this test, and Dispose puts it back.
    ''' </summary>
    Private ReadOnly Home As String = Environment.CurrentDirectory
    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' This resolves against the test assembly's folder rather than the current folder, so it still
    ''' finds the templates after the constructor moves into Work.
    ''' </summary>
    Private ReadOnly Shipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "options")

    Public Sub New()
        ' One call creates both Work and its options folder, so the copies below have a target.
        Directory.CreateDirectory(Path.Combine(Work, "options"))
        For Each template In Directory.GetFiles(Shipped)
            File.Copy(template, Path.Combine(Work, "options", Path.GetFileName(template)))
        Next
        ' The folder switch comes last, after the copies, so that main and the helpers' relative
        ' names like in.pro and options resolve inside Work.
        Environment.CurrentDirectory = Work
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The old folder is restored before Work is deleted, so the next test never starts in a
        ' folder that no longer exists.
        Environment.CurrentDirectory = Home
        Directory.Delete(Work, True)
    End Sub

    Private Shared Sub WriteInput(name As String, ParamArray lines() As String)
        ' Every line gets a CRLF, the last one included, so ("a", "b") writes "a" CRLF "b" CRLF.
        File.WriteAllText(name, String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Private Shared Function Convert(ParamArray lines() As String) As String
        WriteInput("in.pro", lines)
        ' With two arguments, main reads the first file and writes the second.
        SamplesDictionaryBase.main({"in.pro", "out.pro"})
        Return File.ReadAllText("out.pro")
    End Function

    Private Shared Function ConsoleOf(run As Action) As String
        Dim before = Console.Out
        Dim captured As New StringWriter()
        Console.SetOut(captured)
        Try
            ' The Finally puts the old writer back even if run throws, so the next test prints to
            ' the real console again.
            run()
        Finally
            Console.SetOut(before)
        End Try
        Return captured.ToString()
    End Function

    <Fact>
    Public Sub InputAndOutputWritesTheSortedCopyWithItsLogo()
        Dim result = Convert("bell no")
        Assert.StartsWith("!!-----------------------------------------------------" & vbCrLf & "!! Version 0.3 ", result)
        Assert.Contains("! umgebung" & vbCrLf & "! Gruppe umgebung" & vbCrLf & "bell no" & vbCrLf, result)
    End Sub

    <Fact>
    Public Sub InputAloneWritesConfigOutInTheCurrentFolder()
        WriteInput("in.pro", "bell no")
        SamplesDictionaryBase.main({"in.pro"})
        Assert.Contains("bell no" & vbCrLf, File.ReadAllText("config.out"))
    End Sub

    <Fact>
    Public Sub NoArgumentReadsConfigProAndWritesConfigOut()
        WriteInput("config.pro", "bell no")
        SamplesDictionaryBase.main({})
        Assert.Contains("bell no" & vbCrLf, File.ReadAllText("config.out"))
    End Sub

    <Fact>
    Public Sub MoreThanTwoArgumentsPrintsTheUsageAndWritesNothing()
        WriteInput("in.pro", "bell no")
        Dim printed = ConsoleOf(Sub() SamplesDictionaryBase.main({"in.pro", "out.pro", "more"}))
        Assert.Equal("Usage: ConfigConsole input output" & Environment.NewLine, printed)
        ' Only the top-level files are listed, so the options folder is not counted; only in.pro
        ' being there shows that neither out.pro nor config.out was written.
        Assert.Equal({"in.pro"}, Directory.GetFiles(".").Select(AddressOf Path.GetFileName))
    End Sub

    ' The built program, started without a display: the message box can't open and so can't wait.
    <Fact>
    Public Sub MissingInputPrintsTheErrorAndWritesNothing()
        ' The quotes around the program path keep it as one argument to mono even when the path
        ' has spaces.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConfigConsole.exe") & """ missing.pro") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables.Remove("DISPLAY")
        Using program = Process.Start(start)
            ' Both redirected streams are read to the end before the wait, so the child never
            ' blocks on a full pipe.
            Dim printed = program.StandardOutput.ReadToEnd()
            program.StandardError.ReadToEnd()
            ' This fails after sixty seconds instead of hanging the run.
            Assert.True(program.WaitForExit(60000))
            Assert.StartsWith(" Error: missing.pro doesn't exists", printed)
        End Using
        ' Nothing was written here beforehand, so any file at all would be output from the
        ' program.
        Assert.Empty(Directory.GetFiles("."))
    End Sub

    <Fact>
    Public Sub CollectsNameValueLinesAndTheLastOneWins()
        ' The last "bell no" replaces the earlier "bell yes", and neither the commented line nor
        ' the three-word trail_dir line shows up.
        Dim result = Convert("! bell yes", "bell yes", "", "trail_dir a b", "bell no")
        Assert.Contains("! Gruppe umgebung" & vbCrLf & "bell no" & vbCrLf & vbCrLf, result)
        Assert.DoesNotContain("bell yes", result)
        Assert.DoesNotContain("trail_dir", result)
        ' With 2501 repeats ahead of it, the final value must still replace all of them.
        Assert.Contains("bell no" & vbCrLf, Convert(Enumerable.Repeat("bell yes", 2501).Append("bell no").ToArray()))
    End Sub

    <Fact>
    Public Sub SectionsFollowTheTemplatesAndTheirOrder()
        ' "BELL no" is replaced by the later "bell yes". In the output, bell comes before
        ' pro_unit_mass even though the input has them the other way round.
        Dim result = Convert("pro_unit_mass kilogram", "template_solidpart part.prt", "BELL no", "bell yes")
        Assert.Contains("! Gruppe umgebung" & vbCrLf & "bell yes" & vbCrLf & "pro_unit_mass kilogram" & vbCrLf, result)
        Assert.True(result.IndexOf("! umgebung") < result.IndexOf("! dateien"))
        Assert.True(result.IndexOf("! dateien") < result.IndexOf("! fertigung"))
    End Sub

    <Fact>
    Public Sub MissingTemplateSkipsItsSection()
        ' This deletes only the copy in Work; the shipped template stays.
        File.Delete(Path.Combine("options", "umgebung.pro"))
        Dim result As String = Nothing
        Dim printed = ConsoleOf(Sub() result = Convert("bell no", "template_solidpart part.prt"))
        ' The missing template's name is printed, and its heading and its options drop out, while
        ' the dateien section is still written.
        Assert.Contains("umgebung.pro", printed)
        Assert.DoesNotContain("umgebung", result)
        Assert.DoesNotContain("bell", result)
        Assert.Contains("! dateien" & vbCrLf & "! Gruppe dateien" & vbCrLf & "template_solidpart part.prt", result)
    End Sub

    <Fact>
    Public Sub LayersStandBetweenDateienAndFertigung()
        Dim result = Convert("def_layer layer_datum DATUM", "bell no", "def_layer layer_axis AXES")
        ' The heading has a trailing space, and the two def_layer lines keep their input order.
        Dim layers = "! Folien " & vbCrLf & "!-------------------------------------" & vbCrLf &
            "def_layer layer_datum DATUM" & vbCrLf & "def_layer layer_axis AXES" & vbCrLf & "!L---"
        Assert.Contains(layers, result)
        Assert.True(result.IndexOf("! dateien") < result.IndexOf(layers))
        Assert.True(result.IndexOf(layers) < result.IndexOf("! fertigung"))
    End Sub

    <Fact>
    Public Sub HiddenOptionsAreDeactivatedInUpperOrLowerCase()
        Dim result = Convert("ALLOW_REDO_INTERSECTIONS yes", "enable_advance_collision no", "Show_Preview_Default keep")
        ' The names are written in lower case after "! Deactivated"; show_preview_default appears
        ' in no form at all.
        Assert.Contains("! Deactivated allow_redo_intersections yes" & vbCrLf & "! Deactivated enable_advance_collision no" & vbCrLf & "!---", result)
        Assert.DoesNotContain("show_preview_default", result, StringComparison.OrdinalIgnoreCase)
        ' With no hidden option in the input, the block holds just NONE.
        Assert.Contains(vbCrLf & "NONE" & vbCrLf & "!---", Convert("bell no"))
    End Sub

    <Fact>
    Public Sub MapkeysGetASummaryAndKeepTheirContinuationLines()
        Dim mapkey = "mapkey $F2 @MAPKEY_NAMEOpen a part;@MAPKEY_LABELOpen;\"
        Dim continued = "mapkey(continued) ~ Activate `main_dlg_cur` `File.psh_open`;"
        Dim save = "mapkey $F3 @MAPKEY_NAMESave;\"
        Dim saveContinued = "mapkey(continued) ~ Command `ProCmdModelSave`;"
        Dim result = Convert(mapkey, "bell no", continued, save, saveContinued)
        ' Each summary takes the key after "mapkey" and the text after @MAPKEY_NAME, without the
        ' closing ";\". Each continuation line stays after its mapkey, and "bell no" is moved out
        ' of their way.
        Assert.EndsWith("!Mapkey Liste" & vbCrLf & "!----------------------------------" & vbCrLf &
            "! $F2:    Open a part;@MAPKEY_LABELOpen" & vbCrLf & "! $F3:    Save" & vbCrLf &
            mapkey & vbCrLf & continued & vbCrLf & save & vbCrLf & saveContinued & vbCrLf, result)
        Assert.DoesNotContain("mapkey", result.Substring(0, result.IndexOf("!Mapkey Liste")))
        ' In the edge cases, "mapkey x;" gets the key "x;" with an empty name, @MAPKEY_NAME with
        ' nothing after it gives an empty name, and a bare "mapkey" gets no summary but is still
        ' copied.
        Assert.EndsWith("! x;:    " & vbCrLf & "! $F2:    " & vbCrLf & "mapkey x;" & vbCrLf & "mapkey $F2 @MAPKEY_NAME" & vbCrLf & "mapkey" & vbCrLf,
            Convert("mapkey x;", "mapkey $F2 @MAPKEY_NAME", "mapkey"))
    End Sub
End Class
