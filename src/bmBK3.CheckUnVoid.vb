' Restores a voided bill from backup values kept in Remark columns, and moves a bill's order items
' through a per-terminal tab-separated temporary file into a grid. CheckUnVoid reads the OCHECK
' row, strips the void marker, splits the pipe-separated backup and writes the amounts back. It
' then does the same for each ORDERH, ORDERI and VCardLog row linked to that check number.
' TxnTmpFileSave writes one line per ORDERI row of a date and check, enriched with MenuItem data,
' to TxnTmp_ plus gPOSID plus .txt in the application folder. TxnTmpFileLoad later adds each line
' to a grid and deletes the file, so it expects a save on the same terminal first.
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Color
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports C1.Win.C1FlexGrid
Imports C1.Win.C1FlexGrid.Classic
Imports AP306.bmBase
Imports AP306.bmADODB
Imports ADODB

Partial Module bmBK3


    ''' <summary>
    ''' Returns False on every failure path, and True only after the OCHECK, ORDERH, ORDERI and
    ''' VCardLog restores have all run.
    ''' </summary>
    Public Function CheckUnVoid(ByVal pvCheckNo As String)

        '資料復原：寫入基本檔

Chk0:
        On Error GoTo Err_Handle

        Dim vBackField As String     '備份欄位(分隔符號應與資料儲存的一致)
        Dim vANS As Object
        Dim vCheckNo As String      '處理帳單號碼
        Dim rs As FitsRS
        Dim rsI As FitsRS
        Dim rsH As FitsRS
        Dim vCashAmt As String
        Dim vCheckAmt As String
        Dim vCustTotal As String
        Dim vDeductAmt As String
        Dim vDiscount As String
        Dim vMiscAmt As String
        Dim vOrderAmt As String
        Dim vPayAmt1 As String
        Dim vPayAmt2 As String
        Dim vPayAmt3 As String
        Dim vPayAmt4 As String
        Dim vService As String
        Dim vStoreID As String
        Dim vTax As String
        Dim vAmt As Object
        Dim vQty As Object
        Dim vRNo As Object
        Dim vOrderPID As Object
        Dim vTxnAmt As Object
        Dim vTxnPoint As Object
        Dim ReturnValue As Integer
        ' Only the success line near the end sets True, so each early Exit Function and the error
        ' handler report failure.
        CheckUnVoid = False

        vCheckNo = pvCheckNo
        vSQL = "Select * From OCHECK " ':消費帳單主檔
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo)
        rs = goFC.Execute(vSQL)
        If rs.EOF Then
            vMsg = _T("查詢交易帳單檔(OCHECK)錯誤.無法復原") & ":" & vbCrLf & vCheckNo
            frmMsg.ShowMsg(vMsg)
            Exit Function
        End If
        vStoreID = rs("StoreID") & ""
        vBackField = rs("Remark") & ""
        ' Accepts the void marker either translated, of any length, or literal, so bills voided
        ' under either language setting can be restored.
        If Left(vBackField, Len(_T("作廢"))) = _T("作廢") Or Left(vBackField, 2) = "作廢" Then
            ' Example with the literal marker: Remark "作廢100|10|0|5|115|..." is cut from the third
            ' character, leaving "100|10|0|5|115|..." for the split.
            vBackField = Mid(vBackField, If(Left(vBackField, Len(_T("作廢"))) = _T("作廢"), Len(_T("作廢")), 2) + 1)     '去掉"作廢"
            vAnS = Split(vBackField, "|")
            ' UBound below 12 means fewer than 13 pipe fields; indices 0 through 12 are read
            ' below, and any extra fields are ignored.
            If UBound(vAnS) < 12 Then
                vMsg = _T("OCheck備份欄位數錯誤.無法復原") & vbCrLf & vBackField
                frmMsg.ShowMsg(vMsg)
                Exit Function
            End If
            ' The fields must be numeric text in this fixed order, because each ValFS result is
            ' concatenated unquoted into the UPDATE statement.
            vOrderAmt = ValFS(vAnS(0))
            vService = ValFS(vAnS(1))
            vDiscount = ValFS(vAnS(2))
            vTax = ValFS(vAnS(3))
            vCheckAmt = ValFS(vAnS(4))
            vCustTotal = ValFS(vAnS(5))
            vCashAmt = ValFS(vAnS(6))
            vPayAmt1 = ValFS(vAnS(7))
            vPayAmt2 = ValFS(vAnS(8))
            vPayAmt3 = ValFS(vAnS(9))
            vPayAmt4 = ValFS(vAnS(10))
            vDeductAmt = ValFS(vAnS(11))
            vMiscAmt = ValFS(vAnS(12))
            vStoreID = vStoreID
            ' Clears DelMark. Remark receives the StoreID read from this row before the update,
            ' while StoreID, UserID and UpdDate take the current station's globals.
            vSQL = "UPDATE OCHECK SET DelMark = '' "
            vSQL = vSQL & " , OrderAmt = " & vOrderAmt
            vSQL = vSQL & " , Service = " & vService
            vSQL = vSQL & " , Discount = " & vDiscount
            vSQL = vSQL & " , Tax = " & vTax
            vSQL = vSQL & " , CheckAmt = " & vCheckAmt
            vSQL = vSQL & " , CustTotal = " & vCustTotal
            vSQL = vSQL & " , CashAmt = " & vCashAmt
            vSQL = vSQL & " , PayAmt1 = " & vPayAmt1
            vSQL = vSQL & " , PayAmt2 = " & vPayAmt2
            vSQL = vSQL & " , PayAmt3 = " & vPayAmt3
            vSQL = vSQL & " , PayAmt4 = " & vPayAmt4
            vSQL = vSQL & " , DeductAmt = " & vDeductAmt
            vSQL = vSQL & " , MiscAmt = " & vMiscAmt
            vSQL = vSQL & " , Remark = " & QuotStr(vStoreID)
            vSQL = vSQL & " , StoreID = " & QuotStr(gStoreID)
            vSQL = vSQL & " , UserID = " & QuotStr(gUserID)
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo)
            goFC.Execute(vSQL, ReturnValue)

            WriteAPLog(App.EXEName, _T("帳單復原"), _
                              _T("單號") & ":" & vCheckNo)

            ' ORDERH rows are matched on CheckNo, while ORDERI and VCardLog rows below are matched
            ' on RefCheckNo.
            vSQL = "Select * From ORDERH " ':消費帳單主檔
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo)
            rsH = goFC.Execute(vSQL)
            Do Until rsH.EOF
                vBackField = rsH("Remark") & ""
                vRNo = ValFS(rsH("RNo") & "")
                vOrderPID = rsH("OrderPID") & ""
                vAnS = Split(vBackField, "|")
                ' One short backup stops the whole restore and returns False. OCHECK and any
                ' ORDERH rows already updated stay as written.
                If UBound(vAnS) < 2 Then
                    vMsg = _T("OrderH備份欄位錯誤.無法復原") & vbCrLf & vBackField
                    frmMsg.ShowMsg(vMsg)
                    Exit Function
                End If
                ' The first field still carries the marker, so Mid skips its length plus one more
                ' character. With a two-character marker, the amount starts at the fourth
                ' character. The second field is CustTotal, and the third becomes the new Remark.
                vOrderAmt = ValFS(Mid(vAnS(0), Len(_T("作廢")) + 2))
                vCustTotal = ValFS(vAnS(1))
                vStoreID = vAnS(2)

                vSQL = "UPDATE ORDERH SET OrderAmt = " & vOrderAmt
                vSQL = vSQL & " , CustTotal = " & vCustTotal
                vSQL = vSQL & " , Remark = " & QuotStr(vStoreID)
                vSQL = vSQL & " , UserID = " & QuotStr(gUserID)
                ' RNo is inserted unquoted as a numeric key, so each ORDERH row is updated
                ' individually.
                vSQL = vSQL & " WHERE RNo = " & vRNo
                goFC.Execute(vSQL)

                WriteAPLog(App.EXEName, _T("點單復原"), _
                                  _T("單號") & ":" & vOrderPID)
                rsH.MoveNext()
            Loop

            vSQL = "Select * From ORDERI " ':消費帳單明細
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(vCheckNo)
            rsI = goFC.Execute(vSQL)

            Do Until rsI.EOF
                vBackField = rsI("Remark") & ""
                vRNo = ValFS(rsI("RNo") & "")
                vAnS = Split(vBackField, "|")
                If UBound(vAnS) < 2 Then
                    vMsg = _T("OrderI備份欄位錯誤.無法復原") & vbCrLf & vBackField
                    frmMsg.ShowMsg(vMsg)
                    Exit Function
                End If
                ' Same layout as ORDERH: the first field after the marker offset is Qty, the
                ' second is Amt, and the third is written back as Remark.
                vQty = ValFS(Mid(vAnS(0), Len(_T("作廢")) + 2))
                vAmt = ValFS(vAnS(1))
                vStoreID = vAnS(2)

                vSQL = "UPDATE ORDERI SET  Amt = " & vAmt
                vSQL = vSQL & " , Qty = " & vQty
                vSQL = vSQL & " , Remark = " & QuotStr(vStoreID)
                vSQL = vSQL & " WHERE RNo = " & vRNo
                goFC.Execute(vSQL)
                rsI.MoveNext()
            Loop

            vSQL = "Select * From VCardLog " ':VIP卡處理記錄檔
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(vCheckNo)
            rs = goFC.Execute(vSQL)

            Do Until rs.EOF
                vBackField = rs("Remark") & ""
                vRNo = ValFS(rs("RNo") & "")
                vAnS = Split(vBackField, "|")
                If UBound(vAnS) < 2 Then
                    vMsg = _T("VCardLog備份欄位錯誤.無法復原") & vbCrLf & vBackField
                    frmMsg.ShowMsg(vMsg)
                    Exit Function
                End If
                ' Here the first field after the marker offset is TxnAmt, the second is TxnPoint,
                ' and the third becomes Remark.
                vTxnAmt = ValFS(Mid(vAnS(0), Len(_T("作廢")) + 2))
                vTxnPoint = ValFS(vAnS(1))
                vStoreID = vAnS(2)

                vSQL = "UPDATE VCardLog SET  TxnAmt = " & vTxnAmt
                vSQL = vSQL & " , TxnPoint = " & vTxnPoint
                vSQL = vSQL & " , Remark = " & QuotStr(vStoreID)
                vSQL = vSQL & " WHERE RNo = " & vRNo
                goFC.Execute(vSQL)
                rs.MoveNext()
            Loop

            WriteLog("CheckUnVoid:" + _T("資料復原") + _T("單號") + ":" + vCheckNo)
            CheckUnVoid = True    '傳回處理成功
        Else
            ' A Remark without the marker is not treated as a voided bill, so nothing is updated
            ' and the function returns False.
            vMsg = _T("備份欄位格式錯誤")
            frmMsg.ShowMsg(vMsg)
            WriteLog(vMsg)
        End If
Chk9:
        On Error Resume Next
        Exit Function

' Any runtime error is reported through ErrorProc and leaves through Chk9 with the return value
' still False.
Err_Handle:
        ErrorProc("fdBK3_CheckUnVoid")
        GoTo Chk9
        Resume Next

    End Function

    ''' <summary>
    ''' Each line of the terminal's temporary file becomes one grid row through AddItem, so its
    ''' tab-separated columns follow TxnTmpFileSave's layout.
    ''' </summary>
    Public Function TxnTmpFileLoad(ByRef pFG As C1FlexGridClassic) As Boolean

        On Error GoTo Err_Handle

        Dim sR As StreamReader
        Dim Sline As String
        TxnTmpFileLoad = False
        ' The path must match the one TxnTmpFileSave builds, which ties the file to this
        ' terminal's gPOSID.
        Dim vFile As String: vFile = App.Path + "\TxnTmp_" + gPOSID + ".txt"
        If FileExists(vFile) = False Then
            ' A missing file counts as success with nothing loaded. It returns before Cls_Exit, so
            ' no delete is attempted.
            Return True
        End If
        ' Uses the system's default ANSI code page to decode the file.
        sR = New StreamReader(vFile, System.Text.Encoding.Default)  ':開啟檔案
        Do While sR.EndOfStream = False
            '逐行讀取
            Sline = sR.ReadLine
            pFG.AddItem(Sline)
        Loop
        TxnTmpFileLoad = True
' Runs after success and after errors. The file is deleted either way, so its rows are loaded at
' most once. On Error Resume Next lets Close pass if the reader never opened.
Cls_Exit:
        On Error Resume Next
        sR.Close()
        System.IO.File.Delete(vFile)
        Exit Function

Err_Handle:
        ErrorProc("bmBK3_TxnTmpFileLoad")
        GoTo Cls_Exit
        Resume Next

    End Function

    ''' <summary>
    ''' Returns False when the date and check have no ORDERI rows, and leaves any existing file
    ''' untouched in that case.
    ''' </summary>
    Public Function TxnTmpFileSave(ByVal pvOPDate As String, ByVal pvCheckNo As String)

        On Error GoTo Err_Handle

        Dim vI As Integer
        Dim rsI As FitsRS
        Dim rsM As FitsRS
        Dim vItemName As String
        Dim vTypeNo As String
        Dim vRemark As String
        Dim vAvailQty As String
        Dim vCtrlFlag As String
        Dim sLine As Object
        Dim vPFile As Object
        TxnTmpFileSave = False

        vSQL = "Select * FROM ORDERI "
        vSQL = vSQL & "  WHERE OrderDate  = " & goFC.QuotDate(pvOPDate) & " "
        vSQL = vSQL & "   AND RefCheckNo = " & QuotStr(pvCheckNo)
        vSQL = vSQL & " ORDER BY RNo "     ':消費帳單明細檔
        rsI = goFC.Execute(vSQL)
        If rsI.EOF Then Exit Function

        vI = 0
        vPFile = App.Path + "\TxnTmp_" + gPOSID + ".txt"
        ' File.Delete raises no error when the file does not exist, so the first save on a
        ' terminal passes through.
        System.IO.File.Delete(vPFile)   ':若已存在直接覆蓋，故刪除已存在的檔案
        DoEvents()  ':讓檔案實際被刪除
        Do Until rsI.EOF
            vI += 1
            vItemName = rsI("ItemName") & ""
            vTypeNo = rsI("TypeNo") & ""
            ' TypeNo is concatenated unquoted as a number. A missing MenuItem leaves the Remark,
            ' CtrlFlag and AvailQty columns empty rather than skipping the row.
            vSQL = "Select * From MenuItem Where TypeNo = " & vTypeNo
            vSQL = vSQL & " And ItemName = " & QuotStr(vItemName)
            rsM = goFC.Execute(vSQL)
            If rsM.EOF Then
                vRemark = ""
                vCtrlFlag = ""
                vAvailQty = ""
            Else
                vRemark = rsM("Remark") & ""
                vCtrlFlag = rsM("CtrlFlag") & ""
                vAvailQty = rsM("AvailQty") & ""
            End If

            ' Each line has 16 tab-separated columns: a sequence number from 1, ItemName,
            ' PriceCap, Qty, Amt, Price, PriceType, ItemType, TypeNo, RefKPType, the ORDERI
            ' Remark, an empty column, the MenuItem Remark, AvailQty, ItemCode and CtrlFlag.
            sLine = vI & vbTab
            sLine = sLine & rsI("ItemName") & vbTab
            sLine = sLine & rsI("PriceCap") & vbTab
            sLine = sLine & rsI("Qty") & vbTab
            sLine = sLine & rsI("Amt") & vbTab
            sLine = sLine & rsI("Price") & vbTab
            sLine = sLine & rsI("PriceType") & vbTab
            sLine = sLine & rsI("ItemType") & vbTab
            sLine = sLine & rsI("TypeNo") & vbTab
            sLine = sLine & rsI("RefKPType") & vbTab
            sLine = sLine & rsI("Remark") & vbTab
            sLine = sLine & "" & vbTab
            sLine = sLine & vRemark & vbTab
            sLine = sLine & vAvailQty & vbTab
            sLine = sLine & rsI("ItemCode") & vbTab
            sLine = sLine & vCtrlFlag
            WriteText(sLine, vPFile)

            rsI.MoveNext()
        Loop

        TxnTmpFileSave = True

Cls_Exit:
        On Error Resume Next
        Exit Function

' An error returns False, and the file keeps whatever lines WriteText had already added.
Err_Handle:
        ErrorProc("bmBK3_TxnTmpFileSave")
        GoTo Cls_Exit
        Resume Next

    End Function

End Module
