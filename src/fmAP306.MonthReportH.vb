' Builds two VSPrinter reports for fmAP306 and refreshes a monthly HTML file. GenYearHtml sums
' M_Check per calendar month over a date range and writes one table row per month, without ever
' showing the report form. The cmdPrintH click handler calls QryMonthRPT, turns the rows of fgTmp
' into a daily report with a closing average row, and shows a preview. When that report starts on
' the first of a month, DoMEML converts ReportUp.html into ME.html or ML.html. Every row goes both
' to the vsp table and to the form through AddFGLine, so the two outputs hold the same lines.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VSPrinter8Lib
Imports VB = Microsoft.VisualBasic
Partial Public Class fmAP306
    Inherits System.Windows.Forms.Form

#Region "Type_table"

    'Report Type
    Private Const MREPORT_SVDeductAmt As Integer = 10

#End Region

#Region "Year Report"

    ''' <summary>
    ''' Builds the per-month yearly table from M_Check. The form is only ended with EndDoc and then
    ''' disposed, never shown; any error is recorded through ErrorSave rather than displayed.
    ''' </summary>
    Public Sub GenYearHtml(ByVal psDateB As String, ByVal psDateE As String, Optional ByVal psTmpFile As String = "")
        On Error GoTo SubErr
        Dim vCheckAmt As Decimal, vTotal As Decimal, vOrderAmt As Decimal
        Dim vData As String, vYear As String, vMonth As String
        Dim sError As String
        Dim fRpt As frmVSPBlank
        Dim psHead As String

        sError = ""

        'Check Invalid Date
        If psDateE < psDateB Then
            sError = _T("結束日期比開始日期大, 請檢查")
            ' The dates are compared as plain strings, so this check only rejects a reversed range
            ' when text order matches date order.
            WriteLog("GenYearHtml" & sError)
            Exit Sub
        End If
        fRpt = New frmVSPBlank
        ' The text boxes are overwritten so that the heading lines below print the requested
        ' range.
        txtDateB.Text = psDateB : txtDateE.Text = psDateE

        Dim vPrinter As String
        'Select Printer
        vPrinter = GetSetting("AP7", "KP", "CPrinter", "")
        ' The AP7 printer setting wins; the BK3 setting is read only when AP7 has none.
        If vPrinter = "" Then vPrinter = GetSetting("BK3", "KP", "CPrinter", "")
        ' A missing printer is only logged. The document is still produced on whatever device the
        ' form already has.
        If Not fRpt.IsPrinterInstalled(vPrinter) Then
            sError = _T("帳單印表機未安裝:") & vPrinter
            WriteLog("GenYearHtml" & sError)
        Else
            fRpt.vsp.Device = vPrinter
        End If
        Me.Cursor = Cursors.WaitCursor

        'Init VSP
        fRpt.ResetPage(10, psTmpFile)

        fRpt.vsp.StartDoc()
        With fRpt.vsp
            .MarginLeft = 400
            .MarginTop = 700

            .FontName = "Tahoma"
            .FontBold = True
            .FontSize = 12
            .LineSpacing = 100
            .SpaceBefore = 20
            .TextAlign = TextAlignSettings.taCenterBaseline
            .Paragraph = _T("年報表")
            .TextAlign = TextAlignSettings.taLeftBaseline
            .Paragraph = _T("店名: ") & gStoreID
            .Paragraph = _T("期間: ") & txtDateB.Text
            .Paragraph = "    - " & txtDateE.Text

            ' From here on, # separates columns and ; ends a row in every AddTable and AddFGLine
            ' string.
            .TableSep = "#;"
            fRpt.fvHeader = _T("年報表")
            fRpt.AddFGLine(_T("年報表"))
            fRpt.AddFGLine(_T("店名: ") & gStoreID)
            fRpt.AddFGLine(_T("期間: ") & txtDateB.Text & "-" & txtDateE.Text)

            .CurrentY = .CurrentY + 200
            .FontBold = False : .FontSize = 9

            .MarginLeft = 350
            ' These are column widths only. The KEY format below adds alignment for the data rows:
            ' ^ centres the month, > right-aligns the amounts.
            psHead = "800#1100#700#1100;"
            Dim psHead2 As Object
            psHead2 = _T("月份#營業淨額#客數#結帳金額;")

            .AddTable(psHead, "", psHead2, , Color.Yellow, False)
            fRpt.AddFGLine(psHead2)
            .CurrentY = .CurrentY + 10

            'KEY
            psHead = "^800#>1100#>700#>1100;"
        End With

        '取每月的營業淨額 , 客數 , 結帳金額
        vSQL = "Select Year(OPDate) as CYear , Month(OPDate) as CMonth, " &
                "Sum(CustTotal) as CustTotal, Sum(OrderAmt) as OrderAmt, Sum(CheckAmt) as CheckAmt"
        vSQL = vSQL & "  From M_Check "
        ' Both ends of the range are inclusive, and rows are grouped and ordered by year and then
        ' month.
        vSQL = vSQL & "  Where OPDate >= " & goFC.QuotDate(psDateB)
        vSQL = vSQL & "  and OPDate <= " & goFC.QuotDate(psDateE)
        vSQL = vSQL & "  Group By Year(OPDate), Month(OPDate) " &
                      "  Order By Year(OPDate), Month(OPDate) "
        Dim rsTmp As FitsRS
        rsTmp = goFC.Execute(vSQL)

        Dim j As Object
        Dim lngBillCount As Decimal, lngCustCount As Decimal, lngTotBillCount As Decimal
        Dim lngTotCustCount As Decimal, lngTotAmount As Decimal
        lngBillCount = 0 : lngTotAmount = 0 : lngTotBillCount = 0
        lngTotCustCount = 0 : lngCustCount = 0
        With fRpt.vsp
            Do While Not rsTmp.EOF
                vYear = rsTmp.Item("CYear") & ""
                vMonth = rsTmp.Item("CMonth") & ""
                ' ValFS turns each summed field into a number before it is formatted.
                vCheckAmt = ValFS(rsTmp.Item("CheckAmt"))
                vTotal = ValFS(rsTmp.Item("CustTotal"))
                vOrderAmt = ValFS(rsTmp.Item("OrderAmt"))
                vData = ""
                ' Worked example: year 2023, month 3, order sum 12000, 450 customers and check sum
                ' 11800 give "2023/03#12,000#450#11,800;". The amounts use the gAmtFmt pattern.
                vData = vData & vYear & "/" & FormatFS(vMonth, "00") & "#"
                vData = vData & FormatFS(vOrderAmt, gAmtFmt) & "#"
                vData = vData & FormatFS(vTotal, "#,##0") & "#"
                vData = vData & FormatFS(vCheckAmt, gAmtFmt) & ";"

                .AddTable(psHead, "", vData, , Color.Yellow, True)
                fRpt.AddFGLine(vData)

                rsTmp.MoveNext()
            Loop
            ' Only the document is ended here; cleanup of the cursor and the form happens at
            ' SubExit.
            .EndDoc()
        End With

SubExit:
        ' Resume Next keeps a failing Dispose from jumping back to SubErr; the cursor is reset and
        ' the form, never shown, is disposed on both the normal and error paths.
        On Error Resume Next : Me.Cursor = Cursors.Default : fRpt.Dispose()
        Exit Sub

SubErr:
        ErrorSave("GenYearHtml")
        GoTo SubExit
    End Sub
#End Region

#Region "Event"

    ''' <summary>
    ''' Prints the daily report for the range in the text boxes. It relies on QryMonthRPT having
    ''' filled fgTmp, with each row tagged in RowData.
    ''' </summary>
    Private Sub cmdPrintH_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrintH.Click
        On Error GoTo SubErr

        Dim vDateB, vDateE As Object
        Dim vDateD As Integer
        Dim sError As String
        Dim fRpt As frmVSPBlank
        Dim j As Integer
        Dim lngBillCount As Integer
        '總營業額/總帳單數,總客數/總帳單數,每帳單平均消費金額
        Dim lngTotAmount As Decimal, lngTotDays As Decimal
        Dim lngAvgPer As Decimal

        vDateB = txtDateB.Text : vDateE = txtDateE.Text
        If vDateE < vDateB Then
            sError = _T("結束日期比開始日期大, 請檢查")
            frmMsg.ShowMsg(sError)
            Exit Sub
        End If
        fRpt = New frmVSPBlank
        sError = _T("資料統計中, 請稍候..") : lblMsg.Text = sError
        Call QryMonthRPT()


        'Select Printer
        Dim vPrinter As Object
        ' Unlike GenYearHtml, only the AP7 setting is read, with no BK3 fallback.
        vPrinter = GetSetting("AP7", "KP", "CPrinter", "")

        If Not fRpt.IsPrinterInstalled(vPrinter) Then
            sError = _T("帳單印表機未安裝:") & vPrinter
            lblMsg.Text = sError
        Else
            fRpt.vsp.Device = CStr(vPrinter)
        End If
        Me.Cursor = Cursors.WaitCursor

        fRpt.ResetPage(4) : fRpt.vsp.StartDoc()
        Dim psHead2 As Object, psHead As String, psHead3 As Object
        With fRpt.vsp
            .MarginLeft = 400
            .MarginTop = 700

            .FontName = "Tahoma"
            .FontBold = True
            .FontSize = 12
            .LineSpacing = 100
            .SpaceBefore = 20
            .TextAlign = TextAlignSettings.taCenterBaseline
            .Paragraph = _T("TM88月報表 (H)")
            .TextAlign = TextAlignSettings.taLeftBaseline
            .Paragraph = _T("店名: ") & gStoreID
            .Paragraph = _T("期間: ") & txtDateB.Text
            .Paragraph = "    - " & txtDateE.Text

            .TableSep = "#;"
            fRpt.fvHeader = _T("TM88月報表 (H)")
            fRpt.AddFGLine(_T("TM88月報表 (H)"))
            fRpt.AddFGLine(_T("店名: ") & gStoreID)
            fRpt.AddFGLine(_T("期間: ") & txtDateB.Text & "-" & txtDateE.Text)

            .CurrentY = .CurrentY + 200
            .FontBold = False : .FontSize = 10

            .MarginLeft = 350
            psHead = "^900#>1100#>600#>800;"
            psHead2 = _T("日期#營業淨額#客數#客單價;")

            .AddTable(psHead, "", psHead2, , Color.Yellow, False)
            fRpt.AddFGLine(psHead2)
            .CurrentY = .CurrentY + 10

            'KEY
            psHead = "<900#>1100#>600#>800;"
            ' This format right-aligns the first column. It is used for rows tagged neither
            ' "Total" nor "D".
            psHead3 = ">900#>1100#>600#>800;"
        End With

        Dim tmp As Object

        lngBillCount = 0 : lngTotAmount = 0 : lngTotDays = 0
        With fRpt.vsp
            ' The loop starts at 1, which skips the grid's header row.
            For j = 1 To fgTmp.Rows - 1
                tmp = ""
                '營業額
                tmp = tmp & fgTmp(j, 0) & "#"
                tmp = tmp & FormatFS(fgTmp(j, 1), gAmtFmt) & "#"
                tmp = tmp & fgTmp(j, 2) & "#"
                tmp = tmp & fgTmp(j, 3) & ";"

                ' The RowData tag picks the layout: "Total" rows print without the column header,
                ' and only "D" rows feed the averages.
                Select Case fgTmp.RowData(j)
                    Case "Total"
                        .AddTable(psHead, "", tmp, , Color.Yellow, False)
                        fRpt.AddFGLine(CStr(tmp))
                    Case "D"
                        .CurrentY = .CurrentY + 20
                        .AddTable(psHead, psHead2, CStr(tmp), Color.Yellow, , True)
                        fRpt.AddFGLine(tmp)
                        ' Column 2 is summed for every "D" row. Column 1 is counted in the divisor
                        ' only when it is non-zero.
                        lngTotDays = lngTotDays + ValFS(fgTmp(j, 2))
                        lngTotAmount = lngTotAmount + ValFS(fgTmp(j, 1))
                        If ValFS(fgTmp(j, 1)) <> 0 Then
                            lngBillCount = lngBillCount + 1
                        End If
                    Case Else
                        .AddTable(psHead3, CStr(psHead2), CStr(tmp), Color.Yellow, , True)
                        fRpt.AddFGLine(tmp)
                End Select
            Next
        End With
        'Data Check
        If lngBillCount = 0 Then
            ' With no non-zero "D" rows, every average stays 0, which avoids dividing by zero.
            lngTotAmount = 0 : lngTotDays = 0
        Else
            ' Int(x + 0.5) rounds half up. Example: "D" amounts 1000, 0 and 2000 with counts 10, 0
            ' and 30 give a divisor of 2, an amount of 1500 and a count of 20.
            lngTotAmount = Int(lngTotAmount / lngBillCount + 0.5)
            lngTotDays = Int(lngTotDays / lngBillCount + 0.5)
        End If
        If lngTotDays = 0 Then
            lngAvgPer = 0
        Else
            ' Continuing that example, 1500 / 20 gives a per-customer average of 75.
            lngAvgPer = Int(lngTotAmount / lngTotDays + 0.5)
        End If
        tmp = ""
        tmp = tmp & _T("平均#")
        tmp = tmp & FormatFS(lngTotAmount, gAmtFmt) & "#"
        tmp = tmp & lngTotDays & "#"
        tmp = tmp & lngAvgPer & ";"
        With fRpt.vsp
            .AddTable(psHead, "", CStr(tmp), , Color.Yellow, False)
        End With
        fRpt.AddFGLine(CStr(tmp))

        fRpt.vsp.EndDoc()

        Me.Cursor = Cursors.Default
        ' The conversion runs only for ranges that start on day 1. It happens before the preview,
        ' so ReportUp.html must already be written when this point is reached.
        vDateD = VB.Day(CDate(vDateB))
        '每月1號印出
        If vDateD = 1 Then
            Call DoMEML(vDateB)
        End If


        ' The preview is modal, and the form is disposed at SubExit after it closes.
        fRpt.ShowDialog()

SubExit:
        On Error Resume Next
        Me.Cursor = Cursors.Default
        fRpt.Dispose()
        Exit Sub

SubErr:
        ErrorProc("cmdPrintH_Click")
        GoTo SubExit
    End Sub

#End Region

#Region "ME/ML Report"

    ''' <summary>
    ''' Refreshes ME.html or ML.html from ReportUp.html in gWorkDir. A start month older than last
    ''' month writes nothing.
    ''' </summary>
    Private Sub DoMEML(ByVal psDateB As String)
        Dim msg, vCmd As String

        On Error GoTo SubErr

        msg = ""
        vCmd = ""


        Dim t As Integer
        ' Months counted from year 0, so a December start is one month before January.
        t = VB.Year(CDate(psDateB)) * 12 + VB.Month(CDate(psDateB))

        ' A start in this month of this year writes ME.html.
        If DateTime.Now.Year * 12 + DateTime.Now.Month = t Then
            'Trans to ME
            If Not ConvUTF8Html(gWorkDir & "\ReportUp.html", App.Path & "\ME.html") Then
                ' A failed conversion only sets a message, which is shown at SubExit.
                msg = _T("檔案轉換作業失敗")
            End If
        End If
        ' A start in last month writes ML.html.
        If DateTime.Now.Year * 12 + DateTime.Now.Month = t + 1 Then
            'Trans to ML
            If Not ConvUTF8Html(gWorkDir & "\ReportUp.html", App.Path & "\ML.html") Then
                msg = _T("檔案轉換作業失敗")
            End If
        End If


SubExit:
        On Error Resume Next
        ' Without any message, nothing is shown; the False argument is passed to ShowMsg as it
        ' stands.
        If msg <> "" Then frmMsg.ShowMsg(msg, "", False)
        'End of process
        Exit Sub
SubErr:
        ErrorProc("DoMEML")
        GoTo SubExit
    End Sub
#End Region

End Class
