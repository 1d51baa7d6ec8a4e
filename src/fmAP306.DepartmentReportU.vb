' Builds a department revenue report for each day of a date range and prints it through a
' VSPrinter preview form. The click handler first loads the category codes into fgKPtype, then
' fills fgTmp with a header row, one row per day, a totals row and a row that spreads the month's
' discount across the departments. fgTmp is the only source for the printed table and for the
' lines passed to AddFGLine, so its column layout (date, cake count, one column per category,
' other departments, sales total, discount, loss, net revenue) must match the width strings built
' in the print section. The cake count and loss columns are hidden unless gvProdAPP is "Y", and a
' table wider than 16 grid columns is printed in column slices, one slice per page.
Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form

    Private Sub cmdPrint_U_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint_U.Click
        ' Any runtime error jumps to Err_, which reports it through ErrorProc under this handler's
        ' name and then leaves through Exit_.
        On Error GoTo Err_
        Dim sMsg As String = ""
        Dim strMsg As String = ""
        Dim iNum As Integer
        Dim iCol As Integer
        Dim sDateB As String
        Dim sDateE As String
        Dim iday As Object
        Dim dDay As Date
        Dim OpMsg As Object

        'Get Recordset
        'Open PRKPtypeH For Kptype Description
        vSQL = " select Code , Dscp from xxcode"
        vSQL = vSQL & " where CodeType = 'KPTYPE' "
        vSQL = vSQL & " order by remark desc , code "
        GridFunc.FGLoad(fgKPtype, vSQL)

        Dim RS As FitsRS
        ' "C" stays as the cake code only when no KPTYPE row has the translated cake description.
        Dim vKPType As Object = "C"

        vSQL = " select Code , Dscp from xxcode"
        vSQL = vSQL & " where CodeType = 'KPTYPE' "
        vSQL = vSQL & "   and Dscp = " & bmBase.QuotStr(bmBase._T("蛋糕", ""), False)

        RS = goFC.Execute(vSQL, 0)
        If Not RS.EOF Then
            vKPType = RS("Code") & ""
        End If
        iNum = 0

        fgTmp.Rows = 0
        ' There is one column per category row in fgKPtype (row 0 is its header) plus seven fixed
        ' columns, so with 5 categories the grid has 12 columns and the net column is Cols-1 = 11.
        fgTmp.Cols = 7 + (fgKPtype.Rows - 1)


        sDateB = bmBase.CVDate(txtDateB.Text)
        sDateE = bmBase.CVDate(txtDateE.Text)

        'data insert to 業績gird
        dDay = bmBase.CVDate(sDateB)
        Dim dTTL As Decimal = 0
        Dim dTAmt As Decimal = 0
        Dim iQty As Integer = 0
        Dim iAmt As Decimal = 0
        Dim dLast As Object
        ' The month label in the header cell comes from the start date only.
        iday = Month(dDay)
        OpMsg = iday & bmBase._T("月  ", "") & vbTab
        OpMsg = OpMsg & bmBase._T("蛋糕數", "") & vbTab
        Dim i As Integer
        Dim sTmp As Object
        For i = 1 To fgKPtype.Rows - 1
            OpMsg = OpMsg & fgKPtype(i, 1) & vbTab
        Next
        OpMsg = OpMsg & bmBase._T("其他部門", "") & vbTab
        OpMsg = OpMsg & bmBase._T("銷售合計", "") & vbTab
        OpMsg = OpMsg & bmBase._T("折扣+折價", "") & vbTab
        OpMsg = OpMsg & bmBase._T("報損", "") & vbTab
        OpMsg = OpMsg & bmBase._T("淨營收", "")

        'add data
        fgTmp.AddItem(OpMsg)
        Dim dTotal As Decimal = 0
        ' The loop includes the end date, and each pass adds exactly one day row.
        Do While dDay <= bmBase.CVDate(sDateE)
            iday = DateAndTime.Day(dDay)

            sTmp = bmBase.CWeekDay(CStr(dDay))

            'Cal KP
            CalcDay_U_Total(dDay, dTTL, dTotal, dTAmt, iQty, iAmt)

            ' The cake count column shows iNum as it stands after CalcDayKPType is called with the
            ' cake code.
            strMsg = CalcDayKPType(dDay, "", vKPType, iNum)
            OpMsg = FormatFS(dDay, "dd") & "(" & sTmp & ")"
            OpMsg = OpMsg & vbTab & iNum
            Dim dSumKPAmt As Object = 0
            For i = 1 To fgKPtype.Rows - 1
                Dim dKPAmt As Object = CalcDayKPType(dDay, "", fgKPtype(i, 0), "")
                OpMsg = OpMsg & vbTab & dKPAmt
                dSumKPAmt = dSumKPAmt + dKPAmt
            Next
            ' Other departments is the day's sales total (dTTL as left by CalcDay_U_Total) less
            ' the sum of the category amounts; for example, 1000 with categories 300 and 500 gives
            ' 200.
            Dim dOtherAmt As Object = dTTL - dSumKPAmt
            OpMsg = OpMsg & vbTab & dOtherAmt
            Dim dLossAmt As Object
            vSQL = "Select sum(price * odqty) as sumAmt from prodrpt"
            vSQL = vSQL & " where proddate = " & goFC.QuotDate(dDay)
            RS = goFC.Execute(vSQL, 0)
            ' When prodrpt returns no row for the date, the loss is taken as 0.
            If RS.EOF Then
                dLossAmt = 0
            Else
                dLossAmt = bmBase.ValFS(RS("SumAmt") & "")
            End If
            'print on gird
            OpMsg = OpMsg & vbTab & dTTL & vbTab & dTotal & vbTab & dLossAmt & vbTab & (dTTL - dTotal) - dLossAmt

            'Print Date
            fgTmp.AddItem(OpMsg)

            dDay = DateAdd(DateInterval.Day, 1, dDay)
        Loop

        fgTmp.AddItem(bmBase._T("合計", ""))
        Dim j As Integer
        ' The totals row is the last row, so i stops at Rows-2 to keep it from being added to
        ' itself, and j starts at 1 so the date labels and the label in column 0 are left alone;
        ' the cake count column is summed along with the amounts.
        For i = 1 To fgTmp.Rows - 2 Step 1
            For j = 1 To fgTmp.Cols - 1 Step 1
                fgTmp(fgTmp.Rows - 1, j) = bmBase.ValFS(CStr(fgTmp(fgTmp.Rows - 1, j))) + bmBase.ValFS(CStr(fgTmp(i, j)))

            Next
        Next

        fgTmp.AddItem(bmBase._T("部門業績", ""))
        ' Once the share row has been added, the totals row is Rows-2, with the discount column at
        ' Cols-3 and the sales total at Cols-4.
        dTotal = bmBase.ValFS(CStr(fgTmp(fgTmp.Rows - 2, fgTmp.Cols - 3)))
        dTTL = bmBase.ValFS(CStr(fgTmp(fgTmp.Rows - 2, fgTmp.Cols - 4)))
        Dim dDiscountLeft As Object = dTotal
        Dim vShare As Object
        ' The share row holds each category's month total less its share of the month's discount,
        ' where share = Int(discount * category / sales total + 0.5). For example, a discount of
        ' 100 on sales of 1000 gives a category of 300 a share of 30, shown as 270. The category
        ' columns 2 to Cols-6 and other departments (Cols-5) are shared here.
        For iCol = 2 To fgTmp.Cols - 5
            dLast = bmBase.ValFS(CStr(fgTmp(fgTmp.Rows - 2, iCol)))
            If dTTL = 0 Then
                vShare = 0
            Else
                vShare = Int(dTotal * (dLast / dTTL) + 0.5)
            End If
            ' Capping each share at the discount still left keeps the shares from adding up to
            ' more than the whole discount after rounding up.
            If vShare > dDiscountLeft Then vShare = dDiscountLeft
            dDiscountLeft -= vShare
            dLast -= vShare

            fgTmp(fgTmp.Rows - 1, iCol) = dLast
        Next
        ' Whatever rounding leaves over is taken from the rightmost non-zero share column,
        ' scanning from other departments leftward; for example, discount 100 on 333/333/334 gives
        ' shares 33 each, so the leftover 1 turns the last cell's 301 into 300.
        If dDiscountLeft > 0 Then
            For iCol = fgTmp.Cols - 5 To 2 Step -1
                dLast = bmBase.ValFS(CStr(fgTmp(fgTmp.Rows - 1, iCol)))
                If dLast <> 0 Then
                    dLast -= dDiscountLeft
                    fgTmp(fgTmp.Rows - 1, iCol) = dLast
                    Exit For
                End If
            Next
        End If

        ' Header, totals and share rows make three, so three or fewer rows means the range
        ' produced no day rows.
        If fgTmp.Rows <= 3 Then
            sMsg = bmBase._T("無資料", "")
            frmMsg.ShowMsg(sMsg, "", False)
        Else
            Dim vTitle As Object
            Dim vFld As Object
            Dim i1 As Integer
            Dim k1 As Integer
            Dim iVisibleCols As Object, iPages As Object
            Dim iPageCols As Object, vTableTop As Object
            Dim iPage As Object
            Dim iColB As Object, iColE As Object

            Dim fmVS As New frmVSPBlank
            'Output to VSPrinter

            If gvProdAPP = "Y" Then
                fmVS.fvHeader = bmBase._T("部門營收月報表(U)", "") & "_" & bmBase.FormatFS(sDateB, "yyyyMM")
            Else
                fmVS.fvHeader = bmBase._T("部門營收月報表(U)", "") & "_" & bmBase.FormatFS(sDateB, "yyyyMM")
            End If

            fmVS.fvProgID = "BK0306(U)"

            fmVS.ResetPage(36, "")
            ' In VSPrinter table strings, "#" separates cells and ";" ends a row, which is how
            ' every format, title and body string below is joined.
            fmVS.vsp.TableSep = "#;"
            fmVS.vsp.DocName = gStoreID & "_" & fmVS.fvHeader & "_" & bmBase.FormatFS(sDateB, "yyyyMM") & ".pdf"

            fmVS.AddFGLine(fmVS.fvHeader & "####" & gStoreID)

            With fmVS.vsp
                .FontName = "Tahoma"
                .Orientation = VSPrinter8Lib.OrientationSettings.orLandscape
                .MarginTop = 1000
                .MarginBottom = 800
                .LineSpacing = 100
                .Orientation = VSPrinter8Lib.OrientationSettings.orLandscape
                .StartDoc()

                .FontSize = 16
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterBaseline
                .Paragraph = fmVS.fvHeader

                .CurrentY = .CurrentY + 150
                .FontSize = 12
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftBaseline
                OpMsg = bmBase._T("查詢日期:", "") & txtDateB.Text & " - " & txtDateE.Text
                .Paragraph = OpMsg

                fmVS.AddFGLine(OpMsg)

                .CurrentY = .CurrentY + 150

                .MarginLeft = 2000
                .MarginRight = 2000

                'Print Head
                .FontSize = 9
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterBaseline

                ' The table's starting height is saved so that each page of the sliced layout
                ' below can put its table at the same height.
                vTableTop = .CurrentY

                ' At most 16 grid columns fit across one landscape page.
                iPageCols = 16
                If gvProdAPP = "Y" Then
                    iVisibleCols = fgTmp.Cols
                Else
                    iVisibleCols = fgTmp.Cols - 2
                End If
                ' The width string must have exactly one entry per visible column: the date is
                ' 800, the count and categories are 900, and the fixed tail covers other
                ' departments, sales, discount, loss and net, with the loss entry dropped when
                ' that column is hidden.
                If iVisibleCols <= iPageCols Then
                    If gvProdAPP = "Y" Then
                        fgTmp.ColHidden(1) = False
                        fgTmp.ColHidden(fgTmp.Cols - 2) = False

                        vFld = ">800#>900"
                    Else
                        fgTmp.ColHidden(1) = True
                        fgTmp.ColHidden(fgTmp.Cols - 2) = True

                        vFld = ">800"
                    End If
                    For iCol = 1 To fgKPtype.Rows - 1
                        vFld = vFld & "#>900"
                    Next
                    If gvProdAPP = "Y" Then
                        vFld = vFld & "#>900#>1000#>900#>1000#>1000;"
                    Else
                        vFld = vFld & "#>900#>1000#>1000#>1000;"
                    End If
                    vTitle = ""
                    For k1 = 0 To fgTmp.Cols - 1
                        If fgTmp.ColHidden(k1) = True Then Continue For
                        ' The net column is never hidden, so the last visible cell always closes
                        ' the row with ";".
                        If k1 = fgTmp.Cols - 1 Then
                            vTitle = vTitle & fgTmp(0, k1) & ";"
                        Else
                            vTitle = vTitle & fgTmp(0, k1) & "#"
                        End If

                    Next

                    ' The title goes in once as a body row, then again as the header of every row
                    ' call so that VSPrinter can repeat it when the table runs onto a new page.
                    .AddTable(vFld, "", vTitle)
                    fmVS.AddFGLine(vTitle)

                    ' Body rows cover the day rows, the totals row and the share row, and each one
                    ' is also passed to AddFGLine in the same visible-column form.
                    For i1 = 1 To fgTmp.Rows - 1

                        'print body
                        OpMsg = ""
                        For k1 = 0 To fgTmp.Cols - 1
                            If fgTmp.ColHidden(k1) = True Then Continue For

                            If k1 = fgTmp.Cols - 1 Then
                                OpMsg = OpMsg & fgTmp(i1, k1) & ";"
                            Else
                                OpMsg = OpMsg & fgTmp(i1, k1) & "#"
                            End If
                        Next

                        .AddTable(vFld, vTitle, OpMsg, " ", " ", True)

                        fmVS.AddFGLine(OpMsg)

                    Next


                Else 'Long Rs

                    .TextAlign = VSPrinter8Lib.TextAlignSettings.taRightBaseline
                    ' The page count rounds up, so 20 columns give 2 pages covering columns 0-15
                    ' and 16-19.
                    iPages = Int(fgTmp.Cols / iPageCols)
                    If fgTmp.Cols Mod iPageCols > 0 Then iPages = iPages + 1

                    If gvProdAPP = "Y" Then
                        fgTmp.ColHidden(1) = False
                        fgTmp.ColHidden(fgTmp.Cols - 2) = False

                    Else
                        fgTmp.ColHidden(1) = True
                        fgTmp.ColHidden(fgTmp.Cols - 2) = True

                    End If
                    For iPage = 1 To iPages
                        If iPage > 1 Then .NewPage()

                        .CurrentY = vTableTop
                        ' Slices are counted in grid columns, hidden ones included, so a page can
                        ' show fewer than 16 columns.
                        iColB = (iPage - 1) * iPageCols
                        iColE = iPage * iPageCols - 1
                        vFld = ""
                        vTitle = ""
                        For k1 = iColB To iColE
                            If k1 > fgTmp.Cols - 1 Then Exit For
                            If fgTmp.ColHidden(k1) = True Then Continue For

                            'print head
                            vTitle = vTitle & "#" & fgTmp(0, k1)

                            ' Here the widths depend on the column's position: 800 for the date,
                            ' 1000 for net and for sales total, and 900 for all others.
                            If k1 = 0 Then
                                vFld = vFld & "#>800"
                            ElseIf k1 = fgTmp.Cols - 1 Then
                                vFld = vFld & "#>1000"
                            ElseIf k1 = fgTmp.Cols - 4 Then
                                vFld = vFld & "#>1000"
                            Else
                                vFld = vFld & "#>900"
                            End If
                        Next
                        ' Each cell was added with a leading "#", so the first character is
                        ' dropped before ";" closes the row.
                        vTitle = Mid(vTitle, 2) & ";"
                        vFld = Mid(vFld, 2) & ";"
                        .AddTable(vFld, "", vTitle)

                        'print body
                        For i1 = 1 To fgTmp.Rows - 1
                            OpMsg = ""
                            For k1 = iColB To iColE
                                If k1 > fgTmp.Cols - 1 Then Exit For
                                If fgTmp.ColHidden(k1) = True Then Continue For

                                OpMsg = OpMsg & "#" & fgTmp(i1, k1)
                            Next
                            OpMsg = Mid(OpMsg, 2) & ";"
                            .AddTable(vFld, vTitle, OpMsg, " ", " ", True)
                        Next

                    Next
                    ' AddFGLine receives the whole grid, header row included, as single unsliced
                    ' lines, even though the printed table was split into pages.
                    For i1 = 0 To fgTmp.Rows - 1
                        OpMsg = ""
                        For k1 = 0 To fgTmp.Cols - 1
                            If fgTmp.ColHidden(k1) = True Then Continue For

                            If k1 = fgTmp.Cols - 1 Then
                                OpMsg = OpMsg & fgTmp(i1, k1) & ";"
                            Else
                                OpMsg = OpMsg & fgTmp(i1, k1) & "#"
                            End If
                        Next
                        fmVS.AddFGLine(OpMsg)
                    Next
                End If

                .EndDoc()
            End With

            Me.Cursor = Cursors.Default
            fmVS.ShowDialog()
        End If

Exit_:
        ' Errors are ignored on the way out so that leaving the handler cannot trigger the error
        ' path again.
        On Error Resume Next
        Exit Sub
Err_:
        ErrorProc("cmdPrint_U_Click")
        GoTo Exit_
        Resume Next
    End Sub

End Class
