' Prints a landscape daily sales report, grouped by table area, for a date range of at most about
' one month. The range is checked first. Each non-empty area from Tblinfo then gets one row per
' day from bmBK3.CalcTblType, followed by a subtotal. A second pass with the empty area key
' collects days under a 其它 heading, and then a grand total is printed. The grand total is followed
' by a cash-expense line and three item lists read straight from ORDERI. Every printed line is
' also passed to frm.AddFGLine in the same order. The subtotal variables are shared by both
' passes, so they must be reset to zero after each area.
Partial Public Class fmAP306
    Private Sub cmdPrint_M_Click(sender As System.Object, e As System.EventArgs) Handles cmdPrint_M.Click

        ' Any runtime error, such as a failed query or unparseable date text, jumps to ErrProc.
        ' That path still goes through Cont, so the form is re-enabled and the cursor is restored.
        On Error GoTo ErrProc
        Cursor = Cursors.WaitCursor
        ' Disabling the form keeps the button from being clicked again while the DoEvents calls
        ' below pump messages during the long per-day loops.
        Enabled = False

        Dim frm As frmVSPBlank
        Dim rs As FitsRS
        Dim sMsg As String

        Dim dDateB As Date, dDateE As Date
        ' CVDate raises an error on text it cannot parse, which sends control to ErrProc without
        ' printing anything.
        dDateB = CVDate(txtDateB.Text)
        dDateE = CVDate(txtDateE.Text)
        ' DateDiff counts day boundaries. An end date 31 days after the start passes, giving 32
        ' inclusive days, while 32 days after the start is rejected.
        If DateDiff("D", dDateB, dDateE) > 31 Then
            sMsg = "日期區間不能超過一個月"
            frmMsg.ShowMsg(sMsg)
        ElseIf dDateB > dDateE Then
            sMsg = "結束日期大於開始日期"
            frmMsg.ShowMsg(sMsg)
        Else
            ' The print form is created only after validation succeeds, so frm is still Nothing
            ' when a message box was shown instead.
            frm = New frmVSPBlank
            Dim sRow As String, sHead As String, sTmp As String
            ' When the start falls on the 1st, the title names only the start month, even if the
            ' end date is not the month's end. Any other start day prints the full YYYYMMDD range.
            If ValFS(Format(dDateB, "%d")) = 1 Then
                sTmp = "分區營業月報表" & FormatFS(dDateB, "M") & "月份"
            Else
                sTmp = "分區營業月報表" & FormatFS(dDateB, "YYYYMMDD") & "-" & FormatFS(dDateE, "YYYYMMDD")
            End If

            frm.fvHeader = sTmp
            frm.AddFGLine(sTmp)
            frm.fvProgID = "BK0306(M)"
            frm.ResetPage(20)
            frm.vsp.Orientation = VSPrinter8Lib.OrientationSettings.orLandscape
            Dim CPayNo As String, CPayName As String, tPayNo As String, tPayName As String
            ' If getMainPayType fails, three labels fall back to fixed text. tPayName stays
            ' unassigned, so its header cell concatenates as an empty string.
            If Not getMainPayType(CPayNo, CPayName, tPayNo, tPayName) Then
                CPayNo = "信用卡"
                CPayName = "簽帳"
                tPayNo = "PAY3"
            End If

            ' The header has 18 cells separated by "|" and ended by ";". Each data row below must
            ' supply exactly these 18 cells in this order. The four payment labels head the dPay1
            ' to dPay4 columns.
            sHead = "日期|桌數|客數|消費金額|服務費|折價|折扣|"
            sHead = sHead & "營業淨額|溢收|抵扣|預代收|"
            sHead = sHead & "結帳金額|現金|" & CPayNo & "|" & CPayName & "|" & tPayNo & "|" & tPayName & "|招待;"

            '99.9.22
            sRow = "^1000|>550|>600|>1100|>900|>800|>800|"
            sRow = sRow & ">1100|>700|>750|>750|"
            sRow = sRow & ">1100|>1000|>1000|>900|>1000|>800|>800;"

            With frm.vsp
                ' This separator pair is what lets the "|" cells and ";" row ends in sRow, sHead
                ' and the row strings be split into columns and rows.
                .TableSep = "|;"
                .FontSize = 11
                .PhysicalPage = True
                .MarginTop = 600
                .MarginBottom = 600
                ' StartDoc must come before any printed output, and it is matched by EndDoc at the
                ' end of the With block. The font and alignment settings made before it carry into
                ' the document.
                .StartDoc()
                .LineSpacing = 95
                .SpaceBefore = 95

                .TextAlign = 6 '靠左
                If ValFS(Format(dDateB, "%d")) = 1 Then
                    sTmp = "統計日期：" & FormatFS(dDateB, "M") & "月份"
                    sTmp = sTmp & " 店代號: " & gStoreID
                Else
                    sTmp = "統計日期：" & FormatFS(dDateB, "YYYYMMDD") & "-" & FormatFS(dDateE, "YYYYMMDD")
                    sTmp = sTmp & " 店代號: " & gStoreID
                End If
                ' CtlText writes without ending the line, so the date text, the title and the
                ' program code share one line. The Paragraph call closes that line.
                .CtlText = sTmp

                .TextAlign = 7 '靠右
                sTmp = "分區營業月報表"
                .CtlText = sTmp
                .TextAlign = 8 '靠右
                sTmp = "BK0306(M)"
                .Paragraph = sTmp

                .FontSize = 10
                .TextAlign = 7 '靠右
                ' sTmp still holds the program code here, so that code is the line passed to
                ' AddFGLine.
                frm.AddFGLine(sTmp)

                '每日數值
                Dim sConTbl As Object, dDate1 As Object
                ' These per-day values are filled by CalcTblType on each call and read straight
                ' after it. Their previous contents are overwritten rather than added to.
                Dim iTakeNo As Integer, dTmp2 As Decimal
                Dim dGuestNo As Object, dSaleAmt As Object, dSvFee As Object
                Dim dDC1 As Object, dDC2 As Object
                Dim dNetAmt As Object, dOverAmt As Object, dDeduct As Object, dPreAmt As Object
                Dim dCheckAmt As Object, dCash As Object
                Dim dPay1 As Object, dPay2 As Object, dPay3 As Object, dPay4 As Object
                Dim dExtraAmt As Object, dTreat As Object

                '區別合計
                Dim iTTakeNo As Integer
                Dim dTGuestNo As Object, dTSaleAmt As Object, dTSvFee As Object
                Dim dTDC1 As Object, dTDC2 As Object
                Dim dTNetAmt As Object, dTOverAmt As Object, dTDeduct As Object, dTPreAmt As Object
                Dim dTCheckAmt As Object, dTCash As Object
                Dim dTPay1 As Object, dTPay2 As Object, dTPay3 As Object, dTPay4 As Object
                Dim dTExtraAmt As Object, dTTreat As Object

                '總合計
                Dim iTTTakeNo As Integer, iTTGuestNo As Integer
                Dim dTTSaleAmt As Decimal, dTTSvFee As Decimal
                Dim dTTDC1 As Decimal, dTTDC2 As Decimal
                Dim dTTNetAmt As Decimal, dTTOverAmt As Decimal, dTTDeduct As Decimal, dTTPreAmt As Decimal
                Dim dTTCheckAmt As Decimal, dTTCash As Decimal
                Dim dTTPay1 As Decimal, dTTPay2 As Decimal, dTTPay3 As Decimal, dTTPay4 As Decimal
                Dim dTTExtraAmt As Decimal, dTTTreat As Decimal

                Dim iEndLine As Integer
                Dim dBKIC2 As Object, dAmt1 As Decimal
                Dim sItemName As Object, dQty As Object

                ' Areas come out in descending TblType order, and that order is the order of the
                ' sections on the page.
                vSQL = "SELECT Distinct TblType " & _
                " From Tblinfo "
                vSQL = vSQL & " Order By TblType DESC"
                rs = goFC.Execute(vSQL)
                ' fgTmp is cleared once here and then passed to every CalcTblType call in both
                ' passes.
                fgTmp.Rows = 0
                fgTmp.Cols = 3

                Do While Not rs.EOF
                    sConTbl = rs("TblType") & ""
                    ' An empty TblType gets no section here; it is covered by the 其它 pass below.
                    ' Even for this empty row, the code after End If still advances the recordset
                    ' and zeroes the subtotals.
                    If sConTbl = "" Then
                    Else
                        .TextAlign = 6 '靠左
                        .Paragraph = ""
                        .FontSize = 12
                        sTmp = "區別:" & sConTbl
                        .Paragraph = sTmp
                        frm.AddFGLine(sTmp)

                        .FontSize = 10
                        .TextAlign = 7 '靠右
                        ' Leaving out the body argument prints only the yellow header row above
                        ' the area's daily rows.
                        .AddTable(sRow, sHead, , Color.Yellow)
                        frm.AddFGLine(sHead)

                        ' The day loop includes dDateE. With the 31-day limit, at most 32 calls to
                        ' CalcTblType are made per area.
                        dDate1 = CVDate(dDateB)
                        Do While dDate1 <= dDateE
                            sMsg = "統計區別:" & sConTbl & ",日期: " & dDate1 & " 請稍後..."
                            lblMsg.Text = sMsg
                            ' DoEvents lets the progress label repaint between days. Re-entry is
                            ' blocked because the form was disabled earlier.
                            DoEvents()

                            ' CalcTblType's results are read from the by-reference arguments
                            ' afterwards. The argument order does not follow the column order
                            ' (dTreat comes before dSvFee, and dTmp2 before dPay4), so any change
                            ' must match the callee's parameter list. dTmp2 is received but not
                            ' used in this method.
                            bmBK3.CalcTblType(dDate1, sConTbl, fgTmp, iTakeNo, dGuestNo, dSaleAmt, dTreat, dSvFee _
                                , dDC1, dDC2, dNetAmt, dOverAmt, dDeduct, dPreAmt, dCheckAmt, dCash _
                                , dPay1, dPay2, dPay3, dExtraAmt, dTmp2, dPay4 _
                                )
                            ' These are running per-area sums. dExtraAmt is summed here and in the
                            ' totals but never appears in any printed row.
                            dTGuestNo = dTGuestNo + dGuestNo
                            iTTakeNo = iTTakeNo + iTakeNo
                            dTSaleAmt = dTSaleAmt + dSaleAmt
                            dTSvFee = dTSvFee + dSvFee
                            dTDC2 = dTDC2 + dDC2
                            dTNetAmt = dTNetAmt + dNetAmt
                            dTDC1 = dTDC1 + dDC1
                            dTOverAmt = dTOverAmt + dOverAmt
                            dTDeduct = dTDeduct + dDeduct
                            dTPreAmt = dTPreAmt + dPreAmt
                            dTCheckAmt = dTCheckAmt + dCheckAmt
                            dTCash = dTCash + dCash
                            dTPay1 = dTPay1 + dPay1
                            dTPay2 = dTPay2 + dPay2
                            dTPay3 = dTPay3 + dPay3
                            dTPay4 = dTPay4 + dPay4
                            dTExtraAmt = dTExtraAmt + dExtraAmt
                            dTTreat = dTTreat + dTreat

                            ' Cells are built in header order: date, tables, guests, then 15
                            ' amounts ending with the treat column. Each cell ends with "|" and
                            ' the row ends with ";". Leaving out a cell would shift every later
                            ' column.
                            sTmp = FormatFS(dDate1, "mm/dd") & "|"
                            sTmp = sTmp & ValFS(iTakeNo) & "|"
                            sTmp = sTmp & ValFS(dGuestNo) & "|"
                            sTmp = sTmp & FormatFS(dSaleAmt, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dSvFee, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dDC1, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dDC2, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dNetAmt, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dOverAmt, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dDeduct, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dPreAmt, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dCheckAmt, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dCash, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dPay1, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dPay2, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dPay3, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dPay4, "#,##0") & "|"
                            sTmp = sTmp & FormatFS(dTreat, "#,##0") & ";"
                            .AddTable(sRow, sHead, sTmp, Color.Yellow, , True)
                            frm.AddFGLine(sTmp)
                            dDate1 = DateAdd(DateInterval.Day, 1, dDate1)
                        Loop

                        ' The table and guest counts are concatenated unformatted, while the
                        ' amounts use "#,##0". For example, a sale subtotal of 123456 prints as
                        ' 123,456.
                        sTmp = "合計|"
                        sTmp = sTmp & iTTakeNo & "|"
                        sTmp = sTmp & dTGuestNo & "|"
                        sTmp = sTmp & FormatFS(dTSaleAmt, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTSvFee, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTDC1, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTDC2, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTNetAmt, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTOverAmt, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTDeduct, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTPreAmt, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTCheckAmt, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTCash, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTPay1, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTPay2, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTPay3, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTPay4, "#,##0") & "|"
                        sTmp = sTmp & FormatFS(dTTreat, "#,##0") & ";"
                        .AddTable(sRow, sHead, sTmp, Color.Yellow, , True)
                        frm.AddFGLine(sTmp)

                        ' The area subtotal is folded into the grand totals before the reset below
                        ' clears it.
                        iTTTakeNo = iTTTakeNo + iTTakeNo
                        iTTGuestNo = iTTGuestNo + dTGuestNo
                        dTTSaleAmt = dTTSaleAmt + dTSaleAmt
                        dTTSvFee = dTTSvFee + dTSvFee
                        dTTDC1 = dTTDC1 + dTDC1
                        dTTDC2 = dTTDC2 + dTDC2
                        dTTNetAmt = dTTNetAmt + dTNetAmt
                        dTTOverAmt = dTTOverAmt + dTOverAmt
                        dTTDeduct = dTTDeduct + dTDeduct
                        dTTPreAmt = dTTPreAmt + dTPreAmt
                        dTTCheckAmt = dTTCheckAmt + dTCheckAmt
                        dTTCash = dTTCash + dTCash
                        dTTPay1 = dTTPay1 + dTPay1
                        dTTPay2 = dTTPay2 + dTPay2
                        dTTPay3 = dTTPay3 + dTPay3
                        dTTPay4 = dTTPay4 + dTPay4
                        dTTExtraAmt = dTTExtraAmt + dTExtraAmt
                        dTTTreat = dTTTreat + dTTreat
                    End If
                    ' The reset follows MoveNext, so each area begins from zero. Because the last
                    ' reset also runs after the final row, iTTakeNo is 0 when the 其它 pass starts,
                    ' and that pass relies on this to print its heading.
                    rs.MoveNext()
                    iTTakeNo = 0
                    dTGuestNo = 0
                    dTSaleAmt = 0
                    dTSvFee = 0
                    dTDC1 = 0
                    dTDC2 = 0
                    dTNetAmt = 0
                    dTOverAmt = 0
                    dTDeduct = 0
                    dTPreAmt = 0
                    dTCheckAmt = 0
                    dTCash = 0
                    dTPay1 = 0
                    dTPay2 = 0
                    dTPay3 = 0
                    dTPay4 = 0
                    dTExtraAmt = 0
                    dTTreat = 0
                Loop

                ' This pass uses the empty area key. Its 其它 heading prints before the first day that
                ' has tables; days without tables are skipped.
                sConTbl = ""
                dDate1 = CVDate(dDateB)
                Do While dDate1 <= dDateE
                    sMsg = "統計區別:" & sConTbl & ",日期: " & dDate1 & " 請稍後..."
                    lblMsg.Text = sMsg
                    DoEvents()

                    bmBK3.CalcTblType(dDate1, sConTbl, fgTmp, iTakeNo, dGuestNo, dSaleAmt, dTreat, dSvFee _
                        , dDC1, dDC2, dNetAmt, dOverAmt, dDeduct, dPreAmt, dCheckAmt, dCash _
                        , dPay1, dPay2, dPay3, dExtraAmt, dTmp2, dPay4 _
                        )

                    ' A skipped day adds nothing to the subtotals and prints no row.
                    If iTakeNo = 0 Then GoTo NextDayT1
                    ' iTTakeNo stays zero until the first counted day is added just below. Because
                    ' of that, the 其它 heading and the column header are printed before the first
                    ' data row and are not repeated on later days.
                    If iTTakeNo = 0 Then
                        .TextAlign = 6 '靠左
                        .Paragraph = ""
                        .FontSize = 12
                        sTmp = "區別:其它"
                        .Paragraph = sTmp
                        frm.AddFGLine(sTmp)
                        .TextAlign = 7 '靠右
                        .AddTable(sRow, sHead, , Color.Yellow)
                        frm.AddFGLine(sHead)
                    End If

                    ' Daily rows go back to size 10 after the size-12 heading branch.
                    .FontSize = 10

                    iTTakeNo = iTTakeNo + iTakeNo
                    dTGuestNo = dTGuestNo + dGuestNo
                    dTSaleAmt = dTSaleAmt + dSaleAmt
                    dTSvFee = dTSvFee + dSvFee
                    dTDC2 = dTDC2 + dDC2
                    dTNetAmt = dTNetAmt + dNetAmt
                    dTDC1 = dTDC1 + dDC1
                    dTOverAmt = dTOverAmt + dOverAmt
                    dTDeduct = dTDeduct + dDeduct
                    dTPreAmt = dTPreAmt + dPreAmt
                    dTCheckAmt = dTCheckAmt + dCheckAmt
                    dTCash = dTCash + dCash
                    dTPay1 = dTPay1 + dPay1
                    dTPay2 = dTPay2 + dPay2
                    dTPay3 = dTPay3 + dPay3
                    dTPay4 = dTPay4 + dPay4
                    dTExtraAmt = dTExtraAmt + dExtraAmt
                    dTTreat = dTTreat + dTreat

                    sTmp = FormatFS(dDate1, "mm/dd") & "|"
                    sTmp = sTmp & ValFS(iTakeNo) & "|"
                    sTmp = sTmp & ValFS(dGuestNo) & "|"
                    sTmp = sTmp & FormatFS(dSaleAmt, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dSvFee, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dDC1, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dDC2, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dNetAmt, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dOverAmt, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dDeduct, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dPreAmt, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dCheckAmt, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dCash, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dPay1, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dPay2, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dPay3, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dPay4, "#,##0") & "|"
                    sTmp = sTmp & FormatFS(dTreat, "#,##0") & ";"
                    .AddTable(sRow, sHead, sTmp, Color.Yellow, , True)
                    frm.AddFGLine(sTmp)
NextDayT1:
                    dDate1 = DateAdd(DateInterval.Day, 1, dDate1)
                Loop
                ' If no day had tables, this jump skips the 其它 subtotal row.
                If iTTakeNo = 0 Then GoTo NextT1

                sTmp = "合計|"
                sTmp = sTmp & iTTakeNo & "|"
                sTmp = sTmp & dTGuestNo & "|"
                sTmp = sTmp & FormatFS(dTSaleAmt, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTSvFee, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTDC1, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTDC2, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTNetAmt, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTOverAmt, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTDeduct, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTPreAmt, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTCheckAmt, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTCash, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTPay1, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTPay2, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTPay3, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTPay4, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTreat, "#,##0") & ";"
                .AddTable(sRow, sHead, sTmp, Color.Yellow, , True)
                frm.AddFGLine(sTmp)
NextT1:
                ' Whatever the 其它 pass accumulated is added to the grand total. When no day has
                ' tables, the jump here skips its subtotal line and adds zeros.
                iTTTakeNo = iTTTakeNo + iTTakeNo
                iTTGuestNo = iTTGuestNo + dTGuestNo
                dTTSaleAmt = dTTSaleAmt + dTSaleAmt
                dTTSvFee = dTTSvFee + dTSvFee
                dTTDC1 = dTTDC1 + dTDC1
                dTTDC2 = dTTDC2 + dTDC2
                dTTNetAmt = dTTNetAmt + dTNetAmt
                dTTOverAmt = dTTOverAmt + dTOverAmt
                dTTDeduct = dTTDeduct + dTDeduct
                dTTPreAmt = dTTPreAmt + dTPreAmt
                dTTCheckAmt = dTTCheckAmt + dTCheckAmt
                dTTCash = dTTCash + dTCash
                dTTPay1 = dTTPay1 + dTPay1
                dTTPay2 = dTTPay2 + dTPay2
                dTTPay3 = dTTPay3 + dTPay3
                dTTPay4 = dTTPay4 + dTPay4
                dTTExtraAmt = dTTExtraAmt + dTExtraAmt
                dTTTreat = dTTTreat + dTTreat

                ' The 500 gap separates the grand-total block from the last section. The date and
                ' store line is then repeated above it.
                .CurrentY = .CurrentY + 500
                .TextAlign = 6 '靠左
                .FontSize = 12
                If ValFS(Format(dDateB, "%d")) = 1 Then
                    sTmp = _T("統計日期：") & FormatFS(dDateB, "M") & _T("月份")
                    sTmp = sTmp & _T(" 店代號: ") & gStoreID
                Else
                    sTmp = _T("統計日期：") & FormatFS(dDateB, "YYYYMMDD") & "-" & FormatFS(dDateE, "YYYYMMDD")
                    sTmp = sTmp & _T(" 店代號: ") & gStoreID
                End If
                .Paragraph = sTmp

                .TextAlign = 7 '靠右
                .FontSize = 10
                sTmp = _T("總合計") & "|"
                sTmp = sTmp & iTTTakeNo & "|"
                sTmp = sTmp & iTTGuestNo & "|"
                sTmp = sTmp & FormatFS(dTTSaleAmt, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTSvFee, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTDC1, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTDC2, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTNetAmt, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTOverAmt, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTDeduct, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTPreAmt, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTCheckAmt, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTCash, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTPay1, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTPay2, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTPay3, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTPay4, "#,##0") & "|"
                sTmp = sTmp & FormatFS(dTTTreat, "#,##0") & ";"
                ' Passing False with no body prints the header row again on its own. The
                ' grand-total row follows it in the same column layout.
                .AddTable(sRow, sHead, , Color.Yellow, , False)
                frm.AddFGLine(sHead)
                .AddTable(sRow, sHead, sTmp, Color.Yellow, , True)
                frm.AddFGLine(sTmp)
                ' iEndLine marks the height just below the grand total. The later lists position
                ' themselves from this point.
                iEndLine = .CurrentY
                ' Only the last values of these settings take effect, because nothing is printed
                ' between the assignments: right alignment, spacing 120 and space before 70.
                .TextAlign = 6 '靠左
                .LineSpacing = 100
                .SpaceBefore = 50
                .LineSpacing = 120
                .SpaceBefore = 70
                .TextAlign = 8 '靠右
                .CurrentY = iEndLine

                ' The query sums Amt over items in the range whose names start with 支出 and that
                ' have a non-empty RefCheckNo. The sign is flipped for display, so a sum of -1200
                ' prints as 1,200.
                dBKIC2 = 0
                vSQL = "SELECT Sum(Amt) as SumAmt"
                vSQL = vSQL & " From ORDERI i "
                vSQL = vSQL & " Where i.OPDate >= " & goFC.QuotDate(dDateB)
                vSQL = vSQL & "   AND i.OPDate <= " & goFC.QuotDate(dDateE)
                vSQL = vSQL & "   AND i.RefCheckNo <> '' "
                vSQL = vSQL & "  AND i.ItemName like " & QuotStr(_T("支出%"))
                rs = goFC.Execute(vSQL)
                ' An aggregate query with no GROUP BY returns one row even when nothing matches.
                ' In that case SumAmt is NULL and reaches ValFS as an empty string.
                If Not rs.EOF Then
                    dAmt1 = ValFS(rs("SumAmt") & "")
                    dBKIC2 = dAmt1 * (-1)
                End If

                .CurrentY = .CurrentY + 200
                ' The cash-expense line is printed only when the sum is non-zero.
                If dBKIC2 <> 0 Then
                    '將現金支出 列到此
                    frm.AddFGLine("")
                    sTmp = _T("現金支出: ") & FormatFS(dBKIC2, "#,##0")
                    sTmp = FixLenLeft(sTmp, 32)
                    .Paragraph = sTmp
                    frm.AddFGLine(sTmp)
                End If

                ' Prepaid and collected items are rows marked NI in either RefKPType or ItemType,
                ' with a non-negative price. They are summed per item name.
                vSQL = "SELECT i.ItemName, Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
                vSQL = vSQL & "  FROM ORDERI i "
                vSQL = vSQL & " Where i.OPDate >= " & goFC.QuotDate(dDateB)
                vSQL = vSQL & "   AND i.OPDate <= " & goFC.QuotDate(dDateE)
                vSQL = vSQL & "   AND i.RefCheckNo <> ''"
                vSQL = vSQL & "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
                vSQL = vSQL & "   AND i.Price >= 0 "
                vSQL = vSQL & " GROUP BY i.ItemName "
                vSQL = vSQL & " ORDER BY i.ItemName "
                rs = goFC.Execute(vSQL)

                .FontSize = 10
                .FontBold = False
                sRow = "<1600|>550|>1000;"
                sHead = _T(" 預收代收|數量|金 額 ;")
                ' Passing the heading as the body with an empty header prints it as a plain row.
                ' This happens only when at least one item exists.
                If Not rs.EOF Then
                    .AddTable(sRow, "", sHead)
                    frm.AddFGLine(sHead)
                End If
                Do While Not rs.EOF
                    sItemName = rs("ItemName") & ""
                    dQty = ValFS(rs("SumQTy") & "")
                    dAmt1 = ValFS(rs("SumAmt") & "")
                    sTmp = ""
                    sTmp = sTmp & sItemName & "|"
                    sTmp = sTmp & dQty & "|"
                    ' These lists format amounts with the global gAmtFmt, not the "#,##0" used in
                    ' the sales tables.
                    sTmp = sTmp & FormatFS(dAmt1, gAmtFmt) & "|"
                    .AddTable(sRow, sHead, sTmp, , , True)
                    frm.AddFGLine(sTmp)
                    rs.MoveNext()
                Loop

                .TextAlign = 7 '靠右
                ' Rewinding to iEndLine makes the discount list below start at the same height as
                ' the cash-expense block, not under the prepaid list.
                .CurrentY = iEndLine

                .CurrentY = .CurrentY + 200
                ' Discount items are negative-price rows with a non-empty RefKPType. Because Price
                ' is part of the grouping, the same item sold at two prices appears as two rows.
                vSQL = "SELECT TypeNo, ItemName, Price "
                vSQL = vSQL & "   , Sum(Qty) as SumQty"
                vSQL = vSQL & "   , Sum(Amt) as SumAmt"
                vSQL = vSQL & " From ORDERI"
                vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(dDateB)
                vSQL = vSQL & "   AND OPDate <= " & goFC.QuotDate(dDateE)
                vSQL = vSQL & "   AND RefCheckNo <> '' "
                vSQL = vSQL & "   AND Price < 0 "
                vSQL = vSQL & "   AND RefKPType <> '' "
                vSQL = vSQL & " GROUP BY TypeNo, ItemName, Price"
                vSQL = vSQL & " ORDER BY TypeNo, ItemName, Price "
                rs = goFC.Execute(vSQL)

                .FontSize = 10
                .FontBold = False
                sRow = "<1800|>550|>1000;"
                sHead = _T(" 折價項目|數量|金 額 ;")
                If Not rs.EOF Then
                    .AddTable(sRow, "", sHead)
                    frm.AddFGLine(sHead)
                End If
                Do While Not rs.EOF
                    sItemName = rs("ItemName") & ""
                    dQty = ValFS(rs("SumQTy") & "")
                    dAmt1 = ValFS(rs("SumAmt") & "")
                    sTmp = ""
                    sTmp = sTmp & sItemName & "|"
                    sTmp = sTmp & dQty & "|"
                    sTmp = sTmp & FormatFS(dAmt1, gAmtFmt) & "|"
                    .AddTable(sRow, sHead, sTmp, , , True)
                    frm.AddFGLine(sTmp)
                    rs.MoveNext()
                Loop

                ' This offset is taken from wherever the discount list ended, so the deduction
                ' list follows it.
                .CurrentY = .CurrentY + 200
                ' Deduction items are negative-price rows with no RefKPType and a name starting
                ' with 支出. These rows are a subset of the rows behind the cash-expense total
                ' above, which has no price or RefKPType filter.
                vSQL = "SELECT TypeNo, ItemName "
                vSQL = vSQL & "   , Sum(Qty) as SumQty"
                vSQL = vSQL & "   , Sum(Amt) as SumAmt"
                vSQL = vSQL & " From ORDERI"
                vSQL = vSQL & " Where OPDate >= " & goFC.QuotDate(dDateB)
                vSQL = vSQL & "   AND OPDate <= " & goFC.QuotDate(dDateE)
                vSQL = vSQL & "   AND RefCheckNo <> ''"
                vSQL = vSQL & "   AND Price < 0 "
                vSQL = vSQL & "   AND (RefKPType is NULL or RefKPType = '' ) "
                vSQL = vSQL & "   AND ItemName like " & QuotStr(_T("支出%"))
                vSQL = vSQL & " GROUP BY TypeNo, ItemName "
                vSQL = vSQL & " ORDER BY TypeNo, ItemName "
                rs = goFC.Execute(vSQL)

                .FontSize = 10
                .FontBold = False
                sRow = "<1800|>550|>1000;"
                sHead = _T(" 扣抵項目|數量|金 額 ;")
                If Not rs.EOF Then
                    .AddTable(sRow, "", sHead)
                    frm.AddFGLine(sHead)
                End If
                Do While Not rs.EOF
                    sItemName = rs("ItemName") & ""
                    dQty = ValFS(rs("SumQTy") & "")
                    dAmt1 = ValFS(rs("SumAmt") & "")
                    sTmp = ""
                    sTmp = sTmp & sItemName & "|"
                    sTmp = sTmp & dQty & "|"
                    sTmp = sTmp & FormatFS(dAmt1, gAmtFmt) & "|"
                    .AddTable(sRow, sHead, sTmp, , , True)
                    frm.AddFGLine(sTmp)
                    rs.MoveNext()
                Loop

                ' EndDoc has to finish the document before the preview dialog opens.
                .EndDoc()
            End With
            ' ShowDialog is modal, so the form is disposed only after the user closes the preview.
            frm.ShowDialog()
        End If
Cont:
        ' On the validation-message path frm is still Nothing. The error raised by its Dispose
        ' call is ignored under Resume Next, so the form is still re-enabled.
        On Error Resume Next
        frm.Dispose()
        Enabled = True
        Cursor = Cursors.Default
        Exit Sub
ErrProc:
        ' After ErrorProc reports the failure, control returns to Cont so the form state and
        ' cursor are restored.
        ErrorProc("cmdPrint_M_Click")
        GoTo Cont
        Resume Next
    End Sub
End Class
