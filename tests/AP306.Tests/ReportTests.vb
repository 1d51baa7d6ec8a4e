''' <summary>The reports of the main window, from its buttons, on the rows of Data.</summary>
Public Class ReportTests
    Public Sub New()
        Data.Load()
    End Sub

    Private Shared Function Report(action As Action(Of fmAP306), Optional answer As Func(Of Form, Boolean) = Nothing) As Seen
        ' Each report test uses the 1st to the 3rd; Last takes the report window, which opens
        ' after any pickers or questions the test answered.
        Return Run("2026/11/01", "2026/11/03", action, answer).Last()
    End Function

    <Fact>
    Public Sub CashierReportA_RowADayAndTotals()
        Dim r = Report(Sub(f) Click(f.cmdPrint))
        Assert.Equal("frmPrint", r.Form)
        ' For the 1st: 6 customers, 2 checks, 1700 / 6 = 283 average, the -80 expense, C002's
        ' 1,000 card payment, and 550 + 1,220 = 1,770.
        Assert.Equal({"01(日)", "6", "2", "283", "850", "-80", "1,000", "0", "0", "0", "0", "1,770"}, r.Row("01(").Take(12))
        ' The 2nd has no sales yet still gets a row, with zero customers and checks.
        Assert.Equal({"0", "0"}, r.Row("02(").Skip(1).Take(2))
        ' Totals add the 3rd: 9 customers, 3 checks, 2600 / 9 = 288.9 shown as 289, C004's 500,
        ' and 1,770 + 940 = 2,710.
        Assert.Equal({"合計:", "9", "3", "289", "850", "-80", "1,000", "500", "0", "0", "440", "2,710"}, r.Row("合計").Take(12))
    End Sub

    <Fact>
    Public Sub RevenueReportB_DaysTotalsAndPayments()
        Dim r = Report(Sub(f) Click(f.cmdPrint1))
        ' Order total 1,700 + 900 and service 50 + 120 + 90.
        Assert.Equal({"2,600", "260"}, r.Row("合計").Skip(1).Take(2))
        Assert.Equal("3,010", r.Row("合計")(13))
        ' One check per payment type: the 1,000 card payment of C002, and C004 of type 5 with its
        ' check amount 940.
        Assert.Equal({"信用卡", "1", "1,000"}, r.Row("信用卡").Take(3))
        Assert.Equal({"外送", "1", "940"}, r.Row("外送").Take(3))
        Assert.True(r.Pages >= 2)
        ' an IC deduction counts only as a stored-value deduction, not also as a markdown
        Dim ic = Run("2026/09/01", "2026/09/01", Sub(f) Click(f.cmdPrint1)).Last()
        ' In this report the row for the 1st is labelled "1(", unlike "01(" in report A.
        Assert.Equal({"0", "100"}, {ic.Row("1(")(5), ic.Row("1(")(10)})
    End Sub

    <Fact>
    Public Sub ItemReportS_AllItemsOrPickedTypes()
        ' One 珍奶 production row on the 2nd: stocked 10, off the shelf 4, sold 6 for 600; PRODI
        ' records 1 with PriceType 4.
        Exec("DELETE FROM PRODRPT", "INSERT INTO PRODRPT (ProdDate, ItemName, Price, Qty, ODQty, SaleQty, SaleAmt) VALUES ('2026/11/02', '珍奶', 100, 10, 4, 6, 600)",
             "DELETE FROM PRODI", "INSERT INTO PRODI (OPDate, ItemName, Qty, PriceType) VALUES ('2026/11/02', '珍奶', 1, '4')")
        Dim all = Report(Sub(f)
                             f.chkPrintByType.Checked = False
                             Click(f.cmdPrint_S)
                         End Sub)
        ' With type picking off, all three menu items appear.
        Assert.Equal(3, all.Rows.Where(Function(x) x(0) = "宮保雞丁" OrElse x(0) = "珍奶" OrElse x(0) = "小籠包").Count())
        Assert.Equal("600", all.Row("珍奶")(18))
        ' 40% is ODQty 4 over Qty 10, while column 18 holds the sales amount 600.
        Assert.Equal("40%", all.Row("珍奶")(16))
        ' gvCustApp is global, so it is set to SP only inside Try, then reset in Finally with the
        ' production rows cleared.
        bmBK3.gvCustApp = "SP"
        Try
            ' SP rates only what was taken off the shelf: (4 - 1 bad) / 10
            Dim sp = Report(Sub(f) Click(f.cmdPrint_S))
            Assert.Equal("30%", sp.Row("珍奶")(16))
        Finally
            bmBK3.gvCustApp = ""
            Exec("DELETE FROM PRODRPT", "DELETE FROM PRODI")
        End Try
        Dim picked = Report(Sub(f)
                                f.chkPrintByType.Checked = True
                                Click(f.cmdPrint_S)
                            End Sub,
                            Function(frm)
                                If TypeOf frm IsNot frmSelect Then Return False
                                ' one type fits below the header: the wheel scrolls to the last one, which the click picks
                                Dim grid = CType(frm, frmSelect).fgList
                                ' The window is sized so the grid's client area holds the header
                                ' plus one data row.
                                frm.ClientSize = New Drawing.Size(520, frm.ClientSize.Height - grid.ClientSize.Height + grid.RowHeight(0) * 2)
                                grid.Refresh()
                                For Each lsEvent In {"OnMouseWheel", "OnMouseDown"}
                                    ' Both calls get the same arguments: delta -120 scrolls down
                                    ' one notch, and y = 5 + header height falls on the first data
                                    ' row in view, which after scrolling is type 3.
                                    GetType(Control).GetMethod(lsEvent, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5 + grid.RowHeight(0), -120)})
                                Next
                                ' OK confirms the pick, so only 小籠包, the item of type 3, is
                                ' printed.
                                frm.DialogResult = DialogResult.OK
                                Return True
                            End Function)
        Assert.Contains(picked.Rows, Function(x) x(0) = "小籠包")
        Assert.DoesNotContain(picked.Rows, Function(x) x(0) = "宮保雞丁" OrElse x(0) = "珍奶")
    End Sub

    <Fact>
    Public Sub MonthReportH_TotalsRefusalAndMonthCopies()
        Dim r = Report(Sub(f) Click(f.cmdPrintH))
        ' 2,790 equals the check totals 1,770 + 940 plus the 80 expense on C002, a check that is
        ' not deleted.
        Assert.Equal({"總合計", "2,790", "9"}, r.Row("總合計").Take(3))
        ' a deleted check's expense is not added back: 600 taken
        Assert.Equal("600", Run("2026/09/01", "2026/09/01", Sub(f) Click(f.cmdPrintH)).Last().Row("總合計")(1))
        ' With the start after the end, only the refusal message opens.
        Dim refused = Run("2026/11/03", "2026/11/01", Sub(f) Click(f.cmdPrintH))
        Assert.Equal("結束日期比開始日期大, 請檢查", refused.Single().Text)
        ' The HTML copies depend on the current month, so the dates are built from today.
        Dim first = New Date(Now.Year, Now.Month, 1)
        ' Deleted first so the assert below sees a file written by this run.
        IO.File.Delete(IO.Path.Combine(App.Path, "ME.html"))
        Run(Format(first, "yyyy/MM/dd"), Format(first, "yyyy/MM/dd"), Sub(f) Click(f.cmdPrintH))
        ' ME.html in the program folder is written for the current month and declares UTF-8.
        Assert.Contains("<meta charset=""utf-8"">", IO.File.ReadAllText(IO.Path.Combine(App.Path, "ME.html")))
        ' last month (also over the year end) writes ML.html; this month of another year no ME.html
        IO.File.Delete(IO.Path.Combine(App.Path, "ML.html"))
        ' The previous month, which in January is December of the year before.
        Run(Format(first.AddMonths(-1), "yyyy/MM/dd"), Format(first.AddMonths(-1), "yyyy/MM/dd"), Sub(f) Click(f.cmdPrintH))
        Assert.True(IO.File.Exists(IO.Path.Combine(App.Path, "ML.html")))
        IO.File.Delete(IO.Path.Combine(App.Path, "ME.html"))
        Run(Format(first.AddYears(-1), "yyyy/MM/dd"), Format(first.AddYears(-1), "yyyy/MM/dd"), Sub(f) Click(f.cmdPrintH))
        ' The same month a year earlier must not bring back the ME.html deleted just before.
        Assert.False(IO.File.Exists(IO.Path.Combine(App.Path, "ME.html")))
    End Sub

    <Fact>
    Public Sub MonthAndYearHtml_WrittenToWorkFolder()
        OnUI(Function()
                 ' Called directly; the bare file names end up under WorkDir, where the asserts
                 ' read them.
                 Main.GenMonthHtml("2026/11/01", "2026/11/03", "Month.html")
                 Main.GenYearHtml("2026/10/01", "2026/11/30", "Year.html")
                 Return 0
             End Function)
        Dim month = IO.File.ReadAllText(IO.Path.Combine(WorkDir, "Month.html"))
        ' The same 2,790 as report H's grand total over these dates.
        Assert.Contains("<TD>2,790</TD>", month)
        Dim year = IO.File.ReadAllText(IO.Path.Combine(WorkDir, "Year.html"))
        ' 2,600, November's order amount 1,700 + 900, appears as a cell of the table.
        Assert.Contains("<TD>2,600</TD>", year)
    End Sub

    <Fact>
    Public Sub DepartmentReportJ_TotalsAndRatios()
        Dim r = Report(Sub(f) Click(f.cmdPrintJ))
        ' The header row holding 服務費 ends in a 合計 column.
        Assert.Equal("合計", r.Rows.First(Function(x) x.Contains("服務費")).Last(Function(c) c <> ""))
        ' By department over the range: 熱炒 500 + 500, 飲料 300 + 300, 點心 400 + 600 (小菜 at 0), then
        ' service 260, for a sum of 2,860.
        Assert.Equal({"合計", "9", "1,000", "600", "1,000", "260", "2,860"}, r.Row("合計").Take(7))
        ' Each share is taken over 2,860: 1,000 gives 35%, 600 gives 21% and 260 gives 9.1%.
        Assert.Equal({"35%", "21%", "35%", "9.1%", "100%"}, r.Row("比率").Skip(2).Take(5))
        ' another calendar format; free items at their price: day 3 has 3 customers and 點心 600 + 30
        Dim lsCalendar = gCalendar
        ' The calendar format is a global and the free-amount flag a saved setting; both are
        ' restored in Finally.
        gCalendar = "yyyy-MM-dd"
        SaveSetting("AP7", "AP301", "chkFreeAmt2", "Y")
        Try
            Dim free = Report(Sub(f) Click(f.cmdPrintJ))
            ' The empty cell is 熱炒 on a day with no such sale, printed blank rather than 0.
            Assert.Equal({"3", "3", "", "300", "630"}, free.Rows.First(Function(x) x(0) = "3").Take(5))
        Finally
            gCalendar = lsCalendar
            SaveSetting("AP7", "AP301", "chkFreeAmt2", "")
        End Try
    End Sub

    <Fact>
    Public Sub DepartmentReportU_DaysAndShares()
        Dim r = Report(Sub(f) Click(f.cmdPrint_U))
        ' Columns 飲料, 熱炒, 點心 and other hold 600, 1000, 1000 and 0; then 2,600 gross, 250 off and
        ' 2,600 - 250 = 2,350 net.
        Assert.Equal({"合計", "600", "1000", "1000", "0", "2600", "250", "2350"}, r.Row("合計").Take(8))
        ' For the 1st: 飲料 300, 熱炒 500 + 500 and 點心 400.
        Assert.Equal({"01(日)", "300", "1000", "400"}, r.Row("01(").Take(4))
        ' 26 departments make 33 columns: three pages of 16, the last with the net revenue
        Exec("INSERT INTO xxCODE (CodeType, Code, Dscp, Remark) VALUES " & String.Join(", ", Enumerable.Range(1, 23).Select(Function(i) $"('KPTYPE', 'X{i:00}', 'D{i}', 'C')")))
        Try
            Assert.Equal(3, Run("2026/09/01", "2026/09/01", Sub(f) Click(f.cmdPrint_U)).Last().Pages)
        Finally
            Exec("DELETE FROM xxCODE WHERE CodeType = 'KPTYPE' AND Code LIKE 'X%'")
        End Try
        ' the discount (100) is shared over 熱炒 (500) and other departments (200)
        Dim other = Run("2026/09/01", "2026/09/01", Sub(f) Click(f.cmdPrint_U)).Last()
        ' 100 × 500 / 700 = 71.4 taken from 熱炒 leaves 429, and 100 × 200 / 700 = 28.6 from the
        ' rest leaves 171; 飲料 and 點心 stay 0.
        Assert.Equal({"0", "429", "0", "171"}, other.Row("部門業績").Skip(1).Take(4))
    End Sub

    <Fact>
    Public Sub TimeSlotReportK_AllOrPickedDepartmentAndRangeLimit()
        Dim all = Report(Sub(f) Click(f.cmdPrintK))
        ' One section per department, each headed by its name and code, such as 熱炒(K1).
        Assert.Equal(3, all.Rows.Where(Function(x) x(0).EndsWith(")") AndAlso x(0).Contains("(K")).Count())
        ' In the 飲料 section, the 晚餐 slot (17:00 to 21:00) holds C002's 300 at 18:30 and C004's 300
        ' at 19:00.
        Assert.Equal("600", all.Rows.SkipWhile(Function(x) x(0) <> "飲料(K2)").First(Function(x) x(0) = "晚餐")(4))
        Assert.Equal({"1", "2", "3"}, all.Row("飲料(K2)").Skip(1).Take(3))
        Dim combo As frmCombo = Nothing
        Dim one = Report(Sub(f) Click(f.cmdPrintK),
                         Function(frm)
                             ' A confirmation is answered Yes. The code picker gets K1 by moving
                             ' to its row, pressing the mouse over that row and clicking the grid.
                             If TypeOf frm Is frmSure Then frm.DialogResult = DialogResult.Yes : Return True
                             If TypeOf frm IsNot frmCombo Then Return False
                             combo = CType(frm, frmCombo)
                             Dim grid = combo.fgCode
                             ' FindRow searches column 0 for K1, starting at row 1 below the
                             ' header.
                             grid.Row = grid.FindRow("K1", 1, 0)
                             GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5 + grid.RowHeight(0) * grid.Row, 0)})
                             Click(grid)
                             Return True
                         End Function)
        ' Only the picked department is printed.
        Assert.Equal({"熱炒(K1)"}, one.Rows.Where(Function(x) x(0).Contains("(K")).Select(Function(x) x(0)))
        ' a cancelled PickF1 leaves the picker's description column shown for the next pick
        Run("2026/11/01", "2026/11/03", Sub(f) combo.PickF1(""))
        Assert.False(OnUI(Function() combo.fgCode.ColHidden(1)))
        ' This range is refused: a message opens and no preview follows.
        Dim refused = Run("2026/10/01", "2026/11/03", Sub(f) Click(f.cmdPrintK))
        Assert.Contains("frmMsg", refused.Select(Function(s) s.Form))
        Assert.DoesNotContain("frmVSPBlank", refused.Select(Function(s) s.Form))
    End Sub

    <Fact>
    Public Sub AreaReportM_AreasTotalsAndRefusals()
        Dim r = Report(Sub(f) Click(f.cmdPrint_M))
        ' Grand total: 9 customers, order 2,600 and service 260 over both areas.
        Assert.Equal({"總合計", "3", "9", "2,600", "260", "100", "150", "2,610"}, r.Row("總合計").Take(8))
        ' Two area sections: C001 and C004 at A1 in area 1, and C002 at B1 in area 2.
        Assert.Equal(2, r.Rows.Where(Function(x) x(0).StartsWith("區別")).Count())
        ' Both are refused with a single message: the end before the start, and a two-month range.
        For Each range In {({"2026/11/03", "2026/11/01"}), ({"2026/10/01", "2026/11/30"})}
            Dim refused = Run(range(0), range(1), Sub(f) Click(f.cmdPrint_M))
            Assert.Equal("frmMsg", refused.Single().Form)
        Next
        ' a check with no table on the second day: the 其它 area, its header, the day and the subtotal
        Dim other = Run("2026/08/31", "2026/09/01", Sub(f) Click(f.cmdPrint_M)).Last().Rows.SkipWhile(Function(x) x(0) <> "區別:其它").ToList()
        Assert.Equal({"區別:其它", "日期", "09/01", "合計"}, other.Take(4).Select(Function(x) x(0)))
        ' One check, 2 customers and order 700, those of C901 alone, so the deleted C902 on that
        ' day is not counted.
        Assert.Equal({"1", "2", "700"}, other(2).Skip(1).Take(3))
    End Sub

    <Fact>
    Public Sub DiscountReport_ByDayUserReasonAndItem()
        Dim r = Report(Sub(f) Click(f.cmdPrintDiscountT))
        ' 100 of the range's 150 in discounts (C002 100, C004 50) is 66.7%.
        Assert.Equal({"11/01(日)", "1", "100", "66.7%"}, r.Row("11/01").Take(4))
        ' By user: U2 gave the one discount of 100.
        Assert.Equal({"U2", "1", "100"}, r.Row("U2").Take(3))
        ' The item section lists C002's 折扣 line, quantity 1, with the amount shown as 100.
        Assert.Equal({"折扣", "2026/11/01", "C002", "1", "100"}, r.Rows.Last(Function(x) x(0) = "折扣").Take(5))
        Dim refused = Run("2026/11/03", "2026/11/01", Sub(f) Click(f.cmdPrintDiscountT))
        Assert.Equal("frmMsg", refused.Single().Form)
    End Sub

    <Fact>
    Public Sub ICCardReports_TransactionsCardsAndBalances()
        Dim ic = Report(Sub(f) Click(f.cmdPrintIC))
        ' Top-ups of 1,000 and 500 on the 1st and 2nd; the October top-up of V03 is outside the
        ' range.
        Assert.Equal({"儲值", "1500"}, ic.Row("儲值").Take(2))
        Assert.DoesNotContain(ic.Rows, Function(x) x(0) = "V03")
        Dim cards = Report(Sub(f) Click(f.cmdICCard))
        ' First subtotal, for V01: points 10 + 3 and amount 1,000 - 300.
        Assert.Equal({"小計", "", "13", "700"}, cards.Rows.First(Function(x) x(0) = "小計").Take(4))
        Dim balance = Report(Sub(f) Click(f.cmdPrintICBalance))
        ' The last transaction date in yy-MM-dd form and its amount.
        Assert.Equal({"V01", "26-11-03", "-300"}, balance.Row("V01").Take(3))
        ' The balance list keeps V03 even though its only transaction falls before the range.
        Assert.Contains(balance.Rows, Function(x) x(0) = "V03")
        Assert.Equal("IC卡交易總計:200", balance.Rows.Last()(0))
    End Sub
End Class
