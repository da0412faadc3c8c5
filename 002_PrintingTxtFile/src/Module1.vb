' Prints a text file that may hold embedded printer control sequences, using a mode taken from the
' command line. The modes are: render it through a PrintDocument (to a printer or to a file beside
' the source), hand it to the Windows Print command, or write its raw bytes to a port. In the
' rendering modes, Main opens one shared StreamReader and OnPagePrint pulls lines from it page by
' page, so the reader's position is what carries the job from one page to the next. Before
' drawing, each control sequence listed by GetPrnControls is swapped for a single marker character
' from ChrW(151) upward. A Select Case then dispatches each marker to change font, line height,
' paper size, colour or position, or to draw lines, boxes, images and rotated text. Font family,
' brush, saved positions and paper size live in module fields, so markers on one line can affect
' later lines and later pages.
Imports System.Drawing.Printing
Imports Microsoft.Win32.SafeHandles
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Drawing

Module Module1
    ''' <summary>
    ''' Declared WithEvents so that OnPagePrint, which Handles MyDoc.PrintPage, runs once per page
    ''' during Print; the HasMorePages value set there decides whether another page follows.
    ''' </summary>
    Private WithEvents MyDoc As PrintDocument
    ''' <summary>
    ''' One reader shared by Main and every PrintPage call; each page resumes reading where the
    ''' previous page stopped, so it must not be reset between pages.
    ''' </summary>
    Private MyFile As StreamReader
    ''' <summary>
    ''' Font in effect just before the most recent generic style marker (the Case Else branch); code
    ''' 233 rebuilds the font from it.
    ''' </summary>
    Private oldfont As Font
    ''' <summary>
    ''' Mode from the second command-line field: "1" printer, "2" print to file, "3" Print.exe, "4"
    ''' raw port write; any other value prints nothing.
    ''' </summary>
    Private printtype As String = "0"
    ''' <summary>
    ''' Family used for every font built while rendering. The fourth command-line field can pick
    ''' another, and Case Else rewrites it from the current font, so a family change outlives the
    ''' page it was made on.
    ''' </summary>
    Private mFontName As String = "Courier New"
    Private FontCode As String = "0"
    ''' <summary>
    ''' Used only as the right edge for code 217: the paper's width when the code runs, in the
    ''' same unit as the Graphics page.
    ''' </summary>
    Private Paperwidth As Single = 595.0F
    ''' <summary>
    ''' Built once when the module initialises. An entry's position in this list fixes its marker:
    ''' entry n becomes ChrW(151 + n), so the Case values in OnPagePrint depend on this order.
    ''' </summary>
    Private prncntr As List(Of Hashtable) = GetPrnControls()
    ''' <summary>
    ''' Current colour for text and fills; code 230 replaces it together with mpen, and code 234
    ''' sets both back from oldcolor.
    ''' </summary>
    Private mbrush As New SolidBrush(Color.Black)
    Private mpen As New Pen(Color.Black, 1.0F)
    ''' <summary>
    ''' Colour saved by code 230 just before it changes the brush; until 230 runs it holds the
    ''' default Color value.
    ''' </summary>
    Private oldcolor As Color = Nothing
    ''' <summary>
    ''' Position at which the last generic style marker drew its pending text; codes 235 and 236
    ''' jump back to it.
    ''' </summary>
    Private oldx1 As Integer = 0
    Private oldy1 As Integer = 0
    ''' <summary>
    ''' totlines is the line count of the whole file and linecount the number of ReadLine calls so
    ''' far; a page asks for another only while linecount is below totlines.
    ''' </summary>
    Private totlines As Integer = 0
    Private linecount As Integer = 0
    ''' <summary>
    ''' Expects one argument of the form path|mode|printer|fontcode|port, where only the first two
    ''' fields are required; a missing argument or a missing "|" makes the index lookups throw
    ''' before any handler. At most one mode branch does work, then the reader and document are
    ''' released.
    ''' </summary>
    Public Sub Main()
        Dim parmline As String = Environment.GetCommandLineArgs()(1)
        ' The font code is an index into this list, so it must be a whole number from 0 to 4.
        Dim FontList As String() = {"Courier New", "Lucida Console", "Consolas", "Courier", "Lusida Sans Typewriter"}
        Dim prnfile As String
        Dim arr As String()
        ' Splitting on "|" means no field may itself contain "|"; e.g. "C:\rep\day.txt|1|Main
        ' Printer|2" renders to the printer named Main Printer in Consolas.
        arr = parmline.Split("|")
        prnfile = arr(0)
        printtype = arr(1)
        Dim printerName As String = ""
        Dim prnport As String
        If arr.Count > 2 Then
            printerName = arr(2).Trim
        End If
        If arr.Count > 3 Then
            FontCode = arr(3).Trim
            ' The string field is converted implicitly to an Integer index; text that isn't a
            ' number, or a number outside 0 to 4, throws here.
            mFontName = FontList(arr(3).Trim)
        End If
        ' The port is used only by modes 3 and 4.
        prnport = "LPT1"
        If arr.Count > 4 Then
            prnport = arr(4).Trim
        End If

        If printtype = "1" Or printtype = "2" Then
            Try
                ' Reading every line first gives the page loop its stopping count, and an
                ' unreadable file fails here into the handler below before any printing starts.
                totlines = File.ReadAllLines(prnfile).Count
                MyFile = File.OpenText(prnfile)
                MyDoc = New PrintDocument
                ' Margins are in hundredths of an inch and shape MarginBounds in OnPagePrint: a
                ' 0.1 inch left margin and none elsewhere, so text starts near the paper edge.
                MyDoc.DefaultPageSettings.Margins.Left = 10
                MyDoc.DefaultPageSettings.Margins.Right = 0
                MyDoc.DefaultPageSettings.Margins.Top = 0
                MyDoc.DefaultPageSettings.Margins.Bottom = 0
                ' Finds the last dot in the path, the one before the extension. Example:
                ' "C:\rep\day.txt" gives "C:\rep\day.pdf". A path with no dot gives -1, Left then
                ' throws, and the handler below reports it.
                Dim ix As Int16 = prnfile.LastIndexOf(".")
                If printtype = "2" Then
                    Dim pdfFileNameWithPath As String = Left(prnfile, ix) & ".pdf"
                    ' With PrintToFile set, the named printer's driver output goes to
                    ' PrintFileName instead of a device, so the file holds whatever format that
                    ' driver produces.
                    MyDoc.PrinterSettings.PrintToFile = True
                    MyDoc.PrinterSettings.PrintFileName = pdfFileNameWithPath
                    MyDoc.PrinterSettings.PrinterName = printerName
                    ' Print raises PrintPage repeatedly and returns after the last page, so the
                    ' reader is finished with by the time the cleanup below runs.
                    MyDoc.Print()
                End If
                If printtype = "1" Then
                    ' Reopening gives a reader positioned at the first line for the printer run.
                    MyFile.Close()
                    MyFile = File.OpenText(prnfile)
                    MyDoc.PrinterSettings.PrintToFile = False
                    MyDoc.PrinterSettings.PrinterName = printerName
                    MyDoc.Print()
                End If
            Catch ex As Exception
                MsgBox("ERROR_MESSAGE ( " + ex.Message + " )" + vbCrLf + vbCrLf + "STACK_TRACE  (" + ex.StackTrace.ToString + " )")
            End Try

        End If


        If printtype = "3" Then
            ' Example: "C:\rep\day.txt" /D:LPT1. The quotes keep a path with spaces as one
            ' argument.
            Dim param As String = """" & prnfile & """ /D:" & prnport
            Try
                ' Process.Start returns once Print.exe is launched, without waiting for it to
                ' finish.
                Process.Start("Print.exe", param)
            Catch ex As Exception
                MsgBox("ERROR_MESSAGE ( " + ex.Message + " )" + vbCrLf + vbCrLf + "STACK_TRACE  (" + ex.StackTrace.ToString + " )")
            End Try
        End If
        If printtype = "4" Then
            Try
                ' Raw mode skips the renderer, so control sequences reach the port unchanged; the
                ' Boolean result is not checked, and failures inside Printx show their own message
                ' box.
                vbPrint.Printx(prnfile, prnport)
            Catch ex As Exception
                MsgBox("ERROR_MESSAGE ( " + ex.Message + " )" + vbCrLf + vbCrLf + "STACK_TRACE  (" + ex.StackTrace.ToString + " )")
            End Try
        End If
        ' Only modes 1 and 2 create these, so both are checked for Nothing.
        If MyFile IsNot Nothing Then
            MyFile.Close()
            MyFile.Dispose()
        End If
        If MyDoc IsNot Nothing Then
            MyDoc.Dispose()
        End If
    End Sub
    Public Class vbPrint
        ''' <summary>
        ''' Win32 CreateFile, used to open a port name such as "LPT1:" for writing; the FileAccess
        ''' and FileMode arguments are marshalled as their numeric values. A failed open shows as an
        ''' invalid handle, and SetLastError lets Marshal.GetLastWin32Error give its cause.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="CreateFile", SetLastError:=True)> _
    Public Shared Function CreateFile(ByVal lpFileName As String, _
        ByVal dwDesiredAccess As System.IO.FileAccess, _
        ByVal dwShareMode As UInteger, _
        ByVal lpSecurityAttributes As IntPtr, _
        ByVal dwCreationDisposition As System.IO.FileMode, _
        ByVal dwFlagsAndAttributes As UInteger, _
        ByVal hTemplateFile As IntPtr) As Microsoft.Win32.SafeHandles.SafeFileHandle

        End Function
        ''' <summary>
        ''' Sends the file's bytes straight to a port and returns True once the port opens, whether
        ''' or not the write then succeeds. A colon is appended to the port name, so "LPT1" opens
        ''' "LPT1:".
        ''' </summary>
        Public Shared Function Printx(ByVal PrnFile As String, _
                                    ByVal PrnPort As String) As Boolean

            Dim printRes As Boolean = False
            ' Read outside the Try, so a missing file throws to the caller, where Main's handler
            ' reports it, rather than to the box below.
            Dim prn_str As String = File.ReadAllText(PrnFile)
            Try

                ' ASCII encoding turns every character above code 127 into "?", so only 7-bit text
                ' and control bytes such as escape reach the port intact.
                Dim byteSt As Byte() = System.Text.Encoding.ASCII.GetBytes(prn_str)
                ' Share mode 0 asks for exclusive access; if the port can't be opened the handle
                ' is invalid and nothing is written.
                Dim portHandle As SafeFileHandle = CreateFile(PrnPort & ":", System.IO.FileAccess.Write, 0, IntPtr.Zero, System.IO.FileMode.OpenOrCreate, 0, IntPtr.Zero)
                If Not portHandle.IsInvalid Then
                    printRes = True
                    ' The FileStream takes over the handle, and disposing it at End Using closes
                    ' the port.
                    Using streamPort As New FileStream(portHandle, FileAccess.ReadWrite)
                        streamPort.Write(byteSt, 0, byteSt.Length)
                        streamPort.Close()
                    End Using
                End If
            Catch ex As Exception
                MsgBox("ERROR_MESSAGE ( " + ex.Message + " )" + vbCrLf + vbCrLf + "STACK_TRACE  (" + ex.StackTrace.ToString + " )")
            End Try
            Return printRes

        End Function
    End Class
    ''' <summary>
    ''' Runs once per page, drawing lines from MyFile until yPos passes the bottom margin or a
    ''' form-feed marker ends the page. For each line it advances yPos by the current line height,
    ''' reads the line and swaps each control sequence for its marker. It then walks the characters:
    ''' plain ones collect in mtext, and each marker first settles that pending text (draw, centre,
    ''' right-align or keep it) and then applies its own effect. Font size and style restart at
    ''' 11.05 points regular on each page, while family, colour and paper size persist in module
    ''' state.
    ''' </summary>
    Private Sub OnPagePrint(ByVal Sender As Object, ByVal arg As PrintPageEventArgs) Handles MyDoc.PrintPage


        Try
            Dim pointsize As Single = 11.05
            Dim fntstyle As FontStyle = FontStyle.Regular
            Dim mfont As New Font(mFontName, 11.05, FontStyle.Regular)
            ' Base line height for this page in the Graphics page unit; tempy keeps it so that
            ' each new line can start from it again.
            Dim actualy As Single = mfont.GetHeight(arg.Graphics)
            Dim tempy As Single = actualy
            ' yPos is the top of the row being drawn, in the same unit as MarginBounds; xPos is
            ' where the next run of text starts.
            Dim yPos As Single = arg.MarginBounds.Top
            Dim xPos As Single = arg.MarginBounds.Left
            Dim startnewphysicalpage As Boolean = False
            Dim text As String = ""
            ' Counts the lines actually read on this page, so the first-line check below applies
            ' once per page.
            Dim counter As Integer = 0
            ' At end of file the loop is skipped and the page stays blank; HasMorePages then ends
            ' up False.
            If MyFile.Peek <> -1 Then
                ' The loop ends when yPos reaches the bottom margin or when the next character in
                ' the file has code 1. Past the end of file each pass still adds a line height,
                ' which is what eventually meets the first condition.
                Do
                    Try
                        ' Advancing before the read puts the first line one line height below the
                        ' top margin, and it keeps yPos moving on passes where ReadLine returns
                        ' Nothing.
                        yPos = yPos + actualy
                        text = MyFile.ReadLine
                        linecount += 1
                        ' ReadLine returns Nothing past the end; Continue Do still evaluates the
                        ' Loop Until condition.
                        If (text Is Nothing) Then
                            Continue Do
                        End If
                        counter = counter + 1
                        ' The first line read on each page is dropped if it trims to under four
                        ' characters, and its advance is undone. String.Trim counts a form feed
                        ' (Chr(12)) as white space, so a line holding only a form feed is removed
                        ' here.
                        If counter = 1 And text.Trim.Length < 4 Then
                            yPos -= actualy
                            Continue Do
                        Else

                            ' Blank lines keep the advance already added to yPos, giving an empty
                            ' row. A form feed alone on a line lands here too when it isn't the
                            ' page's first line, so it leaves a gap and does not start a new page.
                            If text.Trim.Length = 0 And counter > 0 Then
                                arg.Graphics.DrawString("", mfont, mbrush, xPos, yPos)
                                Continue Do
                            End If
                        End If

                        ' Each line starts at the left margin; draws within the line move xPos to
                        ' the right.
                        xPos = arg.MarginBounds.Left
                        ' Replacements run in list order, so an early sequence that contains a
                        ' later, shorter one is consumed whole first; the first entry begins with
                        ' Chr(27) & "M", which is also entry 45 on its own. Inserting an entry
                        ' shifts every later marker value by one, so the Case values below would
                        ' have to move with it.
                        For counter1 As Integer = 0 To prncntr.Count - 1
                            Dim mhash As Hashtable = prncntr(counter1)
                            Dim block As String = mhash("prncontrol")


                            ' Entry n becomes ChrW(151 + n): the first entry gives 151, and entry
                            ' 32, the one with height 432, gives 183.
                            text = text.Replace(block, ChrW(151 + counter1))
                        Next
                        Dim mtext As String = ""
                        ' Line height restarts from the page base on every line, so a taller font
                        ' raises only the lines it appears on.
                        actualy = tempy
                        ' Walks characters 1-based for Mid; the parameterised cases raise counter1
                        ' past their values, so the loop resumes after the closing marker.
                        For counter1 = 1 To text.Count
                            Dim mychar As String = Mid(text, counter1, 1)
                            ' Any character at 151 or above is dispatched as a marker, including
                            ' one that was in the file itself and not produced by a replacement.
                            Select Case AscW(mychar)
                                ' Ordinary text is gathered in mtext until a marker decides where
                                ' it is drawn.
                                Case Is < 151
                                    mtext = mtext & mychar
                                ' Marker from a form feed inside a line with other text (entry 53)
                                ' jumps straight to the page end. Text gathered before it on this
                                ' line is not drawn, and the rest of the line is dropped, since
                                ' the whole line has already been read.
                                Case 204
                                    startnewphysicalpage = False
                                    GoTo finished
                                ' Markers 183 to 190 keep the paper width and set the height, in
                                ' hundredths of an inch, to the value stored with their list
                                ' entry; e.g. 183 gives 432, which is 4.32 inches. The change is
                                ' made to DefaultPageSettings, so it applies to pages started
                                ' after this one, not to the page being drawn.
                                Case 183
                                    Dim width As Integer = MyDoc.DefaultPageSettings.PaperSize.Width
                                    Dim psize As New PaperSize("Custom Paper Size", width, 432)
                                    MyDoc.DefaultPageSettings.PaperSize = psize

                                Case 184
                                    Dim width As Integer = MyDoc.DefaultPageSettings.PaperSize.Width
                                    Dim psize As New PaperSize("Custom Paper Size", width, 864)
                                    MyDoc.DefaultPageSettings.PaperSize = psize
                                Case 185
                                    Dim width As Integer = MyDoc.DefaultPageSettings.PaperSize.Width
                                    Dim psize As New PaperSize("Custom Paper Size", width, 288)
                                    MyDoc.DefaultPageSettings.PaperSize = psize
                                Case 186
                                    Dim width As Integer = MyDoc.DefaultPageSettings.PaperSize.Width
                                    Dim psize As New PaperSize("Custom Paper Size", width, 576)
                                    MyDoc.DefaultPageSettings.PaperSize = psize
                                Case 187
                                    Dim width As Integer = MyDoc.DefaultPageSettings.PaperSize.Width
                                    Dim psize As New PaperSize("Custom Paper Size", width, 648)
                                    MyDoc.DefaultPageSettings.PaperSize = psize
                                Case 188
                                    Dim width As Integer = MyDoc.DefaultPageSettings.PaperSize.Width
                                    Dim psize As New PaperSize("Custom Paper Size", width, 720)
                                    MyDoc.DefaultPageSettings.PaperSize = psize
                                Case 189
                                    Dim width As Integer = MyDoc.DefaultPageSettings.PaperSize.Width
                                    Dim psize As New PaperSize("Custom Paper Size", width, 792)
                                    MyDoc.DefaultPageSettings.PaperSize = psize
                                Case 190
                                    Dim width As Integer = MyDoc.DefaultPageSettings.PaperSize.Width
                                    Dim psize As New PaperSize("Custom Paper Size", width, 936)
                                    MyDoc.DefaultPageSettings.PaperSize = psize
                                ' Markers 218 to 221 map back to their entry (value minus 151) and
                                ' take its "width", keeping the height; a missing key reads as 0,
                                ' which the test skips.
                                Case 218, 219, 220, 221
                                    Dim mhash As Hashtable = prncntr(AscW(mychar) - 151)
                                    Dim custompapersize As Single = mhash("width")
                                    If custompapersize > 0 Then
                                        Dim height As Integer = MyDoc.DefaultPageSettings.PaperSize.Height
                                        Dim psize As New PaperSize("Custom Paper Size", CInt(custompapersize), height)
                                        MyDoc.DefaultPageSettings.PaperSize = psize
                                    End If


                                ' Markers 191 and 228 have no effect; pending text stays in mtext
                                ' for the next draw.
                                Case 191

                                    Continue For
                                ' Markers 192 to 195 set the line height from fonts of 13, 11.05,
                                ' 9 and 7 points. Unlike the style markers they can also lower it,
                                ' and the value lasts until the next line resets it.
                                Case 192
                                    Dim newsize As Single = 13.0
                                    Dim newstyle As FontStyle = FontStyle.Regular
                                    Dim newfont As New Font(mFontName, newsize, newstyle)
                                    ' Only actualy changes here; mfont stays as it is, and the
                                    ' height comes from each code's own size.
                                    actualy = newfont.GetHeight(arg.Graphics)
                                Case 193
                                    Dim newsize As Single = 11.05
                                    Dim newstyle As FontStyle = FontStyle.Regular
                                    Dim newfont As New Font(mFontName, newsize, newstyle)
                                    actualy = newfont.GetHeight(arg.Graphics)
                                Case 194
                                    Dim newsize As Single = 9
                                    Dim newstyle As FontStyle = FontStyle.Regular
                                    Dim newfont As New Font(mFontName, newsize, newstyle)
                                    actualy = newfont.GetHeight(arg.Graphics)
                                Case 195
                                    Dim newsize As Single = 7
                                    Dim newstyle As FontStyle = FontStyle.Regular
                                    Dim newfont As New Font(mFontName, newsize, newstyle)
                                    actualy = newfont.GetHeight(arg.Graphics)
                                ' Centres the gathered text on the paper width, not the margins.
                                ' Its width is measured as a run of "A" of the same length, which
                                ' matches the real text only for fixed-pitch fonts like those in
                                ' the font list. Example: a paper width of 827 and a measured
                                ' width of 90 give xPos 368.5. The text is drawn at once and mtext
                                ' cleared, so this marker goes after the text it centres.
                                Case 216
                                    Dim width As Integer = MyDoc.DefaultPageSettings.PaperSize.Width
                                    Dim trialtext As String = StrDup(mtext.Length, "A")
                                    Dim SZ As SizeF = arg.Graphics.MeasureString(trialtext, mfont)
                                    Dim txtwidth As Int16 = SZ.Width
                                    xPos = (width - txtwidth) / 2
                                    arg.Graphics.DrawString(mtext, mfont, mbrush, xPos, yPos)
                                    mtext = ""
                                Case 217
                                    Dim trialtext As String = StrDup(mtext.Length, "A")

                                    Dim SZ As SizeF = arg.Graphics.MeasureString(trialtext, mfont)
                                    Dim txtwidth As Int16 = SZ.Width
                                    ' Right-aligns against the paper's width. Example: a width of
                                    ' 850 and a text width of 120 give xPos 730.
                                    Paperwidth = MyDoc.DefaultPageSettings.PaperSize.Width
                                    xPos = Paperwidth - txtwidth
                                    arg.Graphics.DrawString(mtext, mfont, mbrush, xPos, yPos)
                                    mtext = ""
                                Case 222
                                    ' Parameterised codes are written as a marker, then
                                    ' comma-separated values, then a second marker. tp is the
                                    ' 0-based offset of the closing marker after the opening one.
                                    ' The values are the tp characters between the markers.
                                    ' Example: marker + "10,20,300,20" + marker gives tp = 12 and
                                    ' ts = "10,20,300,20".
                                    ' With no closing marker tp is -1, so Mid gets a negative
                                    ' length and throws; the line's handler reports it and the
                                    ' rest of the line is dropped.
                                    Dim tp As Integer = Mid(text, counter1 + 1).IndexOf(mychar)
                                    Dim ts As String = Mid(text, counter1 + 1, tp)
                                    Dim parts As String() = ts.Split(",")
                                    ' With any other number of values, counter1 is not advanced:
                                    ' the values are then read as ordinary text, and the closing
                                    ' marker is taken as the opening of another command.
                                    If parts.Count = 4 Then
                                        ' Coordinates are in the Graphics page unit and absolute
                                        ' on the page, independent of yPos and the margins; each
                                        ' value is converted implicitly from text and throws on
                                        ' anything non-numeric.
                                        Dim start_X As Single = parts(0)
                                        Dim start_Y As Single = parts(1)
                                        Dim end_X As Single = parts(2)
                                        Dim end_Y As Single = parts(3)
                                        arg.Graphics.DrawLine(mpen, start_X, start_Y, end_X, end_Y)
                                        ' Adding tp + 1 places counter1 on the closing marker, so
                                        ' Next resumes after it. Lowering yPos stops a line that
                                        ' holds only a drawing command from taking vertical space.
                                        counter1 += tp + 1
                                        mtext = ""
                                        yPos = yPos - actualy
                                    End If
                                ' Rectangle outline from x, y, width and height, in the same
                                ' absolute page coordinates as code 222.
                                Case 223
                                    Dim tp As Integer = Mid(text, counter1 + 1).IndexOf(mychar)
                                    Dim ts As String = Mid(text, counter1 + 1, tp)
                                    Dim parts As String() = ts.Split(",")
                                    If parts.Count = 4 Then
                                        Dim start_X As Single = parts(0)
                                        Dim start_Y As Single = parts(1)
                                        Dim width As Single = parts(2)
                                        Dim height As Single = parts(3)
                                        arg.Graphics.DrawRectangle(mpen, start_X, start_Y, width, height)
                                        counter1 += tp + 1
                                        mtext = ""
                                        yPos = yPos - actualy
                                    End If
                                ' Image command: path, x, y in that order, so a path containing a
                                ' comma splits into too many parts and the command is not taken.
                                ' Disposing right after drawing releases the file that
                                ' Image.FromFile holds open.
                                Case 225
                                    Dim tp As Integer = Mid(text, counter1 + 1).IndexOf(mychar)
                                    Dim ts As String = Mid(text, counter1 + 1, tp)
                                    Dim parts As String() = ts.Split(",")
                                    If parts.Count = 3 Then
                                        Dim start_X As Single = parts(1)
                                        Dim start_Y As Single = parts(2)
                                        Dim imgpath = parts(0)
                                        ' Image.FromFile throws for a missing or unreadable file;
                                        ' the line's handler reports it.
                                        Dim img As Image = Image.FromFile(imgpath)
                                        arg.Graphics.DrawImage(img, start_X, start_Y)
                                        img.Dispose()
                                        counter1 += tp + 1
                                        mtext = ""
                                        yPos = yPos - actualy
                                    End If
                                ' Font-size command: the single value is the new point size, and
                                ' the current bold, italic and underline flags are carried over.
                                Case 224
                                    Dim tp As Integer = Mid(text, counter1 + 1).IndexOf(mychar)
                                    Dim ts As String = Mid(text, counter1 + 1, tp)
                                    ' Converting ts to Single throws on non-numeric text, which
                                    ' ends the line through the line's handler.
                                    Dim newSize As Single = ts
                                    ' Nothing sets the FontStyle to Regular (0). A FontStyle value
                                    ' is never DBNull, so each flag is combined with Or, and Or
                                    ' onto 0 gives the flag alone; e.g. bold and underline give
                                    ' Bold Or Underline.
                                    fntstyle = Nothing
                                    If mfont.Italic Then fntstyle = FontStyle.Italic
                                    If mfont.Bold Then
                                        If IsDBNull(fntstyle) Then
                                            fntstyle = FontStyle.Bold
                                        Else
                                            fntstyle = fntstyle Or FontStyle.Bold
                                        End If

                                    End If
                                    If mfont.Underline Then
                                        If IsDBNull(fntstyle) Then
                                            fntstyle = FontStyle.Underline
                                        Else
                                            fntstyle = fntstyle Or FontStyle.Underline
                                        End If
                                    End If
                                    ' The new font stays in effect for later lines on this page,
                                    ' since mfont is rebuilt only when a page starts or a style
                                    ' marker runs.
                                    mfont = New Font(mfont.FontFamily.Name, newSize, fntstyle)
                                    ' Line height only grows here, to the new font's height if
                                    ' that is greater; GetHeight() with no argument measures
                                    ' against the screen rather than arg.Graphics.
                                    actualy = IIf(mfont.GetHeight() > actualy, mfont.GetHeight(), actualy)
                                    ' Skips the value and the closing marker; yPos is left alone,
                                    ' so the line keeps its vertical space.
                                    counter1 += tp + 1
                                ' Sets paper height from the value and keeps the width; e.g. a
                                ' value of 550 gives 5.5 inches for pages started later. Code 227
                                ' does the same for the width.
                                Case 226
                                    Dim tp As Integer = Mid(text, counter1 + 1).IndexOf(mychar)
                                    Dim ts As String = Mid(text, counter1 + 1, tp)
                                    ' CInt throws on non-numeric text, which ends the line through
                                    ' the line's handler.
                                    Dim height As Integer = CInt(ts)
                                    Dim width As Integer = MyDoc.DefaultPageSettings.PaperSize.Width
                                    Dim psize As New PaperSize("Custom Paper Size", width, height)
                                    MyDoc.DefaultPageSettings.PaperSize = psize
                                    counter1 += tp + 1
                                Case 227
                                    Dim tp As Integer = Mid(text, counter1 + 1).IndexOf(mychar)
                                    Dim ts As String = Mid(text, counter1 + 1, tp)
                                    Dim width As Integer = CInt(ts)
                                    Dim height As Integer = MyDoc.DefaultPageSettings.PaperSize.Height
                                    Dim psize As New PaperSize("Custom Paper Size", width, height)
                                    MyDoc.DefaultPageSettings.PaperSize = psize
                                    counter1 += tp + 1

                                Case 228

                                    Continue For
                                ' Colour command: four values are alpha, red, green and blue;
                                ' three are red, green and blue at full opacity. E.g. "255,0,0"
                                ' gives opaque red, and "128,0,0,255" gives half-transparent blue.
                                ' Color.FromArgb throws for any value outside 0 to 255. Brush and
                                ' pen are replaced together, so text, lines, boxes and fills all
                                ' take the new colour.
                                Case 230
                                    ' The previous colour is saved even when the value count
                                    ' matches neither form, and code 234 restores from it.
                                    oldcolor = mbrush.Color
                                    Dim tp As Integer = Mid(text, counter1 + 1).IndexOf(mychar)
                                    Dim ts As String = Mid(text, counter1 + 1, tp)
                                    Dim parts As String() = ts.Split(",")
                                    If parts.Count = 4 Then
                                        Dim a As Integer = CInt(parts(0))
                                        Dim r As Integer = CInt(parts(1))
                                        Dim b As Integer = CInt(parts(3))
                                        Dim g As Integer = CInt(parts(2))

                                        Dim c As Color = Color.FromArgb(a, r, g, b)
                                        mbrush = New SolidBrush(c)
                                        mpen = New Pen(c, 1.0F)
                                        counter1 += tp + 1
                                        ' Lowering yPos stops a line that holds only a colour
                                        ' command from taking a row; text later on the same line
                                        ' is then drawn one line height higher.
                                        yPos -= actualy
                                        mtext = ""
                                    End If
                                    If parts.Count = 3 Then
                                        Dim r As Integer = CInt(parts(0))
                                        Dim g As Integer = CInt(parts(1))
                                        Dim b As Integer = CInt(parts(2))


                                        Dim c As Color = Color.FromArgb(255, r, g, b)
                                        mbrush = New SolidBrush(c)
                                        mpen = New Pen(c, 1.0F)
                                        counter1 += tp + 1
                                        yPos -= actualy
                                        mtext = ""
                                    End If
                                ' Filled rectangle in the current brush colour, with the same four
                                ' values as code 223.
                                Case 231

                                    Dim tp As Integer = Mid(text, counter1 + 1).IndexOf(mychar)
                                    Dim ts As String = Mid(text, counter1 + 1, tp)
                                    Dim parts As String() = ts.Split(",")
                                    If parts.Count = 4 Then
                                        Dim start_X As Single = parts(0)
                                        Dim start_Y As Single = parts(1)
                                        Dim width As Single = parts(2)
                                        Dim height As Single = parts(3)
                                        arg.Graphics.FillRectangle(mbrush, start_X, start_Y, width, height)
                                        counter1 += tp + 1
                                        mtext = ""
                                        yPos = yPos - actualy
                                    End If
                                ' Rotated text command: x, y, box width, angle in degrees, then
                                ' the text. The font is resized so the text spans about box_width,
                                ' then the origin moves to the box centre and rotates, so the text
                                ' turns about its own centre. Example: x 100, y 200, width 80 and
                                ' a font 20 high put the origin at (140, 210), and the text is
                                ' drawn at (-40, -10).
                                Case 232
                                    Dim mfnt As Font
                                    Dim tp As Integer = Mid(text, counter1 + 1).IndexOf(mychar)
                                    Dim ts As String = Mid(text, counter1 + 1, tp)
                                    Dim parts As String() = ts.Split(",")
                                    ' Exactly five values are required, so the text itself cannot
                                    ' contain a comma.
                                    If parts.Count = 5 Then
                                        Dim start_X As Single = parts(0)
                                        Dim start_Y As Single = parts(1)
                                        Dim box_width As Single = parts(2)
                                        Dim ang As Single = parts(3)
                                        Dim Str As String = parts(4)
                                        Dim g As Graphics = arg.Graphics
                                        mfnt = GetFontToFitInRectangle(g, Str, box_width, mfont)
                                        Dim box_height As Single = mfnt.Height
                                        g.TranslateTransform(start_X + box_width / 2, start_Y + box_height / 2)
                                        g.RotateTransform(ang)
                                        g.DrawString(Str, mfnt, mbrush, -box_width / 2, -box_height / 2)
                                        ' The rotation is undone before the translation because
                                        ' transforms compose in order; reversing them returns the
                                        ' Graphics to its earlier state for the rest of the page.
                                        g.RotateTransform(-ang)
                                        g.TranslateTransform(-start_X - box_width / 2, -start_Y - box_height / 2)

                                        counter1 += tp + 1
                                        mtext = ""
                                        yPos = yPos - actualy
                                    End If
                                Case 233
                                    ' oldfont is set only in Case Else. If no style code has run
                                    ' yet it is Nothing, and this throws into the line's handler.
                                    mfont = New Font(oldfont.FontFamily.Name, oldfont.Size, oldfont.Style)
                                    yPos = yPos - actualy
                                ' Restores the colour saved by the last code 230; if none has run,
                                ' that is the default Color value.
                                Case 234
                                    mbrush = New SolidBrush(oldcolor)
                                    mpen = New Pen(oldcolor, 1)
                                    yPos = yPos - actualy
                                ' Codes 235 and 236 return to the position saved by the most
                                ' recent generic style marker. Code 235 resets xPos and takes back
                                ' the line's advance, while 236 sets yPos directly, so the
                                ' following text on this line shares that earlier row. The next
                                ' line still adds its advance to the restored yPos.
                                Case 235
                                    xPos = oldx1
                                    yPos = yPos - actualy
                                Case 236
                                    yPos = oldy1
                                ' Every other marker lands here: the style entries (point, bold,
                                ' italic, underline), entries with no branch of their own, and any
                                ' character at or above 151 with no list entry. Pending text is
                                ' drawn in the current font first, then the font is rebuilt from
                                ' the entry. Example: "Total" + ChrW(198) + "100" draws "Total"
                                ' regular and moves xPos by the width of "AAAAA". It then switches
                                ' to bold, since entry 47 sets only bold, and "100" is drawn bold
                                ' after the loop.
                                Case Else
                                    ' Font and position are saved before the change; codes 233,
                                    ' 235 and 236 return to these values.
                                    oldfont = mfont
                                    oldx1 = CInt(xPos)
                                    oldy1 = CInt(yPos)
                                    arg.Graphics.DrawString(mtext, mfont, mbrush, xPos, yPos)
                                    Dim trialtext As String = StrDup(mtext.Length, "A")

                                    Dim SZ As SizeF = arg.Graphics.MeasureString(trialtext, mfont)
                                    ' xPos advances by the width of an equal run of "A", which
                                    ' matches the drawn text for fixed-pitch fonts.
                                    xPos = xPos + SZ.Width

                                    ' Within a line the height only grows, so a bigger font
                                    ' anywhere on the line sets the spacing for the whole line.
                                    actualy = IIf(mfont.GetHeight() > actualy, mfont.GetHeight(), actualy)
                                    ' Carried into mFontName so that the next page's starting
                                    ' font, and the font fitting for code 232, use this family.
                                    mFontName = mfont.FontFamily.Name
                                    pointsize = mfont.Size
                                    mtext = ""
                                    Dim ULine As Boolean = mfont.Underline
                                    Dim bold As Boolean = mfont.Bold
                                    Dim italic As Boolean = mfont.Italic
                                    ' A character past the last entry has no table row: its
                                    ' pending text is still drawn, but the font is kept.
                                    If AscW(mychar) - 151 < prncntr.Count Then
                                        Dim mhash As Hashtable = prncntr(AscW(mychar) - 151)
                                        ' A missing "point" key reads as Nothing and converts to 0
                                        ' here, so entries without it keep the current size.
                                        Dim newpointsize As Single = mhash("point")
                                        If newpointsize > 0 Then
                                            pointsize = newpointsize
                                        End If
                                        Dim oULine As Object = mhash("uline")
                                        Dim oBold As Object = mhash("bold")
                                        Dim oItalic As Object = mhash("italic")

                                        ' Only keys present in the entry override the current
                                        ' flags; e.g. entry 47, which has only "bold", keeps the
                                        ' current size, italic and underline.
                                        If Not oBold Is Nothing Then bold = CBool(oBold)
                                        If Not oULine Is Nothing Then ULine = CBool(oULine)
                                        If Not oItalic Is Nothing Then italic = CBool(oItalic)

                                        ' Built as in code 224: start from Regular and Or in each
                                        ' flag, so bold and italic give Bold Or Italic.
                                        fntstyle = Nothing
                                        If ULine Then
                                            If IsDBNull(fntstyle) Then
                                                fntstyle = FontStyle.Underline
                                            Else
                                                fntstyle = fntstyle Or FontStyle.Underline
                                            End If
                                        End If
                                        If bold Then
                                            If IsDBNull(fntstyle) Then
                                                fntstyle = FontStyle.Bold
                                            Else
                                                fntstyle = fntstyle Or FontStyle.Bold
                                            End If
                                        End If
                                        If italic Then
                                            If IsDBNull(fntstyle) Then
                                                fntstyle = FontStyle.Italic
                                            Else
                                                fntstyle = fntstyle Or FontStyle.Italic
                                            End If
                                        End If
                                        ' mFontName was just set from mfont, so only size and
                                        ' style change.
                                        mfont = New Font(mFontName, pointsize, fntstyle)
                                    End If

                            End Select
                        Next
                        ' Text after the last marker is drawn at the current xPos; a run of white
                        ' space alone is skipped.
                        If mtext.Trim.Length > 0 Then
                            arg.Graphics.DrawString(mtext, mfont, mbrush, xPos, yPos)

                        End If
                    Catch ex As Exception
                        ' A failure shows the offending line's text, and the loop goes on with the
                        ' next line, so one bad command does not stop the page.
                        MsgBox("ERROR_MESSAGE ( " + ex.Message + " )" + vbCrLf + vbCrLf + "STACK_TRACE  (" + ex.StackTrace.ToString + " )" + vbCrLf + text)
                    End Try
                Loop Until yPos >= arg.MarginBounds.Bottom Or MyFile.Peek = 1
            End If
' Reached when the loop ends or directly from a form-feed marker.
finished:
            ' Another page is requested only while the reader still has characters and linecount
            ' is below totlines; otherwise the job ends here.
            If MyFile.Peek <> -1 Or startnewphysicalpage = True Then
                If linecount < totlines Then

                    arg.HasMorePages = True
                    Exit Sub
                End If

            End If

            arg.HasMorePages = False
        Catch ex As Exception
            ' Errors outside the per-line handler end this page's drawing, and HasMorePages keeps
            ' its default of False, so the job stops.
            MsgBox("ERROR_MESSAGE ( " + ex.Message + " )" + vbCrLf + vbCrLf + "STACK_TRACE  (" + ex.StackTrace.ToString + " )")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the table OnPagePrint uses to recognise control sequences. Each entry is a Hashtable
    ''' with its sequence under "prncontrol", plus optional settings. OnPagePrint reads only
    ''' "prncontrol", "point", "bold", "italic", "uline" and "width"; the "papersize", "linedown",
    ''' "linespace", "eject" and "pattern" keys are not read there, and those effects come from the
    ''' Case branches themselves. Entry order is the contract: entry n is marker ChrW(151 + n), and
    ''' longer sequences placed before their substrings are replaced first.
    ''' </summary>
    Private Function GetPrnControls() As List(Of Hashtable)
        Dim lst As New List(Of Hashtable)
        Dim printercontrol As String = ""
        Dim mtable As New Hashtable


        ' Entries 0 to 9 each combine settings in one sequence, and they come first so that they
        ' are replaced before the shorter entries later in the list that they contain.
        printercontrol = Chr(27) & "M" & Chr(27) & "W" & Chr(1)
        mtable = New Hashtable
        mtable.Add("point", 15)
        mtable.Add("uline", False)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "W0" & Chr(27) & "P"
        mtable = New Hashtable
        mtable.Add("point", 11.05)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "M" & Chr(27) & "-" & Chr(1)
        mtable = New Hashtable
        mtable.Add("point", 9)
        mtable.Add("uline", True)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        mtable = New Hashtable
        printercontrol = Chr(27) & "-0" & Chr(27) & "P"
        mtable.Add("point", 11.05)
        mtable.Add("uline", False)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        mtable = New Hashtable
        printercontrol = Chr(27) & "M" & Chr(27) & "G"
        mtable.Add("point", 9)
        mtable.Add("bold", True)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        mtable = New Hashtable
        printercontrol = Chr(27) & "H" & Chr(27) & "P"
        mtable.Add("point", 11.05)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        mtable = New Hashtable
        printercontrol = Chr(27) & "W1" & Chr(15)
        mtable.Add("point", 8)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        mtable = New Hashtable
        printercontrol = Chr(18) & Chr(&H1B) & "W0"
        mtable.Add("point", 11.05)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        mtable = New Hashtable
        printercontrol = Chr(27) & "W" & Chr(1)
        mtable.Add("point", 16.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        mtable = New Hashtable
        printercontrol = Chr(27) & "W0"
        mtable.Add("point", 11.05)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        ' Entries 10 to 31 set point sizes from 6 to 16.5 in half-point steps and become markers
        ' 161 to 182.
        printercontrol = Chr(27) & "0" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 6)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "1" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 6.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "2" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 7)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "3" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 7.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "4" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 8)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "5" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 8.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "6" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 9)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "7" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 9.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "8" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 10)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "9" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 10.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & ":" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 11)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & ";" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 11.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "<" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 12)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "=" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 12.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & ">" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 13)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "?" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 13.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "@" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 14)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "A" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 14.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "B" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 15)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "C" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 15.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "D" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 16)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "E" & Chr(27)
        mtable = New Hashtable
        mtable.Add("point", 16.5)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)



        ' Entries 32 to 39 become the paper-height markers 183 to 190; their "papersize" values
        ' repeat the heights written into those Case branches.
        printercontrol = Chr(27) & "C" & "$"
        mtable = New Hashtable
        mtable.Add("papersize", 432)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "C" & "H"
        mtable = New Hashtable
        mtable.Add("papersize", 864)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "C" & Chr(24)
        mtable = New Hashtable
        mtable.Add("papersize", 288)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "C" & "0"
        mtable = New Hashtable
        mtable.Add("papersize", 576)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "C" & "6"
        mtable = New Hashtable
        mtable.Add("papersize", 648)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "C" & "<"
        mtable = New Hashtable
        mtable.Add("papersize", 720)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "C" & "B"
        mtable = New Hashtable
        mtable.Add("papersize", 792)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "C" & "N"
        mtable = New Hashtable
        mtable.Add("papersize", 936)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        ' Entry 40 becomes marker 191, which OnPagePrint ignores; entries 41 to 44 become the
        ' line-height markers 192 to 195.
        printercontrol = Chr(27) & "j" & "$"
        mtable = New Hashtable
        mtable.Add("linedown", 1)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "F" & Chr(27)
        mtable = New Hashtable
        mtable.Add("linespace", 4)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "G" & Chr(27)
        mtable = New Hashtable
        mtable.Add("linespace", 6)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "H" & Chr(27)
        mtable = New Hashtable
        mtable.Add("linespace", 8)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "I" & Chr(27)
        mtable = New Hashtable
        mtable.Add("linespace", 12)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        ' Entries 45 to 52 are single-setting style changes handled by the generic case; they
        ' follow the longer entries, so those are matched first.
        printercontrol = Chr(27) & "M"
        mtable = New Hashtable
        mtable.Add("point", 9)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "P"
        mtable = New Hashtable
        mtable.Add("point", 11.05)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "G"
        mtable = New Hashtable
        mtable.Add("bold", True)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "H"
        mtable = New Hashtable
        mtable.Add("bold", False)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "4"
        mtable = New Hashtable
        mtable.Add("italic", True)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "5"
        mtable = New Hashtable
        mtable.Add("italic", False)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(15)
        mtable = New Hashtable
        mtable.Add("point", 6.5)
        mtable.Add("bold", True)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(18)
        mtable = New Hashtable
        mtable.Add("point", 11.05)
        mtable.Add("bold", False)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        ' Entry 53, the form feed, becomes marker 204, which ends the page when it shares a line
        ' with other text.
        printercontrol = Chr(12)
        mtable = New Hashtable
        mtable.Add("eject", True)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        ' Entries 54 to 66 carry "pattern" values that are not read. Entries 54 to 64 fall to the
        ' generic case, which only draws pending text, while entries 65 and 66 become markers 216
        ' and 217, the centre and right-align codes.
        printercontrol = Chr(27) & "Q" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 179)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)


        printercontrol = Chr(27) & "R" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 180)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "S" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 191)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "T" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 192)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "U" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 193)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "V" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 194)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "W" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 195)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "X" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 196)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "Y" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 197)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "Z" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 197)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "[" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 218)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "\" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 220)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "]" & Chr(27)
        mtable = New Hashtable
        mtable.Add("pattern", 221)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        ' Entries 67 to 70 become markers 218 to 221, and their "width" values are the paper
        ' widths those markers set.
        printercontrol = Chr(27) & "^" & Chr(27)
        mtable = New Hashtable
        mtable.Add("width", 842)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "_" & Chr(27)
        mtable = New Hashtable
        mtable.Add("width", 595)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "`" & Chr(27)
        mtable = New Hashtable
        mtable.Add("width", 420)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & "a" & Chr(27)
        mtable = New Hashtable
        mtable.Add("width", 298)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        ' Entries 71 to 85 each start with two escape characters and become markers 222 to 236;
        ' the parameterised ones expect the same sequence again after their comma-separated
        ' values.
        printercontrol = Chr(27) & Chr(27) & "b"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "c"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "a"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "`"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "^"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "_"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "]"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        ' Entry 78, marker 229, has no branch of its own, so the generic case applies its bold
        ' setting.
        printercontrol = Chr(27) & Chr(27) & "\"
        mtable = New Hashtable
        mtable.Add("bold", True)
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "["
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "Z"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "Y"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "X"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "W"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "V"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        printercontrol = Chr(27) & Chr(27) & "U"
        mtable = New Hashtable
        mtable.Add("prncontrol", printercontrol)
        lst.Add(mtable)

        Return lst
    End Function
    ''' <summary>
    ''' Searches in half-point steps for a size at which TextString's width meets wd. If the text
    ''' already fits, sizes grow from the current size up to 100 until the width reaches wd, so the
    ''' result can exceed the box by up to one step. If it doesn't fit, sizes shrink down to 2 until
    ''' it does. When no size in range passes, the original size is returned. Example: for a box of
    ''' 80 and text 60 wide at 11.05 points, sizes 11.05, 11.55 and so on are tried until the
    ''' measured width is 80 or more.
    ''' </summary>
    Private Function GetFontToFitInRectangle(ByRef g As Graphics, ByVal TextString As String, ByVal wd As Single, ByRef ofont As Font) As Font
        Dim testFont As Font = ofont
        Dim textArea As SizeF = g.MeasureString(TextString, ofont)
        Dim chk As Boolean = IIf(wd < textArea.Width, False, True)
        Dim max As Single = IIf(chk = True, 100, 2)
        Dim sz As Single = ofont.Size
        Dim ds As Single = IIf(chk = True, 0.5, -0.5)
        Dim nearest_font_size As Single = ofont.Size
        For i As Single = sz To max Step ds
            testFont = New Font(mFontName, i, testFont.Style)
            textArea = g.MeasureString(TextString, testFont)
            If chk = True And textArea.Width >= wd Then
                nearest_font_size = i
                Exit For
            ElseIf chk = False And textArea.Width <= wd Then
                nearest_font_size = i
                Exit For
            End If
        Next
        ' The result keeps ofont's family and style and changes only the size.
        testFont = New Font(ofont.FontFamily.Name, nearest_font_size, ofont.Style)
        Return testFont
    End Function

End Module
