''' <summary>The start, the date range controls, the main window's labels and the preview windows.</summary>
Public Class WindowTests
    ''' <summary>
    ''' xUnit builds a new instance for every test, so Data.Load runs again before each one.
    ''' </summary>
    Public Sub New()
        Data.Load()
    End Sub

    <Fact>
    Public Sub Start_RangeThisMonthDepartmentsAndRightCheck()
        Dim f = OnUI(Function() New fmAP306())
        ' The begin box defaults to day 1 of the current month and the end box to today, both as
        ' yyyy/MM/dd; on 2026/11/17 they would read 2026/11/01 and 2026/11/17.
        Assert.Equal(Format(New Date(Now.Year, Now.Month, 1), "yyyy/MM/dd"), f.txtDateB.Text)
        Assert.Equal(Format(Today, "yyyy/MM/dd"), f.txtDateE.Text)
        ' Row 0 of each grid is skipped as a header, so rows 1 to Rows-1 are read from column 0;
        ' the order K1, K3, K2 is expected as it stands, not sorted.
        Assert.Equal({"K1", "K3", "K2"}, Enumerable.Range(1, f.fgKPtype.Rows - 1).Select(Function(r) CStr(f.fgKPtype(r, 0))))
        Assert.Equal({"1", "2"}, Enumerable.Range(1, f.fgShift.Rows - 1).Select(Function(r) CStr(f.fgShift(r, 0))))
        Assert.Contains("Init OK", IO.File.ReadAllText(gLOGFile))
        Dim lsMsg As String = ""
        ' gGrpID is shared by every test, so it is saved here and put back right after the call.
        Dim lsGrp = gGrpID
        gGrpID = "GUEST"
        ' lsMsg is read after the call, so SetRight fills it through the parameter; for GUEST the
        ' call returns False and the message names the group.
        Assert.False(OnUI(Function() SetRight("AP306", lsMsg, Nothing)))
        gGrpID = lsGrp
        Assert.Contains("GUEST", lsMsg)
    End Sub

    <Fact>
    Public Sub MonthButtons_StepWholeMonthsOverYearEnd()
        Dim range = Function() OnUI(Function() Main.txtDateB.Text & "-" & Main.txtDateE.Text)
        ' cmdRight moves to the whole next month, whatever days were picked: 2026/12/05 to
        ' 2026/12/09 becomes all of January 2027 across the year end, and January then gives
        ' February ending on the 28th.
        Run("2026/12/05", "2026/12/09", Sub(f) Click(f.cmdRight))
        Assert.Equal("2027/01/01-2027/01/31", range())
        Run("2027/01/01", "2027/01/31", Sub(f) Click(f.cmdRight))
        Assert.Equal("2027/02/01-2027/02/28", range())
        ' cmdLeft works from the begin date's month, so any January range gives all of December
        ' 2026.
        Run("2027/01/20", "2027/01/31", Sub(f) Click(f.cmdLeft))
        Assert.Equal("2026/12/01-2026/12/31", range())
    End Sub

    <Fact>
    Public Sub DatePicker_PickedDayOrCancel()
        ' Given a day label, pick returns a handler that searches the whole form for pnCalendar,
        ' clicks the button captioned with that day and returns True, or returns False if no such
        ' button exists.
        Dim pick = Function(day As String) Function(frm As Form)
                                                   Dim b = frm.Controls.Find("pnCalendar", True)(0).Controls.OfType(Of Button).FirstOrDefault(Function(x) x.Text = day)
                                                   If b Is Nothing Then Return False
                                                   Click(b)
                                                   Return True
                                               End Function
        ' OnDoubleClick is protected, so reflection calls it to raise DoubleClick without mouse
        ' input.
        Dim dblClick = GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Run("2026/11/01", "2026/11/03", Sub(f) dblClick.Invoke(f.txtDateE, {EventArgs.Empty}), pick("15"))
        Dim lsDate = OnUI(Function() Main.txtDateE.Text)
        ' Only the day is fixed, because the year and month come from whatever month the calendar
        ' shows.
        Assert.Matches("^\d{4}/\d{2}/15$", lsDate)
        ' No handler is given here, so no day is picked and the begin date is expected to stay
        ' unchanged.
        Run("2026/11/01", "2026/11/03", Sub(f) dblClick.Invoke(f.txtDateB, {EventArgs.Empty}))
        Assert.Equal("2026/11/01", OnUI(Function() Main.txtDateB.Text))
    End Sub

    <Fact>
    Public Sub Labels_LogFileAndMonths()
        Dim dblClick = GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim lsErr = gERRFile
        ' The expected message carries the full path, so missing.err must not exist in WorkDir.
        gERRFile = IO.Path.Combine(WorkDir, "missing.err")
        Run("2026/11/01", "2026/11/03", Sub(f) dblClick.Invoke(f.lblMode, {EventArgs.Empty}))
        gERRFile = lsErr
        Assert.Equal("沒找到檔案:" & IO.Path.Combine(WorkDir, "missing.err"), OnUI(Function() Main.lblMsg.Text))
        ' with no desktop, xdg-open hands the file to $BROWSER
        Dim lsCopy = IO.Path.Combine(WorkDir, "opened.log")
        Environment.SetEnvironmentVariable("BROWSER", "cp %s " & lsCopy)
        Run("2026/11/01", "2026/11/03", Sub(f) dblClick.Invoke(f.lblDate, {EventArgs.Empty}))
        ' The opener runs in another process, so this polls up to 50 times at 100 ms, about 5
        ' seconds, before the copy is read.
        For i = 1 To 50
            If IO.File.Exists(lsCopy) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains("Init OK", IO.File.ReadAllText(lsCopy))
        ' With a range from October 5 to November 3, the first text is "10" and the second is
        ' compared with the current month rather than with 11.
        Dim months = Run("2026/10/05", "2026/11/03", Sub(f) Click(f.lblTitle))
        Assert.Equal({"10", CStr(Now.Month)}, months.Select(Function(s) s.Text))
    End Sub

    <Fact>
    Public Sub Preview_PagesMoveAndStopAtEnds()
        Dim pages As New List(Of Integer)
        Run("2026/11/01", "2026/11/03", Sub(f) Click(f.cmdPrint1),
            Function(frm)
                Dim p = CType(frm, frmPrint)
                ' On a two-page preview, Next on page 2 stays on 2 and Previous on page 1 stays on
                ' 1, which shows both ends stop.
                For Each b In {p.cmdLast, p.cmdNext, p.cmdPrevious, p.cmdFirst, p.cmdPrevious}
                    Click(b)
                    pages.Add(p.vsp.PreviewPage)
                Next
                Return False
            End Function)
        Assert.Equal({2, 2, 1, 1, 1}, pages)
    End Sub

    <Fact>
    Public Sub Preview_UploadCopiesUtf8Report()
        Dim lsFile = IO.Path.Combine(App.Path, "Upload", "折扣統計表.html")
        ' The file is deleted first, so the read below proves this run wrote it.
        IO.File.Delete(lsFile)
        Dim seen = Run("2026/11/01", "2026/11/03", Sub(f) Click(f.cmdPrintDiscountT),
                       Function(frm)
                           If TypeOf frm IsNot frmVSPBlank Then Return False
                           ' fvHeader is set before the upload, and the file name expected below
                           ' matches it.
                           CType(frm, frmVSPBlank).fvHeader = "折扣統計表"
                           Click(CType(frm, frmVSPBlank).cmdUpload)
                           Return False
                       End Function)
        Dim lsHtml = IO.File.ReadAllText(lsFile)
        Assert.Contains("<HEAD>" & Environment.NewLine & "<meta charset='utf-8'>", lsHtml)
        Assert.Contains("<TD>U2</TD>", lsHtml)
        ' Decoding first lets 金額 match whether it was written raw or as entities; the next line
        ' rules out a semicolon following it.
        Assert.Contains("<TD>金額</TD>", Net.WebUtility.HtmlDecode(lsHtml))
        Assert.DoesNotContain("金額;", Net.WebUtility.HtmlDecode(lsHtml))
        Assert.Equal("已轉出折扣統計表.html", seen.Last().Text)
        ' with no export to convert the upload says so and leaves Report.html closed
        Dim lsReport = IO.Path.Combine(WorkDir, "Report.html")
        Dim locked As Boolean
        Dim failed = Run("2026/11/01", "2026/11/03", Sub(f) Click(f.cmdPrint),
                         Function(frm)
                             If TypeOf frm IsNot frmPrint Then Return False
                             ' Deleting ReportUp.html removes the export, which gives the failing
                             ' case.
                             IO.File.Delete(IO.Path.Combine(WorkDir, "ReportUp.html"))
                             Click(CType(frm, frmPrint).cmdUpload)
                             Try
                                 ' FileShare.None makes Open throw IOException while any handle on
                                 ' Report.html is still open.
                                 IO.File.Open(lsReport, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
                             Catch ex As IO.IOException
                                 locked = True
                             End Try
                             Return False
                         End Function)
        Assert.Equal("檔案轉換作業失敗", failed.Last().Text)
        Assert.False(locked)
    End Sub

    ''' <summary>
    ''' Flattens the control tree depth first, each control before its children, so the nested
    ''' controls of a dialog can be searched.
    ''' </summary>
    Private Shared Function All(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(All(x)))
    End Function

    <Fact>
    Public Sub Preview_SaveCsvWritesReportRows()
        Dim lsFile = IO.Path.Combine(WorkDir, "a.csv")
        Run("2026/11/01", "2026/11/03", Sub(f) Click(f.cmdPrint),
            Function(frm)
                If TypeOf frm Is frmPrint Then
                    Click(CType(frm, frmPrint).cmdSaveCSV)
                    Return False
                End If
                ' Until a combo box ending in .csv appears, the handler returns False; on frmPrint
                ' it clicks cmdSaveCSV to open that dialog.
                Dim box = All(frm).OfType(Of ComboBox).FirstOrDefault(Function(c) c.Text.EndsWith(".csv"))
                If box Is Nothing Then Return False
                box.Text = lsFile
                ' The ampersand marks a mnemonic in a caption, so "&Save" still matches.
                Click(All(frm).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Save"))
                Return True
            End Function)
        Dim lines = IO.File.ReadAllLines(lsFile)
        Assert.Equal("POS收銀月報表,,,,,,,,,,,,,,,", lines(0))
        ' Amounts with thousands separators are quoted so their commas don't split fields;
        ' StartsWith leaves room for more columns.
        Assert.StartsWith("合計:,9,3,289,850,-80,""1,000"",500,0,0,440,""2,710""", lines.Last())
    End Sub
End Class
