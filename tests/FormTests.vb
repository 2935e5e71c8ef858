Imports System.Drawing
Imports MS_excell
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The jobs of the main window, each run through the form's own handlers as a user runs them.</summary>
Public Class FormTests
    Private Shared ReadOnly Day As New Date(2024, 3, 4)
    ''' <summary>A folder whose name holds a dot: the copy and the zip are still made in it.</summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "msexcell." & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty folder for its
    ''' workbooks, copies and zips.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    ''' <summary>One ticket row: column letters and values, the common fields filled unless given.</summary>
    Private Shared Function Ticket(id As String, ParamArray pairs As Object()) As Dictionary(Of String, Object)
        ' The defaults make a complete ticket of the common kind and the pairs then override them,
        ' so Ticket("T2", "P", "Cancelled") differs from T1 only in column P.
        Dim row As New Dictionary(Of String, Object) From {
            {"A", id}, {"G", "Billing"}, {"I", "Prod"}, {"J", "Application Issues"}, {"M", "Low"},
            {"N", "User Service Request"}, {"P", "Closed"}, {"R", Day.AddHours(8)}, {"S", Day.AddHours(10)},
            {"T", Day.AddHours(9)}, {"U", Day.AddHours(9).AddMinutes(10)}, {"V", Day.AddHours(9).AddMinutes(20)},
            {"W", "24X7"}, {"AF", 30.0}}
        ' Pairs are read as letter then value, so an odd count throws at pairs(n + 1); a pair with
        ' Nothing keeps its key, and MakeWorkbook then writes no cell for it.
        For n = 0 To pairs.Length - 1 Step 2
            row(CStr(pairs(n))) = pairs(n + 1)
        Next
        Return row
    End Function

    ''' <summary>Writes a workbook with a sheet "Report"; row 2's empty AE carries the format "0.00".</summary>
    Private Function MakeWorkbook(name As String, rows As IEnumerable(Of Dictionary(Of String, Object))) As String
        ' Any name not ending in .xlsx is written in the older binary format, as older.xls is.
        Dim book As IWorkbook = If(name.EndsWith(".xlsx"), New XSSFWorkbook(), CType(New HSSFWorkbook(), IWorkbook))
        Dim sheet = book.CreateSheet("Report")
        Dim dates = book.CreateCellStyle()
        dates.DataFormat = book.CreateDataFormat().GetFormat("dd/mm/yyyy hh:mm")
        ' Row 1 holds only a header, so the first ticket lands in sheet row 2 and the fifth ticket
        ' of MonthlyExport in row 6.
        sheet.CreateRow(0).CreateCell(0).SetCellValue("Ticket")
        Dim r = 1
        For Each values In rows
            Dim row = sheet.CreateRow(r)
            For Each pair In values
                If pair.Value Is Nothing Then Continue For
                Dim cell = row.CreateCell(CellReference.ConvertColStringToIndex(pair.Key))
                ' Dates are stored as serial numbers with a date format, so readers of the file
                ' treat them as dates rather than plain numbers.
                If TypeOf pair.Value Is Date Then
                    cell.SetCellValue(CDate(pair.Value))
                    cell.CellStyle = dates
                ElseIf TypeOf pair.Value Is String Then
                    cell.SetCellValue(CStr(pair.Value))
                Else
                    cell.SetCellValue(CDbl(pair.Value))
                End If
            Next
            r += 1
        Next
        Dim template = book.CreateCellStyle()
        template.DataFormat = book.CreateDataFormat().GetFormat("0.00")
        ' Row index 1 is the first ticket's row, so rows must hold at least one ticket, or GetRow
        ' gives Nothing and this line throws.
        sheet.GetRow(1).CreateCell(CellReference.ConvertColStringToIndex("AE")).CellStyle = template
        Dim file = Path.Combine(Folder, name)
        Using stream = IO.File.Create(file)
            book.Write(stream)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' The tickets the job tests share: T1 complete; T2 cancelled with a placeholder application name;
    ''' T3 with blank application, environment and WIP end and an Infrastructure Event group; T4 missing
    ''' both SLAs; T5 assigned and open, with no finish date.
    ''' </summary>
    Private Function MonthlyExport() As String
        Return MakeWorkbook("export.xlsx", {
            Ticket("T1"),
            Ticket("T2", "P", "Cancelled", "G", "BP1 tool", "N", "User Service Restoration", "W", "24X5"),
            Ticket("T3", "G", Nothing, "I", Nothing, "N", "Infrastructure Event", "U", Nothing),
            Ticket("T4", "M", "Medium", "U", Day.AddHours(12), "V", Day.AddDays(1).AddHours(9)),
            Ticket("T5", "P", "Assigned", "S", Nothing, "V", Nothing, "U", Day.AddHours(9).AddMinutes(5))})
    End Function

    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        ' Single throws when no control or more than one control in the whole tree has the name.
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Pumps the form's messages until the condition holds, for at most a minute.</summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        ' DoEvents runs the form's handlers and timers on this thread, which owns the form, so
        ' processing can advance while the test waits.
        Dim deadline = Now.AddMinutes(1)
        While Not condition()
            If Now > deadline Then Throw New TimeoutException()
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Runs act while a timer answers the modal window it opens; gives that window's caption.</summary>
    Private Shared Function Answer(act As Action, reply As Action(Of Form)) As String
        ' The modal window runs its own message loop inside act, which still fires this timer; a
        ' new entry in OpenForms marks that window, and the newest entry is taken as it.
        Dim caption As String = Nothing
        Dim timer As New Timer With {.Interval = 200}
        Dim opened = Application.OpenForms.Count
        AddHandler timer.Tick, Sub()
                                   ' Until the count rises no window has opened yet; if act opens
                                   ' none, caption stays Nothing.
                                   If Application.OpenForms.Count = opened Then Return
                                   timer.Stop()
                                   Dim modal = Application.OpenForms(Application.OpenForms.Count - 1)
                                   caption = modal.Text
                                   ' reply has to close the window, since act returns only after
                                   ' it does.
                                   reply(modal)
                               End Sub
        timer.Start()
        act()
        timer.Dispose()
        Return caption
    End Function

    ''' <summary>Clicks Load file and picks the workbook in the open-file dialog, as a user does.</summary>
    Private Shared Sub LoadFile(form As MainForm, file As String)
        Answer(AddressOf Find(Of Button)(form, "LoadButton").PerformClick,
               Sub(dialog)
                   ' The box is found by its place rather than by a name: the plain ComboBox, with
                   ' subclasses left out by the exact type test, that sits nearest in height to
                   ' the label "File name:".
                   Dim label = dialog.Controls.OfType(Of Label).First(Function(l) l.Text = "File name:")
                   Dim box = dialog.Controls.OfType(Of ComboBox).Where(Function(c) c.GetType() Is GetType(ComboBox)).
                       OrderBy(Function(c) Math.Abs(c.Top - label.Top)).First()
                   box.Text = file
                   CType(dialog.AcceptButton, Button).PerformClick()
               End Sub)
    End Sub

    Private Shared Function Processed(file As String) As MainForm
        Dim form As New MainForm()
        form.Show()
        LoadFile(form, file)
        ' The button shows only once the load has finished, and callers read the copy straight
        ' after this returns; the caller owns the form and disposes it.
        WaitFor(Function() Find(Of Button)(form, "CloseMeButton").Visible)
        Return form
    End Function

    Private Shared Function FillOf(cell As ICell) As Color
        Dim style = cell.CellStyle
        ' Color.Empty stands for no solid fill, so an unpainted cell never matches a named colour.
        If style.FillPattern <> FillPattern.SolidForeground Then Return Color.Empty
        ' .xlsx styles keep the RGB themselves, while .xls styles hold a palette index that is
        ' looked up in the workbook's palette.
        Dim rgb = If(TypeOf style Is XSSFCellStyle, CType(style, XSSFCellStyle).FillForegroundXSSFColor.RGB,
                     CType(cell.Sheet.Workbook, HSSFWorkbook).GetCustomPalette().GetColor(style.FillForegroundColor).RGB)
        Return Color.FromArgb(rgb(0), rgb(1), rgb(2))
    End Function

    Private Shared Function Cell(sheet As ISheet, address As String) As ICell
        Dim ref As New CellReference(address)
        ' Gives Nothing when the row or the cell is absent, which the older-month test relies on
        ' for X10.
        Return sheet.GetRow(ref.Row)?.GetCell(ref.Col)
    End Function

    Private Shared Function Report(file As String) As ISheet
        Using stream = IO.File.OpenRead(file)
            Return WorkbookFactory.Create(stream).GetSheet("Report")
        End Using
    End Function

    <Fact>
    Public Sub MainWindowOpensWithLoadButton()
        Using form As New MainForm()
            form.Show()
            Assert.Equal("Excel tool", form.Text)
            Assert.True(Find(Of Button)(form, "LoadButton").Visible)
            Assert.Equal("Load file", Find(Of Button)(form, "LoadButton").Text)
            Assert.False(Find(Of Button)(form, "CloseMeButton").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub LoadFileMarksNormalisesAndFillsTheCopy()
        Dim source = MonthlyExport()
        Using form = Processed(source)
            ' The copy is written as .xls next to the source even though the source is .xlsx; rows
            ' follow MonthlyExport, so row 3 is T2, row 4 T3, row 5 T4 and row 6 T5.
            Dim sheet = Report(Path.Combine(Folder, "export_updated.xls"))
            Assert.Equal(Color.Green.ToArgb(), FillOf(Cell(sheet, "A3")).ToArgb())
            ' T2's placeholder application name is cleared and noted, and T3's blank one is
            ' painted yellow, as are T3's blank environment and WIP end and T5's missing finish
            ' date.
            Assert.Equal(CellType.Blank, Cell(sheet, "G3").CellType)
            Assert.Equal("Modified by Sam Carter", Cell(sheet, "G3").CellComment.String.String)
            Assert.Equal("Modified by Sam Carter", Cell(sheet, "G4").CellComment.String.String)
            Assert.Equal(Color.Yellow.ToArgb(), FillOf(Cell(sheet, "G4")).ToArgb())
            Assert.Equal(Color.Yellow.ToArgb(), FillOf(Cell(sheet, "I4")).ToArgb())
            Assert.Equal(Color.Yellow.ToArgb(), FillOf(Cell(sheet, "U4")).ToArgb())
            Assert.Equal(Color.Yellow.ToArgb(), FillOf(Cell(sheet, "S6")).ToArgb())
            ' T3's Infrastructure Event group is rewritten and painted, T2's 24X5 comes out as
            ' 24X7, and T1's User Service Request becomes Application Requests while T2's
            ' restoration keeps Application Issues.
            Assert.Equal("User Service Restoration", Cell(sheet, "N4").StringCellValue)
            Assert.Equal(Color.Yellow.ToArgb(), FillOf(Cell(sheet, "N4")).ToArgb())
            Assert.Equal("24X7", Cell(sheet, "W3").StringCellValue)
            Assert.Equal("Application Requests", Cell(sheet, "J2").StringCellValue)
            Assert.Equal("Application Issues", Cell(sheet, "J3").StringCellValue)
            ' In T4's row the formula compares AE with AF; AE takes the 0.00 format given to row
            ' 2's empty AE and is painted red, and AO gets a note.
            Assert.Equal("IF(AE5>AF5,""No"",""Yes"")", Cell(sheet, "AG5").CellFormula)
            Assert.Equal("0.00", Cell(sheet, "AE5").CellStyle.GetDataFormatString())
            Assert.Equal(Color.Red.ToArgb(), FillOf(Cell(sheet, "AE5")).ToArgb())
            Assert.Equal("Get Reason for this Odd value", Cell(sheet, "AO5").CellComment.String.String)
            ' T5, still open, gets 0 in AO and nothing in AQ.
            Assert.Equal(CellType.Numeric, Cell(sheet, "AO6").CellType)
            Assert.Equal(0.0, Cell(sheet, "AO6").NumericCellValue)
            Assert.Equal(CellType.Blank, Cell(sheet, "AQ6").CellType)
            ' The formula columns are written in every processed row, checked here on T3's row.
            For Each column In {"X", "AA", "AD", "AH", "AN", "AR", "AU", "AY"}
                Assert.Equal(CellType.Formula, Cell(sheet, column & "4").CellType)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TimerShowsProgressThenCompletion()
        Using form = Processed(MonthlyExport())
            ' Five tickets under the header row give the count 5, and the completion text begins
            ' with the elapsed time.
            Assert.Equal("5 Records are processed...!!!", Find(Of Label)(form, "Label3").Text)
            Assert.StartsWith("Completed in :0", Find(Of Label)(form, "Label2").Text)
            Assert.Equal("Get Report", Find(Of Button)(form, "CloseMeButton").Text)
            ' A second file in the same window is processed from its first row, with counts of its own.
            LoadFile(form, MakeWorkbook("second.xlsx", {Ticket("S1", "S", Nothing)}))
            WaitFor(Function() Find(Of Label)(form, "Label3").Text = "1 Records are processed...!!!")
            Find(Of Button)(form, "CloseMeButton").PerformClick()
            ' S1 lacks only a finish date, so the open-ticket line is the only line in the report.
            Assert.Equal("We have 1 tickets which are open in our queue, want to know the status of all." & vbNewLine,
                         Find(Of RichTextBox)(form, "ReportRichTextBox").Text)
        End Using
    End Sub

    <Fact>
    Public Sub GetReportListsEachCountAboveZeroThenCloseClosesTheWindow()
        Dim form = Processed(MonthlyExport())
        Dim size = form.Size
        Find(Of Button)(form, "CloseMeButton").PerformClick()
        Dim lines = Find(Of RichTextBox)(form, "ReportRichTextBox").Lines
        ' The counts follow MonthlyExport: the 2 blank applications are T2's placeholder and T3's
        ' blank, WIP and environment come from T3, both SLAs from T4, the open ticket is T5 and
        ' the cancelled one is T2; a count of zero gives no line.
        Assert.Equal({
            "'Application' Name is blank for 2 tickets  . Pls. enter the correct application name for those tickets in attached xls. I have marked all those tickets with yellow color.",
            "WIP is balnk for 1 tickets. I have marked those tickets with Yellow color. May I KNOW why so high tickets with no WIP",
            "Env. Information  is missing for 1tickets. Pls. enter the Env. info for those tickets in attached xls I have marked all those tickets cell with yellow color.",
            "We have 1 tickets where we have missed response SLA. Pls. confirm the reason for same.",
            "We have 1 ticket where we have missed Resolution SLA. Pls. confirm the reason for same.",
            "We have 1 tickets which are open in our queue, want to know the status of all.",
            "This month we have 1 cancelled tickets. What is the reason for so high cancel tickets."}, lines)
        ' Getting the report enlarges the window and shows the mail box and button.
        Assert.True(form.Height > size.Height AndAlso form.Width > size.Width)
        Assert.True(Find(Of TextBox)(form, "MailtoTextBox").Visible)
        Assert.True(Find(Of Button)(form, "MailButton").Visible)
        Assert.Equal("Close", Find(Of Button)(form, "CloseMeButton").Text)
        ' The same button, now labelled Close, disposes the form, which is why the form is not in
        ' a Using block.
        Find(Of Button)(form, "CloseMeButton").PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub SendMailZipsTheCopyAndMailsTheReport()
        Dim outbox = Path.Combine(Path.GetTempPath(), "outbox")
        Directory.CreateDirectory(outbox)
        ' Only files new since this point are counted, so mails left in the shared outbox by
        ' earlier runs are ignored.
        Dim before = Directory.GetFiles(outbox)
        Using form = Processed(MonthlyExport())
            Find(Of Button)(form, "CloseMeButton").PerformClick()
            Dim send = Find(Of Button)(form, "MailButton")
            send.PerformClick()
            ' With no address in the box, a click sends no mail.
            Assert.Empty(Directory.GetFiles(outbox).Except(before))
            Find(Of TextBox)(form, "MailtoTextBox").Text = "lead@example.com"
            ' A second click mails the copy again.
            For Each click In {1, 2}
                ' Each sending click opens a message box captioned Sucess, which is closed here so
                ' that the click can return.
                Assert.Equal("Sucess", Answer(AddressOf send.PerformClick, Sub(box) box.Close()))
            Next
            Dim mails = Directory.GetFiles(outbox).Except(before)
            Assert.Equal(2, mails.Count())
            For Each mail In mails
                Dim eml = IO.File.ReadAllText(mail)
                Assert.Contains("To: lead@example.com", eml)
                ' The subject is the source name without its extension, followed by today's date
                ' as dd/MM/yyyy.
                Assert.Contains("Subject: export : " & Now.ToString("dd/MM/yyyy"), eml)
                Assert.Contains("We have 1 tickets which are open in our queue", eml)
                Assert.Contains("export_updated.zip", eml)
            Next
            Using zip = IO.Packaging.Package.Open(New FileStream(Path.Combine(Folder, "export_updated.zip"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                ' The copy is stored at the root of the zip under its own file name.
                Assert.True(zip.PartExists(New Uri("/export_updated.xls", UriKind.Relative)))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' With 61 or more rows the reference month is read from the finish dates; a row of an older
    ''' month is painted Aqua and left out of every later step and count. The export here is an .xls.
    ''' </summary>
    <Fact>
    Public Sub OlderMonthRowsArePaintedAquaAndSkipped()
        ' 62 rows pass the 61-row mark, and T9 at index 8 lands in sheet row 10.
        Dim rows = Enumerable.Range(1, 62).Select(Function(n) Ticket("T" & n)).ToList()
        ' T9 finishes a month earlier and has a blank WIP end and 24X5, all of which the job would
        ' mark or change in a row it processed.
        rows(8) = Ticket("T9", "S", Day.AddMonths(-1), "U", Nothing, "W", "24X5")
        Using form = Processed(MakeWorkbook("older.xls", rows))
            Find(Of Button)(form, "CloseMeButton").PerformClick()
            ' Every other row is complete, so no report line has a count above zero.
            Assert.Equal("", Find(Of RichTextBox)(form, "ReportRichTextBox").Text)
        End Using
        Dim sheet = Report(Path.Combine(Folder, "older_updated.xls"))
        Assert.Equal(Color.Aqua.ToArgb(), FillOf(Cell(sheet, "A10")).ToArgb())
        Assert.Equal("24X5", Cell(sheet, "W10").StringCellValue)
        ' The skipped row gets no formula cells, while the next row does.
        Assert.Null(Cell(sheet, "X10"))
        Assert.Equal(CellType.Formula, Cell(sheet, "X11").CellType)
    End Sub
End Class
