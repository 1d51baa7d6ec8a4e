' Builds a monthly sales report for a date range as a VSPrinter document on a blank print form,
' and passes each printed line to that form's AddFGLine as well. GenMonthHtml sets the form's date
' boxes and calls QryMonthRPT. It then walks the fgTmp grid to print daily and total rows,
' collecting figures for an averages row. A second table counts and sums OCHECK checks per payment
' method: cash, the four main slots PayAmt1 to PayAmt4, and each other PayType code from XXCode.
' Any runtime error is recorded by ErrorSave, and the print form is disposed on every exit.
Option Strict Off
Option Explicit On

Imports VSPrinter8Lib
Imports C1.Win.C1FlexGrid
Imports ADODB

Partial Public Class fmAP306
   Inherits System.Windows.Forms.Form

   ''事由 17.01.26  調整 付款方式 內容  ****************************************

#Region "月報表 Html 部分"

   ''' <summary>
   ''' psDateB and psDateE bound every query inclusively, and psTmpFile goes only to ResetPage.
   ''' </summary>
   Public Sub GenMonthHtml(ByVal psDateB As String, ByVal psDateE As String, Optional ByVal psTmpFile As String = "")

      ' Any runtime error below jumps to ErrorHandler, which resumes at ErrorExit so the cursor is
      ' restored and lfrm disposed.
      On Error GoTo ErrorHandler

      Dim lsLog As String = ""
      ' This is a string comparison, so it orders dates correctly only when both use the same
      ' fixed-width, year-first format; on failure the method only logs and returns.
      If psDateE < psDateB Then
         lsLog = _T("結束日期比開始日期大, 請檢查", "")
         WriteLog("GenMonthHtml" & lsLog)
         Return
      End If
      Dim lfrm As New frmVSPBlank
      ' The period lines in the header print these text boxes, so they show exactly the range
      ' passed in.
      txtDateB.Text = psDateB
      txtDateE.Text = psDateE
      QryMonthRPT()
      ''帳單印表機
      Dim lsVSPDevice As String
      ' The printer name comes from the AP7 setting and falls back to the BK3 one; it stays empty
      ' if neither is set.
      lsVSPDevice = GetSetting("AP7", "KP", "CPrinter", "")
      If lsVSPDevice = "" Then
         lsVSPDevice = GetSetting("BK3", "KP", "CPrinter", "")
      End If
      ' A missing or empty printer name is only logged, and the document is still produced on
      ' vsp's current device.
      If Not lfrm.IsPrinterInstalled(lsVSPDevice) Then
         lsLog = _T("帳單印表機未安裝:", "") & lsVSPDevice
         WriteLog("GenMonthHtml" & lsLog)
      Else
         lfrm.vsp.Device = lsVSPDevice
      End If

      Me.Cursor = Cursors.WaitCursor
      ' The page must be reset and StartDoc called before any Paragraph or AddTable output below.
      lfrm.ResetPage(10, psTmpFile)
      lfrm.vsp.StartDoc()

      Dim lsColAlign1 As String
      Dim lsColAlign2 As String
      Dim lsLine As String
      Dim lsColName As String

      With lfrm.vsp
         .MarginLeft = 400
         .MarginTop = 700
         .FontName = "Tahoma"
         .FontBold = True

         .FontSize = 12
         .LineSpacing = 100
         .SpaceBefore = 20
         .TextAlign = VSPrinter8Lib.TextAlignSettings.taJustMiddle
         .Paragraph = _T("TM88月報表 (H)", "")

         .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop
         .Paragraph = _T("店名: ", "") & gStoreID
         .Paragraph = _T("期間: ", "") & txtDateB.Text
         .Paragraph = "    - " & txtDateE.Text

         ' From here on '#' separates columns and ';' ends a row in every AddTable format and data
         ' string.
         .TableSep = "#;"
         lfrm.fvHeader = _T("TM88月報表 (H)", "")
         lfrm.AddFGLine(_T("TM88月報表 (H)", ""))
         lfrm.AddFGLine(_T("店名: ", "") & gStoreID)
         lfrm.AddFGLine(_T("期間: ", "") & txtDateB.Text & "-" & txtDateE.Text)

         .CurrentY = .CurrentY + 200
         .FontBold = False
         .FontSize = 10
         .MarginLeft = 350

         ' '^' centres, '>' right-aligns and '<' left-aligns a column, each followed by its width
         ' in twips; the five widths total 4500.
         lsColAlign1 = "^900#>1100#>600#>800#>1100;"

         lsColName = _T("日期#營業淨額#客數#客單價#結帳金額;", "")
         .AddTable(lsColAlign1, "", lsColName, "", Color.Yellow, False)
         lfrm.AddFGLine(lsColName)

         .CurrentY = .CurrentY + 10
         ' lsColAlign1 left-aligns the first column for Total and "D" rows, and lsColAlign2
         ' right-aligns it for all other rows.
         lsColAlign1 = "<900#>1100#>600#>800#>1100;"
         lsColAlign2 = ">900#>1100#>600#>800#>1100;"
      End With

      Dim lnAvgCustCnt As Decimal
      Dim lnDayCnt As Object = 0
      Dim lnSumSaleAmt As Decimal = 0
      Dim lnSumCustCnt As Decimal = 0
      Dim lnSumCheckAmt As Decimal = 0

      With lfrm.vsp
         Dim lnIdx As Integer
         ' Row 0 is skipped as the grid header, and grid column 4 is never printed; columns 0, 1,
         ' 2, 3 and 5 fill the five report columns.
         For lnIdx = 1 To fgTmp.Rows - 1
            lsLine = ""
            lsLine &= fgTmp(lnIdx, 0) & "#"
            lsLine &= FormatFS(fgTmp(lnIdx, 1), gAmtFmt) & "#"
            lsLine &= fgTmp(lnIdx, 2) & "#"
            lsLine &= fgTmp(lnIdx, 3) & "#"
            lsLine &= FormatFS(fgTmp(lnIdx, 5), gAmtFmt) & ";"
            ' The RowData tag picks the row style, and only rows tagged "D" add a 20-twip gap,
            ' pass lsColName as the table header, and feed the averages.
            Select Case fgTmp.RowData(lnIdx)
               Case "Total"
                  .AddTable(lsColAlign1, "", lsLine, "", Color.Yellow, False)
                  lfrm.AddFGLine(lsLine)
               Case "D"
                  .CurrentY = .CurrentY + 20
                  .AddTable(lsColAlign1, lsColName, lsLine, Color.Yellow, "", True)
                  lfrm.AddFGLine(lsLine)
                  ''事由 17.02.06 0 業績的天數不再算入
                  lnSumSaleAmt += ValFS(fgTmp(lnIdx, 2))
                  lnSumCustCnt += ValFS(fgTmp(lnIdx, 1))
                  lnSumCheckAmt += ValFS(fgTmp(lnIdx, 5))
                  ' A day counts only when column 1 is non-zero, but its other columns are still
                  ' summed; zero rows add nothing to column 1's sum.
                  If ValFS(fgTmp(lnIdx, 1)) <> 0 Then
                     lnDayCnt += 1
                  End If
               Case Else
                  .AddTable(lsColAlign2, lsColName, lsLine, Color.Yellow, "", True)
                  lfrm.AddFGLine(lsLine)
            End Select
         Next
         If lnDayCnt = 0 Then
            lnSumCustCnt = 0
            lnSumSaleAmt = 0
            lnSumCheckAmt = 0
         Else
            ' Int(x + 0.5) rounds half up. For example, 1000 over 3 days gives 333.33 + 0.5, which
            ' truncates to 333.
            lnSumCustCnt = Int(lnSumCustCnt / lnDayCnt + 0.5)
            lnSumSaleAmt = Int(lnSumSaleAmt / lnDayCnt + 0.5)
            lnSumCheckAmt = Int(lnSumCheckAmt / lnDayCnt + 0.5)
         End If
         If lnSumSaleAmt = 0 Then
            lnAvgCustCnt = 0
         Else
            ' This is the column 1 average divided by the column 2 average. For example, 30000 and
            ' 120 give 250, and it stays 0 when the column 2 average is 0.
            lnAvgCustCnt = Int(lnSumCustCnt / lnSumSaleAmt + 0.5)
         End If

         lsLine = ""
         lsLine &= _T("平均#", "")
         ' The column 1 average lands under the second header, the column 2 average under the
         ' third, then the ratio and the column 5 average, matching the daily row layout.
         lsLine &= FormatFS(lnSumCustCnt, gAmtFmt) & "#"
         lsLine &= lnSumSaleAmt & "#"
         lsLine &= lnAvgCustCnt & "#"
         lsLine &= lnSumCheckAmt & ";"
         .AddTable(lsColAlign1, "", lsLine, "", Color.Yellow, False)
         lfrm.AddFGLine(lsLine)

         ''2. (欄位CheckAmt) > Ocheck:
         ''StartDate ~ EndDate 區間內結帳單的總收入金額 ,依據 [付款類別] 分類統計
         lsColAlign1 = "<2100#>800#>1100;"
         .FontSize = 10
         .FontBold = False
         lsColName = _T("付款方式#筆數#金 額 ;", "")
         .AddTable(lsColAlign1, "", lsColName)
         lfrm.AddFGLine(lsColName)

         Dim mainPayType1 As String = ""
         Dim mainPayType2 As String = ""
         Dim mainPayType3 As String = ""
         Dim mainPayType4 As String = ""
         Dim lnPayQty As Decimal = 0
         Dim lnPayAmt As Decimal = 0
         ' The four labels filled here head the PayAmt1 to PayAmt4 rows, in that order.
         getMainPayType(mainPayType1, mainPayType2, mainPayType3, mainPayType4)

         ''1. 欄位PayAmt1 ~ 4 > Ocheck:
         ''StartDate ~ EndDate 區間內 主要 付款給 BK3 設定的四種主要付款方式 , 不分營別, 其付款金額總計.
         vSQL = "Select count(CheckNo) as SumQty, sum(CashAmt) as SumAmt "
         vSQL &= " From OCHECK "
         vSQL &= " Where OPDate >= " & goFC.QuotDate(psDateB)
         vSQL &= "   And OPDate <= " & goFC.QuotDate(psDateE)
         vSQL &= " And CashAmt <> 0 "
         Dim lrs As FitsRS
         lrs = goFC.Execute(vSQL, 0)
         If Not lrs.EOF Then
            ' Appending "" turns a null SUM, which occurs when no check matches, into an empty
            ' string before ValFS converts it.
            lnPayQty = ValFS(lrs("SumQty") & "")
            lnPayAmt = ValFS(lrs("SumAmt") & "")
         Else
            lnPayQty = ""
            lnPayAmt = ""
         End If
         lsLine = "收銀現金" & "#"
         lsLine &= lnPayQty & "#"
         lsLine &= FormatFS(lnPayAmt, gAmtFmt) & ";"
         .AddTable(lsColAlign1, lsColName, lsLine, "", "", True)
         lfrm.AddFGLine(lsLine)

         ' The same count-and-sum pattern repeats for each payment slot. A check paying through
         ' several slots is counted once in each of them.
         vSQL = "Select count(CheckNo) as SumQty, sum(PayAmt1) as SumAmt "
         vSQL &= " From OCHECK "
         vSQL &= " Where OPDate >= " & goFC.QuotDate(psDateB)
         vSQL &= "   And OPDate <= " & goFC.QuotDate(psDateE)
         vSQL &= " And PayAmt1 <> 0 "
         lrs = goFC.Execute(vSQL, 0)
         If Not lrs.EOF Then
            lnPayQty = ValFS(lrs("SumQty") & "")
            lnPayAmt = ValFS(lrs("SumAmt") & "")
         Else
            lnPayQty = ""
            lnPayAmt = ""
         End If
         lsLine = mainPayType1 & "#"
         lsLine &= lnPayQty & "#"
         lsLine &= FormatFS(lnPayAmt, gAmtFmt) & ";"
         .AddTable(lsColAlign1, lsColName, lsLine, "", "", True)
         lfrm.AddFGLine(lsLine)

         vSQL = "Select count(CheckNo) as SumQty, sum(PayAmt2) as SumAmt "
         vSQL &= " From OCHECK "
         vSQL &= " Where OPDate >= " & goFC.QuotDate(psDateB)
         vSQL &= "   And OPDate <= " & goFC.QuotDate(psDateE)
         vSQL &= " And PayAmt2 <> 0 "
         lrs = goFC.Execute(vSQL, 0)
         If Not lrs.EOF Then
            lnPayQty = ValFS(lrs("SumQty") & "")
            lnPayAmt = ValFS(lrs("SumAmt") & "")
         Else
            lnPayQty = ""
            lnPayAmt = ""
         End If
         lsLine = mainPayType2 & "#"
         lsLine &= lnPayQty & "#"
         lsLine &= FormatFS(lnPayAmt, gAmtFmt) & ";"
         .AddTable(lsColAlign1, lsColName, lsLine, "", "", True)
         lfrm.AddFGLine(lsLine)

         vSQL = "Select count(CheckNo) as SumQty, sum(PayAmt3) as SumAmt "
         vSQL &= " From OCHECK "
         vSQL &= " Where OPDate >= " & goFC.QuotDate(psDateB)
         vSQL &= "   And OPDate <= " & goFC.QuotDate(psDateE)
         vSQL &= " And PayAmt3 <> 0 "
         lrs = goFC.Execute(vSQL, 0)
         If Not lrs.EOF Then
            lnPayQty = ValFS(lrs("SumQty") & "")
            lnPayAmt = ValFS(lrs("SumAmt") & "")
         Else
            lnPayQty = ""
            lnPayAmt = ""
         End If
         lsLine = mainPayType3 & "#"
         lsLine &= lnPayQty & "#"
         lsLine &= FormatFS(lnPayAmt, gAmtFmt) & ";"
         .AddTable(lsColAlign1, lsColName, lsLine, "", "", True)
         lfrm.AddFGLine(lsLine)

         vSQL = "Select count(CheckNo) as SumQty, sum(PayAmt4) as SumAmt "
         vSQL &= " From OCHECK "
         vSQL &= " Where OPDate >= " & goFC.QuotDate(psDateB)
         vSQL &= "   And OPDate <= " & goFC.QuotDate(psDateE)
         vSQL &= " And PayAmt4 <> 0 "
         lrs = goFC.Execute(vSQL, 0)
         If Not lrs.EOF Then
            lnPayQty = ValFS(lrs("SumQty") & "")
            lnPayAmt = ValFS(lrs("SumAmt") & "")
         Else
            lnPayQty = ""
            lnPayAmt = ""
         End If
         lsLine = mainPayType4 & "#"
         lsLine &= lnPayQty & "#"
         lsLine &= FormatFS(lnPayAmt, gAmtFmt) & ";"
         .AddTable(lsColAlign1, lsColName, lsLine, "", "", True)
         lfrm.AddFGLine(lsLine)

         ''-- 抓 BK3 設定的四種主要付款方式 外的付款方式
         If goFC.Dscp = DBType.Postgres Then
            vSQL = "Select Code, Dscp From XXCode Where upper(CodeType) = 'PAYTYPE' "
         Else
            vSQL = "Select Code, Dscp From XXCode Where CodeType = 'PayType' "
         End If
         ' Codes 1 to 4 are excluded because the four slot rows above already report them.
         vSQL &= " And not Code in ('1', '2' , '3', '4' ) "
         lrs = goFC.Execute(vSQL, 0)
         Dim lsCode As String = "", lsDscp As String = ""
         Dim lrsPay As FitsRS
         While Not lrs.EOF
            lsCode = lrs("Code") & ""
            lsDscp = lrs("Dscp") & ""
            ' For these codes the amount is the non-cash part of each check whose PayType equals
            ' the code. For example, CheckAmt 1000 with CashAmt 300 adds 700.
            vSQL = "Select count(CheckNo) as SumQty, sum(CheckAmt - CashAmt) as SumAmt "
            vSQL &= " From OCHECK "
            vSQL &= " Where OPDate >= " & goFC.QuotDate(psDateB)
            vSQL &= "   And OPDate <= " & goFC.QuotDate(psDateE)
            vSQL &= " And PayType = " & QuotStr(lsCode, False)
            ' A separate recordset is used so that this inner query does not replace lrs, which
            ' the loop is still walking.
            lrsPay = goFC.Execute(vSQL, 0)
            If Not lrsPay.EOF Then
               lnPayQty = ValFS(lrsPay("SumQty") & "")
               lnPayAmt = ValFS(lrsPay("SumAmt") & "")
            Else
               lnPayQty = ""
               lnPayAmt = ""
            End If
            lsLine = lsDscp & "#"
            lsLine &= lnPayQty & "#"
            lsLine &= FormatFS(lnPayAmt, gAmtFmt) & ";"
            .AddTable(lsColAlign1, lsColName, lsLine, "", "", True)
            lfrm.AddFGLine(lsLine)
            lrs.MoveNext()
         End While

         ' EndDoc is reached only when every step succeeded; the error path skips it.
         .EndDoc()
      End With
ErrorExit:
      On Error Resume Next
      ' This runs on both the success path and the error path.
      Me.Cursor = Cursors.Default
      ' Resume Next keeps a failing Dispose from going back into the error handler.
      lfrm.Dispose()
      Return

ErrorHandler:
      ' The error is logged under the method name, and Resume ErrorExit clears it and runs the
      ' cleanup.
      ErrorSave("GenMonthHtml", "")
      Resume ErrorExit
      Resume Next
   End Sub

#End Region


End Class
