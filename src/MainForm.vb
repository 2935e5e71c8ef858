Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Excel
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Threading
Imports System.Drawing.Color

Public Class MainForm
    ''' <summary>
    ''' Set by ProcessData to the used range's row count minus one; the timer shows it as the total,
    ''' and the month search below starts from that row.
    ''' </summary>
    Dim rownumber As Integer = 0
    ''' <summary>
    ''' Excel objects opened by ProcessData on the worker thread and released when it ends; the load
    ''' handler's error path also reaches for them.
    ''' </summary>
    Dim App As Application
    Dim WB As Workbook
    Dim WS As Worksheet
    Dim CR As Range
    Dim RowRange As Range
    Dim ColRange As Range
    ''' <summary>
    ''' Holds the cell about to get a note, reassigned each time a note is added.
    ''' </summary>
    Dim CellRange As Range

    Dim Start As Boolean = False
    Dim StartTime As DateTime
    ''' <summary>
    ''' Issue tallies that ProcessData raises and the Get Report click turns into sentences; a tally
    ''' only yields a sentence when it is above zero.
    ''' </summary>
    Dim _AppsNameBlankCount As Integer = 0
    Dim _QuabetecAssignedTimeBlankCount As Integer = 0
    Dim _WIPBalankcount As Integer = 0
    Dim _EnvBlankCount As Integer = 0
    Dim _CaseTypeBlankCount As Integer = 0
    Dim _ResponseSLAMissCount As Integer = 0
    Dim _ResolutionSLAMissCount As Integer = 0
    Dim _FinishDateTimeCount As Integer = 0
    Dim _CancelledTicketCont As Integer = 0
    ''' <summary>
    ''' The picked file, only read as the copy source.
    ''' </summary>
    Dim src As String
    ''' <summary>
    ''' The working copy that ProcessData edits, ZipFiles packs and the mail attaches.
    ''' </summary>
    Dim dst As String
    ''' <summary>
    ''' Worker thread running ProcessData; the timer ends it after completion.
    ''' </summary>
    Dim threadobj As System.Threading.Thread
    ''' <summary>
    ''' Current sheet row, written by the worker and read by the timer for progress. Starting at 2
    ''' leaves row 1 untouched.
    ''' </summary>
    Dim I As Integer = 2
    ''' <summary>
    ''' Completion handshake: ProcessData sets it as its last step, and the timer clears it when it
    ''' acts on it, so the finish steps run once.
    ''' </summary>
    Dim Iscompleted As Boolean = False
    ''' <summary>
    ''' The part of the file name before its first dot; it names the copy and prefixes the mail
    ''' subject.
    ''' </summary>
    Dim Subject As String
    Dim T As Integer = 0
    Dim M As Integer = 0
    ''' <summary>
    ''' Emptied on each load, appended to by the Get Report click, then shown in the report box and
    ''' used as the mail body.
    ''' </summary>
    Dim Report As String = String.Empty
    ''' <summary>
    ''' Picks a file, prepares the working copy, resets the run state and starts ProcessData on a
    ''' new thread, returning without waiting for it. Cancelling the dialog only restores the
    ''' cursor.
    ''' </summary>
    Private Sub LoadButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadButton.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim loadoutOpenFileDialog As New OpenFileDialog
            If loadoutOpenFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                src = loadoutOpenFileDialog.FileName
                Dim Fileinf = New IO.FileInfo(src)
                Subject = Fileinf.Name.Split(".")(0)
                ' The copy sits beside the source, named from that same part. For example,
                ' C:\data.v1\export.xlsx becomes C:\data.v1\export_updated.xls.
                dst = IO.Path.Combine(Fileinf.DirectoryName, Subject & "_updated" & ".xls")
                ' An existing _updated copy is reused, not overwritten, so notes, colors and
                ' formulas left by an earlier run stay in it; the formula steps later only fill
                ' cells that are still empty.
                If Not IO.File.Exists(dst) Then
                    System.IO.File.Copy(src, dst)
                End If
                StartTime = Now
                ' Each file starts from row 2 with empty counters and report, and the timer that
                ' stopped after the last file runs again.
                I = 2
                _AppsNameBlankCount = 0
                _QuabetecAssignedTimeBlankCount = 0
                _WIPBalankcount = 0
                _EnvBlankCount = 0
                _ResponseSLAMissCount = 0
                _ResolutionSLAMissCount = 0
                _FinishDateTimeCount = 0
                _CancelledTicketCont = 0
                Report = String.Empty
                Timer1.Start()
                Me.Cursor = Cursors.WaitCursor
                ' From here ProcessData runs off the UI thread and drives Excel there; the form
                ' keeps responding while the timer reports progress.
                threadobj = New System.Threading.Thread(AddressOf ProcessData)
                threadobj.Start()
            Else
                Me.Cursor = Cursors.Arrow
            End If

        Catch ex As Exception
            ' Exceptions raised on this thread up to the thread start end up here; errors inside
            ' ProcessData happen on its own thread and do not reach this handler.
            MessageBox.Show(ex.Message)
            WB.Save()
            WB.Close()
            App.Quit()
            releaseObject(App)
            releaseObject(WB)
            releaseObject(WS)
            System.Windows.Forms.MessageBox.Show("Data updated and saved as " & dst, "Sucesss", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Label1.Visible = False
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the worker thread. Opens the copy in a new Excel instance, checks and edits the
    ''' Report sheet row by row from I, then saves, closes, quits Excel and sets Iscompleted for the
    ''' timer. Column letters are fixed, so the sheet must keep its layout: R reported, S finish, T
    ''' assigned, U WIP end, V resolved, W case type.
    ''' </summary>
    Private Sub ProcessData()
        App = New Microsoft.Office.Interop.Excel.Application
        ' Only dst is opened, so the picked source file is never changed by this code.
        WB = App.Workbooks.Open(dst)
        ' The workbook must hold a sheet named Report for the run to go on.
        WS = WB.Worksheets("Report")
        CR = WS.Cells
        RowRange = CR.Rows
        ColRange = CR.Columns
        ' All columns are unhidden and auto-fitted so the marked cells can be seen in the saved
        ' copy.
        WS.Columns.EntireColumn.Hidden = False
        WS.Columns.EntireColumn.AutoFit()
        ' Columns(letter).Column gives the 1-based column number, e.g. "AE" gives 31 and "BA"
        ' gives 2*26+1 = 53. The formulas below still name these columns by letter, so both must
        ' move together.
        Dim col_formula_ResponseMinutes As Integer = WS.Columns("AE").Column
        Dim col_formula_Responsetime As Integer = WS.Columns("AG").Column
        Dim col_formula_ResolutionMinutes As Integer = WS.Columns("AO").Column
        Dim col_formula_ManualChangeMadeForSLA As Integer = WS.Columns("AP").Column
        Dim col_formula_ResolutionMissDetail As Integer = WS.Columns("AQ").Column
        Dim col_formula_ReportedToFinishMinutes As Integer = WS.Columns("AY").Column
        Dim col_formula_Casetype As Integer = WS.Columns("W").Column
        Dim col_formula_PseudoSubApplicationName As Integer = WS.Columns("G").column
        Dim col_formula_Responsetime_OHsla As Integer = WS.Columns("BA").Column
        Dim col_formula_AssignmentGroup As Integer = WS.Columns("N").Column
        Dim col_formula_QuabetecAssignedDateTime As Integer = WS.Columns("T").Column
        Dim col_formula_WIPEndDateTime As Integer = WS.Columns("U").Column
        Dim col_formula_ResolvedDateTime As Integer = WS.Columns("V").Column
        Dim col_formula_Status As Integer = WS.Columns("P").Column
        Dim col_formula_DevOpscm As Integer = WS.Columns("J").Column
        Dim col_formula_pseudoDataCenter As Integer = WS.Columns("I").Column
        Dim col_formula_ReportedDateTime As Integer = WS.Columns("R").Column
        Dim col_formula_FinishDateTime As Integer = WS.Columns("S").Column
        Dim col_formula_DurationInWIP As Integer = WS.Columns("X").Column
        Dim col_formula_DurationActual As Integer = WS.Columns("Y").Column
        Dim col_formula_DurationOnHold As Integer = WS.Columns("Z").Column
        Dim col_formula_Quabetec_PODuration As Integer = WS.Columns("AA").Column
        Dim col_formula_PseudoQuabetecAssignmentTime As Integer = WS.Columns("AB").Column
        Dim col_formula_TTRIncludingOnHold As Integer = WS.Columns("AC").Column
        Dim col_formula_WIPIncludingOnHold As Integer = WS.Columns("AD").Column
        Dim col_formula_Followup As Integer = WS.Columns("AH").Column
        Dim col_formula_Quabetec_age As Integer = WS.Columns("AI").Column
        Dim col_formula_WIP_age As Integer = WS.Columns("AJ").Column
        Dim col_formula_Date_Deducted_From_POD As Integer = WS.Columns("AK").Column
        Dim col_formula_Quabetec_PODat As Integer = WS.Columns("AL").Column
        Dim col_formula_Quabetec_PCDat As Integer = WS.Columns("AM").Column
        Dim col_formula_TTR_NA As Integer = WS.Columns("AN").Column
        Dim col_formula_Response_time_OHSLAmiss As Integer = WS.Columns("AR").Column
        Dim col_formula_Pseudo_ReportedDate As Integer = WS.Columns("AU").Column
        Dim col_formula_Pseudo_DurationInWIP As Integer = WS.Columns("AV").Column
        Dim col_formula_Pseudo_DurationActual As Integer = WS.Columns("AW").Column
        Dim col_formula_Pseudo_DurationOnHold As Integer = WS.Columns("AX").Column
        Dim col_formula_Pseudo_ReportedDateTime As Integer = WS.Columns("AS").Column
        Dim col_formula_Pseudo_FinishDateTime As Integer = WS.Columns("AT").Column
        Dim col_formula_ResponseSLA As Integer = WS.Columns("AF").Column

        Dim formulaText_ResponseMinutes As String = ""
        Dim formulaText_Responsetime As String = ""
        Dim formulaText_ResolutionMinutes As String = ""
        Dim formulaText_ManualChangeMadeForSLA As String = ""
        Dim formulaText_ResolutionMissDetail As String = ""
        Dim formulaText_ReportedToFinishMinutes As String = ""
        ' With a header in row 1 and data down to row 501, UsedRange has 501 rows and rownumber
        ' becomes 500.
        rownumber = WS.UsedRange.Rows.Count() - 1
        Dim finishDate As DateTime
        Dim Monthloop As Integer
        Dim monthRow As Integer
        ' Walks up from rownumber to row 60 and takes the month of the first finish date found as
        ' the reporting month. If rownumber is below 60 the loop does not run, Monthloop stays 0,
        ' and no row is treated as an earlier month.
        For monthRow = rownumber To 60 Step -1
            If WS.Cells(monthRow, col_formula_FinishDateTime).Value IsNot Nothing Then
                finishDate = Convert.ToDateTime(WS.Cells(monthRow, col_formula_FinishDateTime).Value.ToString)
                Monthloop = finishDate.Month
                Exit For
            End If
        Next
        ' The For Each only drives repetition; rows are addressed through I, and the loop ends at
        ' the first row whose column A is empty.
        For Each excelRow In WS.Rows
            If WS.Cells(I, 1).Value Is Nothing Then
                Exit For
            End If
            ' Finish dates are turned into text and parsed back with the current culture's date
            ' rules.
            If WS.Cells(I, col_formula_FinishDateTime).Value IsNot Nothing Then
                finishDate = Convert.ToDateTime(WS.Cells(I, col_formula_FinishDateTime).Value.ToString)
                ' Rows finished in a month before the reporting month get a row fill and are
                ' skipped without any other checks or counts. With Monthloop 5, a row finished in
                ' month 4 is skipped; only month numbers are compared.
                If finishDate.Month < Monthloop Then
                    WS.Rows(I).Interior.Color = (Aqua)
                    I = I + 1
                    Continue For
                End If
            Else
                ' A blank finish date marks the ticket as still open; the report calls these open
                ' tickets in the queue.
                WS.Cells(I, col_formula_FinishDateTime).Interior.Color = (Yellow)
                _FinishDateTimeCount = _FinishDateTimeCount + 1
            End If
            ' A cancelled ticket gets its status cell and whole row filled and is counted, but the
            ' row still goes through every later check.
            If WS.Cells(I, col_formula_Status).Value = "Cancelled" Then
                WS.Cells(I, col_formula_Status).Interior.Color = (Green)
                WS.Rows(I).Interior.Color = (Green)
                _CancelledTicketCont = _CancelledTicketCont + 1
            End If
            ' Blank assigned and WIP-end dates are marked and counted, but the count is skipped
            ' when the row's whole fill already equals 16776960.0; the same guard appears on the
            ' later counters.
            If WS.Cells(I, col_formula_QuabetecAssignedDateTime).Value Is Nothing Then
                WS.Cells(I, col_formula_QuabetecAssignedDateTime).Interior.Color = (Yellow)
                If Not WS.Rows(I).Interior.Color = 16776960.0 Then
                    _QuabetecAssignedTimeBlankCount = _QuabetecAssignedTimeBlankCount + 1
                End If
            End If
            If WS.Cells(I, col_formula_WIPEndDateTime).Value Is Nothing Then
                WS.Cells(I, col_formula_WIPEndDateTime).Interior.Color = (Yellow)
                If Not WS.Rows(I).Interior.Color = 16776960.0 Then
                    _WIPBalankcount = _WIPBalankcount + 1
                End If
            End If
            ' A blank resolved date is marked but not counted.
            If WS.Cells(I, col_formula_ResolvedDateTime).Value Is Nothing Then
                WS.Cells(I, col_formula_ResolvedDateTime).Interior.Color = (Yellow)

            End If
            ' A non-empty assignment group other than the two "User Service" values is rewritten:
            ' the two "Infrastructure" values become "User Service Restoration", anything else is
            ' emptied, and the cell is marked yellow either way. Empty cells are left as they are.
            If Not WS.Cells(I, col_formula_AssignmentGroup).Value Is Nothing Then
                If Not ((WS.Cells(I, col_formula_AssignmentGroup).Value = "User Service Request") Or (WS.Cells(I, col_formula_AssignmentGroup).Value = "User Service Restoration")) Then
                    If (WS.Cells(I, col_formula_AssignmentGroup).Value = "Infrastructure Restoration") Or (WS.Cells(I, col_formula_AssignmentGroup).Value = "Infrastructure Event") Then
                        WS.Cells(I, col_formula_AssignmentGroup).Value = "User Service Restoration"
                    Else
                        WS.Cells(I, col_formula_AssignmentGroup).Value = ""
                    End If

                    WS.Cells(I, col_formula_AssignmentGroup).Interior.Color = Yellow
                End If
            End If
            ' Every row reaching this point ends with case type "24X7", so the ResponseMinutes and
            ' ResolutionMinutes formulas written below take their 24X7 branch for these rows.
            If WS.Cells(I, col_formula_Casetype).Value <> "24X7" Then
                WS.Cells(I, col_formula_Casetype).Value = "24X7"

            End If
            ' Row 2 serves as the template: a blank response SLA is copied from it, and each new
            ' formula below copies row 2's number format. Row 2 is itself the first row processed,
            ' so a blank SLA there stays blank.
            If WS.Cells(I, col_formula_ResponseSLA).Value Is Nothing Then
                WS.Cells(I, col_formula_ResponseSLA).Value = WS.Cells(2, col_formula_ResponseSLA).Value
            End If
            ' A blank application name is marked, counted and noted; the note is only added when
            ' the cell has none, since a cell holds at most one.
            If WS.Cells(I, col_formula_PseudoSubApplicationName).Value = String.Empty Or WS.Cells(I, col_formula_PseudoSubApplicationName).Value Is Nothing Then
                WS.Cells(I, col_formula_PseudoSubApplicationName).Interior.Color = (Yellow)
                If Not WS.Rows(I).Interior.Color = 16776960.0 Then
                    _AppsNameBlankCount = _AppsNameBlankCount + 1
                End If
                CellRange = WS.Cells(I, col_formula_PseudoSubApplicationName)
                If CellRange.Comment Is Nothing Then
                    CellRange.AddComment().Text("Modified by Sam Carter")
                End If
            Else
                ' Names containing these markers are treated as blank: the value is cleared, the
                ' cell marked and counted, and a note added if missing.
                If WS.Cells(I, col_formula_PseudoSubApplicationName).Value.Contains("BP1") Or WS.Cells(I, col_formula_PseudoSubApplicationName).Value.Contains("bp1") Or WS.Cells(I, col_formula_PseudoSubApplicationName).Value.Contains("Not Available") Or WS.Cells(I, col_formula_PseudoSubApplicationName).Value.Contains("Not Av") Then
                    WS.Cells(I, col_formula_PseudoSubApplicationName).Interior.Color = (Yellow)
                    WS.Cells(I, col_formula_PseudoSubApplicationName).Value = String.Empty
                    If Not WS.Rows(I).Interior.Color = 16776960.0 Then
                        _AppsNameBlankCount = _AppsNameBlankCount + 1
                    End If
                    CellRange = WS.Cells(I, col_formula_PseudoSubApplicationName)
                    If CellRange.Comment Is Nothing Then
                        CellRange.AddComment().Text("Modified by Sam Carter")
                    End If
                End If
            End If

            '***********************************************************Pseudo columns*******************************************************************
            Dim formulaText As String = String.Empty
            ' Each calculated column is written only when its cell has no formula or value, so
            ' existing content is kept. X gets the count of Monday-to-Friday days from T to U,
            ' both ends included, less the single holiday date given; an assignment and WIP end on
            ' the same weekday give 1.
            If WS.Cells(I, col_formula_DurationInWIP).Formula = String.Empty Then
                formulaText = "=NETWORKDAYS(T" + I.ToString() + ",U" + I.ToString() & ",""1/1/2013"")"
                WS.Cells(I, col_formula_DurationInWIP).Formula = formulaText
                WS.Cells(I, col_formula_DurationInWIP).NumberFormat = WS.Cells(2, col_formula_DurationInWIP).NumberFormat
            End If
            ' Y is T's time of day in seconds, held between 8*60*60 = 28800 and 17*60*60 = 61200.
            ' For 18:30, 66600 exceeds 28800, so MIN gives 61200; for 07:15, 26100 does not, so
            ' MAX gives 28800.
            If WS.Cells(I, col_formula_DurationActual).Formula = String.Empty Then
                formulaText = "=IF((((60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + "))>28800),MIN((17*60*60),(60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + ")),MAX((8*60*60),(60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + ")))"
                WS.Cells(I, col_formula_DurationActual).Formula = formulaText
                WS.Cells(I, col_formula_DurationActual).NumberFormat = WS.Cells(2, col_formula_DurationActual).NumberFormat
            End If
            ' Z applies the same clamp to U's time of day.
            If WS.Cells(I, col_formula_DurationOnHold).Formula = String.Empty Then
                formulaText = "=IF((((60*60*HOUR(U" + I.ToString() + "))+(60*MINUTE(U" + I.ToString() + "))+SECOND(U" + I.ToString() + "))>28800),MIN((17*60*60),(60*60*HOUR(U" + I.ToString() + "))+(60*MINUTE(U" + I.ToString() + "))+SECOND(U" + I.ToString() + ")),MAX((8*60*60),(60*60*HOUR(U" + I.ToString() + "))+(60*MINUTE(U" + I.ToString() + "))+SECOND(U" + I.ToString() + ")))"
                WS.Cells(I, col_formula_DurationOnHold).Formula = formulaText
                WS.Cells(I, col_formula_DurationOnHold).NumberFormat = WS.Cells(2, col_formula_DurationOnHold).NumberFormat
            End If
            ' AA takes one working day off X when the start was clamped to 61200, and two when the
            ' end was also clamped to 28800; e.g. X = 3 with both clamps gives 1.
            If WS.Cells(I, col_formula_Quabetec_PODuration).Formula = String.Empty Then
                formulaText = "=IF((Y" + I.ToString() + "=(17*60*60)),IF((Z" + I.ToString() + "=(8*60*60)),X" + I.ToString() + "-2,X" + I.ToString() + "-1),X" + I.ToString() + ")"
                WS.Cells(I, col_formula_Quabetec_PODuration).Formula = formulaText
                WS.Cells(I, col_formula_Quabetec_PODuration).NumberFormat = WS.Cells(2, col_formula_Quabetec_PODuration).NumberFormat
            End If
            ' AB gives working minutes. With AA above 1 it is 600 per middle day plus the rest of
            ' the first day and the start of the last; otherwise it is the same-day gap, or 0. For
            ' AA = 3, Y = 57600 and Z = 36000: 600*1 + (3600 + 7200)/60 = 780.
            If WS.Cells(I, col_formula_PseudoQuabetecAssignmentTime).Formula = String.Empty Then
                formulaText = "=IF((AA" + I.ToString() + ">1),(600*(AA" + I.ToString() + "-2))+(((61200-Y" + I.ToString() + ")+(Z" + I.ToString() + "-28800))/60),IF(Z" + I.ToString() + ">Y" + I.ToString() + ",((Z" + I.ToString() + "-Y" + I.ToString() + ")/60),0))"
                WS.Cells(I, col_formula_PseudoQuabetecAssignmentTime).Formula = formulaText
                WS.Cells(I, col_formula_PseudoQuabetecAssignmentTime).NumberFormat = WS.Cells(2, col_formula_PseudoQuabetecAssignmentTime).NumberFormat
            End If
            ' AC is the plain elapsed minutes from T to U, since Excel dates count in days and a
            ' day has 1440 minutes.
            If WS.Cells(I, col_formula_TTRIncludingOnHold).Formula = String.Empty Then
                formulaText = "=(U" + I.ToString() + "-T" + I.ToString() + ")*1440"
                WS.Cells(I, col_formula_TTRIncludingOnHold).Formula = formulaText
                WS.Cells(I, col_formula_TTRIncludingOnHold).NumberFormat = WS.Cells(2, col_formula_TTRIncludingOnHold).NumberFormat
            End If
            ' AD works from X and the raw, unclamped times. Under 2 days it is the time-of-day
            ' gap, at 2 it adds 61200 seconds, and above 2 it adds 61200 per extra day; the total
            ' is then divided by 60. For X = 2, T at 16:00 and U at 09:00: (61200 + 32400 -
            ' 57600)/60 = 600.
            If WS.Cells(I, col_formula_WIPIncludingOnHold).Formula = String.Empty Then
                formulaText = "=IF(X" + I.ToString() + "<2,((60*60*HOUR(U" + I.ToString() + "))+(60*MINUTE(U" + I.ToString() + "))+SECOND(U" + I.ToString() + "))-((60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + ")),IF(X" + I.ToString() + "=2,(61200+((60*60*HOUR(U" + I.ToString() + "))+(60*MINUTE(U" + I.ToString() + "))+SECOND(U" + I.ToString() + "))-((60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + "))),(X" + I.ToString() + "-2)*61200+(61200+(((60*60*HOUR(U" + I.ToString() + "))+(60*MINUTE(U" + I.ToString() + "))+SECOND(U" + I.ToString() + "))-((60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + "))))))/60"
                WS.Cells(I, col_formula_WIPIncludingOnHold).Formula = formulaText
                WS.Cells(I, col_formula_WIPIncludingOnHold).NumberFormat = WS.Cells(2, col_formula_WIPIncludingOnHold).NumberFormat
            End If
            ' Columns AH to AM repeat the X-to-AD chain with V, the resolved time, as the end: AH
            ' counts working days, AI and AJ clamp T and V, AK and AL mirror AA and AB, and AM
            ' mirrors AD.
            If WS.Cells(I, col_formula_Followup).Formula = String.Empty Then
                formulaText = "=NETWORKDAYS(T" + I.ToString() + ",V" + I.ToString() & ",""1/1/2013"")"
                WS.Cells(I, col_formula_Followup).Formula = formulaText
                WS.Cells(I, col_formula_Followup).NumberFormat = WS.Cells(2, col_formula_Followup).NumberFormat
            End If
            If WS.Cells(I, col_formula_Quabetec_age).Formula = String.Empty Then
                formulaText = "=IF((((60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + "))>28800),MIN((17*60*60),(60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + ")),MAX((8*60*60),(60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + ")))"
                WS.Cells(I, col_formula_Quabetec_age).Formula = formulaText
                WS.Cells(I, col_formula_Quabetec_age).NumberFormat = WS.Cells(2, col_formula_Quabetec_age).NumberFormat
            End If
            If WS.Cells(I, col_formula_WIP_age).Formula = String.Empty Then
                formulaText = "=IF((((60*60*HOUR(V" + I.ToString() + "))+(60*MINUTE(V" + I.ToString() + "))+SECOND(V" + I.ToString() + "))>28800),MIN((17*60*60),(60*60*HOUR(V" + I.ToString() + "))+(60*MINUTE(V" + I.ToString() + "))+SECOND(V" + I.ToString() + ")),MAX((8*60*60),(60*60*HOUR(V" + I.ToString() + "))+(60*MINUTE(V" + I.ToString() + "))+SECOND(V" + I.ToString() + ")))"
                WS.Cells(I, col_formula_WIP_age).Formula = formulaText
                WS.Cells(I, col_formula_WIP_age).NumberFormat = WS.Cells(2, col_formula_WIP_age).NumberFormat
            End If
            If WS.Cells(I, col_formula_Date_Deducted_From_POD).Formula = String.Empty Then
                formulaText = "=IF((AI" + I.ToString() + "=(17*60*60)),IF((AJ" + I.ToString() + "=(8*60*60)),AH" + I.ToString() + "-2,AH" + I.ToString() + "-1),AH" + I.ToString() + ")"
                WS.Cells(I, col_formula_Date_Deducted_From_POD).Formula = formulaText
                WS.Cells(I, col_formula_Date_Deducted_From_POD).NumberFormat = WS.Cells(2, col_formula_Date_Deducted_From_POD).NumberFormat
            End If
            If WS.Cells(I, col_formula_Quabetec_PODat).Formula = String.Empty Then
                formulaText = "=IF((AK" + I.ToString() + ">1),(600*(AK" + I.ToString() + "-2))+(((61200-AI" + I.ToString() + ")+(AJ" + I.ToString() + "-28800))/60),IF(AJ" + I.ToString() + ">AI" + I.ToString() + ",((AJ" + I.ToString() + "-AI" + I.ToString() + ")/60),0))"
                WS.Cells(I, col_formula_Quabetec_PODat).Formula = formulaText
                WS.Cells(I, col_formula_Quabetec_PODat).NumberFormat = WS.Cells(2, col_formula_Quabetec_PODat).NumberFormat
            End If
            If WS.Cells(I, col_formula_Quabetec_PCDat).Formula = String.Empty Then
                formulaText = "=IF(AH" + I.ToString() + "<2,((60*60*HOUR(V" + I.ToString() + "))+(60*MINUTE(V" + I.ToString() + "))+SECOND(V" + I.ToString() + "))-((60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + ")),IF(AH" + I.ToString() + "=2,(61200+((60*60*HOUR(V" + I.ToString() + "))+(60*MINUTE(V" + I.ToString() + "))+SECOND(V" + I.ToString() + "))-((60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + "))),(AH" + I.ToString() + "-2)*61200+(61200+(((60*60*HOUR(V" + I.ToString() + "))+(60*MINUTE(V" + I.ToString() + "))+SECOND(V" + I.ToString() + "))-((60*60*HOUR(T" + I.ToString() + "))+(60*MINUTE(T" + I.ToString() + "))+SECOND(T" + I.ToString() + "))))))/60"
                WS.Cells(I, col_formula_Quabetec_PCDat).Formula = formulaText
                WS.Cells(I, col_formula_Quabetec_PCDat).NumberFormat = WS.Cells(2, col_formula_Quabetec_PCDat).NumberFormat
            End If
            ' AN is the plain elapsed minutes from T to V.
            If WS.Cells(I, col_formula_TTR_NA).Formula = String.Empty Then
                formulaText = "=1440*(V" + I.ToString() + "-T" + I.ToString() + ")"
                WS.Cells(I, col_formula_TTR_NA).Formula = formulaText
                WS.Cells(I, col_formula_TTR_NA).NumberFormat = WS.Cells(2, col_formula_TTR_NA).NumberFormat
            End If
            ' AR counts calendar days from reported to finish with both days included, so a ticket
            ' reported and finished on the same day gives 1.
            If WS.Cells(I, col_formula_Response_time_OHSLAmiss).Formula = String.Empty Then
                formulaText = "=DATEDIF(R" + I.ToString() + ",S" + I.ToString() & ",""D"")+1"
                WS.Cells(I, col_formula_Response_time_OHSLAmiss).Formula = formulaText
                WS.Cells(I, col_formula_Response_time_OHSLAmiss).NumberFormat = WS.Cells(2, col_formula_Response_time_OHSLAmiss).NumberFormat
            End If
            ' AS and AT copy the reported and finish date-times, and the later formulas read them
            ' through these columns.
            If WS.Cells(I, col_formula_Pseudo_ReportedDateTime).Formula = String.Empty Then
                formulaText = "=R" + I.ToString() + ""
                WS.Cells(I, col_formula_Pseudo_ReportedDateTime).Formula = formulaText
                WS.Cells(I, col_formula_Pseudo_ReportedDateTime).NumberFormat = WS.Cells(2, col_formula_Pseudo_ReportedDateTime).NumberFormat
            End If
            If WS.Cells(I, col_formula_Pseudo_FinishDateTime).Formula = String.Empty Then
                formulaText = "=S" + I.ToString() + ""
                WS.Cells(I, col_formula_Pseudo_FinishDateTime).Formula = formulaText
                WS.Cells(I, col_formula_Pseudo_FinishDateTime).NumberFormat = WS.Cells(2, col_formula_Pseudo_FinishDateTime).NumberFormat
            End If
            ' AU and AV rebuild the dates of AS and AT from month, day and year text, dropping the
            ' time of day.
            If WS.Cells(I, col_formula_Pseudo_ReportedDate).Formula = String.Empty Then
                formulaText = "=DATEVALUE(MONTH(AS" + I.ToString() + ") & "" / "" & DAY(AS" + I.ToString() + ") & "" / "" & YEAR(AS" + I.ToString() + "))"
                WS.Cells(I, col_formula_Pseudo_ReportedDate).Formula = formulaText
                WS.Cells(I, col_formula_Pseudo_ReportedDate).NumberFormat = WS.Cells(2, col_formula_Pseudo_ReportedDate).NumberFormat
            End If
            If WS.Cells(I, col_formula_Pseudo_DurationInWIP).Formula = String.Empty Then
                formulaText = "=DATEVALUE(MONTH(AT" + I.ToString() + ") & "" / "" & DAY(AT" + I.ToString() + ") & "" / "" & YEAR(AT" + I.ToString() + "))"
                WS.Cells(I, col_formula_Pseudo_DurationInWIP).Formula = formulaText
                WS.Cells(I, col_formula_Pseudo_DurationInWIP).NumberFormat = WS.Cells(2, col_formula_Pseudo_DurationInWIP).NumberFormat
            End If
            ' AW and AX are the minutes since midnight of the reported and finish times, capped at
            ' 1440.
            If WS.Cells(I, col_formula_Pseudo_DurationActual).Formula = String.Empty Then
                formulaText = "=IF(((AS" + I.ToString() + "-AU" + I.ToString() + ")*24*60)<1440,((AS" + I.ToString() + "-AU" + I.ToString() + ")*24*60),1440)"
                WS.Cells(I, col_formula_Pseudo_DurationActual).Formula = formulaText
                WS.Cells(I, col_formula_Pseudo_DurationActual).NumberFormat = WS.Cells(2, col_formula_Pseudo_DurationActual).NumberFormat
            End If
            If WS.Cells(I, col_formula_Pseudo_DurationOnHold).Formula = String.Empty Then
                formulaText = "=IF(((AT" + I.ToString() + "-AV" + I.ToString() + ")*24*60)<1440,((AT" + I.ToString() + "-AV" + I.ToString() + ")*24*60),1440)"
                WS.Cells(I, col_formula_Pseudo_DurationOnHold).Formula = formulaText
                WS.Cells(I, col_formula_Pseudo_DurationOnHold).NumberFormat = WS.Cells(2, col_formula_Pseudo_DurationOnHold).NumberFormat
            End If


            ' AE picks the response minutes by case type: AC for 24X7, AD for 24X5, otherwise AB.
            ' In the first two branches negative values are raised to 0.
            If WS.Cells(I, col_formula_ResponseMinutes).Formula = String.Empty Then
                formulaText_ResponseMinutes = "=IF($W" + I.ToString() + "=""24X7""" + ",MAX(0,AC" + I.ToString() + "),IF($W" + I.ToString() + "=""24X5""" + ",MAX(AD" + I.ToString() + ",0),AB" + I.ToString() + "))"
                WS.Cells(I, col_formula_ResponseMinutes).Formula = formulaText_ResponseMinutes
                WS.Cells(I, col_formula_ResponseMinutes).NumberFormat = WS.Cells(2, col_formula_ResponseMinutes).NumberFormat
            End If
            ' AG says "No" when the response minutes exceed the SLA in AF; "No" is what the
            ' response-miss count looks for.
            If WS.Cells(I, col_formula_Responsetime).Formula = String.Empty Then
                formulaText_Responsetime = "=IF(AE" + I.ToString() + ">AF" + I.ToString() + ",""No"",""Yes"")"
                WS.Cells(I, col_formula_Responsetime).Formula = formulaText_Responsetime
                WS.Cells(I, col_formula_Responsetime).NumberFormat = WS.Cells(2, col_formula_Responsetime).NumberFormat
            End If
            ' AO picks resolution minutes the same way from AN, AM or AL, then subtracts whatever
            ' BD holds.
            If WS.Cells(I, col_formula_ResolutionMinutes).Formula = String.Empty Then
                formulaText_ResolutionMinutes = "=IF($W" + I.ToString() + "=""24X7""" + ",MAX(0,AN" + I.ToString() + "),IF($W" + I.ToString() + "=""24X5""" + ",MAX(AM" + I.ToString() + ",0),AL" + I.ToString() + "))-BD" + I.ToString()
                WS.Cells(I, col_formula_ResolutionMinutes).Formula = formulaText_ResolutionMinutes
                WS.Cells(I, col_formula_ResolutionMinutes).NumberFormat = WS.Cells(2, col_formula_ResolutionMinutes).NumberFormat
            End If
            ' AP is the resolution limit: 360 minutes when M is "Low", else 240.
            If WS.Cells(I, col_formula_ManualChangeMadeForSLA).Formula = String.Empty Then
                formulaText_ManualChangeMadeForSLA = "=IF(M" + I.ToString() + "=""Low"",360,240)"
                WS.Cells(I, col_formula_ManualChangeMadeForSLA).Formula = formulaText_ManualChangeMadeForSLA
                WS.Cells(I, col_formula_ManualChangeMadeForSLA).NumberFormat = WS.Cells(2, col_formula_ManualChangeMadeForSLA).NumberFormat
            End If
            ' AQ says "No" when AO exceeds AP; e.g. AO = 300 with M not "Low" gives "No".
            If WS.Cells(I, col_formula_ResolutionMissDetail).Formula = String.Empty Then
                formulaText_ResolutionMissDetail = "=IF(AO" + I.ToString() + ">AP" + I.ToString() + ",""No"",""Yes"")"
                WS.Cells(I, col_formula_ResolutionMissDetail).Formula = formulaText_ResolutionMissDetail
                WS.Cells(I, col_formula_ResolutionMissDetail).NumberFormat = WS.Cells(2, col_formula_ResolutionMissDetail).NumberFormat
            End If
            ' AY gives reported-to-finish minutes. On the same day it is AX - AW; otherwise it
            ' adds full days for those in between plus the rest of the first day and the part of
            ' the last. Reported at 22:00 (AW 1320) and finished the next day at 02:00 (AX 120):
            ' AR = 2, so 0 + 1440 - 1320 + 120 = 240.
            If WS.Cells(I, col_formula_ReportedToFinishMinutes).Formula = String.Empty Then
                formulaText_ReportedToFinishMinutes = "=IF(AR" + I.ToString() + "<>1,(1440*(AR" + I.ToString() + "-2))+(1440-AW" + I.ToString() + "+AX" + I.ToString() + "),AX" + I.ToString() + "-AW" + I.ToString() + ")"
                WS.Cells(I, col_formula_ReportedToFinishMinutes).Formula = formulaText_ReportedToFinishMinutes
                WS.Cells(I, col_formula_ReportedToFinishMinutes).NumberFormat = WS.Cells(2, col_formula_ReportedToFinishMinutes).NumberFormat
            End If
            ' A data-center value outside the four listed is marked but not counted; a blank one
            ' is marked and counted.
            If Not WS.Cells(I, col_formula_pseudoDataCenter).Value Is Nothing Then
                If WS.Cells(I, col_formula_pseudoDataCenter).Value.ToString = "Dev/Int" Or WS.Cells(I, col_formula_pseudoDataCenter).Value.ToString = "DR" Or WS.Cells(I, col_formula_pseudoDataCenter).Value.ToString = "Prod" Or WS.Cells(I, col_formula_pseudoDataCenter).Value.ToString = "Test" Then

                Else
                    WS.Cells(I, col_formula_pseudoDataCenter).Interior.Color = (Yellow)
                End If

            Else
                WS.Cells(I, col_formula_pseudoDataCenter).Interior.Color = (Yellow)

                If Not WS.Rows(I).Interior.Color = 16776960.0 Then
                    _EnvBlankCount = _EnvBlankCount + 1
                End If
            End If
            ' The values read here are Excel's calculated results of the formulas above. Response
            ' minutes above 100 are marked red with a note, and exactly 0 is marked yellow.
            If Not WS.Cells(I, col_formula_ResponseMinutes).Value Is Nothing Then
                If WS.Cells(I, col_formula_ResponseMinutes).Value > 100 Then
                    WS.Cells(I, col_formula_ResponseMinutes).Interior.Color = (Red)
                    CellRange = WS.Cells(I, col_formula_ResponseMinutes)
                    If CellRange.Comment Is Nothing Then
                        CellRange.AddComment().Text("Get Reason for this Odd value")
                    End If
                ElseIf WS.Cells(I, col_formula_ResponseMinutes).Value = 0 Then
                    WS.Cells(I, col_formula_ResponseMinutes).Interior.Color = (Yellow)
                End If
            End If
            ' Resolution minutes above 500 get a fill and a note, 0 gets yellow, and the next
            ' check fills negative values red.
            If Not WS.Cells(I, col_formula_ResolutionMinutes).Value Is Nothing Then
                If WS.Cells(I, col_formula_ResolutionMinutes).Value > 500 Then
                    WS.Cells(I, col_formula_ResolutionMinutes).Interior.Color = (Tomato)
                    CellRange = WS.Cells(I, col_formula_ResolutionMinutes)
                    If CellRange.Comment Is Nothing Then
                        CellRange.AddComment().Text("Get Reason for this Odd value")
                    End If

                ElseIf WS.Cells(I, col_formula_ResolutionMinutes).Value = 0 Then
                    WS.Cells(I, col_formula_ResolutionMinutes).Interior.Color = (Yellow)
                End If

            End If
            If Not WS.Cells(I, col_formula_ResolutionMinutes).Value Is Nothing Then
                If WS.Cells(I, col_formula_ResolutionMinutes).Value < 0 Then
                    WS.Cells(I, col_formula_ResolutionMinutes).Interior.Color = (Red)
                End If
            End If
            ' Category values that already contain one of the six listed names are kept. Others go
            ' through substring tests where each later match overwrites an earlier one: "Infra
            ' req" matches "req" and then "Inf", ending as "Infrastructure".
            Dim Category As String = ""
            If Not WS.Cells(I, col_formula_DevOpscm).Value Is Nothing Then
                Category = WS.Cells(I, col_formula_DevOpscm).Value
                If Category.Contains("Application Requests") Or Category.Contains("Application Issues") Or Category.Contains("Account Administration") Or Category.Contains("Database") Or Category.Contains("Release and Deployment") Or Category.Contains("Infrastructure") Then
                Else
                    If Category.Contains("Rq") Or Category.Contains("Req") Or Category.Contains("req") Then
                        WS.Cells(I, col_formula_DevOpscm).Value = "Application Requests"
                    End If
                    If Category.Contains("Ap") Or Category.Contains("Is") Or Category.Contains("ap") Or Category.Contains("is") Or Category.Contains("res") Or Category.Contains("Res") Then
                        WS.Cells(I, col_formula_DevOpscm).Value = "Application Issues"
                    End If
                    If Category.Contains("Ac") Or Category.Contains("Ad") Or Category.Contains("ac") Then
                        WS.Cells(I, col_formula_DevOpscm).Value = "Account Administration"
                    End If
                    If Category.Contains("Dat") Or Category.Contains("Dt") Or Category.Contains("dat") Or Category.Contains("dt") Then
                        WS.Cells(I, col_formula_DevOpscm).Value = "Database"
                    End If
                    If Category.Contains("Rel") Or Category.Contains("Dep") Or Category.Contains("Buil") Or Category.Contains("buil") Or Category.Contains("rel") Then
                        WS.Cells(I, col_formula_DevOpscm).Value = "Release and Deployment"
                    End If
                    If Category.Contains("Inf") Or Category.Contains("ure") Then
                        WS.Cells(I, col_formula_DevOpscm).Value = "Infrastructure"
                    End If
                End If
                ' Whatever the mapping above wrote, the category is then set from the assignment
                ' group alone, so every processed row ends with "Application Requests" or
                ' "Application Issues".
                If WS.Cells(I, col_formula_AssignmentGroup).Value = "User Service Request" Then
                    WS.Cells(I, col_formula_DevOpscm).Value = "Application Requests"
                Else
                    WS.Cells(I, col_formula_DevOpscm).Value = "Application Issues"
                End If
            Else
                If WS.Cells(I, col_formula_AssignmentGroup).Value = "User Service Request" Then
                    WS.Cells(I, col_formula_DevOpscm).Value = "Application Requests"
                Else
                    WS.Cells(I, col_formula_DevOpscm).Value = "Application Issues"
                End If
            End If
            ' Assigned and pending tickets get AO set to 0 and AQ emptied after the checks above.
            ' The AO cell keeps any fill given there, and these rows cannot add to the
            ' resolution-miss count below.
            If (WS.Cells(I, col_formula_Status).Value = "Assigned") Or (WS.Cells(I, col_formula_Status).Value = "Pending") Then
                WS.Cells(I, col_formula_Status).Interior.Color = (Yellow)
                WS.Cells(I, col_formula_ResolutionMinutes).Value = 0
                WS.Cells(I, col_formula_ResolutionMissDetail).Value = String.Empty
            End If
            ' Response and resolution misses are counted from the "No" results in AG and AQ.
            If Not WS.Cells(I, col_formula_Responsetime).Value Is Nothing Then
                If WS.Cells(I, col_formula_Responsetime).Value = "No" Then
                    If Not WS.Rows(I).Interior.Color = 16776960.0 Then
                        _ResponseSLAMissCount = _ResponseSLAMissCount + 1
                    End If
                End If
            End If
            If Not WS.Cells(I, col_formula_ResolutionMissDetail).Value Is Nothing Then
                If WS.Cells(I, col_formula_ResolutionMissDetail).Value = "No" Then
                    If Not WS.Rows(I).Interior.Color = 16776960.0 Then
                        _ResolutionSLAMissCount = _ResolutionSLAMissCount + 1
                    End If
                End If
            End If
            I = I + 1
        Next
        ' Saving writes the changes into dst. Iscompleted is set only after Excel has quit, so the
        ' report and zip steps see the saved file.
        WB.Save()
        WB.Close()
        App.Quit()
        releaseObject(App)
        releaseObject(WB)
        releaseObject(WS)
        Iscompleted = True
    End Sub
    ''' <summary>
    ''' Releases a COM reference and forces a collection, whether or not the release succeeded; a
    ''' failed release is ignored. Setting obj to Nothing changes only this ByVal parameter, not the
    ''' caller's field.
    ''' </summary>
    Private Sub releaseObject(ByVal obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' The button does two jobs, chosen by its text. After a run the timer labels it "Get Report";
    ''' that click builds and shows the report, then relabels it "Close" so the next click closes
    ''' the form.
    ''' </summary>
    Private Sub CloseMeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseMeButton.Click
        If CloseMeButton.Text = "Close" Then
            Me.Close()
        Else

            ' Each sentence is added only for a nonzero counter, so with all counters at zero the
            ' report stays empty.
            If _AppsNameBlankCount > 0 Then
                Report = Report + "'Application' Name is blank for " + _AppsNameBlankCount.ToString + " tickets  . Pls. enter the correct application name for those tickets in attached xls. I have marked all those tickets with yellow color." + vbNewLine
            End If
            If _QuabetecAssignedTimeBlankCount > 0 Then
                Report = Report + "Quabetec Assigned Datetime  is balnk for " + _QuabetecAssignedTimeBlankCount.ToString + " tickets . I have marked those tickets with Yellow color" + vbNewLine
            End If

            If _WIPBalankcount > 0 Then
                Report = Report + "WIP is balnk for " + _WIPBalankcount.ToString + " tickets. I have marked those tickets with Yellow color. May I KNOW why so high tickets with no WIP" + vbNewLine
            End If
            If _EnvBlankCount > 0 Then
                Report = Report + "Env. Information  is missing for " + _EnvBlankCount.ToString + "tickets. Pls. enter the Env. info for those tickets in attached xls I have marked all those tickets cell with yellow color." + vbNewLine
            End If
            If _CaseTypeBlankCount > 0 Then
                Report = Report + "Case Type  is missing for" + _CaseTypeBlankCount.ToString + "  tickets. Pls. enter the info for those tickets in attached xls I have marked all those tickets cell with yellow color." + vbNewLine
            End If
            If _ResponseSLAMissCount > 0 Then
                Report = Report + "We have " + _ResponseSLAMissCount.ToString + " tickets where we have missed response SLA. Pls. confirm the reason for same." + vbNewLine
            End If
            If _ResolutionSLAMissCount > 0 Then
                Report = Report + "We have " + _ResolutionSLAMissCount.ToString + " ticket where we have missed Resolution SLA. Pls. confirm the reason for same." + vbNewLine
            End If
            If _FinishDateTimeCount > 0 Then
                Report = Report + "We have " + _FinishDateTimeCount.ToString + " tickets which are open in our queue, want to know the status of all." + vbNewLine
            End If
            If _CancelledTicketCont > 0 Then
                Report = Report + "This month we have " + _CancelledTicketCont.ToString + " cancelled tickets. What is the reason for so high cancel tickets."
            End If



            ReportRichTextBox.Dock = DockStyle.Fill
            ReportRichTextBox.Text = Report
            ReportRichTextBox.Visible = True
            ' The form is doubled in both directions to fit the report, and the mail controls
            ' appear only now.
            Me.Height = Me.Height * 2
            Me.Width = Me.Width * 2
            MailtoTextBox.Visible = True
            MailButton.Visible = True
            CloseMeButton.Text = "Close"
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If I < 3 Then
            Exit Sub
        End If
        ProgressBar1.Increment(I / 3)
        Label3.Text = "Processing : " + I.ToString + " Record ... Out of " + Convert.ToString(rownumber)
        If ProgressBar1.Value = ProgressBar1.Maximum Then
            ProgressBar1.Value = 0
        End If
        If Iscompleted Then
            Label3.Text = rownumber.ToString + " Records are processed"
            Label2.Text = "Completed in :" + DateDiff(DateInterval.Minute, StartTime, Now).ToString + "  Minutes"
            ProgressBar1.Value = ProgressBar1.Maximum
            Label3.Text = rownumber.ToString + " Records are processed...!!!"
            CloseMeButton.Text = "Get Report"
            CloseMeButton.Visible = True
            Label1.Visible = False
            Me.Cursor = Cursors.Arrow
            ' Clearing the flag and stopping the timer keep the finish steps from repeating on
            ' later ticks.
            Iscompleted = False
            Timer1.Stop()
            Timer1.Enabled = False
            ' By the time this runs, the worker has already set Iscompleted as its last step.
            threadobj.Abort()

        End If

    End Sub

    ''' <summary>
    ''' Mail is only tried when an address has been typed.
    ''' </summary>
    Private Sub MailButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MailButton.Click
        If MailtoTextBox.Text = String.Empty Then
            Exit Sub
        End If
        sendEMailThroughOUTLOOK()
    End Sub
    ''' <summary>
    ''' Builds an Outlook mail whose body is the report box text and attaches the zipped workbook.
    ''' It sets the subject from the file name and today's date, sends the mail to the one typed
    ''' address, and shows the full text of any error in a message box.
    ''' </summary>
    Public Sub sendEMailThroughOUTLOOK()
        Try
            Dim AttachLen As Integer
            Dim DispName As String
            Dim OutlookApp As New Outlook.Application()
            Dim MailItem As Outlook.MailItem = OutlookApp.CreateItem(Outlook.OlItemType.olMailItem)
            MailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
            MailItem.Body = ReportRichTextBox.Text
            DispName = "MyAttachment"
            AttachLen = MailItem.Body.Length + 1
            Dim Position As Integer = 1
            ' This is the zip, or the workbook if zipping failed. dst stays the workbook.
            Dim Zipped As String = ZipFiles()
            Dim Attachment As Outlook.Attachment = MailItem.Attachments.Add(Zipped, Position, AttachLen, DispName)
            ' E.g. a file named export.xlsx is sent with the subject "export : " followed by
            ' today's date as day/month/year.
            MailItem.Subject = Subject + " : " + Now.Date.ToString("dd/MM/yyyy")
            Dim Recipients As Outlook.Recipients = MailItem.Recipients
            Dim Recipient As Outlook.Recipient = Recipients.Add(MailtoTextBox.Text)
            ' Resolve matches the typed address against Outlook's address book before sending.
            Recipient.Resolve()
            MailItem.Send()
            Recipient = Nothing
            Recipients = Nothing
            MailItem = Nothing
            OutlookApp = Nothing
            MessageBox.Show("Mail sent sucessfully !!!", "Sucess", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub
#Region "Zipping it"
    ''' <summary>
    ''' This writes a zip next to the workbook, named as the workbook with .zip in place of .xls,
    ''' and replaces any older zip. The packaging API also adds a [Content_Types].xml entry next to
    ''' the workbook.
    ''' </summary>
    Private Function ZipFiles() As String
        ' Starts as Nothing so the error path can tell whether the package was opened.
        Dim target As System.IO.Packaging.Package = Nothing
        Try
            If IO.File.Exists(IO.Path.ChangeExtension(dst, ".zip")) Then
                IO.File.Delete(IO.Path.ChangeExtension(dst, ".zip"))
            End If


            target = System.IO.Packaging.Package.Open(IO.Path.ChangeExtension(dst, ".zip"), IO.FileMode.Create)
            ' The whole workbook is read into memory before being written into the package.
            Dim filebyte As Byte() = IO.File.ReadAllBytes(dst)
            ' For export_updated.xls the part URI becomes /export_updated.xls, the entry name
            ' inside the zip.
            Dim uriFile As Uri = System.IO.Packaging.PackUriHelper.CreatePartUri(New Uri(IO.Path.GetFileName(dst), UriKind.Relative))
            ' The part is stored with maximum compression and labelled with the zip media type.
            Dim zippart As System.IO.Packaging.PackagePart = target.CreatePart(uriFile, System.Net.Mime.MediaTypeNames.Application.Zip, System.IO.Packaging.CompressionOption.Maximum)

            zippart.GetStream().Write(filebyte, 0, filebyte.Length)


            ' Closing writes the package out to disk before its path is returned.
            target.Close()
            Return IO.Path.ChangeExtension(dst, ".zip")

        Catch ex As Exception
            ' On failure the workbook path comes back instead, so the mail still goes out with the
            ' unzipped file attached. An opened package is closed so the zip is not left locked.
            If target IsNot Nothing Then
                target.Close()
            End If
            Return dst

        End Try
    End Function
#End Region
End Class
