Imports C1.Win.C1FlexGrid.Classic
Imports System.Net.Sockets

Partial Module bmBK3

    '----傳入Grid物件
    '---產生從資料來源過來的Grid 資料
    '傳入: 結帳日期/查詢條件(C1Flexgrid/Row/Col/銷售金額/結帳單數/發票數(含作廢)/發票開立金額/總計金額
    Public Sub CalcTblType(ByVal pvOPDate As String, ByVal pvTblType As String, _
                           ByVal pFG As C1FlexGridClassic, ByRef pvSeqCount As Integer, _
                           ByRef pvCustTotal As Decimal, ByRef pvSalesTotal As Decimal, _
                           ByRef pvFreeAmt As Decimal, ByRef pvService As Decimal, ByRef pvDOAmt As Decimal, ByRef pvDiscount As Decimal, _
                           ByRef pvSalesNet As Decimal, ByRef pvTax As Decimal, ByRef pvPrePayAmt As Decimal, _
                           ByRef pvNIamt As Decimal, ByRef pvCheckAmt As Decimal, _
                           ByRef pvCashamt As Decimal, _
                           ByRef pvPayAmt1 As Decimal, ByRef pvPayAmt2 As Decimal, ByRef pvPayAmt3 As Decimal, _
                           ByRef pvPayAmt4 As Decimal, ByRef pvLiGuan As Decimal, _
                           ByRef pvMinAmtAdd As Decimal)
        ' Totals one business date's checks for one table type. Each check is read once and its
        ' own amounts are summed directly. Per-check ORDERI queries add the line-based totals. The
        ' grid is both the result list and the seen-set: it keeps one row per check with its order
        ' count and the comma-joined OrderPIDs. The ByRef outputs are written only after the loop.
        On Error GoTo ErrorHand
        Dim rsTemp As FitsRS
        Dim rsSum As FitsRS
        Dim ii As Integer
        Dim lsRowText As String, lsCheckNo As String
        Dim liRow As Integer, liSeqCount As Integer, liCustTotal As Integer
        Dim lcCashAmt As Decimal, lcCheckAmt As Decimal
        Dim lsKPItemNo As String
        Dim lcAmt As Decimal, lcFreeAmt As Decimal, lcMinAmtAdd As Decimal
        Dim lcDiscount As Decimal, lcSalesNet As Decimal, lcSalesTotal As Decimal
        Dim lcNIamt As Decimal
        Dim lcPayAmt1 As Decimal, lcPayAmt2 As Decimal, lcPayAmt3 As Decimal, lcPayAmt4 As Decimal
        Dim lcLiGuan As Decimal, lcService As Decimal, lcTax As Decimal, lcPrePayAmt As Decimal

        '開始計算營收

        vSQL = "SELECT h.OrderPID, h.TblName, c.* ,  ti.TblType"
        ' The left joins keep a check even when it has no order header or TblInfo row. A check
        ' with several headers comes back once per header, and ordering by CheckNo keeps those
        ' rows together.
        vSQL = vSQL & " From ( Ocheck c Left Join Orderh h on c.CheckNo = h.CheckNo )"
        vSQL = vSQL & "     Left Join TblInfo ti  ON h.TblName = ti.TblName"
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "    AND c.DelMark <> 'X' "
        vSQL = vSQL & "    AND c.BillTIme <> '' "
        ' An empty type selects tables whose type is blank, NULL, or missing from TblInfo, because
        ' the left join leaves ti.TblType NULL when there is no match.
        If pvTblType = "" Then
            vSQL = vSQL & "  AND (ti.TblType = '' or ti.TblType is NULL )"
        Else
            vSQL = vSQL & "  AND ti.TblType = " & QuotStr(pvTblType, False) & ""
        End If
        vSQL = vSQL & "  order by c.CheckNo "
        rsTemp = goFC.Execute(vSQL, 0)

        While Not rsTemp.EOF
            lsCheckNo = rsTemp("CheckNo") & ""
            lsKPItemNo = rsTemp("OrderPID") & ""
            ' Column 0 holds the check number. A check already in the grid, including one that was
            ' there before this call, is treated as already counted.
            liRow = pFG.FindRow(lsCheckNo, 0, 0, False)
            If liRow < 0 Then
                lsRowText = lsCheckNo & vbTab & "1" & vbTab & lsKPItemNo
                pFG.AddItem(lsRowText)
                pFG.AutoSize(0, pFG.Cols - 1)
            Else
                ' Repeat rows of a check only raise the order count and append the OrderPID, then
                ' skip the sums, so the check's amounts are added once. Example: check C1 with
                ' orders P1 and P2 ends as C1, 2, "P1,P2".
                pFG(liRow, 1) = ValFS(pFG(liRow, 1)) + 1
                pFG(liRow, 2) = pFG(liRow, 2) & "," & lsKPItemNo
                GoTo Getnext
            End If
            ' liCustTotal is an Integer, so a fractional customer count is rounded when it is
            ' assigned back.
            liCustTotal = liCustTotal + ValFS(rsTemp("CustTotal") & "")
            lcService = lcService + ValFS(rsTemp("Service") & "")
            lcCashAmt = lcCashAmt + ValFS(rsTemp("CashAmt") & "")
            lcPayAmt1 = lcPayAmt1 + ValFS(rsTemp("PayAmt1") & "")
            lcPayAmt2 = lcPayAmt2 + ValFS(rsTemp("PayAmt2") & "")
            lcPayAmt3 = lcPayAmt3 + ValFS(rsTemp("PayAmt3") & "")
            lcPayAmt4 = lcPayAmt4 + ValFS(rsTemp("PayAmt4") & "")
            lcCheckAmt = lcCheckAmt + ValFS(rsTemp("CheckAmt") & "")

            lcTax = lcTax + ValFS(rsTemp("Tax") & "")
            lcDiscount = lcDiscount + ValFS(rsTemp("Discount") & "")


            '----register_NoTAX
            vSQL = "SELECT Sum(i.Amt) as SumAmt "
            ' The sales total takes the check's non-negative-priced lines that are NI by neither
            ' RefKPType nor ItemType. A NULL sum from no matching lines becomes an empty string
            ' before ValFS.
            vSQL = vSQL & "  FROM ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(lsCheckNo, False) & ""
            vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
            vSQL = vSQL & "   AND i.ItemType <> 'NI' "
            vSQL = vSQL & "   AND i.Price >= 0 "
            rsSum = goFC.Execute(vSQL, 0)
            If Not rsSum.EOF Then
                lcAmt = ValFS(rsSum("SumAmt") & "")
                lcSalesTotal = lcSalesTotal + lcAmt
            End If

            '----免費費用 = 價錢 > 0  And 金額 = 0
            vSQL = "SELECT Sum(Qty * Price) as SumAmt "
            ' Free items are lines with a positive price but a zero amount, valued at Qty * Price.
            ' Example: 2 × 80 charged 0 adds 160.
            vSQL = vSQL & "  FROM ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(lsCheckNo, False) & ""
            vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
            vSQL = vSQL & "   AND i.ItemType <> 'NI' "
            vSQL = vSQL & "   AND ( i.Price > 0 And i.Amt = 0 ) "
            rsSum = goFC.Execute(vSQL, 0)
            If Not rsSum.EOF Then
                lcAmt = ValFS(rsSum("SumAmt") & "")
                lcFreeAmt = lcFreeAmt + lcAmt
            End If


            '----結帳單數
            vSQL = "Select Count(*) as SeqCount From OrderH "
            ' Counts this check's order headers on the same date, so a check with two headers adds
            ' 2.
            vSQL = vSQL & " Where CheckNo = " & QuotStr(lsCheckNo, False) & ""
            vSQL = vSQL & "   And OPDate = " & goFC.QuotDate(pvOPDate) & ""
            rsSum = goFC.Execute(vSQL, 0)
            If Not rsSum.EOF Then
                liSeqCount = liSeqCount + ValFS(rsSum("SeqCount") & "")
            End If

            '----外送費用加項(Price<0)
            vSQL = "SELECT Sum(Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(lsCheckNo, False) & ""
            vSQL = vSQL & "   AND Price < 0  "
            ' In SQL, RefKPType <> '' also excludes NULL, so only negative lines tagged with a
            ' type count here. That keeps them apart from the prepayments below. The sign is
            ' flipped to add a positive amount.
            vSQL = vSQL & "   AND RefKPType <> '' "
            rsSum = goFC.Execute(vSQL, 0)
            If Not rsSum.EOF Then
                lcAmt = ValFS(rsSum("SumAmt") & "")
                lcMinAmtAdd = lcMinAmtAdd + (lcAmt * -1)
            End If

            ' This is recomputed from the running totals on every check, so after the loop it
            ' holds the whole date's net. Example: sales 1000, service 100, delivery adds 50 and
            ' discount 30 give 1020.
            lcSalesNet = lcSalesTotal + lcService - lcMinAmtAdd - lcDiscount


            '----預收帳款(Price<0)
            vSQL = "SELECT Sum(Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(lsCheckNo, False) & ""
            vSQL = vSQL & "   AND Price < 0  "
            ' Untagged negative lines count as prepayments, negated to a positive sum. Payouts
            ' whose name starts with the _T form of the 支出 prefix are excluded.
            vSQL = vSQL & "   AND (RefKPType is NULL or RefKPType = '' ) "
            vSQL = vSQL & "   AND not ( ItemName like " & QuotStr(_T("支出%", ""), False) & ") "
            rsSum = goFC.Execute(vSQL, 0)
            If Not rsSum.EOF Then
                lcAmt = ValFS(rsSum("SumAmt") & "")
                lcPrePayAmt = lcPrePayAmt + (lcAmt * -1)
            End If

            '----營業外
            vSQL = "SELECT Sum(i.Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(lsCheckNo, False) & ""
            ' Lines marked NI in either column form the non-operating amount. These are the lines
            ' left out of the sales total above.
            vSQL = vSQL & "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
            vSQL = vSQL & "   AND i.Price >= 0 "
            rsSum = goFC.Execute(vSQL, 0)
            If Not rsSum.EOF Then
                lcAmt = ValFS(rsSum("SumAmt") & "")
                lcNIamt = lcNIamt + lcAmt
            End If

            '----贈送類
            vSQL = "SELECT Sum(i.Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI i "
            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(lsCheckNo, False) & ""
            vSQL = vSQL & "   AND i.Price > 0"
            ' Takes positive-priced lines whose name starts with the _T form of the 禮券 prefix, or
            ' whose ItemType is DC.
            vSQL = vSQL & "   AND ( i.ItemName like " & QuotStr(_T("禮券%", ""), False)
            vSQL = vSQL & "        or i.ItemType = 'DC' )"
            rsSum = goFC.Execute(vSQL, 0)
            If Not rsSum.EOF Then
                lcAmt = ValFS(rsSum("SumAmt") & "")
                lcLiGuan = lcLiGuan + lcAmt
            End If


' The label sits before MoveNext, so the repeat-row branch still advances the recordset.
Getnext:
            rsTemp.MoveNext()
        End While

        '---計算完畢
        pvSeqCount = liSeqCount
        pvCustTotal = liCustTotal
        pvSalesTotal = lcSalesTotal '--營業額
        pvFreeAmt = lcFreeAmt
        pvService = lcService
        ' pvDOAmt and pvMinAmtAdd below both receive the same delivery-add total.
        pvDOAmt = lcMinAmtAdd '---本日外送
        pvDiscount = lcDiscount

        pvSalesNet = lcSalesNet '--計算
        pvTax = lcTax
        pvPrePayAmt = lcPrePayAmt

        pvNIamt = lcNIamt '--營業外金額
        pvCheckAmt = lcCheckAmt
        pvCashamt = lcCashAmt
        pvPayAmt1 = lcPayAmt1
        pvPayAmt2 = lcPayAmt2
        pvPayAmt3 = lcPayAmt3
        pvPayAmt4 = lcPayAmt4
        pvMinAmtAdd = lcMinAmtAdd
        pvLiGuan = lcLiGuan

ExitPrc:
        On Error Resume Next
        Exit Sub
' Errors are logged and the ByRef outputs keep their entry values, because they are only assigned
' after the loop.
ErrorHand:
        ErrorProc("bmBK3_CalcTblType")
        Resume ExitPrc
        Resume Next
    End Sub


    '從DDMenu.CSV匯入到bdDDMenu
    Public Function LoadDDMenu(ByVal pvFileName As String, Optional ByVal pbSilent As Boolean = False) As Boolean
        ' Reads a CSV made of blocks. Each block is a marker line starting with TABLECSV and
        ' carrying a table name, then a header line of column names, then data rows up to the next
        ' marker or the end of the file. Each named table is emptied before its rows are inserted,
        ' so the file replaces its contents.
        On Error GoTo ErrorHand
        Dim pvLine As String
        Dim ArrLine() As String
        Dim lineNo As Integer
        Dim ii As Integer
        Dim lsTableName As String
        Dim lsColNames As String
        Dim lsValues As String, lsSQL As String
        Dim sr As System.IO.StreamReader
        Dim liTRows As Integer
        Dim lbBegin As Boolean
        LoadDDMenu = False
        ' Encoding.Default reads with the system ANSI code page, the same encoding the writers in
        ' this module use.
        sr = New System.IO.StreamReader(pvFileName, System.Text.Encoding.Default)
        lineNo = 0 : lsTableName = "" : liTRows = 0
        lsColNames = ""
        lsValues = "" : lsSQL = ""
        lbBegin = False
        Do While Not sr.EndOfStream
            pvLine = sr.ReadLine()
            lineNo = lineNo + 1
            If LeftFS(pvLine, 8) = "TABLECSV" Then
                ' The name starts at character 10, after the 8-character marker and one separator,
                ' so TABLECSV_PO_H names PO_H.
                lsTableName = Mid(pvLine, 10)
                liTRows = 0
                ' An unknown table raises an error before anything is deleted.
                If Not goFC.TableExists(lsTableName) Then Err.Raise(vbObjectError + 1, , "TableName = " & lsTableName)
                goFC.SQL = "Delete from " & lsTableName & ""
                Call goFC.ExecuteCMD("", 0)
                '---讀入第二行Headers
                pvLine = sr.ReadLine()
                lineNo = lineNo + 1
                ' A blank header line ends the whole load. The function still returns True, and
                ' any later blocks are left unread.
                If Len(pvLine) < 1 Then
                    Exit Do
                End If
                '-----有內容才有SQL
                ArrLine = Split(pvLine, ",")
                ' The header is rebuilt into a comma list. Because every line is split on plain
                ' commas, neither names nor values may contain a comma.
                For ii = 0 To UBound(ArrLine)
                    If ii = 0 Then lsColNames = ArrLine(0) Else lsColNames = lsColNames & "," & ArrLine(ii)
                Next
                ' The data rows, if any, are read by the loop, so a table with none is followed
                ' by the next table's marker line.
                Continue Do
            End If

            '---讀入資料-----------
            ArrLine = Split(pvLine, ",")
            Dim lValues As New List(Of Object)
            For ii = 0 To UBound(ArrLine)
                ' Empty fields become the NULL literal. Fields starting with # lose their first
                ' and last character and are quoted as strings before ImportValue converts them.
                If Len(ArrLine(ii)) < 1 Then
                    ArrLine(ii) = "NULL"
                End If
                ' Only the enclosing # marks quote the text; a # inside it stays.
                If LeftFS(ArrLine(ii), 1) = "#" Then
                    ArrLine(ii) = QuotStr(Mid(ArrLine(ii), 2, Len(ArrLine(ii)) - 2), False)
                End If
                lValues.Add(ImportValue(ArrLine(ii)))
            Next
            liTRows = liTRows + 1
            ' Each data row is inserted on its own, using the current block's table and header.
            InsertImportRow(lsTableName, lsColNames, lValues)
        Loop
        LoadDDMenu = True
ExitProc:
        On Error Resume Next
        sr.Close()
        Exit Function
ErrorHand:
        ' lineNo is still 0 when the file fails before any line is read, so only the error is
        ' reported.
        If lineNo < 1 Then
            ErrorProc("LoadDDMenu")
        Else
            ' Logs the line number reached so the failing row can be found.
            Call WriteLog("lineNo=" & lineNo & ":" & vSQL)
            ' In silent mode, Resume Next skips the failing step and reading goes on, so one bad
            ' row is dropped. Otherwise the load stops and returns False.
            If pbSilent Then
                ErrorProc("LoadDDMenu")
                Resume Next
            Else
                ErrorProc("LoadDDMenu")
            End If
        End If
        Resume ExitProc
        Resume Next
    End Function

    '傳入: 系統ID 的物件
    '判閱本機是否在授權期限之內
    '傳出 Boolean
    Public Function CheckAP7Auth(ByVal psAP7CID As String, ByRef psErrMsg As String) As Boolean
        ' Decides whether this machine's licence is still valid from an expiry date kept in
        ' settings. The date is refreshed from the server only when 30 days or fewer remain.
        ' Returns False only when the date has passed or an error occurs.
        On Error GoTo ErrorHand
        Dim ldDate As Date
        Dim liDays As Integer
        Dim lsLastDate As String
        Dim lsMcDateE As String
        Dim lsMsg As String = ""
        CheckAP7Auth = False
        Dim lsErrMsg As String = ""

        Dim lsGetCID As String
        ' Without a CID the key NONO is used. Once a CID exists, the NONO entry is blanked.
        If psAP7CID = "" Then
            lsGetCID = "NONO"
        Else
            lsGetCID = psAP7CID
            Call SaveSetting("AP7", "AP7CID", "NONO", "")
        End If
        lsLastDate = GetSetting("AP7", "AP7CID", lsGetCID, "")
        ' The first run starts a 10-day trial: today plus 10 days is stored as the expiry. liDays
        ' is then 10, so the online check below still runs.
        If lsLastDate = "" Then
            lsMsg = _T("本機還沒有取得線上授權, 自動啟用試用模式", "")
            Call WriteLog(lsMsg)
            liDays = 10
            ldDate = DateAdd(DateInterval.Day, liDays, Date.Today)
            lsLastDate = FormatFS(ldDate, gCalendar)
            Call SaveSetting("AP7", "AP7CID", lsGetCID, lsLastDate)
        Else
            ' A stored value that does not convert to a date raises an error, and the function
            ' returns False.
            liDays = DateDiff(DateInterval.Day, Date.Today, CVDate(lsLastDate))
        End If
        lsMsg = _T("合約到期:", "") & lsLastDate
        Call WriteLog(lsMsg)

        ' More than 30 days left skips the server. Example: an expiry 45 days away returns True at
        ' once.
        If liDays > 30 Then GoTo GetEnd

        '----向線上核對期限
        lsMcDateE = ""
        ' A server date that differs replaces the stored one and the days left are recounted. A
        ' failed lookup keeps the local date.
        If CheckCustMCDateE(psAP7CID, lsMcDateE, "") Then
            If lsMcDateE <> lsLastDate Then
                lsLastDate = lsMcDateE
                Call SaveSetting("AP7", "AP7CID", lsGetCID, lsLastDate)
                liDays = DateDiff(DateInterval.Day, Date.Today, CVDate(lsLastDate))
            End If
        End If
        ' Zero or fewer days shows the expiry and returns False. Between 1 and 30 days shows a
        ' warning and returns True; for example, 12 days left shows a 12-day notice.
        If liDays <= 0 Then
            lsMsg = lsGetCID & vbCrLf & _T("授權使用期限結束", "") & ":" & lsLastDate
            Call WriteLog(lsMsg.Replace(vbCrLf, ""))
            frmMsg.ShowMsg(lsMsg, "", False)
            GoTo ExitProc
        ElseIf liDays <= 30 Then '-----快到期通知
            lsMsg = _T("授權使用期限還有:", "") & liDays & _T("天", "")
            Call WriteLog(lsMsg)
            frmMsg.ShowMsg(lsMsg, "", False)
        End If

GetEnd:
        CheckAP7Auth = True

ExitProc:
        On Error Resume Next
        Exit Function
ErrorHand:
        ErrorProc("CheckAP7Auth")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the first comma field of the file's first line, trimmed; WriteInvLast stores the
    ''' next invoice number there. A missing file, or a line with fewer than two fields, gives "".
    ''' </summary>
    Public Function GetInvLast(ByVal psFileName As String) As String
        On Error GoTo ErrorHand
        Dim pvLine As String
        Dim ArrLine() As String
        GetInvLast = ""
        Dim sr As System.IO.StreamReader
        If FileExists(psFileName) = False Then Return GetInvLast

        sr = New System.IO.StreamReader(psFileName, System.Text.Encoding.Default)
        pvLine = sr.ReadLine()
        '--Line 1
        ArrLine = Split(pvLine, ",")
        GetInvLast = IIf(UBound(ArrLine) >= 1, Trim(ArrLine(0)), "") '---手動,點餐
ExitProc:
        On Error Resume Next
        sr.Close()
        Exit Function
ErrorHand:
        ErrorProc("GetInvLast")
        Resume ExitProc
        Resume Next
    End Function

    '----寫入InvLast.ini
    Public Function WriteInvLast(ByVal pvNextInvNo As String, _
                                 ByVal pvLastInvNo As String, _
                                 ByVal psFileName As String, Optional ByVal pvMaxInvNo As String = "") As Boolean
        ' Overwrites the file with one line: "next,last", or "next,last,max" when a maximum is
        ' given, such as AB001,AB050,AB099.
        On Error GoTo ErrorHand
        WriteInvLast = False
        Dim pvLine As String
        Dim tw As System.IO.StreamWriter
        tw = New System.IO.StreamWriter(psFileName, False, System.Text.Encoding.Default)
        pvLine = pvNextInvNo & "," & pvLastInvNo
        If pvMaxInvNo <> "" Then
            '----新增的最大發票
            pvLine = pvLine & "," & pvMaxInvNo
        End If
        tw.WriteLine(pvLine)
        WriteInvLast = True
ExitProc:
        On Error Resume Next
        tw.Close()
        Exit Function
ErrorHand:
        ErrorProc("WriteInvLast")
        Resume ExitProc
        Resume Next
    End Function

    '----寫入InvE系統
    Public Function WriteInvE(ByVal psText As String, ByVal plsItems As System.Collections.Generic.List(Of String), ByVal psFileName As String) As Boolean
        ' Overwrites the file with psText as the first line. Item lines follow only when the
        ' InvE_D parameter was Y, and each passes through trimInvEStr.
        Dim tw As System.IO.StreamWriter
        On Error GoTo ErrorHand
        WriteInvE = False
        tw = New System.IO.StreamWriter(psFileName, False, System.Text.Encoding.Default)
        tw.WriteLine(psText)
        If gvInvE_D = "Y" Then
            For Each lsItem As String In plsItems
                tw.WriteLine(trimInvEStr(lsItem))
            Next
        End If
        WriteInvE = True
ExitProc:
        On Error Resume Next
        tw.Close()
        Exit Function
ErrorHand:
        ErrorProc("WriteInvE")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Replaces &lt;, &gt; and &amp; with their full-width forms and drops single and double
    ''' quotes, so A&lt;B &amp; "C" becomes A＜B ＆ C. An empty input never enters the loop and
    ''' returns Nothing, which WriteLine writes as an empty line.
    ''' </summary>
    Function trimInvEStr(ByVal str As String) As String
        On Error Resume Next
        Dim changed_str As String
        Dim ch As Char
        For Each ch In str
            Select Case ch
                Case "<"c
                    changed_str = changed_str + "＜"
                Case ">"c
                    changed_str = changed_str + "＞"
                Case "&"c
                    changed_str = changed_str + "＆"
                Case "'"c
                Case """"c
                Case Else
                    changed_str = changed_str + ch
            End Select
        Next
        Return changed_str
    End Function

    '傳入: 系統ID 的物件
    '2015/08/23 增加取得新的合約到期日MCDateE = CYYYMMdd
    '傳出 Boolean
    Public Function CheckCustMCDateE(ByVal psAP7CID As String, _
                                        ByRef psMCDateE As String, _
                                        ByRef psErrMsg As String) As Boolean
        ' Asks the cloud host for the contract end date. It sends AP7SCUST_CHK with a
        ' two-character language code and the CID, and reads the reply into lsErrMsg. It returns
        ' True with psMCDateE set only when the reply's status is 00.
        On Error GoTo ErrorHand
        CheckCustMCDateE = False
        Dim lsErrMsg As String = ""

        '------------------------------------------------------------------------------
        Dim tcp As New TcpClient()
        Dim stm As Net.Sockets.NetworkStream
        ' On a failed connection, both the socket error and a readable message are logged, and the
        ' function returns False with psErrMsg set.
        If SockConnect(tcp, gsAP7Host, gsAP7Port, lsErrMsg, 5) = False Then
            '---無法連線
            Call WriteLog("SockConnect Error:" & lsErrMsg)
            lsErrMsg = _T("無法連線到雲服務", "") & ":" & gsAP7Host & "/" & gsAP7Port
            Call WriteLog(lsErrMsg)
            psErrMsg = lsErrMsg
            GoTo ExitStart
        End If

        '---開始傳送----------------------------------------------------------------
        stm = tcp.GetStream

        Dim lsSendStr As String = ""

        Dim lsLangID As String = ""
        ' Only GB is passed through; every other language is sent as 00. The command is therefore
        ' 14 characters before the CID.
        Select Case LLID
            Case "GB" : lsLangID = LLID
            Case Else : lsLangID = "00"
        End Select
        lsSendStr = "AP7SCUST_CHK" & lsLangID

        lsSendStr = lsSendStr & psAP7CID
        lsErrMsg = ""
        Call WriteLog("SendCMD:" & lsSendStr)
        Dim lbReadAll As String = "Y"
        ' SockSendRecv hands the reply back through lsErrMsg, which is why that variable was
        ' cleared just before the call.
        If SockSendRecv(stm, lsSendStr, lsErrMsg, lbReadAll, 30) = False Then
            lsErrMsg = _T("連線錯誤, 回應", "") & ":" & lsErrMsg
            Call WriteLog(lsErrMsg)
            psErrMsg = lsErrMsg
            GoTo ExitStart
        End If

        ' Characters 13-14 hold the status and the date starts at character 15. Example: in a
        ' 20-character reply with 00 at 13-14, characters 15-20 become psMCDateE.
        If Mid(lsErrMsg, 13, 2) <> "00" Then
            lsErrMsg = _T("主機回應錯誤:", "") & " " & lsErrMsg
            Call WriteLog(lsErrMsg)
            psErrMsg = lsErrMsg
            GoTo ExitStart
        End If
        psMCDateE = Mid(lsErrMsg, 15)
        CheckCustMCDateE = True

ExitStart:
        On Error Resume Next
        ' Errors while closing are ignored, including when no stream was obtained because the
        ' connection failed.
        stm.Close() : tcp.Close()
        Exit Function
ErrorHand:
        ErrorProc("CheckCustMCDateE")
        Resume ExitStart
        Resume Next
    End Function

    ''' <summary>
    ''' Sends the same command as CheckCustMCDateE, with a longer connect limit, and returns the
    ''' reply text instead of a date.
    ''' </summary>
    Public Function CheckCustReg(ByVal psAP7CID As String, _
                                      ByRef psReturnMsg As String) As Boolean

        On Error GoTo ErrorHand
        CheckCustReg = True
        Dim lsErrMsg As String = ""

        '------------------------------------------------------------------------------
        Dim tcp As New TcpClient()
        Dim stm As Net.Sockets.NetworkStream
        If SockConnect(tcp, gsAP7Host, gsAP7Port, lsErrMsg, 30) = False Then
            '---無法連線
            Call WriteLog("SockConnect Error:" & lsErrMsg)
            lsErrMsg = _T("無法連線到雲服務", "") & ":" & gsAP7Host & "/" & gsAP7Port
            Call WriteLog(lsErrMsg)
            GoTo ExitStart
        End If

        '---開始傳送----------------------------------------------------------------
        stm = tcp.GetStream

        Dim lsSendStr As String = ""

        Dim lsLangID As String = ""
        Select Case LLID
            Case "GB" : lsLangID = LLID
            Case Else : lsLangID = "00"
        End Select
        lsSendStr = "AP7SCUST_CHK" & lsLangID

        lsSendStr = lsSendStr & psAP7CID
        lsErrMsg = ""

        Call WriteLog("SendCMD:" & lsSendStr)

        Dim lbReadAll As String = "Y"

        If SockSendRecv(stm, lsSendStr, lsErrMsg, lbReadAll, 30) = False Then
            lsErrMsg = _T("連線錯誤, 回應", "") & ":" & lsErrMsg
            Call WriteLog(lsErrMsg)
            psReturnMsg = lsErrMsg
            GoTo ExitStart
        End If

        ' A status other than 00 returns False with the reply from the status code on. A status of
        ' 00 returns the text from character 15 on.
        If Mid(lsErrMsg, 13, 2) <> "00" Then
            CheckCustReg = False
            psReturnMsg = Mid(lsErrMsg, 13)
        Else
            psReturnMsg = Mid(lsErrMsg, 15)
        End If

ExitStart:
        On Error Resume Next
        stm.Close() : tcp.Close()
        Exit Function
ErrorHand:
        ErrorProc("CheckCustReg")
        Resume ExitStart
        Resume Next
    End Function

    '-----寄送Email to AP7 SERVICE
    '使用用法:參考winSales.ascx的mnuSalesReport_sales2_Click
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '-----parameter 1:收件者信箱
    '-----parameter 2:信件主旨
    '-----parameter 3:信件內容
    '-----parameter 4:附件完整路徑檔名
    '-----系統設定, 主旨(發信人)
    Public Function SendAP7Mail(ByVal psMailTo As String, _
                                ByVal psSubject As String, _
                                ByVal psMailText As String, _
                                ByVal psAttachFile As String, _
                                Optional ByVal pbSilentMode As Boolean = True) As Boolean
        ' Sends a plain-text UTF-8 mail, with an optional attachment, through the SMTP account
        ' chosen by the AP7MailType parameter. Returns True only after Send completes. Any error
        ' goes to ErrorSave and returns False.
        On Error GoTo ErrorHand
        Dim lsMsg As String '-----用途記錄
        Dim lsMailTo As String, lsMailType As String
        Dim lsFromMail As String = ""
        Dim lsFromPWD As String = ""
        Dim lsSMTPHost As String = ""
        Dim liPort As Integer
        Dim lbEnableSsl As Boolean
        SendAP7Mail = False
        lsMailTo = "" : lsMailTo = psMailTo
        ' With no recipient given, AP7EMail and AP7EMail2 are joined with a comma; for example, a
        ' and b give "a,b".
        If lsMailTo = "" Then
            '----預設為AP7的service
            lsMailTo = goFC.Param("AP7EMail", "")
            Dim lsMail2 As String = goFC.Param("AP7EMail2", "")
            If lsMail2 <> "" Then lsMailTo = If(lsMailTo = "", lsMail2, lsMailTo & "," & lsMail2)
        End If
        '----置換分隔號/成逗號
        If InStr(lsMailTo, "/", CompareMethod.Text) > 0 Then
            ' Slashes are accepted as separators and turned into commas, since
            ' MailAddressCollection.Add takes a comma-separated list.
            lsMailTo = lsMailTo.Replace("/", ",")
        End If
        If lsMailTo = "" Then
            '----mailto為空白
            lsMsg = _T("未設定主管郵箱", "") & ":" & _T("AP7EMail參數", "")
            Call WriteLog(lsMsg)
            Exit Function
        End If
        lsMailType = goFC.Param("AP7MailType", "")
        ' The type is compared in upper case, and an empty type uses the same account as AP7. Any
        ' other value matches no case, leaving the host empty and the port 0, so the client setup
        ' or Send raises and the function returns False.
        Select Case lsMailType.ToUpper
            Case "PARTNER"
                lsFromMail = "service@partner-mail.example"
                lsFromPWD = "<PARTNER_SMTP_PASSWORD>"
                lsSMTPHost = "smtp.partner-mail.example" : liPort = 587
                lbEnableSsl = True
            Case "", "AP7"
                lsFromMail = "service@vendor-mail.example"
                lsFromPWD = "<AP7_SMTP_PASSWORD>"
                lsSMTPHost = "mail.vendor-mail.example" : liPort = 25
                lbEnableSsl = False
            Case "HINET"
                lsFromMail = "sender@isp-mailbox.example"
                lsFromPWD = "<HINET_SMTP_PASSWORD>"
                lsSMTPHost = "msa.hinet.net" : liPort = 25
                lbEnableSsl = False
            Case "GMAIL"
                lsFromMail = "notify.sender@mailbox.example"
                lsFromPWD = "<GMAIL_SMTP_PASSWORD>"
                lsSMTPHost = "smtp.gmail.com" : liPort = 587
                lbEnableSsl = True
        End Select
        lsMsg = "AP7EMailType: " & lsMailType & "=>" & lsSMTPHost
        Call WriteLog(lsMsg)

        Dim smtp As New System.Net.Mail.SmtpClient
        Dim myMail As New System.Net.Mail.MailMessage
        Dim MyAttachment As System.Net.Mail.Attachment
        smtp.Host = lsSMTPHost 'Hosttname : port
        smtp.Port = liPort
        smtp.EnableSsl = lbEnableSsl

        smtp.UseDefaultCredentials = False
        smtp.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
        smtp.Credentials = New System.Net.NetworkCredential(lsFromMail, lsFromPWD)

        myMail.SubjectEncoding = System.Text.Encoding.UTF8
        myMail.BodyEncoding = System.Text.Encoding.UTF8
        myMail.IsBodyHtml = False
        myMail.From = New System.Net.Mail.MailAddress(lsFromMail, _T("葆光雲服務", "")) '''顯示的寄件人
        myMail.To.Add(lsMailTo)
        myMail.Subject = psSubject

        myMail.Body = psMailText
        If psAttachFile <> "" Then
            ' A missing attachment is only logged; the mail is still sent without it.
            If FileExists(psAttachFile) = False Then
                Call WriteLog("SendAP7Mail: AttachFIle Not Found")
            Else
                MyAttachment = New System.Net.Mail.Attachment(psAttachFile)
                myMail.Attachments.Add(MyAttachment)
            End If
        End If
        smtp.Send(myMail) : DoEvents()

        SendAP7Mail = True

ExitProc:
        On Error Resume Next
        ' Disposing the message also disposes its attachments, which releases the attached file.
        myMail.Dispose()
        myMail = Nothing
        smtp = Nothing
        Exit Function
ErrorHand:
        ErrorSave("SendAP7Mail", "")
        Resume ExitProc
        Resume Next
    End Function


End Module
