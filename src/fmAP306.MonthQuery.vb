' Builds a day-by-day sales report for a date range in the fgTmp grid, with optional per-shift
' rows plus grand and per-shift totals. QryMonthRPT walks each date from txtDateB to txtDateE. For
' each date it calls CalcDailySales once for the whole day and, when chkPrintShift is checked,
' once per shift listed in fgShift, writing each result as a tab-separated row. CalcDailySales
' runs aggregate queries on OCHECK and ORDERI through goFC and returns its figures through ByRef
' parameters. The RowData tags ("D", a shift ID or "Total") decide which rows the totals pass adds
' up.
Option Strict Off
Option Explicit On



Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form


    '*** 每日的計算 ---Begin ***
    '計算特定日期的銷售資料
    Function CalcDailySales(ByVal pvOPDate, _
                    ByVal pvShiftID, _
                    ByRef pvCheckAmt, _
                    ByRef pvCashOut, _
                    ByRef pvPrePayAmt, _
                    ByRef pvNIamt, _
                    ByRef pvDeductAmt, _
                    ByRef pvSalesAmt, _
                    ByRef pvCustTotal, _
                    ByRef pvCustAvgAmt, _
                    ByRef pvTaxAmt) As Boolean
        ' An empty pvShiftID covers all shifts. The function returns False when no billed,
        ' undeleted check exists for the date. Otherwise net sales is CheckAmt - NI - Tax +
        ' CashOut + PrePay + Deduct, e.g. 1000 - 100 - 50 + 20 + 30 + 0 = 900.
        On Error GoTo ErrorHandler

        CalcDailySales = False

        Dim rsTmp As FitsRS, vErrMsg As String = "", dCashOut, dCheckAmt, iCustTotal
        Dim dCustTotal = 0, dDeductAmt, dDiscountAmt, dNIAmt

        Dim vOPDate = pvOPDate

        Dim dOrderAmt, dPrePayAmt, dServiceAmt

        Dim vShiftID = pvShiftID

        Dim dTaxAmt

        ' Outputs are cleared first, so an early exit for a day without checks still leaves zeros
        ' for the caller to print; pvTaxAmt is not among them and is set only after the first
        ' query finds a row.
        pvCheckAmt = 0
        pvDeductAmt = 0
        pvCashOut = 0   '支出
        pvPrePayAmt = 0
        pvNIamt = 0         '沖帳不列入收入計算
        pvDeductAmt = 0     '折扣
        pvSalesAmt = 0
        pvCustTotal = 0     '客數
        pvCustAvgAmt = 0    '客單價

        'Prepare Amt from OCHECK
        vSQL = ""
        vSQL = vSQL & "SELECT OPDate"
        vSQL = vSQL & "   , Sum(OrderAmt) as OrderAmt"
        vSQL = vSQL & "   , Sum(Service) as ServiceAmt"
        vSQL = vSQL & "   , Sum(Discount) as DiscountAmt"
        vSQL = vSQL & "   , Sum(DeductAmt) as DeductAmt"
        vSQL = vSQL & "   , Sum(Tax) as TaxAmt"

        vSQL = vSQL & "   , Sum(CheckAmt) as CheckAmt"
        vSQL = vSQL & "   , Sum(CustTotal) as CustTotal "
        vSQL = vSQL & "   , Count(CheckNo) as CountCheck "

        vSQL = vSQL & " From OCHECK"
        ' Only billed checks (non-empty BillTime) not marked deleted count. The item queries below
        ' repeat the same filters, so every figure covers the same checks.
        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND BillTime <> '' "
        vSQL = vSQL & "   AND DelMark <> 'X' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND ShiftID = " & QuotStr(vShiftID, False)
        End If
        vSQL = vSQL & " GROUP By OPDate"

        rsTmp = goFC.Execute(vSQL, 0)
        ' vErrMsg is not handed back; the caller sees only the False return and the zeroed
        ' outputs.
        If rsTmp.EOF Then
            vErrMsg = _T("沒有當日交易資料", "")
            Exit Function
        End If

        '填入值
        dOrderAmt = ValFS(rsTmp("OrderAmt") & "")       '營業額
        dServiceAmt = ValFS(rsTmp("ServiceAmt") & "")   '服務費
        dDiscountAmt = ValFS(rsTmp("DiscountAmt") & "")   '折扣
        dTaxAmt = ValFS(rsTmp("TaxAmt") & "")           'Tax
        dCustTotal = ValFS(rsTmp("CustTotal") & "")     '客數
        iCustTotal = ValFS(rsTmp("CountCheck") & "")    '客數 = 筆數
        dCheckAmt = ValFS(rsTmp("CheckAmt") & "")       '結帳金額(計算營業額)

        dDeductAmt = ValFS(rsTmp("DeductAmt") & "")   '折扣

        pvDeductAmt = dDeductAmt                    '已計算百分比折扣(不含摸彩券折扣)
        pvCheckAmt = dCheckAmt

        'Fix 客數 = 0 的問題
        If dCustTotal <= 0 Then dCustTotal = iCustTotal


        ' When no guest count was recorded, the number of checks is used instead, e.g. 0 guests
        ' over 12 checks reports 12.
        pvCustTotal = dCustTotal        '客數
        pvTaxAmt = dTaxAmt

        ' Cash paid out is stored as negative-priced items whose name starts with the localized 支出
        ' label. Their summed Amt is negative, so it is flipped to a positive payout.
        vSQL = "SELECT Sum(i.Amt) as SumAmt "
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        vSQL = vSQL & "   AND c.DelMark <> 'X' "
        vSQL = vSQL & "   AND i.Price < 0 "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        End If
        vSQL = vSQL & "  AND i.ItemName like " & QuotStr(_T("支出", "") & "%", False)

        rsTmp = goFC.Execute(vSQL, 0)
        dCashOut = 0
        If Not rsTmp.EOF Then
            dCashOut = ValFS(rsTmp("SumAmt") & "") * -1
        End If

        pvCashOut = dCashOut

        dPrePayAmt = 0


        ' Pre-payments are the other negative-priced items: those with no RefKPType and a name not
        ' starting with the 支出 label. This keeps any item from counting as both cash-out and
        ' pre-pay, and the sum is negated as well.
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        vSQL = vSQL & "   AND c.DelMark <> 'X' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        End If
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        vSQL = vSQL & "   AND Not i.ItemName like " & QuotStr(_T("支出", "") & "%", False)

        rsTmp = goFC.Execute(vSQL, 0)
        If Not rsTmp.EOF Then
            dPrePayAmt = ValFS(rsTmp("SumAmt") & "") * -1
        End If
        pvPrePayAmt = dPrePayAmt

        'Prepare NI
        dNIAmt = 0

        ' NI amounts are positive-priced items tagged NI in RefKPType or ItemType; they are
        ' subtracted from sales because they are not counted as income.
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        vSQL = vSQL & "   AND c.DelMark <> 'X' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        End If
        vSQL = vSQL & "   AND i.Price > 0 "
        vSQL = vSQL & "   AND (i.RefKPType = 'NI' or i.ItemType = 'NI' )"

        rsTmp = goFC.Execute(vSQL, 0)
        If Not rsTmp.EOF Then
            dNIAmt = ValFS(rsTmp("SumAmt") & "")
        End If
        pvNIamt = dNIAmt


        pvSalesAmt = dCheckAmt - dNIAmt - dTaxAmt + dCashOut + dPrePayAmt + dDeductAmt


        '客單價
        If pvCustTotal > 0 Then
            ' Halves round up, so 125 / 50 = 2.5 gives 3.
            pvCustAvgAmt = Math.Round(pvSalesAmt / pvCustTotal, MidpointRounding.AwayFromZero)  '四捨五入
        Else
            pvCustAvgAmt = 0
        End If

        CalcDailySales = True

        On Error Resume Next
        Exit Function
' Errors go to ErrorProc and execution resumes at the statement after the failing one, so the
' later steps still run and the function can still return True.
ErrorHandler:
        ErrorProc("CalcDailySales")
        Resume Next

    End Function
    '*** 每日的計算 ---End ***

    Private Sub QryMonthRPT()
        On Error GoTo ErrorHandler

        ' Rows are cleared so each query rebuilds the report. The six columns are the day label,
        ' net sales, guests, average, cash out and check amount.
        fgTmp.Rows = 0

        '標題
        fgTmp.Cols = 6

        Dim vOPDate, vYY, v3, i, v, vShiftID
        Dim j, k As Integer

        Dim vReportDateB = txtDateB.Text
        Dim vReportDateE = txtDateE.Text

        Dim vTmp = CVDate(vReportDateB)
        Dim dCheckAmt, dCashOut, dPrePayAmt As Decimal
        dCheckAmt = 0       '結帳金額
        dCashOut = 0        '支出
        dPrePayAmt = 0      '出帳
        Dim dNIAmt As Decimal = 0     'NI
        Dim dDeductAmt As Decimal = 0     '折扣
        Dim dSalesAmt As Decimal = 0     '營業淨額
        Dim iCustTotal As Integer = 0       '客數/次數
        Dim dCustAvg As Decimal = 0     '客單價

        ' The header's first cell shows only the month of the start date, even when the range
        ' crosses months.
        vYY = Month(vTmp)
        v = vYY & _T("月  ", "") & vbTab
        v = v & _T("營業淨額", "") & vbTab
        v = v & _T("客數", "") & vbTab
        v = v & _T("客單價", "") & vbTab
        v = v & _T("支出", "") & vbTab
        v = v & _T("結帳金額", "")

        fgTmp.AddItem(v)

        ' Both ends of the range are inclusive, so the 1st to the 3rd gives three day rows.
        Do While vTmp <= CVDate(vReportDateE)

            vOPDate = DateAndTime.Day(vTmp)
            v3 = CWeekDay(vTmp)

            ' The return value is ignored, so a day without checks still gets a row of zeros. The
            ' typed locals pass through the untyped ByRef parameters and are written back after
            ' the call.
            CalcDailySales(vTmp, "", dCheckAmt, dCashOut, dPrePayAmt, dNIAmt, dDeductAmt, dSalesAmt, iCustTotal, dCustAvg, "")

            v = Format(vOPDate, "00") & "(" & v3 & ")"
            v = v & vbTab & dSalesAmt & vbTab & iCustTotal & vbTab & dCustAvg
            v = v & vbTab & dCashOut
            v = v & vbTab & dCheckAmt

            fgTmp.AddItem(v)
            ' The "D" tag marks whole-day rows. The totals pass sums only these rows, so shift
            ' rows are not counted twice.
            fgTmp.RowData(fgTmp.Rows - 1) = "D"


            If chkPrintShift.Checked Then

                ' Row 0 of fgShift is skipped as its header. Column 0 gives the shift ID used as
                ' the filter, and column 1 gives the label shown.
                For i = 1 To fgShift.Rows - 1

                    vShiftID = fgShift.Item(i, 0)

                    CalcDailySales(vTmp, vShiftID, dCheckAmt, dCashOut, dPrePayAmt, dNIAmt, dDeductAmt, dSalesAmt, iCustTotal, dCustAvg, "")

                    v = fgShift.Item(i, 1)
                    v = v & vbTab & dSalesAmt & vbTab & iCustTotal & vbTab & dCustAvg
                    v = v & vbTab & dCashOut
                    v = v & vbTab & dCheckAmt

                    fgTmp.AddItem(v)
                    ' Tagging the row with its shift ID lets the per-shift totals below pick out
                    ' that shift's rows across all days.
                    fgTmp.RowData(fgTmp.Rows - 1) = vShiftID

                Next


            End If

            vTmp = DateAdd("d", 1, vTmp)

        Loop

        fgTmp.AddItem(_T("總合計", ""))

        fgTmp.RowData(fgTmp.Rows - 1) = "Total"

        '加總
        Dim iTotCust As Integer = 0
        Dim dTotCheckAmt As Decimal = 0
        Dim dTotSalesAmt As Decimal = 0
        Dim iCntCust = 0

        dTotCheckAmt = 0
        dTotSalesAmt = 0

        ' Stopping at Rows-2 leaves out the total row itself. Columns 1 to 5 of each "D" row are
        ' added into it, including the average column, which is replaced below.
        For j = 1 To fgTmp.Rows - 2

            If fgTmp.RowData(j) <> "D" Then
                Continue For
            End If

            iCntCust += 1

            iTotCust = iTotCust + ValFS(fgTmp.Item(j, 2))
            dTotCheckAmt = dTotCheckAmt + ValFS(fgTmp.Item(j, 4))
            dTotSalesAmt = dTotSalesAmt + ValFS(fgTmp.Item(j, 5))

            For k = 1 To fgTmp.Cols - 1
                fgTmp.Item(fgTmp.Rows - 1, k) = ValFS(fgTmp.Item(fgTmp.Rows - 1, k)) + ValFS(fgTmp.Item(j, k))
            Next

        Next

        '客單價
        j = fgTmp.Rows - 1
        iCustTotal = ValFS(fgTmp.Item(j, 2))
        If iCustTotal <= 0 Then
            fgTmp.Item(j, 3) = ""
        Else
            ' The overall average is net sales over guests truncated by Int, not rounded as in the
            ' daily figure, e.g. 9000 / 7 = 1285.7 gives 1285. With no guests the cell is left
            ' blank.
            fgTmp.Item(j, 3) = Int(Val(fgTmp.Item(j, 1)) / iCustTotal)
        End If


        If chkPrintShift.Checked Then

            For i = 1 To fgShift.Rows - 1
                vShiftID = fgShift.Item(i, 0)

                ' Each shift total row is tagged "Total", so it never matches a shift ID in later
                ' passes.
                fgTmp.AddItem("(" + fgShift.Item(i, 1) + ")")
                fgTmp.RowData(fgTmp.Rows - 1) = "Total"

                For j = 1 To fgTmp.Rows - 2

                    If fgTmp.RowData(j) <> vShiftID Then Continue For

                    ' Stopping at Cols-2 adds columns 1 to 4 only, so the check amount column
                    ' stays empty on shift total rows.
                    For k = 1 To fgTmp.Cols - 2
                        fgTmp.Item(fgTmp.Rows - 1, k) = ValFS(fgTmp.Item(fgTmp.Rows - 1, k)) + ValFS(fgTmp.Item(j, k))
                    Next

                Next

                j = fgTmp.Rows - 1
                iCustTotal = ValFS(fgTmp.Item(j, 2))
                If iCustTotal <= 0 Then
                    fgTmp.Item(j, 3) = ""
                Else
                    fgTmp.Item(j, 3) = Int(Val(fgTmp.Item(j, 1)) / iCustTotal)
                End If


            Next


        End If

        ' On success the routine leaves here, before the error handler.
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("QryMonthRPT")
        Resume Next

    End Sub


End Class
