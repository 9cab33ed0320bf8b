''' <summary>
''' Reads a whitespace-separated configuration file and rewrites its options into an output file,
''' grouped by category template files under .\options. main loads each two-token option line into a
''' Hashtable and writes a header, then calls tofile once per category, with doLayers placed after
''' "dateien" and doHiddenOptions and doMapkeys last. The file numbers FileIn, FileOut and FileComp
''' are shared state: FileOut stays open for the whole run, while FileIn is closed after loading and
''' reopened by doLayers and doMapkeys, and each template opens and closes FileComp. Each routine
''' closes its file number before another one opens it.
''' </summary>
Public Class SamplesDictionaryBase
    ' ///////////////////////////////////////////////////
    '  Collects item from input file and sort to output file
    ' ///////////////////////////////////////////////////

    Private Shared InputFilename As [String]
    ''' <summary>
    ''' Comes from the second argument, or defaults to config.out in the working directory.
    ''' </summary>
    Private Shared OutputFilename As [String]
    ''' <summary>
    ''' Set only when there are no arguments; otherwise it stays Nothing, which VB concatenation
    ''' treats as an empty prefix in doHiddenOptions.
    ''' </summary>
    Private Shared TemplateDir As [String]
    Private Shared NL As [String] = ControlChars.CrLf
    ''' <summary>
    ''' File numbers for the Visual Basic FileOpen API; a number must be closed before it is opened
    ''' again.
    ''' </summary>
    Private Shared FileIn As Integer = 1
    Private Shared FileOut As Integer = 2
    Private Shared FileComp As Integer = 3
    Private Shared Version As Single = 0.3F
    Private Shared PrgName As [String] = "ConfigConsole"

    <STAThread()> _
    Public Shared Sub main(ByVal CmdArgs() As String)
        ' Keys are option names, or "def_layer <name>" for layer lines; assigning through the
        ' indexer means a later line with the same key replaces the earlier value.
        Dim optionsDictionary As New Collections.Hashtable
        Dim tok As String()
        Dim temp As String
        Dim dummyl As Integer = 0    ' Dummy index counter
        ' Holds the first token of each loaded line and doubles when full: upper bound 2500, so at
        ' dummyl = 2501 it grows to upper bound 5002.
        Dim dummy(2500) As String    ' Dummy options array

        'Pruefe ob die Parameter richtig uebergeben werden
        Select Case CmdArgs.Length
            ' No arguments falls through to the built-in default file names.
            Case 0
            Case 1, 2
            ' More than two arguments prints usage and stops before any file is touched.
            Case Is > 2
                Console.WriteLine("Usage: ConfigConsole input output")
                Return
        End Select

        'Simuliere die Parameter testweise, spaeter via Menu
        If CmdArgs.Length = 0 Then
            InputFilename = "config.pro"
            OutputFilename = "config.out"
            TemplateDir = ""
        End If
        If CmdArgs.Length = 1 Then
            InputFilename = CmdArgs(0)
            OutputFilename = ".\config.out"
        End If
        If CmdArgs.Length = 2 Then
            InputFilename = CmdArgs(0)
            OutputFilename = CmdArgs(1)
        End If

        'Datei-Existenz pruefen
        If Not IO.File.Exists(InputFilename) Then
            ' A missing input is reported both on the console and in a message box.
            Console.WriteLine(" Error: " & InputFilename & " doesn't exists" & NL)
            MsgBox(" Fehler: Kann die " & InputFilename & " nicht finden" & NL)
            Exit Sub
        End If

        'Input File oeffnen
        Try
            FileOpen(FileIn, InputFilename, OpenMode.Input)
        Catch x As Exception
            Console.WriteLine(x.Message)
            Return
        End Try

        'Output File oeffnen
        Try
            FileOpen(FileOut, OutputFilename, OpenMode.Output)
        Catch X As Exception
            Console.WriteLine(X.Message)
            Return
        End Try

        ' Generate Logo on .out
        Print(FileOut, "!!-----------------------------------------------------" & NL)
        Print(FileOut, "!! Version 0.3 Configurator for Wildfire 2.0" & NL)
        Print(FileOut, "!! " & Now() & NL)
        Print(FileOut, "!!-----------------------------------------------------" & NL)

        'Input datei "Block by Block" lesen
        Do While Not EOF(FileIn)
            temp = LineInput(FileIn)

            If temp = "" Or temp.Length = 0 Then
                Continue Do
            End If
            ' Lines starting with "!" are comments and are never loaded into the table.
            If Left(temp, 1) = "!" Then
                Continue Do
            End If

            ' Split with no arguments splits on whitespace, so two adjacent spaces create an empty
            ' token and change the token count.
            tok = temp.Split              'Jede Zeile in einzelne Item teilen
            If tok.Length = 0 Then
                Continue Do
            End If

            If dummyl > UBound(dummy) Then ReDim Preserve dummy(2 * dummyl)
            dummy(dummyl) = tok(0)
            ' A three-token layer line such as "def_layer L1 name" is stored under "def_layer L1";
            ' that key holds a space, so tofile's single-token lookup never matches it.
            If tok(0) = "def_layer" And tok.Length = 3 Then
                optionsDictionary(tok(0) & " " & tok(1)) = tok(0) & " " & tok(1) & " " & tok(2)
            ElseIf ((tok.Length = 2) And Not ((tok.Length = 0) Or (tok(0) = "mapkey") Or (tok(0) = "mapkey(continued)"))) Then
                optionsDictionary(tok(0)) = tok(1)
            End If
            dummyl = dummyl + 1
        Loop

        Try
            ' Closing FileIn here lets doLayers and doMapkeys reopen the same file number later.
            FileClose(FileIn)           'Input file reservieren
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return
        End Try

        ' The call order fixes the section order in the output; each name selects
        ' .\options\<name>.pro.
        tofile(optionsDictionary, "anwendung")
        tofile(optionsDictionary, "baugruppe")
        tofile(optionsDictionary, "baugruppenprozess")
        tofile(optionsDictionary, "gussspritzguss")
        tofile(optionsDictionary, "color")
        tofile(optionsDictionary, "datenaustausch")
        tofile(optionsDictionary, "datenverwaltung")
        tofile(optionsDictionary, "toleranzen")
        tofile(optionsDictionary, "zeichnung")
        tofile(optionsDictionary, "elektromechanisch")
        tofile(optionsDictionary, "umgebung")
        tofile(optionsDictionary, "KEs")
        tofile(optionsDictionary, "fem")
        tofile(optionsDictionary, "dateien")

        ' The layer section is written between the "dateien" and "fertigung" sections.
        doLayers()

        tofile(optionsDictionary, "fertigung")
        tofile(optionsDictionary, "mechanismus")
        tofile(optionsDictionary, "modelldarstellung")
        tofile(optionsDictionary, "photorender")
        tofile(optionsDictionary, "rohrverlegung")
        tofile(optionsDictionary, "druckenplotten")
        tofile(optionsDictionary, "referenzsteuerung")
        tofile(optionsDictionary, "blech")
        tofile(optionsDictionary, "simulation")
        tofile(optionsDictionary, "skizzierer")
        tofile(optionsDictionary, "system")
        tofile(optionsDictionary, "benutzeroberfläche")
        tofile(optionsDictionary, "schweissen")
        tofile(optionsDictionary, "verschiedenes")
        tofile(optionsDictionary, "aec")
        tofile(optionsDictionary, "konstruktions_manager")
        doHiddenOptions(optionsDictionary)
        doMapkeys()
        Console.WriteLine("Program terminated!")
        Try
            ' FileOut is closed only here because every helper writes to it.
            FileClose(FileOut)                 'File Schliessen
        Catch Ex As Exception
            Console.WriteLine(Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the hidden-options template and, for each two-token line, looks up the name in upper
    ''' case and in lower case, writing each hit as a commented "! Deactivated name value" line. The
    ''' Hashtable compares keys case-sensitively, so a mixed-case stored name matches neither
    ''' lookup.
    ''' </summary>
    Public Shared Sub doHiddenOptions(ByVal ht As Collections.Hashtable)
        Dim OptionCounter As Integer = 0
        Dim tok As String()
        Dim temp As String
        Try
            FileOpen(FileComp, TemplateDir + ".\options\confighidden.pro", OpenMode.Input)

        Catch x As Exception
            Console.WriteLine(x.Message)
            Return
        End Try

        Do While Not EOF(FileComp)
            Try
                temp = LineInput(FileComp)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
            If temp.Length = 0 Then
                Continue Do
            End If

            ' Template comment lines are copied through and still go on to be split.
            If Left(temp, 1) = "!" Then
                Print(FileOut, temp & NL)
            End If
            tok = temp.Split
            ' A line with leading whitespace has an empty first token and is skipped.
            If tok(0).Length = 0 Then
                Continue Do
            End If
            If (tok.Length = 2) Then
                ' A name without letters is the same in both cases, so it matches twice and is
                ' written and counted twice.
                If (ht.ContainsKey(UCase(tok(0)))) Then
                    Try
                        Print(FileOut, "! Deactivated " + tok(0) + " " & ht(UCase(tok(0))) & NL)
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                    End Try
                    OptionCounter = OptionCounter + 1
                End If
                If (ht.ContainsKey(LCase(tok(0)))) Then
                    Try
                        Print(FileOut, "! Deactivated " + tok(0) + " " & ht(LCase(tok(0))) & NL)
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                    End Try
                    OptionCounter = OptionCounter + 1
                End If
            End If
        Loop
        ' When nothing matched, a bare NONE line marks the empty section.
        If OptionCounter = 0 Then
            Print(FileOut, "NONE" & NL)
        End If

        Try
            FileClose(FileComp)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Reopens the input from the start and copies every line whose first token is def_layer,
    ''' unchanged, between a header and a closing line.
    ''' </summary>
    Public Shared Sub doLayers()

        Dim temp As String
        Dim tok As [String]()
        Dim layer_counter = 0
        Dim str1 As String

        Try
            FileOpen(FileIn, InputFilename, OpenMode.Input)
        Catch x As Exception
            Console.WriteLine(x.Message)
        End Try
        Print(FileOut, "!/////////////////////////////////////" & NL)
        Print(FileOut, "! Folien " + NL)
        Print(FileOut, "!-------------------------------------" & NL)

        Do While Not EOF(FileIn) 'Lese Config.pro line by line
            str1 = LineInput(FileIn)
            ' CR and LF are added because LineInput strips the line ending and Print adds none.
            temp = str1 + ControlChars.Cr + ControlChars.Lf
            tok = str1.Split 'Teile jede Zeile in Wörter auf

            ' The token count is not checked here, so def_layer lines that main did not load are
            ' still copied.
            If tok(0) <> "def_layer" Then
            Else
                Print(FileOut, temp)  'Copy the line to config.out file
                layer_counter = layer_counter + 1
            End If
        Loop
        Print(FileOut, "!L------------------------------------------------------------" & NL & NL)

        Try
            FileClose(FileIn)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Makes two passes over the input: the first writes a one-line summary per mapkey plus "!--"
    ''' separator lines, and the second copies the full mapkey definitions.
    ''' </summary>
    Public Shared Sub doMapkeys()
        Dim temp As String
        Dim tok As [String]()
        Dim linecounter = 0
        Dim str1, str2 As String

        Print(FileOut, "!----------------------------------" & NL)
        Print(FileOut, "!Mapkey Liste" & NL)
        Print(FileOut, "!----------------------------------" & NL)

        Try
            FileOpen(FileIn, InputFilename, OpenMode.Input)
        Catch x As Exception
            Console.WriteLine(x.Message)
        End Try

        Do While Not EOF(FileIn) 'Lese Config.pro line by line
            str1 = LineInput(FileIn)
            temp = str1 + ControlChars.Cr + ControlChars.Lf
            tok = str1.Split 'Teile jede Zeile in Wörter auf
            ' A mapkey line without a key sequence (tok(1)) gets no summary.
            If tok(0) = "mapkey" And tok.Length > 1 Then
                ' Drops everything up to the first "@" plus the 11 characters after it. If "@" is
                ' at position 10, the first 21 characters go. Without an "@", InStr gives 0, so
                ' the first 11 characters are dropped. A shorter line leaves nothing.
                str2 = Right(str1, Math.Max(0, str1.Length - InStr(1, str1, "@") - 11))
                ' Drops the last two characters of the remaining text, or all of a shorter one.
                str2 = Left(str2, Math.Max(0, str2.Length - 2))
                ' Writes the key sequence and the shortened remaining text as a comment line.
                Print(FileOut, "! " & tok(1) & ":    " & str2 & NL)
            End If

            ' Separator lines are copied in this pass too, so each appears once in the summary and
            ' once in the full listing.
            If Left(str1, 3) = "!--" Then
                Print(FileOut, temp)    'Copy the line to config.out file
            End If

            linecounter = linecounter + 1
        Loop

        Try
            FileClose(FileIn)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

        Try
            ' Reopening restarts reading at the first line for the second pass.
            FileOpen(FileIn, InputFilename, OpenMode.Input)
        Catch x As Exception
            Console.WriteLine(x.Message)
        End Try

        Do While Not EOF(FileIn) 'Lese Config.pro line by line
            str1 = LineInput(FileIn)
            temp = str1 + ControlChars.Cr + ControlChars.Lf
            tok = str1.Split 'Teile jede Zeile in Wörter auf
            ' Continuation lines are copied along with their opening mapkey line, in input order.
            If tok(0) = "mapkey(continued)" Or tok(0) = "mapkey" Or Left(str1, 3) = "!--" Then
                Print(FileOut, temp)    'Copy the line to config.out file
                linecounter = linecounter + 1
            End If
        Loop

        Try
            FileClose(FileIn)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Public Shared Sub tofile(ByVal ht As Collections.Hashtable, ByVal file As String)
        Dim OptionFile As String
        Dim OptionsCounter As Integer
        OptionsCounter = 0
        OptionFile = ".\options\" & file & ".pro"

        Dim tok As [String]()
        Dim temp As [String]
        Try
            FileOpen(FileComp, OptionFile, OpenMode.Input)
        Catch r As Exception
            Console.WriteLine(r.Message)
            ' A missing template writes no section at all, not even a header.
            Return
        End Try
        Print(FileOut, "!///////////////////////////////////////////" & NL)
        Print(FileOut, "! " + file & NL)
        Do While Not EOF(FileComp)
            temp = LineInput(FileComp)
            If Left(temp, 1) = "!" Then
                Print(FileOut, temp & NL)
            End If
            tok = temp.Split
            If ht.ContainsKey(tok(0)) Then
                Print(FileOut, tok(0) + " " & ht(tok(0)) & NL)
            End If
        Loop
        ' A blank line separates this section from the next.
        Print(FileOut, NL)
        Try
            FileClose(FileComp)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub
End Class
