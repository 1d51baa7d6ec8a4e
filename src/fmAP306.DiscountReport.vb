' Builds and previews a discount summary report for the date range typed into two text boxes, run
' from the print button's click handler. The handler checks the range, prepares a frmVSPBlank
' print form, then runs a series of grouped SQL queries over OCheck and OrderI. It writes each
' result set as a table to the form's vsp object and passes every printed line to AddFGLine as
' well. The same locals (J, vCheckAmt, vR, vDate1, mMsg) are reset or reassigned before each
' section, so the sections must stay in this order. An extra detail section is printed only on
' pages wider than 5000 units, then the preview is shown modally and the form disposed.
Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Prints up to six tables in turn: check discounts by day, by remark and by user, then
    ''' item-level discounts by remark, discounted items, and a per-check item detail on wide pages
    ''' only. Each table is skipped entirely when its query returns no rows.
    ''' </summary>
    Private Sub cmdPrintDiscountT_Click(sender As System.Object, e As System.EventArgs) Handles cmdPrintDiscountT.Click
        On Error GoTo ErrorHandler
        Dim vBlank As frmVSPBlank
        Dim RS As FitsRS
        Dim mMsg As String = ""
        Dim vDate As String = ""

        Dim vAmount As Decimal
        Dim vCountCheck As Object
        Dim vCheckDate As Object
        Dim vPrinter As String
        Dim vDateB As Object = txtDateB.Text
        Dim vDateE As Object = txtDateE.Text
        Dim vSQL1 As String
        Dim vDate1 As String
        Dim vR As String
        Dim vCheckAmt As Decimal
        Dim vPercent As Decimal
        Dim J As Integer
        Dim vWeekDay As String

        Dim vRemark As String
        Dim vItem As Object
        Dim vQty As Object

        ' Both values are the raw text box strings, compared as dates.
        If CVDate(vDateE) < CVDate(vDateB) Then
            mMsg = _T("結束日期比開始日期大, 請檢查")
            frmMsg.ShowMsg(mMsg, "", False)
            Exit Sub
        End If

        ' vBlank is created only after the range check passes, so the early Exit Sub above leaves
        ' nothing to dispose.
        vBlank = New frmVSPBlank
        mMsg = _T("資料統計中, 請稍候..")
        lblMsg.Text = mMsg
        ' The bill printer name comes from the registry settings under AP7/KP/CPrinter. If that
        ' printer is not installed, only a status message is shown: Device is left unchanged and
        ' the report is still built.
        vPrinter = GetSetting("AP7", "KP", "CPrinter")
        If vBlank.IsPrinterInstalled(vPrinter) = False Then
            mMsg = _T("帳單印表機未安裝:") & vPrinter
            lblMsg.Text = mMsg
        Else
            vBlank.vsp.Device = vPrinter
        End If

        Me.Cursor = Cursors.WaitCursor

        vBlank.ResetPage(Enums.rptHR)
        ' The range is inclusive at both ends and is filtered on checkdate. This clause is shared
        ' by the three OCheck queries; the OrderI queries build their own clause on Orderdate.
        vSQL1 = " Where checkdate >= " & goFC.QuotDate(vDateB)
        vSQL1 &= "   And checkdate <= " & goFC.QuotDate(vDateE)

        '取得總額
        vSQL = "select Sum( Discount ) as SumAmt From OCheck "
        vSQL &= vSQL1
        ' Grand total of check-level discounts, or 0 when there are no rows. It is the percentage
        ' denominator for the first three tables and the amount printed in their subtotal rows.
        RS = goFC.Execute(vSQL)
        If RS.EOF Then
            vCheckAmt = 0
        Else
            vCheckAmt = ValFS("" & RS("SumAmt"))
        End If

        With vBlank.vsp
            .TableSep = "#;"
            .StartDoc()

            ' Wide pages get a larger left margin and two columns. Narrow pages keep one column
            ' and skip the detail table further down.
            If .PageWidth > 5000 Then
                .MarginLeft = 700
                .Columns = 2
            Else
                .MarginLeft = 350
            End If

            .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
            .FontName = "新細明體"
            .FontSize = 12
            .FontBold = True
            mMsg = "折扣統計表"
            .Paragraph = mMsg
            ' Each line written to vsp is also passed to AddFGLine, so the two outputs receive the
            ' same rows in the same order.
            vBlank.AddFGLine(mMsg)

            .CurrentY = .CurrentY + 150
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftMiddle
            .Paragraph = "店名: " & gStoreID
            vBlank.AddFGLine("店名: " & gStoreID)
            .CurrentY = .CurrentY + 50
            .FontSize = 10
            .FontBold = False
            mMsg = "日期: " & vDateB & "-" & vDateE
            .Paragraph = mMsg
            vBlank.AddFGLine(mMsg)

            .CurrentY = .CurrentY + 100
            J = 0

            '單頭折扣
            vSQL = "Select checkdate  , count(*) as CountCheck, sum(Discount) as Amt From OCheck "
            vSQL &= vSQL1
            vSQL &= " And Discount <> 0 "
            vSQL &= " Group By checkdate "
            vSQL &= " Order by checkdate "
            RS = goFC.Execute(vSQL)
            If RS.EOF = False Then
                vDate1 = "日期#筆數#金額#比率"
                ' The format string uses ^ for centre and > for right, each followed by a column
                ' width. Because TableSep is "#;", # separates cells and ; ends a row in every
                ' header and data string.
                vR = "^1250#>550#>850#>750;"
                .AddTable(vR, "", vDate1)
                vBlank.AddFGLine(vDate1)
                Do Until RS.EOF
                    vCheckDate = "" & RS("CheckDate")
                    ' The weekday is taken from the full date before it is reformatted to MM/DD,
                    ' which drops the year.
                    vWeekDay = CWeekDay(vCheckDate)
                    vCheckDate = FormatFS(vCheckDate, "MM/DD")
                    vAmount = ValFS("" & RS("Amt"))
                    vCountCheck = ValFS("" & RS("CountCheck"))
                    ' A group whose discounts net to zero prints no row, and its check count is
                    ' left out of J.
                    If vAmount = 0 Then
                        '不顯示
                    Else
                        '顯示
                        J = J + vCountCheck
                        If vCheckAmt = 0 Then
                            vPercent = 0
                        Else
                            ' Rounds to one decimal place. Example: amount 37 of total 120 gives
                            ' 37*1000/120 = 308.33, plus 0.5 is 308.83, Int gives 308, and
                            ' dividing by 10 gives 30.8%.
                            vPercent = Int(((vAmount * 1000 / vCheckAmt) + 0.5)) / 10
                        End If

                        mMsg = vCheckDate & "(" & vWeekDay & ")#"
                        mMsg &= vCountCheck & "#"
                        mMsg &= vAmount & "#"
                        mMsg &= vPercent & "%;"
                        .AddTable(vR, vDate1, mMsg)
                        vBlank.AddFGLine(mMsg)
                    End If
                    RS.MoveNext()
                Loop
                ' The subtotal shows the grand total from the first query and a fixed 100%, not a
                ' sum of the printed amounts or percentages.
                mMsg = "小計#"
                mMsg &= J & "#"
                mMsg &= vCheckAmt & "#"
                mMsg &= "100%;"
                .AddTable(vR, vDate1, mMsg)
                vBlank.AddFGLine(mMsg)
                .CurrentY = .CurrentY + 200
            End If


            J = 0
            '依折扣原因 Count
            '小計
            vSQL = "Select Remark , count(*) as countcheck, sum(Discount) as Amt From OCheck "
            vSQL &= vSQL1
            vSQL &= " And Discount <> 0 "
            vSQL &= " Group By Remark "
            vSQL &= " Order by Remark "
            RS = goFC.Execute(vSQL)
            If RS.EOF = False Then
                vDate1 = "折扣原因#筆數#金額#比率"
                vR = "<1250#>550#>850#>750;"
                .AddTable(vR, "", vDate1)
                vBlank.AddFGLine(vDate1)
                Do Until RS.EOF
                    vRemark = "" & RS("Remark")
                    vCountCheck = ValFS("" & RS("CountCheck"))
                    vAmount = ValFS("" & RS("Amt"))
                    If vAmount = 0 Then
                        '不顯示
                    Else
                        '顯示
                        J = J + vCountCheck
                        If vCheckAmt = 0 Then
                            vPercent = 0
                        Else
                            vPercent = Int(((vAmount * 1000 / vCheckAmt) + 0.5)) / 10
                        End If

                        mMsg = vRemark & "#"
                        mMsg &= vCountCheck & "#"
                        mMsg &= vAmount & "#"
                        mMsg &= vPercent & "%;"
                        .AddTable(vR, vDate1, mMsg)
                        vBlank.AddFGLine(mMsg)
                    End If
                    RS.MoveNext()
                Loop
                mMsg = "小計#"
                mMsg &= J & "#"
                mMsg &= vCheckAmt & "#"
                mMsg &= "100%;"
                .AddTable(vR, vDate1, mMsg)
                vBlank.AddFGLine(mMsg)
                .CurrentY = .CurrentY + 200
            End If

            J = 0
            '依收款人員
            '小計
            vSQL = "Select UserID , count(*) as CountCheck, sum(Discount) as Amt From OCheck "
            vSQL &= vSQL1
            vSQL &= " And Discount <> 0 "
            vSQL &= " Group By UserID "
            vSQL &= " Order by UserID "
            RS = goFC.Execute(vSQL)
            If RS.EOF = False Then
                vDate1 = "收款人員#筆數#金額#百分比"
                vR = "<1250#>550#>850#>750;"
                .AddTable(vR, "", vDate1)
                vBlank.AddFGLine(vDate1)
                Do Until RS.EOF
                    vDate = "" & RS("UserID")
                    vAmount = ValFS("" & RS("Amt"))
                    vCountCheck = ValFS("" & RS("CountCheck"))
                    If vAmount = 0 Then
                        '不顯示
                    Else
                        '顯示
                        J = J + vCountCheck
                        If vCheckAmt = 0 Then
                            vPercent = 0
                        Else
                            vPercent = Int(((vAmount * 1000 / vCheckAmt) + 0.5)) / 10
                        End If

                        mMsg = vDate & "#"
                        mMsg &= vCountCheck & "#"
                        mMsg &= vAmount & "#"
                        mMsg &= vPercent & "%;"
                        .AddTable(vR, vDate1, mMsg)
                        vBlank.AddFGLine(mMsg)
                    End If
                    RS.MoveNext()
                Loop
                mMsg = "小計#"
                mMsg &= J & "#"
                mMsg &= vCheckAmt & "#"
                mMsg &= "100%;"
                .AddTable(vR, vDate1, mMsg)
                vBlank.AddFGLine(mMsg)
                .CurrentY = .CurrentY + 200
            End If

            '單項折扣
            '總額
            J = 0
            '依折扣原因 Count
            '小計
            vSQL = "Select sum(Amt) as Amt From OrderI "
            vSQL = vSQL & " Where Orderdate >= " & goFC.QuotDate(vDateB)
            vSQL &= "   And Orderdate <= " & goFC.QuotDate(vDateE)
            vSQL &= " And Price <  0 "
            vSQL &= " And PriceType = 'D' "
            vSQL &= " And Remark <> '' "
            RS = goFC.Execute(vSQL)
            If RS.EOF Then
                vCheckAmt = 0
            Else
                vCheckAmt = ValFS("" & RS("Amt")) * -1
            End If

            ' The rows add a Qty > 0 filter that the total above does not have. Each row's Amt is
            ' negated in the same way before display and percentage.
            vSQL = "Select Remark , count(*) as countCheck, sum(Amt) as Amt From OrderI "
            vSQL = vSQL & " Where Orderdate >= " & goFC.QuotDate(vDateB)
            vSQL &= "   And Orderdate <= " & goFC.QuotDate(vDateE)
            vSQL &= " And Price <  0 And Qty > 0 "
            vSQL &= " And PriceType = 'D' "
            vSQL &= " And Remark <> '' "
            vSQL &= " Group By Remark "
            vSQL &= " Order by Remark "
            RS = goFC.Execute(vSQL)
            If RS.EOF = False Then
                vDate1 = "單項折價#筆數#金額#比率"
                vR = "<1250#>550#>850#>750;"
                .AddTable(vR, "", vDate1)
                vBlank.AddFGLine(vDate1)
                Do Until RS.EOF
                    vRemark = "" & RS("Remark")
                    vCountCheck = ValFS("" & RS("CountCheck"))
                    vAmount = ValFS("" & RS("Amt")) * -1
                    If vAmount = 0 Then
                        '不顯示
                    Else
                        '顯示
                        J = J + vCountCheck
                        If vCheckAmt = 0 Then
                            vPercent = 0
                        Else
                            vPercent = Int(((vAmount * 1000 / vCheckAmt) + 0.5)) / 10
                        End If

                        mMsg = vRemark & "#"
                        mMsg &= vCountCheck & "#"
                        mMsg &= vAmount & "#"
                        mMsg &= vPercent & "%;"
                        .AddTable(vR, vDate1, mMsg)
                        vBlank.AddFGLine(mMsg)
                    End If
                    RS.MoveNext()
                Loop
                mMsg = "小計#"
                mMsg &= J & "#"
                mMsg &= vCheckAmt & "#"
                mMsg &= "100%;"
                .AddTable(vR, vDate1, mMsg)
                vBlank.AddFGLine(mMsg)
            End If

            ' An empty paragraph separates the remark-based tables from the item tables.
            .Paragraph = ""

            '折價項目統計
            J = 0
            ' From here on, vCheckAmt is summed from the rows themselves rather than taken from a
            ' separate total query, and the tables have no percentage column.
            vCheckAmt = 0
            vSQL = "Select ItemName , sum(Qty) as Qty , sum(Amt) as Amt From OrderI "
            vSQL = vSQL & " Where Orderdate >= " & goFC.QuotDate(vDateB)
            vSQL &= "   And Orderdate <= " & goFC.QuotDate(vDateE)
            vSQL &= " And Price <  0 "
            vSQL &= " And RefKPType <> '' "
            vSQL &= " Group By ItemName "
            vSQL &= " Order by ItemName "
            RS = goFC.Execute(vSQL)
            If RS.EOF = False Then
                vDate1 = "折價項目#數量#金額;"
                vR = "<2000#>550#>850;"
                .AddTable(vR, "", vDate1)
                vBlank.AddFGLine(vDate1)
                Do Until RS.EOF
                    vItem = "" & RS("ItemName")
                    vQty = ValFS("" & RS("Qty"))
                    vAmount = ValFS("" & RS("Amt")) * -1
                    ' Amounts are added before the zero check, which is harmless because a zero
                    ' adds nothing to the total.
                    vCheckAmt = vCheckAmt + vAmount
                    If vAmount = 0 Then
                        '不顯示
                    Else
                        '顯示
                        J = J + vQty
                        mMsg = vItem & "#"
                        mMsg &= vQty & "#"
                        mMsg &= vAmount & ";"
                        .AddTable(vR, vDate1, mMsg)
                        vBlank.AddFGLine(mMsg)
                    End If
                    RS.MoveNext()
                Loop
                mMsg = "小計#"
                mMsg &= J & "#"
                mMsg &= vCheckAmt & ";"
                .AddTable(vR, vDate1, mMsg)
                vBlank.AddFGLine(mMsg)
            End If

            ' On narrow pages control jumps straight to ToNext, so the detail table is never
            ' built.
            If .PageWidth > 5000 Then
                .NewPage()

                .Columns = 1
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
                .Paragraph = "折價項目明細表"
            Else
                GoTo ToNext
            End If

            '每張帳單的每筆明細
            J = 0
            vCheckAmt = 0
            ' One row for each item, order date and referenced check number, so the same item can
            ' appear once for each check it was discounted on.
            vSQL = "Select ItemName , orderdate, refcheckno , sum(Qty) as Qty, sum(Amt) as Amt From OrderI "
            vSQL = vSQL & " Where Orderdate >= " & goFC.QuotDate(vDateB)
            vSQL &= "   And Orderdate <= " & goFC.QuotDate(vDateE)
            vSQL &= " And Price <  0 "
            vSQL &= " And RefKPType <> '' "
            vSQL &= " Group By ItemName, orderdate, refcheckno "
            vSQL &= " Order by ItemName, orderdate, refcheckno "
            RS = goFC.Execute(vSQL)
            If RS.EOF = False Then
                vDate1 = "折價項目#日期#帳單號#數量#金額;"
                vR = "<2800#<1400#^1400#>700#>950;"
                .AddTable(vR, "", vDate1)
                vBlank.AddFGLine(vDate1)
                Do Until RS.EOF
                    vItem = "" & RS("ItemName")
                    vQty = ValFS("" & RS("Qty"))
                    vAmount = ValFS("" & RS("Amt")) * -1
                    vCheckAmt = vCheckAmt + vAmount
                    If vAmount = 0 Then
                        '不顯示
                    Else
                        '顯示
                        J = J + vQty
                        mMsg = vItem & "#"
                        ' Date and check number are printed as stored, without the MM/DD
                        ' formatting used in the daily table.
                        mMsg &= RS("OrderDate") & "#"
                        mMsg &= RS("RefCheckNo") & "#"
                        mMsg &= vQty & "#"
                        mMsg &= vAmount & ";"
                        .AddTable(vR, vDate1, mMsg)
                        vBlank.AddFGLine(mMsg)
                    End If
                    RS.MoveNext()
                Loop
                mMsg = "小計#"
                mMsg &= "#"
                mMsg &= "#"
                mMsg &= J & "#"
                mMsg &= vCheckAmt & ";"
                .AddTable(vR, vDate1, mMsg)
                vBlank.AddFGLine(mMsg)
            End If

' Both the wide and the narrow path end by repeating the date range, then EndDoc closes the
' document before it is previewed.
ToNext:
            mMsg = "日期: " & vDateB & "-" & vDateE
            .Paragraph = mMsg
            .EndDoc()
        End With

        mMsg = ""
        lblMsg.Text = mMsg

        ' The status label is cleared first, then the finished report is shown modally. Execution
        ' continues to cleanup only after the preview is closed.
        vBlank.ShowDialog()
ExitPoint:
        ' Errors are ignored during cleanup so the cursor is always restored. If the failure
        ' happened in CVDate, vBlank was never created and the Dispose call raises nothing
        ' further.
        On Error Resume Next
        Me.Cursor = Cursors.Default
        vBlank.Dispose()
        Exit Sub
ErrorHandler:
        ' After logging, control returns to ExitPoint so the cursor and form are always cleaned up.
        ErrorProc("cmdPrintDiscountT_Click")
        GoTo ExitPoint
        Resume Next
    End Sub


End Class
