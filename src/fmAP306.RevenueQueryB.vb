' Builds a day-by-day revenue summary for a date range in the fgMReport grid, with one row per
' operating date followed by a final totals row. A run of ADODB queries over ORDERI items and
' OCHECK bills fills one raw-amount column per day, mostly through queries grouped by OPDate. A
' second pass over the day rows then derives subtotals, average spend per customer and net revenue
' from those columns. It also adds each column into the totals row. The grid must already have its
' rows laid out, with each day row's date in RowData, because the row arithmetic and both per-day
' loops depend on it.
Imports C1.Win.C1FlexGrid
Imports C1.Win.C1Command
Imports ADODB

Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form
#Region "Query Function"
    ''' <summary>
    ''' pvDateB must be the date of grid row 1, since each result row is placed by its day offset
    ''' from pvDateB. The derived columns are computed by reading back the grid text written by the
    ''' earlier queries, so the raw-amount sections must run before the second per-day loop. An
    ''' error part-way through leaves the columns filled so far in place.
    ''' </summary>
    Private Sub QryMReport1(ByVal pvDateB As Object, ByVal pvDateE As Object)
        '20130124 加上顧客數為0時，以帳單數為顧客數
        'QryMReport() Function

        On Error GoTo ErrHand
        Dim I As Integer
        Dim rc As FitsRS
        Dim SumAmt As Decimal
        Dim CheckNum As Integer
        Dim CustNum As Integer
        Dim DD1 As Date
        Dim vvSVAmt As Object
        Dim vvDiscAmt As Object
        Dim vvTaxAmt As Object
        Dim vvTCheckAmt As Object
        Dim vvODAmt As Decimal
        Dim vvOCAmt As Decimal
        Dim vvOAmt As Object
        Dim vvVAmt As Decimal
        Dim vvDeductAmt As Object
        Dim vvOPDate As Object
        Dim vvI As Integer
        Dim vvPayAmt1 As Object
        Dim vvPayAmt2 As Object
        Dim vvPayAmt3 As Object
        Dim vvPayAmt4 As Object
        Dim vvMOpDate As Object
        '20150622 For 付現,X月份
        Dim vvGPayType1 As String = ""
        Dim vvGPayType2 As String = ""
        Dim vvGPayType3 As String = ""
        Dim vvGPayType4 As String = ""

        Call bmBK3.getMainPayType(vvGPayType1, vvGPayType2, vvGPayType3, vvGPayType4) '主要付現方式 '20150612


        '*** 營業收入  start
        bmADODB.vSQL = ""
        ' Gross sales sums items with a non-negative price, leaving out items whose ItemType or
        ' RefKPType is 'NI'. Those 'NI' items are counted separately further down.
        bmADODB.vSQL = bmADODB.vSQL & "SELECT c.OPDate  , Sum(i.Amt) as SumAmt "
        bmADODB.vSQL = bmADODB.vSQL & "  FROM ORDERI i left Join Ocheck c "
        bmADODB.vSQL = bmADODB.vSQL & "    on i.RefCheckNo = c.CheckNo"
        ' A missing check gives a NULL BillTime, which fails this test. The LEFT JOIN therefore
        ' keeps only items that belong to a check with a bill time.
        bmADODB.vSQL = bmADODB.vSQL & " Where c.BillTime <> '' "
        bmADODB.vSQL = bmADODB.vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.Price >= 0 "
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.ItemType <> 'NI' "
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate >= " & FitsDB.goFC.QuotDate(pvDateB)
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate <= " & FitsDB.goFC.QuotDate(pvDateE)
        bmADODB.vSQL = bmADODB.vSQL & " GROUP BY c.OPDate"
        bmADODB.vSQL = bmADODB.vSQL & " Order By c.OPDate "

        rc = FitsDB.goFC.Execute(bmADODB.vSQL, 0)

        While rc.EOF = False
            SumAmt = bmBase.ValFS(rc("SumAmt") & "")
            vvOPDate = rc("OPDate") & ""
            ' For example, with pvDateB on the 1st and an OPDate on the 3rd, DateDiff returns 2,
            ' so the value lands in row 3.
            I = DateDiff("d", pvDateB, vvOPDate) + 1
            ' The absolute value is stored, so a day whose sum is negative still shows a positive
            ' amount.
            fgMReport.Item(I, MREPORT_TotalAmt) = bmBase.FormatFS(Math.Abs(SumAmt), bmBase.gAmtFmt)
            rc.MoveNext()
        End While

        '***營業收入 End

        '*** 顧客數與帳單數 start 20090702
        bmADODB.vSQL = ""
        ' This query works on OCHECK alone and returns, per operating date, the bill-level
        ' service, discount and tax sums, the customer total and the bill count.
        bmADODB.vSQL = bmADODB.vSQL & "SELECT OPDate "
        bmADODB.vSQL = bmADODB.vSQL & "   , Sum(Service) as ServiceAmt "
        bmADODB.vSQL = bmADODB.vSQL & "   , Sum(Discount) as DiscountAmt "
        bmADODB.vSQL = bmADODB.vSQL & "   , Sum(Tax) as TaxAmt "
        bmADODB.vSQL = bmADODB.vSQL & "   , Sum(DeductAmt) as SVDeductAmt "
        bmADODB.vSQL = bmADODB.vSQL & "   , Sum(CheckAmt) as TCheckAmt "
        bmADODB.vSQL = bmADODB.vSQL & "   , Sum(CustTotal) as CustTotal "
        bmADODB.vSQL = bmADODB.vSQL & "   , Count(CheckNo) as CountCheck "
        bmADODB.vSQL = bmADODB.vSQL & " From OCHECK"
        bmADODB.vSQL = bmADODB.vSQL & " Where BillTime <> '' "
        bmADODB.vSQL = bmADODB.vSQL & "   And OPDate >= " & FitsDB.goFC.QuotDate(pvDateB)
        bmADODB.vSQL = bmADODB.vSQL & "   And OPDate <= " & FitsDB.goFC.QuotDate(pvDateE)
        bmADODB.vSQL = bmADODB.vSQL & " GROUP BY OPDate"
        bmADODB.vSQL = bmADODB.vSQL & " Order By OPDate "
        rc = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
        While rc.EOF = False
            vvDiscAmt = bmBase.ValFS(rc("DiscountAmt") & "")
            vvTaxAmt = bmBase.ValFS(rc("TaxAmt") & "")
            vvSVAmt = bmBase.ValFS(rc("ServiceAmt") & "")
            vvOPDate = rc("OPDate") & ""
            I = DateDiff("d", pvDateB, vvOPDate) + 1

            vvDeductAmt = bmBase.ValFS(rc("SVDeductAmt") & "")
            vvTCheckAmt = bmBase.ValFS(rc("TCheckAmt") & "")
            ' Convert.ToInt32 rounds the parsed value to a whole customer count.
            CustNum = Convert.ToInt32(bmBase.ValFS(rc("CustTotal") & ""))
            CheckNum = Convert.ToInt32(bmBase.ValFS(rc("CountCheck") & ""))

            '20130124 加上顧客數為0時，以帳單數為顧客數
            If CustNum = 0 Then
                ' For example, a day with CustTotal 0 and 12 bills reports 12 customers, which
                ' keeps the average-spend division below usable.
                CustNum = CheckNum
            End If
            fgMReport.Item(I, MREPORT_CustCount) = CustNum & ""
            fgMReport.Item(I, MREPORT_DiscountAmt) = bmBase.FormatFS(Math.Abs(vvDiscAmt), bmBase.gAmtFmt)
            fgMReport.Item(I, MREPORT_TaxAmt) = bmBase.FormatFS(Math.Abs(vvTaxAmt), bmBase.gAmtFmt)
            fgMReport.Item(I, MREPORT_ServiceAmt) = bmBase.FormatFS(Math.Abs(vvSVAmt), bmBase.gAmtFmt)
            rc.MoveNext()
        End While

        '***顧客數 End
        '*** 每日現金流量   (每日交易數 - 每日付現數)
        For I = 1 To fgMReport.Rows - 2 '合計不用處理
            DD1 = fgMReport.RowData(I)

            ' An aggregate with no GROUP BY returns one row even when nothing matches, so the
            ' field is read without an EOF check. A NULL sum becomes an empty string through the &
            ' "".
            bmADODB.vSQL = "Select Sum(Amt) as DayOrderAmt"
            bmADODB.vSQL = bmADODB.vSQL & "  From ORDERI "
            bmADODB.vSQL = bmADODB.vSQL & "  Where ORDERI.OPDate = " & FitsDB.goFC.QuotDate(DD1)
            bmADODB.vSQL = bmADODB.vSQL & "    AND ORDERI.RefCheckNo <> '' "
            rc = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
            vvODAmt = bmBase.ValFS(rc("DayOrderAmt") & "")

            bmADODB.vSQL = "Select Sum(OrderAmt) as DayOrderAmt"
            bmADODB.vSQL = bmADODB.vSQL & "  From OCHECK "
            bmADODB.vSQL = bmADODB.vSQL & "  Where OPDate = " & FitsDB.goFC.QuotDate(DD1)
            bmADODB.vSQL = bmADODB.vSQL & "    AND BillTime <> '' "
            rc = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
            vvOCAmt = bmBase.ValFS(rc("DayOrderAmt") & "")

            ' The result is the day's OCHECK OrderAmt minus its ORDERI Amt and keeps its sign,
            ' e.g. 5000 - 4800 = 200.
            SumAmt = vvOCAmt - vvODAmt
            fgMReport.Item(I, MREPORT_DiffOrderAmt) = bmBase.FormatFS(SumAmt, bmBase.gAmtFmt)
        Next

        '20120813改為雜支
        '*** 雜支  start
        bmADODB.vSQL = "SELECT c.opdate   "
        bmADODB.vSQL = bmADODB.vSQL & "   , Sum(i.Amt) as SumAmt"
        bmADODB.vSQL = bmADODB.vSQL & "  FROM ORDERI i Left Join Ocheck c "
        bmADODB.vSQL = bmADODB.vSQL & "    on i.RefCheckNo = c.CheckNo"
        bmADODB.vSQL = bmADODB.vSQL & " Where c.BillTime <> '' "
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.Price < 0 "
        ' The <> '' test also drops rows where RefKPType is NULL; those rows go to the next
        ' section.
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.RefKPType <> '' "
        bmADODB.vSQL = bmADODB.vSQL & "  AND Not ItemName like " & bmBase.QuotStr(bmBase._T("支出", "") & "%", False)
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.itemname <> " & bmBase.QuotStr(bmBase._T("IC抵扣", ""), False)
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate >= " & FitsDB.goFC.QuotDate(pvDateB)
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate <= " & FitsDB.goFC.QuotDate(pvDateE)
        bmADODB.vSQL = bmADODB.vSQL & "  GROUP BY c.OPDate"
        bmADODB.vSQL = bmADODB.vSQL & " ORDER BY c.OPDate "
        rc = FitsDB.goFC.Execute(bmADODB.vSQL, 0)

        While rc.EOF = False
            SumAmt = bmBase.ValFS(rc("SumAmt") & "")
            vvOPDate = rc("OPDate") & ""
            I = DateDiff("d", pvDateB, vvOPDate) + 1
            fgMReport.Item(I, MREPORT_TotalSaleAdjust) = bmBase.FormatFS(Math.Abs(SumAmt), bmBase.gAmtFmt)
            rc.MoveNext()
        End While

        '*** 雜支 End


        '*** 其他現金支出  start
        bmADODB.vSQL = "SELECT c.opdate   "
        bmADODB.vSQL = bmADODB.vSQL & "   , Sum(i.Amt) as SumAmt"
        bmADODB.vSQL = bmADODB.vSQL & "  FROM ORDERI i Left Join Ocheck c "
        bmADODB.vSQL = bmADODB.vSQL & "    on i.RefCheckNo = c.CheckNo"
        bmADODB.vSQL = bmADODB.vSQL & " Where c.BillTime <> '' "
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.Price < 0 "
        bmADODB.vSQL = bmADODB.vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        bmADODB.vSQL = bmADODB.vSQL & "  AND Not ItemName like " & bmBase.QuotStr(bmBase._T("支出", "") & "%", False)
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.itemname <> " & bmBase.QuotStr(bmBase._T("IC抵扣", ""), False)
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate >= " & FitsDB.goFC.QuotDate(pvDateB)
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate <= " & FitsDB.goFC.QuotDate(pvDateE)
        bmADODB.vSQL = bmADODB.vSQL & "  GROUP BY c.OPDate"
        bmADODB.vSQL = bmADODB.vSQL & " ORDER BY c.OPDate "
        rc = FitsDB.goFC.Execute(bmADODB.vSQL, 0)

        While rc.EOF = False
            SumAmt = bmBase.ValFS(rc("SumAmt") & "")
            vvOPDate = rc("OPDate") & ""
            I = DateDiff("d", pvDateB, vvOPDate) + 1
            vvOAmt = Math.Abs(SumAmt)
            fgMReport.Item(I, MREPORT_TotalDeductAmt) = bmBase.FormatFS(vvOAmt, bmBase.gAmtFmt)
            rc.MoveNext()
        End While
        '*** 其他現金支出 End

        '*** 折扣金額  start
        bmADODB.vSQL = "SELECT c.opdate   "
        bmADODB.vSQL = bmADODB.vSQL & "   , Sum(i.Amt) as SumAmt"
        bmADODB.vSQL = bmADODB.vSQL & "  FROM ORDERI i Left Join Ocheck c "
        bmADODB.vSQL = bmADODB.vSQL & "    on i.RefCheckNo = c.CheckNo"
        bmADODB.vSQL = bmADODB.vSQL & " Where c.BillTime <> '' "
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.Price < 0 "
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.itemname = " & bmBase.QuotStr(bmBase._T("IC抵扣", ""), False)
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate >= " & FitsDB.goFC.QuotDate(pvDateB)
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate <= " & FitsDB.goFC.QuotDate(pvDateE)
        bmADODB.vSQL = bmADODB.vSQL & "  GROUP BY c.OPDate"
        bmADODB.vSQL = bmADODB.vSQL & " ORDER BY c.OPDate "
        rc = FitsDB.goFC.Execute(bmADODB.vSQL, 0)

        While rc.EOF = False
            SumAmt = bmBase.ValFS(rc("SumAmt") & "")
            vvOPDate = rc("OPDate") & ""
            I = DateDiff("d", pvDateB, vvOPDate) + 1
            vvDeductAmt = Math.Abs(SumAmt)
            fgMReport.Item(I, MREPORT_SVDeductAmt) = bmBase.FormatFS(vvDeductAmt, bmBase.gAmtFmt)
            rc.MoveNext()
        End While
        '*** 折扣金額 End

        '*** 預收儲值金  start  '20130108修改
        bmADODB.vSQL = ""
        bmADODB.vSQL = bmADODB.vSQL & "SELECT c.OPDate , Sum(i.Amt) as SumAmt "
        bmADODB.vSQL = bmADODB.vSQL & "  FROM ORDERI i Left Join Ocheck c "
        bmADODB.vSQL = bmADODB.vSQL & "    on i.RefCheckNo = c.CheckNo"
        bmADODB.vSQL = bmADODB.vSQL & " Where c.BillTime <> '' "
        bmADODB.vSQL = bmADODB.vSQL & "   AND ( i.RefKPType = 'NI' )"
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.Price >= 0 "
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate >= " & FitsDB.goFC.QuotDate(pvDateB)
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate <= " & FitsDB.goFC.QuotDate(pvDateE)
        bmADODB.vSQL = bmADODB.vSQL & "  GROUP BY c.OPDate"
        bmADODB.vSQL = bmADODB.vSQL & " ORDER BY c.OPDate "
        rc = FitsDB.goFC.Execute(bmADODB.vSQL, 0)

        While rc.EOF = False
            SumAmt = bmBase.ValFS(rc("SumAmt") & "")
            vvOPDate = rc("OPDate") & ""
            I = DateDiff("d", pvDateB, vvOPDate) + 1
            fgMReport.Item(I, MREPORT_TotalPrePay) = bmBase.FormatFS(Math.Abs(SumAmt), bmBase.gAmtFmt)
            rc.MoveNext()
        End While

        '*** 預收儲值金 End
        '雜項支出
        bmADODB.vSQL = "SELECT c.OPDate , Sum(i.Amt) as SumAmt "
        bmADODB.vSQL = bmADODB.vSQL & "  FROM ORDERI i Left Join Ocheck c "
        bmADODB.vSQL = bmADODB.vSQL & "    on i.RefCheckNo = c.CheckNo"
        bmADODB.vSQL = bmADODB.vSQL & " Where c.BillTime <> '' "
        bmADODB.vSQL = bmADODB.vSQL & "  AND ItemName like " & bmBase.QuotStr(bmBase._T("支出", "") & "%", False)
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate >= " & FitsDB.goFC.QuotDate(pvDateB)
        bmADODB.vSQL = bmADODB.vSQL & "   And c.OPDate <= " & FitsDB.goFC.QuotDate(pvDateE)
        bmADODB.vSQL = bmADODB.vSQL & "  GROUP BY c.OPDate"
        bmADODB.vSQL = bmADODB.vSQL & " ORDER BY c.OPDate "
        rc = FitsDB.goFC.Execute(bmADODB.vSQL, 0)

        While rc.EOF = False
            SumAmt = bmBase.ValFS(rc("SumAmt") & "")
            vvOPDate = rc("OPDate") & ""
            I = DateDiff("d", pvDateB, vvOPDate) + 1
            fgMReport.Item(I, MREPORT_ExpenseAmt) = bmBase.FormatFS(Math.Abs(SumAmt), bmBase.gAmtFmt)
            rc.MoveNext()
        End While

        '***找未收帳 start
        For I = 1 To fgMReport.Rows - 2 '合計不用處理
            vvMOpDate = bmBase.FormatFS(fgMReport.RowData(I), bmBase.gCalendar)
            vvVAmt = 0
            bmADODB.vSQL = ""
            ' Items billed at zero amount but carrying a positive price are valued at Qty * Price.
            ' For example, 2 × 150 adds 300 to the day's free-item amount.
            bmADODB.vSQL = bmADODB.vSQL & "SELECT Sum(Qty * Price) as SumAmt "
            bmADODB.vSQL = bmADODB.vSQL & "  FROM ORDERI i Left Join Ocheck c "
            bmADODB.vSQL = bmADODB.vSQL & "    on i.RefCheckNo = c.CheckNo" '以廚房單長雜項
            bmADODB.vSQL = bmADODB.vSQL & " Where c.OPDate = " & FitsDB.goFC.QuotDate(vvMOpDate)
            bmADODB.vSQL = bmADODB.vSQL & "   AND c.BillTime <> '' "
            bmADODB.vSQL = bmADODB.vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
            bmADODB.vSQL = bmADODB.vSQL & "   AND i.ItemType <> 'NI' "
            bmADODB.vSQL = bmADODB.vSQL & "   AND i.Amt = 0 "
            bmADODB.vSQL = bmADODB.vSQL & "    AND i.Price > 0 "

            rc = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
            ' This aggregate also returns a single row, so the EOF check always finds data. A NULL
            ' sum still arrives as an empty string.
            If rc.EOF = False Then
                vvVAmt = bmBase.ValFS(rc("SumAmt") & "")
            End If

            '20120814 "現金支出6這裡無須再理會
            vvOPDate = 0
            bmADODB.vSQL = "Select Sum(PayAmt1) as TPayAmt1 , "
            bmADODB.vSQL = bmADODB.vSQL & " Sum(PayAmt2) as TPayAmt2 , "
            bmADODB.vSQL = bmADODB.vSQL & " Sum(PayAmt3) as TPayAmt3 , "
            bmADODB.vSQL = bmADODB.vSQL & " Sum(PayAmt4) as TPayAmt4  "
            bmADODB.vSQL = bmADODB.vSQL & " From OCheck "
            bmADODB.vSQL = bmADODB.vSQL & " where OPDate = " & FitsDB.goFC.QuotDate(vvMOpDate)
            rc = FitsDB.goFC.Execute(bmADODB.vSQL, 0)

            If rc.EOF = True Then
                vvPayAmt1 = 0
                vvPayAmt2 = 0
                vvPayAmt3 = 0
                vvPayAmt4 = 0
            Else
                vvPayAmt1 = bmBase.ValFS(rc("TPayAmt1") & "") '單位A付現
                vvPayAmt2 = bmBase.ValFS(rc("TPayAmt2") & "") '單位B付現
                vvPayAmt3 = bmBase.ValFS(rc("TPayAmt3") & "")
                vvPayAmt4 = bmBase.ValFS(rc("TPayAmt4") & "")
            End If
            If I <> fgMReport.Rows - 1 Then
                fgMReport.Item(I, MREPORT_ItemFreeAmt) = bmBase.FormatFS(vvVAmt, bmBase.gAmtFmt)  ' 額外收入 "+"
            End If
            '損益計算
            fgMReport.Item(I, MREPORT_TotalSale1) = bmBase.FormatFS(bmBase.ValFS(fgMReport.Item(I, MREPORT_TotalAmt)) + bmBase.ValFS(fgMReport.Item(I, MREPORT_ServiceAmt)) + bmBase.ValFS(fgMReport.Item(I, MREPORT_DiffOrderAmt)) _
            ,
            bmBase.gAmtFmt)

            ' Continuing the example, 11000 - TotalSaleAdjust 200 - DiscountAmt 300 gives
            ' TotalSale2 10500. PosAmt below then adds tax and prepaid amounts to TotalSale2 and
            ' subtracts expense, IC抵扣 and other cash deductions.
            fgMReport.Item(I, MREPORT_TotalSale2) = bmBase.FormatFS(bmBase.ValFS(fgMReport.Item(I, MREPORT_TotalSale1)) - bmBase.ValFS(fgMReport.Item(I, MREPORT_TotalSaleAdjust)) - bmBase.ValFS(fgMReport.Item(I, MREPORT_DiscountAmt)) _
            ,
            bmBase.gAmtFmt)

            ' A day with no bills has an empty CustCount cell, and this line reads it back as the
            ' customer count. Otherwise TotalSale2 10500 over 21 customers gives an average of
            ' 500, truncated by Int.
            CustNum = Convert.ToInt32(bmBase.ValFS(fgMReport.Item(I, MREPORT_CustCount)))
            '單一顧客消費
            If CustNum <= 0 Then
                ' This branch leaves the average blank so there is no division by zero. The totals
                ' loop below then writes "0" into the blank cell.
                fgMReport.Item(I, MREPORT_AVGPRICE) = ""
            Else
                '2010/05/11
                fgMReport.Item(I, MREPORT_AVGPRICE) = "" & Int(bmBase.ValFS(fgMReport.Item(I, MREPORT_TotalSale2) / CustNum))
            End If
            '實質營收
            fgMReport.Item(I, MREPORT_PosAmt) = bmBase.FormatFS((bmBase.ValFS(fgMReport.Item(I, MREPORT_TotalSale2)) + bmBase.ValFS(fgMReport.Item(I, MREPORT_TaxAmt)) _
            - bmBase.ValFS(fgMReport.Item(I, MREPORT_ExpenseAmt)) + bmBase.ValFS(fgMReport.Item(I, MREPORT_TotalPrePay)) _
             - bmBase.ValFS(fgMReport.Item(I, MREPORT_SVDeductAmt)) - (bmBase.ValFS(fgMReport.Item(I, MREPORT_TotalDeductAmt)))) _
                                                              , bmBase.gAmtFmt)
            '合計處理
            For vvI = 1 To fgMReport.Cols - 2
                ' Only columns 1 to Cols-2 take part. A blank day cell is set to "0", and a
                ' non-blank one is added into the same column of the totals row.
                If fgMReport.Item(I, vvI) = "" Then
                    fgMReport.Item(I, vvI) = "0"
                Else
                    If I <> fgMReport.Rows - 1 Then
                        '20130319
                        '這樣寫才行，不知道為什麼？=bmbase... 不通
                        fgMReport.Item(fgMReport.Rows - 1, vvI) = (bmBase.ValFS(fgMReport.Item(fgMReport.Rows - 1, vvI)) + bmBase.ValFS(fgMReport.Item(I, vvI)))
                        ' The totals loop also sums the per-day averages. After the loop, the
                        ' totals-row average is recomputed as total TotalSale2 over total
                        ' customers whenever that count is above zero, e.g. 21000 / 42 = 500.
                        fgMReport.Item(fgMReport.Rows - 1, vvI) = bmBase.FormatFS(fgMReport.Item(fgMReport.Rows - 1, vvI), bmBase.gAmtFmt)
                    End If
                End If
            Next
        Next
        '合計單一顧客消費，須重新計算
        '消費總額 / 消費總數
        '2010/05/11
        If bmBase.ValFS(fgMReport.Item(fgMReport.Rows - 1, MREPORT_CustCount)) > 0 Then fgMReport.Item(fgMReport.Rows - 1, MREPORT_AVGPRICE) = "" & Int(bmBase.ValFS((fgMReport.Item(fgMReport.Rows - 1, MREPORT_TotalSale2) / fgMReport.Item(fgMReport.Rows - 1, MREPORT_CustCount))))
' Both the normal path and the error path leave through this label. On Error Resume Next stops any
' error raised while exiting from re-entering the handler.
Exit_Flag:
        On Error Resume Next
        Exit Sub

ErrHand:
        ' The routine tag is passed to bmBase.ErrorProc, and control then returns through
        ' Exit_Flag with the grid as filled up to the failure.
        bmBase.ErrorProc("fmBK0306_QryMReport1")
        GoTo Exit_Flag
        Resume Next

    End Sub

#End Region
#Region "Private Function"
#End Region
End Class
