' Builds and previews revenue monthly report (B) for the date range in txtDateB and txtDateE. The
' click handler first rebuilds the grid fgMReport with one row per calendar day plus a total row,
' then calls QryMReport1 with the same range. It then prints every visible grid cell into a
' landscape VSPrinter document owned by a frmPrint instance. A second page adds three-column
' summary tables that are queried straight from ORDERI, OCHECK and XXCode. Each printed row goes
' both to vsp.AddTable and to loPrt.AddFGLine, and the print form is disposed on both the success
' and the error path.
Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form

    Private Sub cmdPrint1_Click(ByVal sender As System.Object,
            ByVal e As System.EventArgs) Handles cmdPrint1.Click

        ' Any runtime error jumps to ErrProc, which reports it and then falls into EXIT_Print. If
        ' the failure happens before loPrt is created, loPrt is Nothing, and the On Error Resume
        ' Next there lets the Dispose call fail silently.
        On Error GoTo ErrProc
        Dim loPrt As frmPrint
        Dim lcMsg As String = ""
        Dim lcWeekDay As String = ""
        Dim liCntI As Integer

        ' Resetting Rows to 1 keeps only the header row, so each print starts from an empty grid
        ' rather than appending to the previous run.
        fgMReport.Cols = 17
        fgMReport.Rows = 1

        ' The status text is set before validation, so it stays on screen if either check below
        ' exits early.
        lcMsg = _T("列印中......", "")
        lblMsg.Text = lcMsg

        If Trim(txtDateB.Text) = "" Or Trim(txtDateE.Text) = "" Then
            lcMsg = _T("起始和結束日期都要設定", "")

            frmMsg.ShowMsg(lcMsg, "", False)
            Exit Sub
        End If

        Dim lcDateB As String = txtDateB.Text
        Dim lcDateE As String = txtDateE.Text
        Dim lcDate As Date

        ' This compares the raw text, not dates, so it only reflects date order when both boxes
        ' use the same fixed-width, year-first format.
        If lcDateB > lcDateE Then
            lcMsg = _T("日期設定錯誤", "")

            frmMsg.ShowMsg(lcMsg, "", False)
            Exit Sub
        End If

        ' The loop adds one row per day, inclusive of both ends, so a three-day range yields grid
        ' rows 1 to 3 and then the total row 4. The label is the day of month followed by the
        ' weekday in parentheses.
        lcDate = CVDate(lcDateB)
        While lcDate <= CDate(lcDateE)
            lcWeekDay = CWeekDay(lcDate)
            fgMReport.AddItem(DateAndTime.Day(lcDate) & "(" & lcWeekDay & ")")
            ' Rows - 1 is the index of the row AddItem just appended. The actual Date is stored
            ' with it so later code can find a row by day.
            fgMReport.RowData(fgMReport.Rows - 1) = lcDate
            lcDate = DateAdd(DateInterval.Day, 1, lcDate)
        End While

        ' The total row is added last, so it is also the last row the print loop below writes.
        fgMReport.AddItem(_T("合計", ""))

        ' This is called only after the day rows and total row exist, and the grid is printed
        ' right after it returns.
        QryMReport1(lcDateB, lcDateE)

        loPrt = New frmPrint

        Dim lcHeader As Object
        Dim I, J, K, liRow As Object

        ' Only the start day is tested. Any range beginning on the 1st gets the year/month title,
        ' even if it ends mid-month. Other ranges get both ends as yyyyMMdd.
        If DateAndTime.Day(CDate(lcDateB)) = 1 Then
            lcHeader = _T("營收月報表(B)_", "") & Year(CDate(lcDateB)) & _T("年", "") & Month(CDate(lcDateB)) & _T("月份", "")
        Else
            lcHeader = _T("營收月報表(B)", "") & FormatFS(txtDateB.Text, "yyyyMMdd") & "-" & FormatFS(lcDateE, "yyyyMMdd")
        End If

        loPrt.fvHeader = lcHeader
        loPrt.fvProgID = "BK0306(B)"
        ' The same title is the first FG line, ahead of the table header.
        loPrt.ResetPage(20)
        loPrt.AddFGLine(lcHeader)

        With loPrt.vsp
            ' The store id and title form the document name, so two runs with the same range
            ' produce the same name.
            .DocName = gStoreID & "_" & lcHeader & ".pdf"
            .MarginBottom = 800
            .FontName = "Tahoma"
            ' Every row string below depends on this separator: "#" splits cells and ";" ends a
            ' row.
            .TableSep = "#;"
            .Orientation = VSPrinter8Lib.OrientationSettings.orLandscape

            .MarginTop = 1200
            .MarginBottom = 600
            .LineSpacing = 100

            .StartDoc()

            .FontBold = False

            ' The title is cleared and then printed as an empty right-aligned paragraph, which
            ' leaves a blank line above the table.
            lcHeader = ""

            With loPrt
                .vsp.FontSize = 8
                .vsp.LineSpacing = 100
                .vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taRightMiddle
                .vsp.Paragraph = lcHeader
                .vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
            End With

            ' The checkbox only chooses between two column-width layouts. The grid contents and
            ' the header text in J are the same either way.
            If chkHideItemFree_B.Checked Then
                I = "<800#>950#>900#>800#>1150#>950#>1000#>1150#>900#>1000#>1100#>1100#>900#>1200#>1;"
            Else
                I = "<750#>900#>900#>800#>1100#>800#>800#>1100#>900#>1000#>1100#>1100#>900#>1150#>800#>700#>700;"
            End If

            J = _T("日期#點單金額#服務費(+)#" &
                   "調整(+)#" &
                   "營收總額#" &
                   "折價(-)#" &
                   "折扣(-)#" &
                   "營收淨額#" &
                   "溢收(+)#" &
                   "扣抵(-)#" &
                   "儲值抵扣(-)#" &
                   "預收代收(+)#" &
                   "支出(-)#" &
                   "POS收款金額#" &
                   "單項招待#" &
                   "客/單數#" &
                   "客單價;", "")

            .AddTable(I, "", J, "", Color.Yellow, True)
            loPrt.AddFGLine(J)

            ' Borders are switched on after the header row is added, so only the data rows get the
            ' full grid lines.
            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbAll

            ' The loop starts at 1 to skip grid header row 0. Hidden rows and columns are skipped,
            ' so the printout mirrors what the grid shows.
            For liRow = 1 To fgMReport.Rows - 1
                lcHeader = ""

                If fgMReport.RowHidden(liRow) Then
                    Continue For
                End If

                For K = 0 To fgMReport.Cols - 1
                    If fgMReport.ColHidden(K) Then
                        Continue For
                    End If

                    lcHeader = lcHeader & fgMReport.Item(liRow, K) & "#"
                Next

                ' This drops the trailing "#" and closes the row with ";", so cells A and B become
                ' "A#B#" and then "A#B;". At least one column must be visible, or Len - 1 is
                ' negative and Mid raises an error.
                lcHeader = Mid(lcHeader, 1, Len(lcHeader) - 1) & ";"

                .AddTable(I, J, lcHeader, Color.Yellow, "", True)
                loPrt.AddFGLine(lcHeader)
            Next

            ' The summary tables go on a fresh page laid out in three newspaper columns, starting
            ' in the first.
            .NewPage()
            .Columns = 3
            .CurrentColumn = 1
            .FontSize = 10
            .FontBold = False

            Dim rs As FitsRS
            Dim rs2 As FitsRS
            Dim lcTemp, lcSumQty, lcSumAmt, liL, liTempAmt As Object
            Dim lcCodeNo As String

            I = "<1400#>600#>1100;"

            ' This query gets activity discounts. It selects negative-priced order lines in the
            ' range that are tied to a check and have a non-empty RefKPType. Items whose name
            ' starts with the expense word are excluded. The query at 242 takes the same lines
            ' with an empty or NULL RefKPType, so the two tables split those lines by that field.
            vSQL = "SELECT TypeNo, ItemName "
            vSQL += "   , Sum(Qty) as SumQty"
            vSQL += "   , Sum(Amt) as SumAmt"
            vSQL += " From ORDERI"
            vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(lcDateB)
            vSQL = vSQL & "   And OPDate <= " & goFC.QuotDate(lcDateE)
            vSQL += "   AND RefCheckNo <> '' "
            vSQL += "   AND Price < 0 "
            vSQL += "   AND RefKPType <> '' "
            vSQL = vSQL & "   AND Not ItemName like " & QuotStr(_T("支出", "") & "%", False)
            vSQL += " GROUP BY TypeNo, ItemName"
            vSQL += " ORDER BY TypeNo, ItemName"

            rs = goFC.Execute(vSQL, 0)

            J = _T(" 活動折價#數量#金 額 ;", "")
            .AddTable(I, "", J)
            loPrt.AddFGLine(J)

            ' liL is the running amount total for one table and is reset before each table that
            ' prints a total row.
            liL = 0

            While Not rs.EOF
                lcTemp = rs.Item("ItemName") & ""

                lcSumQty = ValFS(rs.Item("SumQty") & "")
                ' Discount lines are stored negative and are flipped for display, so a SumAmt of
                ' -150 prints as 150 and adds 150 to the total.
                liTempAmt = ValFS(rs.Item("SumAmt") & "") * -1

                liL += liTempAmt
                lcHeader = ""
                lcHeader = lcHeader & lcTemp & "#"
                lcHeader = lcHeader & lcSumQty & "#"
                lcHeader = lcHeader & FormatFS(liTempAmt, gAmtFmt) & ";"

                .AddTable(I, J, lcHeader, "", "", True)
                loPrt.AddFGLine(lcHeader)
                rs.MoveNext()
            End While

            lcHeader = _T("合計##", "") & FormatFS(liL, gAmtFmt) & ";"
            .AddTable(I, J, lcHeader, "", "", True)
            loPrt.AddFGLine(lcHeader)

            .Paragraph = ""
            liCntI = 0
            ' Discount reasons are grouped by the check's Remark. The first column counts checks,
            ' and Discount is summed without changing its sign.
            vSQL = "Select Remark , count(CheckNo) as SumQty, sum(Discount) as SumAmt "
            vSQL += " From OCHECK "
            vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(lcDateB)
            vSQL = vSQL & "   And OPDate <= " & goFC.QuotDate(lcDateE)
            vSQL += " And Discount <> 0 "
            vSQL += " Group By Remark "
            vSQL += " Order by Remark "

            rs = goFC.Execute(vSQL, 0)
            J = _T("折扣原因#筆數#金額;", "")
            I = "<1400#>600#>1100;"
            .AddTable(I, "", J, "", "", True)
            loPrt.AddFGLine(J)
            lcTemp = ""
            liL = 0

            While Not rs.EOF
                lcTemp = rs.Item("Remark") & ""

                lcSumQty = ValFS(rs.Item("SumQty") & "")
                liTempAmt = ValFS(rs.Item("SumAmt") & "")
                ' liCntI sums the per-reason check counts for the count cell of this table's total
                ' row.
                liCntI = liCntI + lcSumQty
                liL += liTempAmt

                lcHeader = ""
                lcHeader = lcHeader & lcTemp & "#"
                lcHeader = lcHeader & lcSumQty & "#"
                lcHeader = lcHeader & FormatFS(liTempAmt, gAmtFmt) & ";"

                .AddTable(I, J, lcHeader, "", "", True)

                loPrt.AddFGLine(lcHeader)
                rs.MoveNext()
            End While

            lcHeader = _T("合計#", "") & liCntI & "#"
            lcHeader = lcHeader & FormatFS(liL, gAmtFmt) & ";"
            .AddTable(I, J, lcHeader, "", "", True)
            loPrt.AddFGLine(lcHeader)

            ' If the tables above still fit in column 1, printing moves to column 2. Otherwise
            ' they have already flowed into a later column, and only a 100-unit vertical gap is
            ' added.
            If .CurrentColumn = 1 Then
                .CurrentColumn = 2
            Else
                .CurrentY = .CurrentY + 100
            End If

            vSQL = "SELECT TypeNo, ItemName "
            vSQL += "   , Sum(Qty) as SumQty"
            vSQL += "   , Sum(Amt) as SumAmt"
            vSQL += " From ORDERI"
            vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(lcDateB)
            vSQL = vSQL & "   And OPDate <= " & goFC.QuotDate(lcDateE)
            vSQL += "   AND RefCheckNo <> ''"
            vSQL += "   AND Price < 0 "
            vSQL += "   AND (RefKPType is NULL or RefKPType = '' ) "
            vSQL = vSQL & "   AND Not ItemName like " & QuotStr(_T("支出", "") & "%", False)
            vSQL += " GROUP BY TypeNo, ItemName "
            vSQL += " ORDER BY TypeNo, ItemName "

            rs = goFC.Execute(vSQL, 0)

            .FontSize = 10
            .FontBold = False

            J = _T(" 扣抵項目#數量#金 額 ;", "")
            .AddTable(I, "", J)
            loPrt.AddFGLine(J)

            liL = 0

            While Not rs.EOF
                lcTemp = rs.Item("ItemName") & ""

                lcSumQty = ValFS(rs.Item("SumQty") & "")
                liTempAmt = ValFS(rs.Item("SumAmt") & "") * -1
                liL += liTempAmt
                lcHeader = ""
                lcHeader = lcHeader & lcTemp & "#"
                lcHeader = lcHeader & lcSumQty & "#"
                lcHeader = lcHeader & FormatFS(liTempAmt, gAmtFmt) & ";"

                .AddTable(I, J, lcHeader, "", "", True)
                loPrt.AddFGLine(lcHeader)
                rs.MoveNext()
            End While

            lcHeader = _T("合計##", "") & FormatFS(liL, gAmtFmt) & ";"
            .AddTable(I, J, lcHeader, "", "", True)
            loPrt.AddFGLine(lcHeader)

            ' The payment table is forced into column 3 unless printing is already there, in which
            ' case only a gap is added.
            If .CurrentColumn < 3 Then
                .CurrentColumn = 3
            Else
                .CurrentY = .CurrentY + 100
            End If

            .FontSize = 10
            .FontBold = False
            J = _T("付款方式#筆數#金 額 ;", "")
            .AddTable(I, "", J)
            loPrt.AddFGLine(J)

            Dim lcPayType1, lcPayType2, lcPayType3, lcPayType4 As String

            lcPayType1 = ""
            lcPayType2 = ""
            lcPayType3 = ""
            lcPayType4 = ""

            ' The four names filled here are the labels for the PayAmt1 to PayAmt4 rows below, in
            ' that order.
            getMainPayType(lcPayType1, lcPayType2, lcPayType3, lcPayType4)

            ' An aggregate query with no GROUP BY normally returns one row even when nothing
            ' matches, so the blank-value branch is taken only if no row comes back.
            vSQL = "Select count(CheckNo) as SumQty, sum(CashAmt) as SumAmt "
            vSQL += " From OCHECK "
            vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(lcDateB)
            vSQL = vSQL & "   And OPDate <= " & goFC.QuotDate(lcDateE)
            vSQL += " And CashAmt <> 0 "
            rs = goFC.Execute(vSQL, 0)

            If Not rs.EOF Then
                lcSumQty = ValFS(rs.Item("SumQty") & "")
                lcSumAmt = ValFS(rs.Item("SumAmt") & "")
            Else
                lcSumQty = ""
                lcSumAmt = ""
            End If

            lcHeader = "收銀現金#"
            lcHeader = lcHeader & lcSumQty & "#"
            lcHeader = lcHeader & FormatFS(lcSumAmt, gAmtFmt) & ";"


            .AddTable(I, J, lcHeader, "", "", True)
            loPrt.AddFGLine(lcHeader)

            ' The PayAmt1 and PayAmt2 rows are always printed, even with zero checks. The PayAmt3
            ' and PayAmt4 rows print only when they have a name and nonzero values.
            vSQL = "Select count(CheckNo) as SumQty, sum(PayAmt1) as SumAmt "
            vSQL += " From OCHECK "
            vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(lcDateB)
            vSQL = vSQL & "   And OPDate <= " & goFC.QuotDate(lcDateE)
            vSQL += " And PayAmt1 <> 0 "
            rs = goFC.Execute(vSQL, 0)

            If Not rs.EOF Then
                lcSumQty = ValFS(rs.Item("SumQty") & "")
                lcSumAmt = ValFS(rs.Item("SumAmt") & "")
            Else
                lcSumQty = ""
                lcSumAmt = ""
            End If

            lcHeader = lcPayType1 & "#"
            lcHeader = lcHeader & lcSumQty & "#"
            lcHeader = lcHeader & FormatFS(lcSumAmt, gAmtFmt) & ";"

            .AddTable(I, J, lcHeader, "", "", True)
            loPrt.AddFGLine(lcHeader)

            vSQL = "Select count(CheckNo) as SumQty, sum(PayAmt2) as SumAmt "
            vSQL += " From OCHECK "
            vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(lcDateB)
            vSQL = vSQL & "   And OPDate <= " & goFC.QuotDate(lcDateE)
            vSQL += " And PayAmt2 <> 0 "
            rs = goFC.Execute(vSQL, 0)

            If Not rs.EOF Then
                lcSumQty = ValFS(rs.Item("SumQty") & "")
                lcSumAmt = ValFS(rs.Item("SumAmt") & "")
            Else
                lcSumQty = ""
                lcSumAmt = ""
            End If

            lcHeader = lcPayType2 & "#"
            lcHeader = lcHeader & lcSumQty & "#"
            lcHeader = lcHeader & FormatFS(lcSumAmt, gAmtFmt) & ";"

            .AddTable(I, J, lcHeader, "", "", True)
            loPrt.AddFGLine(lcHeader)

            vSQL = "Select count(CheckNo) as SumQty, sum(PayAmt3) as SumAmt "
            vSQL += " From OCHECK "
            vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(lcDateB)
            vSQL = vSQL & "   And OPDate <= " & goFC.QuotDate(lcDateE)
            vSQL += " And PayAmt3 <> 0 "
            rs = goFC.Execute(vSQL, 0)

            If Not rs.EOF Then
                lcSumQty = ValFS(rs.Item("SumQty") & "")
                lcSumAmt = ValFS(rs.Item("SumAmt") & "")
            Else
                lcSumQty = ""
                lcSumAmt = ""
            End If

            ' A third payment type is shown only when it has a name and both its amount and its
            ' count are nonzero.
            If lcPayType3 <> "" And lcSumAmt <> 0 And lcSumQty <> 0 Then
                lcHeader = lcPayType3 & "#"
                lcHeader = lcHeader & lcSumQty & "#"
                lcHeader = lcHeader & FormatFS(lcSumAmt, gAmtFmt) & ";"

                .AddTable(I, J, lcHeader, "", "", True)
                loPrt.AddFGLine(lcHeader)
            End If

            vSQL = "Select count(CheckNo) as SumQty, sum(PayAmt4) as SumAmt "
            vSQL += " From OCHECK "
            vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(lcDateB)
            vSQL = vSQL & "   And OPDate <= " & goFC.QuotDate(lcDateE)
            vSQL += " And PayAmt4 <> 0 "
            rs = goFC.Execute(vSQL, 0)

            If Not rs.EOF Then
                lcSumQty = ValFS(rs.Item("SumQty") & "")
                lcSumAmt = ValFS(rs.Item("SumAmt") & "")
            Else
                lcSumQty = ""
                lcSumAmt = ""
            End If

            If lcPayType4 <> "" And lcSumAmt <> 0 And lcSumQty <> 0 Then
                lcHeader = lcPayType4 & "#"
                lcHeader = lcHeader & lcSumQty & "#"
                lcHeader = lcHeader & FormatFS(lcSumAmt, gAmtFmt) & ";"

                .AddTable(I, J, lcHeader, "", "", True)
                loPrt.AddFGLine(lcHeader)
            End If

            '其他付款方式
            If goFC.Dscp = DBType.Postgres Then
                ' On Postgres the code type is compared in upper case, so the match does not
                ' depend on how CodeType is stored there. Elsewhere the literal 'PayType' is used.
                vSQL = "Select Code, Dscp From XXCode Where upper(CodeType) = 'PAYTYPE' "
            Else
                vSQL = "Select Code, Dscp From XXCode Where CodeType = 'PayType' "
            End If

            ' Codes 1 to 4 are left out because their amounts were already printed from the
            ' PayAmt1 to PayAmt4 columns.
            vSQL += " And not Code in ('1', '2' , '3', '4' ) "

            rs = goFC.Execute(vSQL, 0)

            While Not rs.EOF
                lcCodeNo = rs.Item("Code") & ""
                lcTemp = rs.Item("Dscp") & ""

                ' Each remaining payment code runs its own query. The amount is CheckAmt minus
                ' CashAmt over the checks with that PayType, so a 1000 check with 300 cash counts
                ' 700.
                vSQL = "Select count(CheckNo) as SumQty, sum(CheckAmt - CashAmt) as SumAmt "
                vSQL += " From OCHECK "
                vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(lcDateB)
                vSQL = vSQL & "   And OPDate <= " & goFC.QuotDate(lcDateE)
                vSQL = vSQL & " And PayType = " & QuotStr(lcCodeNo, False)
                rs2 = goFC.Execute(vSQL, 0)

                If Not rs.EOF Then
                    lcSumQty = ValFS(rs2.Item("SumQty") & "")
                    lcSumAmt = ValFS(rs2.Item("SumAmt") & "")
                Else
                    lcSumQty = ""
                    lcSumAmt = ""
                End If

                lcHeader = lcTemp & "#"
                lcHeader = lcHeader & lcSumQty & "#"
                lcHeader = lcHeader & FormatFS(lcSumAmt, gAmtFmt) & ";"


                .AddTable(I, J, lcHeader, "", "", True)
                loPrt.AddFGLine(lcHeader)
                rs.MoveNext()
            End While

            ' An empty paragraph separates the payment table from the prepaid/collected table.
            .Paragraph = ""

            '2014/7/28整個程式忽略DepoMD參數，皆用 = OrderI.ItemType改用RefKPType
            liL = 0
            vSQL = ""
            vSQL = vSQL & "SELECT i.ItemName, Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
            vSQL = vSQL & "  FROM ORDERI i "
            vSQL = vSQL & " Where i.OPDate >= " & goFC.QuotDate(lcDateB)
            vSQL = vSQL & "   And i.OPDate <= " & goFC.QuotDate(lcDateE)
            vSQL = vSQL & "   AND i.RefCheckNo <> ''"
            ' A line counts as prepaid/collected when either RefKPType or ItemType is 'NI' and its
            ' price is zero or positive, so its amounts are summed without changing sign.
            vSQL = vSQL & "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
            vSQL = vSQL & "   AND i.Price >= 0 "
            vSQL = vSQL & " GROUP BY i.ItemName "
            vSQL = vSQL & " ORDER BY i.ItemName "

            rs = goFC.Execute(vSQL, 0)

            .FontSize = 10
            .FontBold = False

            J = _T(" 預收代收#數量#金 額 ;", "")

            .AddTable(I, "", J)

            loPrt.AddFGLine(J)

            While Not rs.EOF

                lcTemp = rs.Item("ItemName") & ""

                lcSumQty = ValFS(rs.Item("SumQty") & "")
                lcSumAmt = ValFS(rs.Item("SumAmt") & "")

                liL = liL + lcSumAmt

                lcHeader = ""

                lcHeader = lcHeader & lcTemp & "#"
                lcHeader = lcHeader & lcSumQty & "#"
                lcHeader = lcHeader & FormatFS(lcSumAmt, gAmtFmt) & ";"

                .AddTable(I, J, lcHeader, "", "", True)

                loPrt.AddFGLine(lcHeader)
                rs.MoveNext()

            End While

            lcHeader = _T("合計##", "") & FormatFS(liL, gAmtFmt) & ";"
            .AddTable(I, J, lcHeader, "", "", True)
            loPrt.AddFGLine(lcHeader)

            ' The column layout is reset to one column before the document is closed.
            .Columns = 1
            .EndDoc()
        End With
        ' The preview is modal, so the status text is cleared only after the user closes it, and
        ' only on the success path.
        loPrt.ShowDialog()
        lblMsg.Text = ""
' Success and error paths both end here, so loPrt is disposed exactly once per click.
EXIT_Print:
        On Error Resume Next
        loPrt.Dispose()
        Exit Sub
ErrProc:
        ErrorProc("cmdPrint1_Click")
        GoTo EXIT_Print
        Resume Next
    End Sub
End Class
