' Sends plain-text notification mail over authenticated SMTP, reconciles a business day's sales
' against production-report rows in a grid, advances the stored business date, and purges records
' older than a retention window. CalcProdDiffAmt calls CalcItem for each grouped sales row, and
' both build their queries in the shared module-level vSQL string, so each statement is rebuilt in
' full right before it is executed. AutoUpdOPDate and ClearOrderByDays also depend on the shared
' vRecAffected, which goFC.Execute fills with a row count. Every routine traps errors with On
' Error, reports them through ErrorSave or ErrorProc, and leaves a Boolean result at False.
Option Strict Off
Option Explicit On

Partial Module bmBK3

    ''' <summary>
    ''' Resolves the recipients, runs the CheckCustReg check, then builds and sends one message
    ''' synchronously; True is returned only after Send completes without raising. An empty psMailTo
    ''' falls back to the AP7EMail parameter. pbSilentMode only decides whether a failed
    ''' registration check is also shown through frmMsg; every other failure is only logged.
    ''' </summary>
    Public Function SendByHinet(ByVal psMailTo As String, ByVal psSubject As String, ByVal psMailText As String, ByVal psAttachFile As String, Optional ByVal pbSilentMode As Boolean = True) As Boolean
        On Error GoTo ErrProc

        Dim llRet As Boolean
        Dim liPort As Integer
        Dim loSmtp As System.Net.Mail.SmtpClient
        Dim loMail As System.Net.Mail.MailMessage

        Dim lsMailTo As String

        ' Set first so that every early Exit Function reports failure.
        SendByHinet = False

        Dim lsTmp As String
        Dim lsSvr As String = ""
        Dim lsMailFrom As String = ""
        Dim lsPwd As String = ""

        ' lsTmp is passed to CheckCustReg and then appended to the failure text, so it must start
        ' empty.
        lsTmp = ""        '檢查授權, 抓最後錯誤

        lsMailTo = psMailTo
        If lsMailTo = "" Then
            lsMailTo = FitsDB.goFC.Param("AP7EMail")
        End If
        ' Slash-separated lists become comma-separated, e.g. "a@x/b@y" becomes "a@x,b@y", a form
        ' that MailAddressCollection.Add accepts as several addresses.
        If InStr(lsMailTo, "/", CompareMethod.Text) > 0 Then
            lsMailTo = lsMailTo.Replace("/", ",")
        End If
        ' Checked after the parameter fallback, so an empty AP7EMail parameter also ends here,
        ' before any SMTP object exists.
        If lsMailTo = "" Then
            lsTmp = _T("未設定主管郵箱") & ":" & _T("AP7EMail參數")
            WriteLog(lsTmp)
            Exit Function
        End If

        lsSvr = "smtp.gmail.com"               'Gmail Server
        lsMailFrom = "service.mailer@mail.example"   'Gmail By Admin, 有些功能如收信、寄信功能需先須得登入gmail才能使用
        lsPwd = "<SMTP_PASSWORD>"
        liPort = 587                           'Gmail必須用587埠,硬寫入
        llRet = True                           'Gmail必須設定為True

        ' This failure path exits directly and skips ExitProc, which is fine because loSmtp and
        ' loMail have not been created yet.
        If Not CheckCustReg(gsAP7CID, lsTmp) Then
            lsTmp = _T("授權檢查失敗") & ":" & lsTmp
            WriteLog(lsTmp)
            If Not pbSilentMode Then
                frmMsg.ShowMsg(lsTmp, "", False)
            End If
            Exit Function
        End If

        loSmtp = New System.Net.Mail.SmtpClient
        loMail = New System.Net.Mail.MailMessage

        loSmtp.Host = lsSvr
        loSmtp.Port = liPort
        loSmtp.Credentials = New System.Net.NetworkCredential(lsMailFrom, lsPwd)  '需要驗證時才使用
        ' With port 587, EnableSsl makes SmtpClient upgrade the connection with STARTTLS before it
        ' sends the credentials.
        loSmtp.EnableSsl = llRet            '跟SMTP Server連線時使用安全層

        loMail.SubjectEncoding = System.Text.Encoding.UTF8
        loMail.BodyEncoding = System.Text.Encoding.UTF8
        loMail.IsBodyHtml = False    '信件內容為純文字
        loMail.From = New System.Net.Mail.MailAddress(lsMailFrom, _T("客服中心通知"))
        ' A malformed address raises here and jumps to ErrProc, so nothing is sent.
        loMail.To.Add(lsMailTo)
        loMail.Subject = psSubject
        loMail.Body = psMailText
        ' A missing attachment file does not stop the mail; it is logged and the message goes out
        ' without it.
        If psAttachFile <> "" Then
            If Not FileExists(psAttachFile) Then
                WriteLog("SendAP7Mail: AttachFIle Not Found")
            Else
                loMail.Attachments.Add(New System.Net.Mail.Attachment(psAttachFile))     '加入附件的絕對路徑
            End If
        End If

        ' Send blocks until the server accepts or rejects the message; DoEvents then lets the UI
        ' handle queued messages.
        loSmtp.Send(loMail)
        DoEvents()

        SendByHinet = True

' Reached after success and through Resume from ErrProc. On Error Resume Next absorbs the Dispose
' calls when an early error left loMail or loSmtp as Nothing.
ExitProc:
        On Error Resume Next

        loMail.Dispose()
        loMail = Nothing
        loSmtp.Dispose()
        loSmtp = Nothing
        Exit Function
' ErrorSave records the failure and the result stays False.
ErrProc:
        ErrorSave("SendByHinet")
        Resume ExitProc
    End Function

    ''' <summary>
    ''' Follows the same steps as SendByHinet with the same server, port, sender and checks; only
    ''' the name passed to ErrorSave differs, so an edit to one routine leaves the other unchanged.
    ''' </summary>
    Public Function SendByGMail(ByVal psMailTo As String, ByVal psSubject As String, ByVal psMailText As String, ByVal psAttachFile As String, Optional ByVal pbSilentMode As Boolean = True) As Boolean
        On Error GoTo ErrProc

        Dim llRet As Boolean
        Dim liPort As Integer
        Dim loSmtp As System.Net.Mail.SmtpClient
        Dim loMail As System.Net.Mail.MailMessage

        Dim lsMailTo As String

        SendByGMail = False

        Dim lsTmp As String
        Dim lsSvr As String = ""
        Dim lsMailFrom As String = ""
        Dim lsPwd As String = ""

        lsTmp = ""        '檢查授權, 抓最後錯誤

        lsMailTo = psMailTo
        If lsMailTo = "" Then
            lsMailTo = FitsDB.goFC.Param("AP7EMail")
        End If
        If InStr(lsMailTo, "/", CompareMethod.Text) > 0 Then
            lsMailTo = lsMailTo.Replace("/", ",")
        End If
        If lsMailTo = "" Then
            lsTmp = _T("未設定主管郵箱") & ":" & _T("AP7EMail參數")
            WriteLog(lsTmp)
            Exit Function
        End If

        lsSvr = "smtp.gmail.com"               'Gmail Server
        lsMailFrom = "service.mailer@mail.example"   'Gmail By Admin, 有些功能如收信、寄信功能需先須得登入gmail才能使用
        lsPwd = "<SMTP_PASSWORD>"
        liPort = 587                           'Gmail必須用587埠,硬寫入
        llRet = True                           'Gmail必須設定為True

        If Not CheckCustReg(gsAP7CID, lsTmp) Then
            lsTmp = _T("授權檢查失敗") & ":" & lsTmp
            WriteLog(lsTmp)
            If Not pbSilentMode Then
                frmMsg.ShowMsg(lsTmp, "", False)
            End If
            Exit Function
        End If

        loSmtp = New System.Net.Mail.SmtpClient
        loMail = New System.Net.Mail.MailMessage

        loSmtp.Host = lsSvr
        loSmtp.Port = liPort
        loSmtp.Credentials = New System.Net.NetworkCredential(lsMailFrom, lsPwd)  '需要驗證時才使用
        loSmtp.EnableSsl = llRet            '跟SMTP Server連線時使用安全層

        loMail.SubjectEncoding = System.Text.Encoding.UTF8
        loMail.BodyEncoding = System.Text.Encoding.UTF8
        loMail.IsBodyHtml = False    '信件內容為純文字
        loMail.From = New System.Net.Mail.MailAddress(lsMailFrom, _T("客服中心通知"))
        loMail.To.Add(lsMailTo)
        loMail.Subject = psSubject
        loMail.Body = psMailText
        If psAttachFile <> "" Then
            If Not FileExists(psAttachFile) Then
                WriteLog("SendAP7Mail: AttachFIle Not Found")
            Else
                loMail.Attachments.Add(New System.Net.Mail.Attachment(psAttachFile))     '加入附件的絕對路徑
            End If
        End If

        loSmtp.Send(loMail)
        DoEvents()

        SendByGMail = True

ExitProc:
        On Error Resume Next

        loMail.Dispose()
        loMail = Nothing
        loSmtp.Dispose()
        loSmtp = Nothing
        Exit Function
ErrProc:
        ErrorSave("SendByGMail")
        Resume ExitProc
    End Function

    ''' <summary>
    ''' Clears the grid to its header, sums the day's billed order items by name, price type and
    ''' price, and matches each group to a ProdRpt row. Matched groups become grid rows, then a
    ''' total row is appended. The outputs are pdSalesAmt (all group amounts), pdNonProdAmt (groups
    ''' with no ProdRpt row), pdProdSales (production amounts), pdPriceDiffAmt (non-zero
    ''' production-minus-sales differences) and pdErrDeptAmt. If an error is raised before the
    ''' outputs are assigned, they keep the caller's values.
    ''' </summary>
    Public Function CalcProdDiffAmt(ByVal psProdDate As String, ByVal pFG As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic, ByRef pdSalesAmt As Decimal, ByRef pdProdSales As Decimal, ByRef pdPriceDiffAmt As Decimal, ByRef pdNonProdAmt As Decimal, ByRef pdErrDeptAmt As Decimal) As Boolean
        On Error GoTo ErrProc

        Dim lsTmp As String

        CalcProdDiffAmt = False

        With pFG
            ' Keeping only the header row stops repeated calls from stacking rows.
            .Rows = 1
        End With

        Dim lsCaption As String

        lsCaption = _T("品名|OP|>銷售量|>盤銷量|>銷售額|>盤銷額|>差量|>差價")

        GridFunc.FGSetHeader(pFG, lsCaption)
        pFG.ColWidth(0) = 250
        pFG.ColWidth(1) = 50

        vSQL = ""
        ' The WHERE conditions on c.OPDate and c.BillTime keep only items tied to a billed check
        ' of the day. Items marked NI and items with negative prices are excluded. Grouping by
        ' price gives an item sold at two prices two groups.
        vSQL = vSQL & "SELECT i.ItemName, i.PriceType, i.Price, Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
        vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
        vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(psProdDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        vSQL = vSQL & "   AND i.RefCheckNo <> '' "
        vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
        vSQL = vSQL & "   AND i.Price >= 0 "
        vSQL = vSQL & " GROUP BY i.ItemName, i.PriceType, i.Price"
        vSQL = vSQL & " Order BY i.ItemName, i.PriceType, i.Price"

        Dim lRS As FitsRS
        Dim lRSP As FitsRS
        Dim lsItemName As String
        Dim lsProdName As String
        Dim ldQty As Decimal, ldAmt As Decimal
        Dim ldProdQty As Decimal, ldProdAmt As Decimal
        Dim ldPrice As Decimal
        Dim ldNonProdAmt As Decimal
        Dim ldSalesAmt As Decimal
        Dim ldDiffAmt As Decimal
        Dim ldProdSales As Decimal
        Dim lsPrice As String
        Dim lsOP As String
        Dim ldPriceDiffAmt As Decimal

        lRS = goFC.Execute(vSQL)
        lsTmp = ""
        Do While Not lRS.EOF
            lsItemName = lRS("ItemName")
            lsOP = lRS("PriceType")
            ldQty = ValFS(lRS("SumQty"))
            ldAmt = ValFS(lRS("SumAmt"))
            ldPrice = ValFS(lRS("Price"))
            ' Every group adds to total sales, including groups that later get no grid row.
            ldSalesAmt += ldAmt
            ' PriceType "N" means ProdRpt keys this item by name plus price, e.g. item "Tea" at 30
            ' is looked up as "Tea(30)". lsPrice "Y" then tells CalcItem to filter by that price.
            If lsOP = "N" Then
                lsProdName = lsItemName & "(" & ldPrice & ")"
                lsPrice = "Y"
            Else
                lsProdName = lsItemName
                lsPrice = ""
            End If
            vSQL = "Select * From ProdRpt"
            vSQL = vSQL & " Where ProdDate = " & goFC.QuotDate(psProdDate)
            vSQL = vSQL & "   And ItemName = " & QuotStr(lsProdName)
            lRSP = goFC.Execute(vSQL)
            ' With no ProdRpt row, a non-zero amount counts as non-production sales and no grid
            ' row is added.
            If lRSP.EOF Then
                If ldAmt <> 0 Then
                    ldNonProdAmt = ldNonProdAmt + ldAmt
                    lsTmp = lsItemName & "=>" & ldAmt
                End If
            Else
                ' When an item is not split by price, CalcItem sums it over all prices. Further
                ' groups of the same name are therefore skipped by comparing with the last grid
                ' row. For example, "Rice" at 10 and at 12 gives two groups but only one row. This
                ' needs the query's ORDER BY ItemName.
                If lsItemName <> pFG.Item(pFG.Rows - 1, 0) Or lsPrice = "Y" Then
                    ' CalcItem overwrites ldQty and ldAmt with its own sums. Those sums skip rows
                    ' with a positive quantity and zero amount, and they do not use the check
                    ' join, so the grid can differ from the grouped values.
                    CalcItem(psProdDate, lsItemName, lsPrice, ldPrice, ldQty, ldProdQty, ldAmt, ldProdAmt)
                    ldProdSales += ldProdAmt
                    lsTmp = lsProdName
                    lsTmp = lsTmp & vbTab & lsPrice
                    lsTmp = lsTmp & vbTab & ldQty
                    lsTmp = lsTmp & vbTab & ldProdQty
                    lsTmp = lsTmp & vbTab & ldAmt
                    lsTmp = lsTmp & vbTab & ldProdAmt
                    lsTmp = lsTmp & vbTab & (ldQty - ldProdQty)
                    ' Production minus sales, e.g. 300 against 280 gives 20. The difference column
                    ' is filled only when the value is non-zero.
                    ldDiffAmt = ldProdAmt - ldAmt
                    If ldDiffAmt <> 0 Then
                        lsTmp = lsTmp & vbTab & ldDiffAmt
                        ldPriceDiffAmt += ldDiffAmt
                    End If
                    ' AddItem splits the tab-separated text into the columns in header order.
                    pFG.AddItem(lsTmp)
                End If
            End If
            lRS.MoveNext()
        Loop

        ' The total row is added first so that its row index is Rows-1 and the detail rows span 1
        ' to Rows-2.
        lsTmp = "合計"
        pFG.AddItem(lsTmp)

        pdSalesAmt = ldSalesAmt
        pdNonProdAmt = ldNonProdAmt
        pdProdSales = ldProdSales
        pdPriceDiffAmt = ldPriceDiffAmt

        With pFG
            ' Columns 4, 5 and 7 hold sales amount, production amount and price difference; the
            ' quantity columns get no total.
            .Item(.Rows - 1, 4) = .Aggregate(C1.Win.C1FlexGrid.AggregateEnum.Sum, 1, 4, .Rows - 2, 4)
            .Item(.Rows - 1, 5) = .Aggregate(C1.Win.C1FlexGrid.AggregateEnum.Sum, 1, 5, .Rows - 2, 5)
            .Item(.Rows - 1, 7) = .Aggregate(C1.Win.C1FlexGrid.AggregateEnum.Sum, 1, 7, .Rows - 2, 7)
        End With

        ' Sums the day's item amounts by OrderI.OPDate without the check join. Only rows whose
        ' kitchen type is empty, DO, or starts with K or R are counted; NULL types match none of
        ' these tests and are excluded.
        vSQL = " Select sum( i.Amt ) as sumAmt "
        vSQL = vSQL & "   From orderi i "
        vSQL = vSQL & " WHERE i.OPDate = " & goFC.QuotDate(psProdDate)
        vSQL = vSQL & "   and i.Price >= 0 "
        vSQL = vSQL & "   and ( i.refkptype = '' "
        vSQL = vSQL & "   or i.refkptype = 'DO' "
        vSQL = vSQL & "   or i.refkptype like 'K%' "
        vSQL = vSQL & "   or i.refkptype like 'R%'  ) "

        Dim ldSumAmt As Decimal
        lRS = goFC.Execute(vSQL)
        ' Appending "" turns a NULL sum, such as a day with no rows, into a string before ValFS.
        ldSumAmt = ValFS(lRS("SumAmt") & "")
        ' Example: 1000 in the qualifying items less 150 of non-production sales gives 850.
        pdErrDeptAmt = ldSumAmt - pdNonProdAmt

        CalcProdDiffAmt = True
ExitProc:
        On Error Resume Next
        Exit Function
ErrProc:
        ErrorProc("CalcProdDiffAmt")
        Resume ExitProc
    End Function

    ''' <summary>
    ''' Recounts one item's sold quantity and amount for the date from OrderI, filtering by price
    ''' only when psOP is "Y". It then reads SaleQty and SaleQty*Price from ProdRPT under the
    ''' possibly price-suffixed name. OrderI is matched on the bare item name. Only the first
    ''' ProdRPT row is read, and a missing row yields zero for both production values.
    ''' </summary>
    Private Function CalcItem(ByVal psOPDate As String, ByVal psItemName As String, ByVal psOP As String, ByVal pdPrice As Decimal, _
        ByRef pdQty As Decimal, ByRef pdProdQty As Decimal, ByRef pdAmt As Decimal, ByRef pdProdAmt As Decimal) As Boolean
        On Error GoTo ErrProc

        Dim loRS As FitsRS
        Dim lsProdName As String

        CalcItem = False

        If psOP = "Y" Then
            lsProdName = psItemName & "(" & pdPrice & ")"
        Else
            lsProdName = psItemName
        End If
        vSQL = "Select Sum(Qty) as SumQty, Sum(Amt) as SumAmt"
        vSQL = vSQL & " From OrderI "
        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(psOPDate)
        vSQL = vSQL & "   And ItemName = " & QuotStr(psItemName)
        ' Rows with a positive quantity and zero amount are left out of both sums.
        vSQL = vSQL & "   And not ( Qty > 0 and Amt = 0 ) "
        If psOP = "Y" Then
            vSQL = vSQL & "  And Price = " & pdPrice
        End If

        loRS = goFC.Execute(vSQL)
        pdQty = ValFS(loRS("SumQty"))
        pdAmt = ValFS(loRS("SumAmt"))

        vSQL = "Select (SaleQty * Price ) as SumAmt, SaleQty as SumQty  "
        vSQL = vSQL & " From ProdRPT "
        vSQL = vSQL & " Where ProdDate = " & goFC.QuotDate(psOPDate)
        vSQL = vSQL & "   And ItemName = " & QuotStr(lsProdName)

        loRS = goFC.Execute(vSQL)
        If loRS.EOF Then
            pdProdQty = 0
            pdProdAmt = 0
        Else
            pdProdQty = ValFS(loRS("SumQty"))
            pdProdAmt = ValFS(loRS("SumAmt"))
        End If

        CalcItem = True
        ' Exit Function keeps the success path away from ErrProc. ExitProc sits at the end, so
        ' Resume ExitProc returns with CalcItem still False.
        Exit Function
ErrProc:
        ErrorProc("CalcItem")
        Resume ExitProc
ExitProc:
    End Function

    ''' <summary>
    ''' Sets the OPDATE parameter to pvSysDate only after three checks pass in order: the
    ''' NoUpdOPDate parameter, no order headers without a business date, and no order headers
    ''' already on pvOPDate. Each refusal sets pvErrMsg and returns False. If an exception is raised
    ''' instead, pvErrMsg is left as the caller passed it.
    ''' </summary>
    Public Function AutoUpdOPDate(ByVal pvOPDate As String, ByVal pvSysDate As String, ByRef pvErrMsg As String) As Boolean
        On Error GoTo ErrProc

        Dim lRS As FitsRS
        Dim vMsg As String = ""
        Dim lsNoUpdOPDate As String = ""

        AutoUpdOPDate = False

        ' A missing NoUpdOPDate parameter counts as empty and the update goes ahead. UCase makes
        ' "y" block the update too.
        If Not GetParamValue("NoUpdOPDate", lsNoUpdOPDate) Then
            lsNoUpdOPDate = ""
        Else
            lsNoUpdOPDate = UCase(lsNoUpdOPDate)
        End If

        If lsNoUpdOPDate = "Y" Then
            pvErrMsg = _T("參數NoUpdOPDate設Y, 不調整營業日:") & pvOPDate
            Exit Function
        End If

        ' Any order header with a NULL OPDate blocks the update.
        vSQL = "SELECT OrderPID FROM ORDERH"
        vSQL = vSQL & " WHERE OPDate is NULL "
        lRS = goFC.Execute(vSQL)
        If Not lRS.EOF Then
            pvErrMsg = _T("營業日有問題, 還有資料未結算, 無法自動更新營業日期")
            Exit Function
        End If

        ' If the current business date already has order headers, the date stays as it is.
        vSQL = "SELECT OrderPID FROM ORDERH"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        lRS = goFC.Execute(vSQL)
        If Not lRS.EOF Then
            vMsg = _T("電腦日期為:") & pvSysDate
            vMsg = vMsg & vbCrLf & _T("系統營業日:") & pvOPDate
            vMsg = vMsg & vbCrLf & _T("營業日期有資料, 無法自動更新營業日期")
            pvErrMsg = vMsg
            Exit Function
        End If

        vSQL = "UPDATE xxPARAM "
        vSQL = vSQL & " SET ParamValue = " & QuotStr(pvSysDate)
        vSQL = vSQL & " , Remark = " & QuotStr(gUserID)
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE ParamID = 'OPDATE' "
        goFC.Execute(vSQL, vRecAffected)

        ' Fewer than one affected row means no OPDATE row exists; the statement is an update only,
        ' so no row is inserted.
        If vRecAffected < 1 Then
            pvErrMsg = _T("寫入系統參數失敗, 無法自動更新營業日期")
            Exit Function
        End If

        AutoUpdOPDate = True

        Exit Function
ErrProc:
        ErrorProc("bmBK3_AutoUpdOPDate")
        Resume ExitProc
ExitProc:
    End Function

    ''' <summary>
    ''' Computes a cutoff of today minus piKeeyDays and deletes rows dated strictly before it, one
    ''' table at a time, each by its own date column. For example, 0 keeps only today onward, and
    ''' rows dated on the cutoff are always kept. Each delete is a separate statement, so an error
    ''' stops the remaining ones while earlier deletes stay done. The completion entry is written
    ''' only after every step.
    ''' </summary>
    Public Sub ClearOrderByDays(ByVal piKeeyDays As Integer)
        On Error GoTo ErrProc

        Dim lsSQL As String
        Dim lsProcResult As String
        Dim ldDate As Date
        Dim lsDate As String

        ldDate = DateAdd("d", piKeeyDays * (-1), Date.Today)
        ' The cutoff is formatted with gCalendar before being passed to goFC.QuotDate for each
        ' statement.
        lsDate = FormatFS(ldDate, gCalendar)

        '帳單記錄檔
        lsSQL = "Delete FROM ORDERH"
        lsSQL = lsSQL & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("點單記錄檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '帳單明細
        lsSQL = "Delete FROM ORDERI"
        lsSQL = lsSQL & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("點單明細檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '帳單檔
        lsSQL = "Delete FROM OCHECK"
        lsSQL = lsSQL & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("帳單檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '發票
        lsSQL = "Delete FROM INVOICE  "
        ' The INVOICE and INVE deletes write no count to the log.
        lsSQL = lsSQL & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)

        ' 電子發票檔
        If goFC.TableExists("InvE") Then
            lsSQL = "DELETE FROM INVE "
            lsSQL = lsSQL & " WHERE FileDate  < " & goFC.QuotDate(lsDate)
            goFC.Execute(lsSQL, vRecAffected)
        End If

        '月結檔
        lsSQL = "Delete FROM M_CHECK"
        lsSQL = lsSQL & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("月結檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '收支檔
        lsSQL = "Delete FROM M_SLIP"
        ' M_SLIP is filtered by SlipDate, MATRPT by SCDate and MATORDER by OrderDate; each table
        ' uses its own date column.
        lsSQL = lsSQL & " WHERE SlipDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("收支檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '物料庫存日結檔
        lsSQL = "Delete FROM MATRPT "
        lsSQL = lsSQL & " WHERE SCDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("MATRPT檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '物料出入庫單頭檔
        lsSQL = "Delete FROM MATORDER "
        lsSQL = lsSQL & " WHERE OrderDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("MATIO檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '物料出入庫單身檔
        lsSQL = "Delete FROM MATIO "
        lsSQL = lsSQL & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("MATIO檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '出貨匯總檔
        lsSQL = "Delete FROM PRODRPT "
        lsSQL = lsSQL & " WHERE ProdDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("PRODRPT檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '出貨單頭檔
        lsSQL = "Delete FROM PRODH "
        lsSQL = lsSQL & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("PRODH檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '出貨單身檔
        lsSQL = "Delete FROM PRODI "
        lsSQL = lsSQL & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("PRODI檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '請購單 單頭檔
        lsSQL = "Delete FROM PO_H "
        ' Purchase requisitions, both header and detail, are aged by ShipDate.
        lsSQL = lsSQL & " WHERE ShipDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("PO_H檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '請購單 單身檔
        lsSQL = "Delete FROM PO_I "
        lsSQL = lsSQL & " WHERE ShipDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("PO_I檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        '作業記錄檔
        lsSQL = "DELETE FROM xxAPLog"
        lsSQL = lsSQL & " WHERE FileDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(lsSQL, vRecAffected)
        lsProcResult = _T("作業記錄檔清除資料筆數:") & vRecAffected
        WriteLog(lsProcResult)

        'LOG INFO
        lsProcResult = _T("作業完成, 清除資料日期:") & lsDate
        ' Logs the cutoff once, after all the deletes, so the completion record is written only if
        ' no error was raised.
        WriteAPLog(App.EXEName, "清檔作業", lsProcResult)

' ErrProc resumes here, so an error only stops the remaining deletes; nothing is rolled back in
' this routine.
ExitProc:
        On Error Resume Next
        Exit Sub
ErrProc:
        ErrorProc("ClearOrderByDays")
        Resume ExitProc
    End Sub
End Module
