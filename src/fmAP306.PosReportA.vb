' Builds a monthly POS cashier report for the date range typed or picked into txtDateB and
' txtDateE. Each day gets one row and a bold totals row comes last, each written both to the
' VSPrinter document and to frmPrint's grid through AddFGLine. For each day, cmdPrint_Click reads
' the order amount from m_check, settled-check sums from OCHECK, and expense items from ORDERI,
' then adds them into running totals. CalcDay_U_Total separately derives one day's order,
' discount, sales, guest count and per-guest average through ByRef parameters. Every handler
' reports errors through ErrorProc and then leaves through NextStep.
Imports C1.Win.C1FlexGrid

Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form

    Dim msVER_ID As String = "U.250203"
    Dim mvWithKPTypeK As String = ""

    ''' <summary>
    ''' Shows a tooltip on the program label with the time stamp of the running executable, located
    ''' as the startup folder plus the assembly's file name.
    ''' </summary>
    Private Sub lblProgID_Click(sender As System.Object, e As System.EventArgs) Handles lblProgID.Click
        On Error GoTo ErrHand
        Dim cToolTip As ToolTip = New ToolTip
        Dim oFileInfo As System.IO.FileInfo
        Dim sPath As String
        sPath = Application.StartupPath
        Dim appPath = Reflection.Assembly.GetExecutingAssembly.Location
        Dim fileName = System.IO.Path.GetFileName(appPath)
        oFileInfo = My.Computer.FileSystem.GetFileInfo(sPath & "\" & fileName)
        ' CreationTime is read, so the tooltip shows when the file was created rather than when it
        ' was last written.
        Dim LastModifyDate = oFileInfo.CreationTime
        cToolTip.SetToolTip(lblProgID, LastModifyDate)
NextStep:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("lblProgID_Click")
        Resume NextStep
    End Sub

#Region "  - Initial Components and variables -   "

    ''' <summary>
    ''' initForm is called only after InitializeComponent, so the designer controls already exist
    ''' when it runs.
    ''' </summary>
    Public Sub New()

        ' 此為設計工具所需的呼叫。
        InitializeComponent()

        ' 在 InitializeComponent() 呼叫之後加入任何初始設定。

        initForm()

    End Sub


#End Region

    ''' <summary>
    ''' Builds and previews the report. Any error, including invalid date text rejected by CVDate,
    ''' goes to ErrorProc. Control then jumps to NextStep, which skips ShowDialog but still disposes
    ''' the print form.
    ''' </summary>
    Private Sub cmdPrint_Click(sender As System.Object, e As System.EventArgs) Handles cmdPrint.Click
        On Error GoTo ErrHand
        Dim sDayB As Object
        Dim sDayE As Object
        Dim sCurr As Object
        Dim oRs As FitsRS
        Dim sRptFile As String
        Dim sTitle1 As String
        Dim sCol As String
        Dim sStr As String
        Dim sTmp As String

        Dim cntCheck As Integer
        Dim sumCntCheck As Integer
        Dim sdCalc As Object
        'Cash
        Dim sdCashAmt As Decimal
        Dim sdPayAmt1 As Decimal
        Dim sdPayAmt2 As Decimal
        Dim sdPayAmt3 As Decimal
        Dim sdPayAmt4 As Decimal
        Dim sdOtherAmt As Decimal
        Dim sdCheckAmt As Decimal

        Dim sdOrderAmt As Object
        Dim sdCustTotal As Decimal
        Dim sdCashIn As Decimal
        Dim sdTotCash As Decimal
        Dim sdTotPayAmt1 As Decimal
        Dim sdTotPayAmt2 As Decimal
        Dim sdTotPayAmt3 As Decimal
        Dim sdTotPayAmt4 As Decimal
        Dim sdTotOtherAmt As Decimal
        Dim sdTotCheckAmt As Decimal
        Dim sdSumAmt As Decimal
        Dim sdPayAmt As Decimal
        Dim sCnt As Decimal
        Dim sWeekDay As Object
        Dim nvCustAvg As Object

        sRptFile = ""

        Dim oFrmPrint As New frmPrint

        oFrmPrint.fvProgID = "BK0306(A)"
        oFrmPrint.ResetPage(16)
        oFrmPrint.AddFGLine(_T("POS收銀月報表", ""))

        Dim sDateB As String = txtDateB.Text
        Dim sDateE As String = txtDateE.Text

        sDayB = CVDate(sDateB)
        sDayE = CVDate(sDateE)

        oFrmPrint.fvHeader = _T("收銀月報表_", "") & FormatFS(sDateB, "yyyyMM") & ".pdf"

        ' TableSep makes '#' the column separator and ';' the row terminator in sCol, sTitle1 and
        ' every row string below.
        With oFrmPrint.vsp
            .DocName = sRptFile & "_" & _T("收銀月報表_", "") & FormatFS(sDateB, "yyyyMM") & ".pdf"
            .TableSep = "#;"
            .FontName = "Tahoma"

            .StartDoc()

            '標題
            .CurrentY = .CurrentY + 200
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftMiddle
            .Paragraph = _T("統計期間", "") & " : " & sDateB & _T("至", "") & sDateE
            oFrmPrint.AddFGLine(_T("統計期間", "") & " : " & sDateB & _T("至", "") & sDateE)
            .CurrentY = .CurrentY + 200
            '欄位
            .FontSize = 9
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taJustMiddle
            ' Twelve right-aligned column widths, matching the twelve captions in sTitle1: six
            ' fixed columns, four payment types, other, and POS total.
            sCol = ">760#>580#>600#>720#>1000#>800#"
            sCol = sCol & ">1000#>1000#>1100#>900#>750#>1200;"

            Dim stPay1 As String = ""
            Dim stPay2 As String = ""
            Dim stPay3 As String = ""
            Dim stPay4 As String = ""
            ' The four strings become the captions of the PayAmt1 to PayAmt4 columns, in that
            ' order.
            getMainPayType(stPay1, stPay2, stPay3, stPay4)

            sTitle1 = _T("日期#客數#單數#客單價#現金收入# -支出#", "")
            sTitle1 = sTitle1 & stPay1 & "#" & stPay2 & "#" & stPay3 & "#" & stPay4

            sTitle1 = sTitle1 & "#" & _T("其它", "") & "#POS" & _T("收款額", "") & ";"
            sTmp = sTitle1
            .AddTable(sCol, "", sTmp)
            oFrmPrint.AddFGLine(sTmp)

            ' The daily loop starts at the begin date. sCnt, sdPayAmt, sdCashIn and sdTotCheckAmt
            ' are not reset here and rely on starting at zero as fresh locals.
            sCurr = sDayB
            sdTotPayAmt1 = 0
            sdTotPayAmt2 = 0
            sdTotPayAmt3 = 0
            sdTotPayAmt4 = 0
            sdTotOtherAmt = 0
            cntCheck = 0
            sumCntCheck = 0
            sdSumAmt = 0
            sdTotCash = 0
            sdOrderAmt = 0
            sdTotCash = 0

            ' Dates are compared inclusively. If the begin date is after the end date, no day rows
            ' are produced and the totals row shows zeros.
            While sCurr <= sDayE
                vSQL = "Select orderamt from m_check "
                vSQL = vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(sCurr)
                ' Only the first m_check row for the day is read, and a day without one counts as
                ' 0. sdCalc is kept for that day's per-guest average.
                oRs = FitsDB.goFC.Execute(vSQL, 0)
                If oRs.EOF Then
                    sdCalc = 0
                Else
                    sdCalc = Val(oRs("OrderAmt") & "")
                End If
                sdOrderAmt += sdCalc

                sWeekDay = CWeekDay(sCurr)
                sdPayAmt1 = 0
                sdPayAmt2 = 0
                sdPayAmt3 = 0
                sdPayAmt4 = 0
                sdOtherAmt = 0
                sdCustTotal = 0
                sdCashAmt = 0
                sdCheckAmt = 0

                ' OtherAmt is whatever part of CheckAmt is not cash or one of the four pay types,
                ' so cash, the four pay types and other add up to CheckAmt. Deleted checks
                ' (DelMark 'X') and checks with an empty BillTime are left out.
                vSQL = " Select Count(CheckNo) as CountCheck, Sum(CustTotal) as CustTotal"

                vSQL = vSQL & "  , Sum(CashAmt) as CashAmt"
                vSQL = vSQL & "  , Sum(PayAmt1) as PayAmt1"
                vSQL = vSQL & "  , Sum(PayAmt2) as PayAmt2"
                vSQL = vSQL & "  , Sum(PayAmt3) as PayAmt3"
                vSQL = vSQL & "  , Sum(PayAmt4) as PayAmt4"
                vSQL = vSQL & "  , Sum(CheckAmt - CashAmt - PayAmt1 - PayAmt2 - PayAmt3 - PayAmt4 ) as OtherAmt"
                vSQL = vSQL & "  , Sum(CheckAmt) as CheckAmt"

                vSQL = vSQL & " From OCHECK Where OPDate = " & FitsDB.goFC.QuotDate(sCurr)

                vSQL = vSQL & "   AND DelMark <> 'X' "
                vSQL = vSQL & "   AND BillTime <> '' "
                oRs = FitsDB.goFC.Execute(vSQL, 0)
                If Not oRs.EOF Then
                    ' Val of the value concatenated with "" turns a NULL sum from a day with no
                    ' checks into 0.
                    sdCustTotal = Val(oRs("CustTotal") & "")
                    sdCashAmt = Val(oRs("CashAmt") & "")
                    sdPayAmt1 = Val(oRs("PayAmt1") & "")
                    sdPayAmt2 = Val(oRs("PayAmt2") & "")
                    sdPayAmt3 = Val(oRs("PayAmt3") & "")
                    sdPayAmt4 = Val(oRs("PayAmt4") & "")
                    sdOtherAmt = Val(oRs("otheramt") & "")
                    sdCheckAmt = Val(oRs("CheckAmt") & "")
                    cntCheck = Val(oRs("CountCheck") & "")
                End If
                ' Sums ORDERI items whose name starts with the localized expense label, on the
                ' same settled, non-deleted checks.
                vSQL = "SELECT Sum(i.Amt) as SumAmt "

                vSQL = vSQL & "  FROM ORDERI i LEFT JOIN "
                vSQL = vSQL & "       OCHECK c ON i.RefCheckNo = c.checkno "

                vSQL = vSQL & " Where c.OPDate = " & FitsDB.goFC.QuotDate(sCurr)
                vSQL = vSQL & "   AND c.BillTime <> '' "
                vSQL = vSQL & "  AND c.DelMark <> 'X' "

                vSQL = vSQL & " AND i.ItemName like " & QuotStr(_T("支出", "") & "%", False)
                oRs = FitsDB.goFC.Execute(vSQL, 0)
                sdSumAmt = 0
                If Not oRs.EOF Then
                    sdSumAmt = ValFS(oRs("SumAmt") & "")
                End If
                ' The cash column is net of expenses. For example, CashAmt 5000 with an expense
                ' sum of 300 prints 4700.
                sdCashAmt -= sdSumAmt

                sCnt += 1

                ' sdPayAmt accumulates guest counts, sdTotCash accumulates expenses, and sdCashIn
                ' accumulates net cash for the totals row.
                sdPayAmt += sdCustTotal
                sdTotCash += sdSumAmt
                sdCashIn += sdCashAmt

                sdTotPayAmt1 += sdPayAmt1
                sdTotPayAmt2 += sdPayAmt2
                sdTotPayAmt3 += sdPayAmt3
                sdTotPayAmt4 += sdPayAmt4
                sdTotOtherAmt += sdOtherAmt
                sdTotCheckAmt += sdCheckAmt
                sumCntCheck += cntCheck

                ' The per-day average divides the m_check order amount by guests and rounds half
                ' up through Int(x + 0.5). For example, 12345 / 40 = 308.625 gives 309. Zero
                ' guests gives 0 instead of a division error.
                If sdCustTotal = 0 Then
                    nvCustAvg = 0
                Else
                    nvCustAvg = Int(sdCalc / sdCustTotal + 0.5)
                End If

                sStr = ""
                ' The row starts with the day of month followed by the weekday in parentheses, and
                ' the remaining fields follow the sCol column order.
                sStr = sStr & FormatFS(sCurr, "dd") & "(" & sWeekDay & ")#"
                sStr = sStr & sdCustTotal & "#"
                sStr = sStr & cntCheck & "#"
                sStr = sStr & nvCustAvg & "#"
                sStr = sStr & FormatFS(sdCashAmt, gAmtFmt) & "#"
                sStr = sStr & FormatFS(sdSumAmt, gAmtFmt) & "#"
                sStr = sStr & FormatFS(sdPayAmt1, gAmtFmt) & "#"
                sStr = sStr & FormatFS(sdPayAmt2, gAmtFmt) & "#"
                sStr = sStr & FormatFS(sdPayAmt3, gAmtFmt) & "#"
                sStr = sStr & FormatFS(sdPayAmt4, gAmtFmt) & "#"
                sStr = sStr & FormatFS(sdOtherAmt, gAmtFmt) & "#"     'ok9327
                sStr = sStr & FormatFS(sdCheckAmt, gAmtFmt) & ";" 'ok9327

                .AddTable(sCol, sTitle1, sStr, "", "", True)
                oFrmPrint.AddFGLine(sStr)
                ' Advances one calendar day, so month boundaries inside the range are crossed
                ' normally.
                sCurr = DateAdd("d", 1, sCurr)
            End While

            .FontBold = True
            ' The total average is the summed order amount divided by the summed guests, not a
            ' mean of the daily averages. For example, days of 1000/10 and 3000/20 give 4000/30 =
            ' 133.3, which rounds to 133.
            If sdPayAmt = 0 Then
                nvCustAvg = 0
            Else
                nvCustAvg = Int(sdOrderAmt / sdPayAmt + 0.5)
            End If
            sStr = ""
            sStr = sStr & _T("合計", "") & ":#"
            sStr = sStr & sdPayAmt & "#"
            sStr = sStr & sumCntCheck & "#"
            sStr = sStr & nvCustAvg & "#"
            sStr = sStr & FormatFS(sdCashIn, gAmtFmt) & "#"
            sStr = sStr & FormatFS(sdTotCash, gAmtFmt) & "#" 'ok9327 修正合計支出欄位加總 2012/08/17
            sStr = sStr & FormatFS(sdTotPayAmt1, gAmtFmt) & "#"
            sStr = sStr & FormatFS(sdTotPayAmt2, gAmtFmt) & "#"
            sStr = sStr & FormatFS(sdTotPayAmt3, gAmtFmt) & "#"
            sStr = sStr & FormatFS(sdTotPayAmt4, gAmtFmt) & "#"
            sStr = sStr & FormatFS(sdTotOtherAmt, gAmtFmt) & "#" 'ok9327
            sStr = sStr & FormatFS(sdTotCheckAmt, gAmtFmt) & ";" 'ok9327
            .AddTable(sCol, sTitle1, sStr, "", "", True)
            oFrmPrint.AddFGLine(sStr)
            .FontBold = False

            .EndDoc()
        End With
        ' ShowDialog blocks until the preview closes. Dispose is then reached through NextStep on
        ' both the normal path and the error path.
        oFrmPrint.ShowDialog()
NextStep:
        On Error Resume Next
        oFrmPrint.Dispose()
        Exit Sub
ErrHand:
        ErrorProc("cmdPrint_Click")
        Resume NextStep
    End Sub

#Region "DateTimerPick -----------------------"
    ''' <summary>
    ''' Opens the shared date picker. If the pick is cancelled, the text box keeps its value.
    ''' </summary>
    Private Sub txtDateB_DoubleClick(sender As Object, e As System.EventArgs) Handles txtDateB.DoubleClick
        On Error GoTo ErrHand
        If Not frmDate.PickDate("", "") Then
            Exit Sub
        End If
        txtDateB.Text = frmDate.DatePicked

NextStep:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("txtDateB_DoubleClick")
        Resume NextStep
    End Sub

    Private Sub txtDateE_DoubleClick(sender As Object, e As System.EventArgs) Handles txtDateE.DoubleClick
        On Error GoTo ErrHand
        If Not frmDate.PickDate("", "") Then
            Exit Sub
        End If
        txtDateE.Text = frmDate.DatePicked

NextStep:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("txtDateE_DoubleClick")
        Resume NextStep
    End Sub
#End Region

    ''' <summary>
    ''' Returns True only after all three queries finish. Outputs are zeroed first, so on an error
    ''' the result is False and the outputs hold zeros or whatever had been computed before the
    ''' failure.
    ''' </summary>
    Function CalcDay_U_Total(ByVal pvOPDate As Object, ByRef pvOrderAmt As Object, ByRef pvDiscount As Object, ByRef pvSalesAmt As Object, ByRef pvCustTotal As Object, ByRef pvCustAvgAmt As Object) As Object
        On Error GoTo ErrHand
        Dim rsFits As FitsRS
        Dim sdService As Decimal
        Dim sdDiscount As Decimal
        Dim sdAmt As Object

        CalcDay_U_Total = False
        pvOrderAmt = 0
        pvDiscount = 0
        pvSalesAmt = 0
        pvCustTotal = 0
        pvCustAvgAmt = 0
        vSQL = ""
        ' The order amount counts only items with a non-negative price. The explicit NULL test
        ' keeps items that have no RefKPType, since NULL <> 'NI' alone would exclude them.
        vSQL += "SELECT Sum(i.Amt) as SumAmt "
        vSQL += "  FROM ORDERI i Left Join Ocheck c "
        vSQL += "    on i.RefCheckNo = c.CheckNo"
        vSQL = vSQL & " Where c.OPDate = " & FitsDB.goFC.QuotDate(pvOPDate)
        vSQL += "   AND c.BillTime <> '' "
        vSQL += "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
        vSQL += "   AND i.Price >= 0 "
        rsFits = FitsDB.goFC.Execute(vSQL, 0)
        If Not rsFits.EOF Then
            pvOrderAmt = ValFS(rsFits("SumAmt") & "")
        End If

        vSQL = "SELECT Sum(CustTotal) as SumCustTotal "
        vSQL += "   , Sum(Service) as SumService "
        vSQL += "   , Sum(Discount) as SumDiscount "
        vSQL += " From OCHECK c "
        vSQL = vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(pvOPDate)
        vSQL += "   AND BillTime <> '' "
        sdService = 0
        sdDiscount = 0
        rsFits = FitsDB.goFC.Execute(vSQL, 0)
        If Not rsFits.EOF Then
            pvCustTotal = ValFS(rsFits("SumCustTotal") & "")
            sdService = ValFS(rsFits("SumService") & "")
            sdDiscount = ValFS(rsFits("SumDiscount") & "")
        End If

        sdAmt = 0
        ' Negative-price items that carry a RefKPType are summed separately and treated as an
        ' extra discount.
        vSQL = "SELECT  Sum(i.Amt) as SumAmt"
        vSQL += "  FROM ORDERI i Left Join Ocheck c "
        vSQL += "    on i.RefCheckNo = c.CheckNo"
        vSQL = vSQL & " Where c.OPDate = " & FitsDB.goFC.QuotDate(pvOPDate)
        vSQL += "   AND c.BillTime <> '' "
        vSQL += "   AND i.Price < 0 "
        vSQL += "   AND i.RefKPType <> '' "
        rsFits = FitsDB.goFC.Execute(vSQL, 0)
        If Not rsFits.EOF Then
            sdAmt = ValFS(rsFits("SumAmt") & "")
        End If

        ' For example, orders 10000, service 1000, discount 500 and negative items -200 give sales
        ' 10300 and a reported discount of 700. With 25 guests the average is 412.
        pvSalesAmt = pvOrderAmt + sdService - sdDiscount + sdAmt
        pvDiscount = sdDiscount - sdAmt
        If pvCustTotal = 0 Then
            pvCustAvgAmt = 0
        Else
            pvCustAvgAmt = Int(pvSalesAmt / pvCustTotal + 0.5)
        End If
        CalcDay_U_Total = True

NextStep:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("fmBK0306_CalcDay_U_Total")
        Resume NextStep
    End Function

End Class
