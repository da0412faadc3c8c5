''' <summary>
''' Print types 1 and 2 and the no-op type share the stand-in printer's queue and job folder, so
''' they stay in this one class, whose tests xunit runs one at a time.
''' </summary>
Public Class PrinterTests
    Private ReadOnly Exe As String = Path.Combine(OutputFolder, "PrintingTxtFile.exe")
    Private ReadOnly JobFolder As String = If(Environment.GetEnvironmentVariable("STANDIN_PRINTER_DIR"), "/tmp/standin-printer")
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly TextFile As String = Path.Combine(Folder, "report.txt")

    ''' <summary>
    ''' Polls for up to 30 seconds for a job file that was not in the snapshot; Single throws if
    ''' more than one appeared. Once found, it waits for the job's closing %%EOF line and returns
    ''' Nothing if no job came.
    ''' </summary>
    Private Function NewJob(before As String()) As String
        For tries As Integer = 1 To 300
            Dim jobs As String() = Directory.GetFiles(JobFolder).Except(before).ToArray()
            If jobs.Length > 0 Then Return WaitForText(jobs.Single(), "%%EOF" & vbLf)
            Threading.Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    ''' <summary>Prints the text as type 2 from a folder with a dot in its name and returns the file it gives.</summary>
    Private Function PrintToFile(text As String) As String
        ' The dot in the folder's name checks that the output name comes from the file's own
        ' extension: report.txt gives report.pdf beside it.
        Dim dotted As String = Directory.CreateDirectory(Path.Combine(Folder, "reports.2026")).FullName
        File.WriteAllText(Path.Combine(dotted, "report.txt"), text)
        ' The whole argument is one quoted string of file, print type and printer, separated by
        ' pipes.
        Run(Exe, """" & Path.Combine(dotted, "report.txt") & "|2|StandIn""")
        ' The .pdf file holds PostScript, so it is checked for its %%EOF ending.
        Return WaitForText(Path.Combine(dotted, "report.pdf"), "%%EOF" & vbLf)
    End Function

    Private Function Count(postScript As String, pattern As String) As Integer
        ' Multiline lets ^ and $ match at each line of the PostScript.
        Return Text.RegularExpressions.Regex.Matches(postScript, pattern, Text.RegularExpressions.RegexOptions.Multiline).Count
    End Function

    <Fact>
    Public Sub Type2WritesThePagesToTheFileAndAFormFeedEndsAPage()
        ' The form feed ends page one, so the third line starts a second page.
        Dim postScript As String = PrintToFile("First line of the report" & vbLf & "Second line" & Chr(12) & vbLf & "Third line, on page two" & vbLf)
        Assert.StartsWith("%!PS", postScript)
        Assert.Equal(2, Count(postScript, "^%%Page:"))
    End Sub

    <Fact>
    Public Sub EveryDrawingCommandOnALineIsDrawnAndAPaperSizeHoldsForLaterPages()
        ' Each drawing command is a run of coordinates between two of these markers, so this line
        ' carries two commands.
        Dim line As String = Chr(27) & Chr(27) & "b"
        Dim report As String = "First line of the report" & Chr(27) & "C" & Chr(24) & vbLf &
            line & "10,20,300,20" & line & line & "10,40,300,40" & line & vbLf & "Second line" & Chr(12) & vbLf &
            String.Concat(Enumerable.Range(1, 30).Select(Function(number) "Line " & number & " of the report" & vbLf))
        Dim postScript As String = PrintToFile(report)
        ' Each line drawn becomes one moveto, lineto and stroke line, so two commands give two
        ' matches.
        Assert.Equal(2, Count(postScript, " m [0-9.]+ [0-9.]+ l S$"))
        Assert.True(Count(postScript, "^%%Page:") > 2)
    End Sub

    <Fact>
    Public Sub Type1SendsThePagesToThePrinter()
        File.WriteAllText(TextFile, "First line of the report" & vbLf & "Second line" & vbLf)
        ' The snapshot taken before the run is what lets NewJob tell the new job from earlier
        ' ones.
        Dim before As String() = Directory.GetFiles(JobFolder)
        Run(Exe, """" & TextFile & "|1|StandIn""")
        Dim job As String = NewJob(before)
        Assert.StartsWith("%!PS", job)
        Assert.Contains("%%Pages: 1", job)
        ' Type 1 prints only, so no file is written beside the text.
        Assert.False(File.Exists(Path.Combine(Folder, "report.pdf")))
    End Sub

    <Fact>
    Public Sub AnotherPrintTypeDoesNothing()
        File.WriteAllText(TextFile, "First line of the report" & vbLf)
        Dim before As String() = Directory.GetFiles(JobFolder)
        Run(Exe, """" & TextFile & "|5|StandIn""")
        ' A job would appear within this wait; after it, both folders must be unchanged.
        Threading.Thread.Sleep(2000)
        Assert.Equal(before, Directory.GetFiles(JobFolder))
        Assert.Equal({"report.txt"}, Directory.GetFiles(Folder).Select(AddressOf Path.GetFileName))
    End Sub
End Class

''' <summary>Print types 3 and 4, each with its own folder of ports.</summary>
Public Class PortTests
    Private ReadOnly Exe As String = Path.Combine(OutputFolder, "PrintingTxtFile.exe")
    ''' <summary>
    ''' Passed as PORTS_DIR, so the port LPT1 is the file of that name in this folder.
    ''' </summary>
    Private ReadOnly Ports As String = NewFolder()
    Private ReadOnly TextFile As String = Path.Combine(Ports, "report.txt")

    <Fact>
    Public Sub Type3HandsTheFileToPrintExeForThePort()
        ' The space in the folder's name checks that the path reaches the print program intact.
        Dim spaced As String = Path.Combine(Directory.CreateDirectory(Path.Combine(Ports, "day reports")).FullName, "report.txt")
        File.WriteAllText(spaced, "Invoice 17" & vbLf & "Total 100" & vbLf)
        ' Stubs come first on PATH, so their print program is the one found.
        Run(Exe, """" & spaced & "|3||0|LPT1""", New Dictionary(Of String, String) From {
            {"PORTS_DIR", Ports}, {"PATH", StubsFolder & ":" & Environment.GetEnvironmentVariable("PATH")}})
        Assert.Equal("Invoice 17" & vbLf & "Total 100" & vbLf, WaitForText(Path.Combine(Ports, "LPT1"), "Total 100" & vbLf))
    End Sub

    <Fact>
    Public Sub Type4WritesTheFileToThePortAsSevenBitText()
        File.WriteAllText(TextFile, "Invoice 17" & vbLf & "Total " & ChrW(&H20B9) & " 100" & vbLf)
        Run(Exe, """" & TextFile & "|4||0|LPT1""", New Dictionary(Of String, String) From {
            {"PORTS_DIR", Ports}, {"LD_PRELOAD", Path.Combine(OutputFolder, "createfile.so")}})
        ' Run has already waited for the program to exit, so the port file is read at once; the
        ' character outside seven-bit ASCII comes out as "?".
        Assert.Equal("Invoice 17" & vbLf & "Total ? 100" & vbLf, File.ReadAllText(Path.Combine(Ports, "LPT1")))
    End Sub
End Class
