' Voids a check by backing up its amounts into text remarks and then zeroing those amounts in
' OCHECK, ORDERH, ORDERI and VCARDLOG rows tied to the check number. CheckVoid reads the OCHECK
' row first and stops early if its Remark already starts with the void marker, which an earlier
' void writes there. In each table, the backup text is written before the amount columns are
' zeroed. Errors up to the ORDERH loop go to ErrorProc and return False. After that point errors
' are skipped.
Partial Module bmBK3

    ''' <summary>
    ''' Returns True only when control reaches the end. It returns False when the check was already
    ''' voided or when an error is raised before the ORDERI stage.
    ''' </summary>
    Public Function CheckVoid(ByVal psCheckNo As String) As Boolean
        On Error GoTo ErrorExit
        CheckVoid = False
        Dim rsTmp As FitsRS
        Dim vCheckNo As String, vDesc As String
        Dim i As Integer
        Dim vStoreID As String = ""
        vCheckNo = psCheckNo
        ' vDesc begins with the void marker with no separator, and the check's amounts are
        ' appended to it as pipe-separated fields.
        vDesc = _T("作廢")

        vSQL = "Select * From OCHECK "
        vSQL &= " WHERE CheckNo = " & QuotStr(vCheckNo)
        rsTmp = goFC.Execute(vSQL)
        ' If no OCHECK row matches, vDesc stays only the marker and vStoreID stays empty. The
        ' update below then changes no row, which is only logged, and the later steps still run.
        If Not rsTmp.EOF Then
            vDesc &= rsTmp("OrderAmt") & "|"            '-- OrderAmt
            ' Zero amounts become empty fields. For example, OrderAmt 100, Tax 5, CheckAmt 105,
            ' CashAmt 105, MiscAmt 0 and all other amounts 0 give the marker followed by
            ' "100|||5|105||105||||||0". MiscAmt is appended as is, so it is never blanked.
            If Val(rsTmp("Service") & "") = 0 _
            Then vDesc &= "|" Else vDesc &= rsTmp("Service") & "|"                    '-- Service
            If Val(rsTmp("Discount") & "") = 0 _
            Then vDesc &= "|" Else vDesc &= rsTmp("Discount") & "|"                   '-- Discount
            If Val(rsTmp("Tax") & "") = 0 _
            Then vDesc &= "|" Else vDesc &= rsTmp("Tax") & "|"                         '-- Tax
            vDesc &= rsTmp("CheckAmt") & "|"        '-- CheckAmt
            If Val(rsTmp("CustTotal") & "") = 0 _
            Then vDesc &= "|" Else vDesc &= rsTmp("CustTotal") & "|"                  '-- CustTotal
            If Val(rsTmp("CashAmt") & "") = 0 _
            Then vDesc &= "|" Else vDesc &= rsTmp("CashAmt") & "|"                    '-- CashAmt
            If Val(rsTmp("PayAmt1") & "") = 0 _
            Then vDesc &= "|" Else vDesc &= rsTmp("PayAmt1") & "|"                    '-- PayAmt1
            If Val(rsTmp("PayAmt2") & "") = 0 _
            Then vDesc &= "|" Else vDesc &= rsTmp("PayAmt2") & "|"                    '-- PayAmt2
            If Val(rsTmp("PayAmt3") & "") = 0 _
            Then vDesc &= "|" Else vDesc &= rsTmp("PayAmt3") & "|"                    '-- PayAmt3
            If Val(rsTmp("PayAmt4") & "") = 0 _
            Then vDesc &= "|" Else vDesc &= rsTmp("PayAmt4") & "|"                    '-- PayAmt4
            If Val(rsTmp("DeductAmt") & "") = 0 _
            Then vDesc &= "|" Else vDesc &= rsTmp("DeductAmt") & "|"                  '-- DeductAmt
            vDesc &= rsTmp("MiscAmt")               '-- MiscAmt
            ' The check's current Remark is kept so it can be saved into StoreID, because Remark
            ' is overwritten with the backup text.
            vStoreID = rsTmp("Remark") & ""
            If Left(vStoreID, Len(_T("作廢"))) = _T("作廢") Then
                vMsg = _T("本筆帳單已作廢, 不需重覆作業")
                WriteAPLog(App.EXEName, _T("帳單作廢"), vCheckNo & vMsg)
                GoTo ExitPoint
            End If
        End If

        If Len(vDesc) > 40 Then
            vMsg = _T("備份欄位過長!!")
            vDesc = Left(vDesc, 40)
            WriteAPLog(App.EXEName, _T("帳單作廢"), _T("備份欄位過長") & "(" & vDesc & ")" & ", " & _T("已縮小為40碼") & vCheckNo)
        End If

        ' StoreID receives the old Remark, cut to 12 characters.
        If Len(vStoreID) > 12 Then
            WriteAPLog(App.EXEName, _T("帳單作廢"), _T("備份欄位過長") & "(" & vStoreID & ")" & ", " & _T("已縮小為12碼") & vCheckNo)
            vStoreID = Left(vStoreID, 12)
        End If

        vSQL = "UPDATE OCHECK SET DelMark = 'X' "
        vSQL &= " , OrderAmt = 0, Service = 0, Discount = 0, Tax = 0  "
        vSQL &= " , CheckAmt = 0, CustTotal = 0 , CashAmt = 0"
        vSQL &= " , PayAmt1 = 0, PayAmt2 = 0, PayAmt3 = 0, PayAmt4 = 0 "
        vSQL &= " , DeductAmt = 0 , MiscAmt = 0 "
        vSQL &= " , StoreID = " & QuotStr(vStoreID)
        vSQL &= " , Remark = " & QuotStr(vDesc)
        vSQL &= " , UserID = " & QuotStr(gUserID)
        vSQL &= " , UpdDate = " & goFC.GetDateString
        vSQL &= " WHERE CheckNo = " & QuotStr(vCheckNo)
        ' i is read as the number of rows updated. A value below 1 is only logged and does not
        ' stop the remaining steps.
        goFC.Execute(vSQL, i)
        If i < 1 Then
            vMsg = _T("修改帳單記錄錯誤") & ":" & vCheckNo
            WriteAPLog(App.EXEName, _T("帳單作廢"), vMsg)
        Else
            WriteAPLog(App.EXEName, _T("帳單作廢"), vCheckNo)
        End If

        '-- 將點單作廢
        vDesc = _T("作廢") & ":"
        Dim vRNo, vOrderPID, vAmt
        vSQL = "Select * From ORDERH "
        vSQL &= " WHERE CheckNo = " & QuotStr(vCheckNo)
        rsTmp = goFC.Execute(vSQL)
        ' Each order header of the check gets its own backup of OrderAmt, CustTotal and the old
        ' Remark, prefixed with "marker:" and cut to 40 characters.
        Do While Not rsTmp.EOF
            vRNo = Val(rsTmp("RNo") & "")
            vOrderPID = rsTmp("OrderPID") & ""
            vAmt = rsTmp("OrderAmt") & ""
            vDesc = _T("作廢") & ":" & rsTmp("OrderAmt") & "|" & rsTmp("CustTotal") & "|" & rsTmp("Remark")
            If Len(vDesc) > 40 Then
                vMsg = _T("備份欄位過長") & "!!"
                vDesc = Left(vDesc, 40)
                WriteAPLog(App.EXEName, _T("點單作廢"), _T("備份欄位過長") & "(" & vDesc & ")" & ", " & _T("已縮小為40碼") & vCheckNo)
            End If
            vSQL = "UPDATE ORDERH SET OrderAmt = 0, CustTotal = 0"
            vSQL &= " , CustCount01 = 0, CustCount02 = 0, CustCount03 = 0, CustCount04 = 0 "
            vSQL &= " , Remark = " & QuotStr(vDesc)
            vSQL &= " , UserID = " & QuotStr(gUserID)
            vSQL &= " , UpdDate = " & gGetDate
            ' RNo comes from Val, so it is inserted as a number without quotes.
            vSQL &= " WHERE RNo = " & vRNo
            goFC.Execute(vSQL)
            WriteAPLog(App.EXEName, _T("點單作廢"), _T("點單桌次") & ":" & vOrderPID)
            rsTmp.MoveNext()
        Loop

        '-- 將VCARDLOG作廢 -- 開始作業
        On Error Resume Next

        ' Except for "DRADAVEX", item remarks longer than 24 characters are cleared before the
        ' backup is prefixed.
        Select Case gvCustApp
            ' No statement runs for DRADAVEX, so its long item remarks are kept. On Error Resume
            ' Next is active from here on, so a failed ORDERI or VCARDLOG update does not stop the
            ' function or change its True result.
            Case "DRADAVEX"
            Case Else
                '-- 將ORDERI作廢
                vSQL = "UPDATE ORDERI SET Remark = '' "
                vSQL &= " , UpdDate = " & gGetDate
                vSQL &= " WHERE RefCheckNo = " & QuotStr(vCheckNo)
                vSQL &= "   And Len(remark) > 24 "
                WriteLog(vSQL)
                goFC.Execute(vSQL)
        End Select

        ' Access needs CStr while other databases use CAST. For example, Qty 2, amt 150 and remark
        ' "hot" become "marker:2|150|hot".
        If goFC.Dscp = DBType.Access Then
            vSQL = "UPDATE ORDERI SET Remark = " & QuotStr(_T("作廢") & ":") & " + CStr(Qty) + '|' + CStr(amt) + '|' + Remark "
            vSQL &= " , UpdDate = " & gGetDate
            vSQL &= " WHERE RefCheckNo = " & QuotStr(vCheckNo)
        Else
            vSQL = "UPDATE ORDERI SET Remark = " & QuotStr(_T("作廢") & ":") & " + CAST(Qty as Varchar) + '|' + CAST(amt as varchar) + '|' + Remark "
            vSQL &= " , UpdDate = " & gGetDate
            vSQL &= " WHERE RefCheckNo = " & QuotStr(vCheckNo)
        End If

        goFC.Execute(vSQL)

        ' This must run after the backup above. Otherwise the remark would record zeros instead of
        ' the original quantity and amount.
        vSQL = "UPDATE ORDERI SET  Amt = 0 , Qty = 0 "
        vSQL &= " WHERE RefCheckNo = " & QuotStr(vCheckNo)
        goFC.Execute(vSQL)

        '-- 將VCARDLOG作廢 (不刪除)
        If goFC.Dscp = DBType.Access Then
            vSQL = "UPDATE VCARDLOG SET Remark = '" & _T("作廢") & ":' + CStr(TxnAmt) + '|' + CStr(TxnPoint) + '|' + Remark "
        Else
            vSQL = "UPDATE VCARDLOG SET Remark = '" & _T("作廢") & ":' + CAST(TxnAmt as Varchar) + '|' + CAST(TxnPoint as varchar) + '|' + Remark "
        End If
        vSQL &= " WHERE RefCheckNo = " & QuotStr(vCheckNo)
        goFC.Execute(vSQL)
        ' This runs after the remark backup for the same reason as the ORDERI zeroing. The
        ' VCARDLOG rows are kept, not deleted.
        vSQL = "UPDATE VCARDLOG SET  TxnAmt = 0 , TxnPoint = 0 "
        vSQL &= " WHERE RefCheckNo = " & QuotStr(vCheckNo)
        goFC.Execute(vSQL)
        WriteAPLog(App.EXEName, "VCardLog" & _T("作廢"), _T("帳單號碼") & ":" & vCheckNo)

        CheckVoid = True
ExitPoint:
        On Error Resume Next
        Exit Function
ErrorExit:
        ' The error is reported, and control returns through ExitPoint with CheckVoid still False.
        Call ErrorProc("fdBK3_CheckVoid")
        GoTo ExitPoint
        Resume Next
    End Function

End Module
