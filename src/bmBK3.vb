' Holds program-wide settings in public module variables and loads a per-store comma-separated
' file into the xxPARAM and xxCODE tables. LoadStoreXXFile reads the file line by line and sends
' PARAM lines to SetXXParam and CODE lines to SetXXCode. Each of those builds SQL text in the
' shared vSQL variable, quotes values with QuotStr and runs it on goFC, trying an update before an
' insert. GetTxnLog_VCard and getItemInfo are lookups that hand results back through ByRef
' arguments. GetTxnLog_VCard depends on gOPDate being set before it is called.
Option Strict Off
Option Explicit On

Partial Module bmBK3
#Region "Global Variable"

    'Store Constant
    Public gOPDate As String = "" '營業日
    Public gStoreID As String = "" '門市代號
    Public gvNoByDate As String = ""
    ''' <summary>
    ''' Prefixes the error tag passed to ErrorProc by GetTxnLog_VCard and getItemInfo.
    ''' </summary>
    Public gPOSID As String = ""

    '備份參數
    Public gsKPDelay As String

    Public gvCustApp As String = ""
    Public gvCDType As String = ""
    Public gvCDPort As String = ""
    Public gvUCardPayType As String = ""
    ''' <summary>
    ''' Starts as False until something assigns it.
    ''' </summary>
    Public gbUseCaptionFile As Boolean

#End Region
    '*************************************
    ' 分類參數檔-把各單據不同的參數，自動鍵回
    '*************************************
    Public Function LoadStoreXXFile(pvFileName As String) As Boolean
        ' Starts as Nothing. When the file is missing, the Close at ReturnV runs on Nothing, and
        ' On Error Resume Next lets that error pass.
        Dim rsXX As System.IO.StreamReader = Nothing
        Dim sMsg As String
        Dim sLine As Object
        Dim vBuf As Object, vKey, vValue As Object, vLine As Object, vTag1 As Object, vTag2 As Object, vTag3 As Object, vTag4 As Object
        LoadStoreXXFile = False
        On Error GoTo ErrorHandler
        ' A missing file returns False without writing any log entry.
        If FileExists(pvFileName) = False Then
            GoTo ReturnV
        End If
        ' Encoding.Default reads the file in the system's ANSI code page, not as UTF-8.
        rsXX = New System.IO.StreamReader(pvFileName, System.Text.Encoding.Default)
        vLine = ""
        ' A 1-based line counter. vLine keeps the current line number so ErrorHandler can report
        ' where a load stopped.
        Dim sKey As Object = 0
        While rsXX.EndOfStream = False
            sLine = rsXX.ReadLine
            sKey += 1
            vLine = _T("資料行數:") & sKey
            ' A plain split with no quoting, so a value that contains a comma becomes two fields.
            ' For example, "PARAM,KPDelay,5" gives vBuf(0..2) with UBound 2, and any fields after
            ' the ones used are ignored.
            vBuf = Split(sLine, ",")
            ' Lines with fewer than two comma fields, or fewer than a PARAM or CODE line needs, are
            ' skipped. Lines whose first field is neither PARAM nor CODE are ignored.
            If UBound(vBuf) < 1 Then
                sMsg = _T("無效行號") & sKey & ", Skip:" & sLine
            Else
                ' Only the tag is uppercased, so "param" and "PARAM" match alike, while keys and
                ' values keep their case.
                vTag1 = UCase(vBuf(0)) '資料項目
                Select Case vTag1
                    Case "PARAM"
                        If UBound(vBuf) < 2 Then
                            sMsg = _T("行號") & sKey & _T("格式錯誤:") & sLine
                            WriteLog(sMsg)
                            Continue While
                        End If
                        vKey = vBuf(1)
                        vValue = vBuf(2)
                        ' Every PARAM row is stored with the fixed remark "BHQ". A failed row is
                        ' only logged and the loop moves on.
                        If SetXXParam(vKey, vValue, "BHQ") = False Then
                            sMsg = _T("設定參數失敗!") & vKey & "=" & vValue
                            WriteLog(sMsg)
                        Else
                            sMsg = _T("設定參數") & vKey & "=" & vValue
                            WriteLog(sMsg)
                        End If
                    Case "CODE"
                        ' A CODE line needs five fields: tag, CodeType, Code, Dscp and Remark. For
                        ' example, "CODE,PAY,01,Cash,ADD" reaches SetXXCode with Remark "ADD",
                        ' which takes the insert path.
                        If UBound(vBuf) < 4 Then
                            sMsg = _T("行號") & sKey & _T("格式錯誤:") & sLine
                            WriteLog(sMsg)
                            Continue While
                        End If
                        vTag2 = vBuf(1) 'CodeType
                        vTag3 = vBuf(2) 'Code
                        vTag4 = vBuf(3) 'Dec
                        vValue = vBuf(4) 'Remark
                        If SetXXCode(vTag2, vTag3, vTag4, vValue) = False Then
                            sMsg = _T("設定代碼檔失敗!") & vTag2 & "/" & vTag3 & "/" & vTag4
                            WriteLog(sMsg)
                        Else
                            sMsg = _T("設定代碼:") & vTag2 & "/" & vTag3 & "/" & vTag4
                            WriteLog(sMsg)
                        End If
                End Select
            End If
        End While
        ' Reached after the whole file has been read, so the function returns True even if some
        ' lines failed to apply.
        WriteLog("StoreXXFile" & _T("載入分店XX設定檔OK"))
        Call WriteAPLog(App.EXEName, "StoreXXFile", _T("載入分店XX設定檔OK"))
        LoadStoreXXFile = True
ReturnV:
        On Error Resume Next
        rsXX.Close()
        Exit Function
ErrorHandler:
        ' Any runtime error stops the load and the function returns False. Rows already written by
        ' earlier lines stay in the tables.
        ErrorSave("LoadStoreXXFile:" & vLine)
        Resume ReturnV
        Resume Next
    End Function
    'Paramcode type
    Public Function SetXXParam(ByVal pvParamID As String, _
                               ByVal pvParamValue As String, _
                               ByVal pvRemark As String) As Boolean
        ' Filled by goFC.Execute and read as the number of rows the statement touched.
        Dim vRecord As Integer

        On Error GoTo ErrorHandler
        SetXXParam = False
        'Update
        vSQL = "Update xxPARAM "
        vSQL = vSQL & " Set ParamValue = " & QuotStr(pvParamValue)
        vSQL = vSQL & " , Remark = " & QuotStr(pvRemark)
        ' gGetDate is appended without quoting, so it has to produce a date expression the
        ' database accepts.
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE ParamID = " & QuotStr(pvParamID)
        goFC.Execute(vSQL, vRecord) '逾時中斷查詢
        'Insert
        If vRecord < 1 Then
            vSQL = "INSERT INTO xxPARAM (ParamID, ParamValue, Remark, FileDate) "
            vSQL = vSQL & " VALUES ( " & QuotStr(pvParamID)
            vSQL = vSQL & " , " & QuotStr(pvParamValue)
            vSQL = vSQL & " , " & QuotStr(pvRemark)
            vSQL = vSQL & " , " & gGetDate & ")"
            goFC.Execute(vSQL, vRecord) '逾時中斷查詢
            If vRecord < 1 Then GoTo ReturnX
        End If
        ' Reached only when the update or the insert touched at least one row.
        SetXXParam = True
ReturnX:
        Exit Function
ErrorHandler:
        ErrorSave("SetXXParam")
        Exit Function
        Resume Next
    End Function
    'Function for POSParam
    Public Function SetXXCode(ByVal pvCodeType As String, _
                               ByVal pvCode As String, _
                               ByVal pvDscp As String, _
                               ByVal pvRemark As String) As Boolean
        Dim vRecord As Integer

        On Error GoTo ErrorHandler
        SetXXCode = False
        ' The Remark value acts as a command. "XXX" deletes the row matching CodeType, Code and
        ' Dscp. "ADD" inserts a new row. Any other value updates by CodeType and Code and inserts
        ' when nothing matched.
        If pvRemark = "XXX" Then
            'Delete
            vSQL = "Delete From  xxCODE "
            vSQL = vSQL & " WHERE CodeType = " & QuotStr(pvCodeType)
            vSQL = vSQL & "   And Code = " & QuotStr(pvCode)
            vSQL = vSQL & "   And Dscp = " & QuotStr(pvDscp)
            goFC.Execute(vSQL, vRecord) '逾時中斷查詢
            ' The delete count is not tested, so a delete that matches no row still returns True.
            If vRecord < 1 Then
            End If
        ElseIf pvRemark = "ADD" Then
            'Insert
            vSQL = "INSERT INTO xxCODE (CodeType, Code, Dscp, Remark , FileDate) "
            ' The ADD path inserts without checking for an existing row and stores an empty Remark
            ' instead of "ADD".
            vSQL = vSQL & " VALUES ( " & QuotStr(pvCodeType)
            vSQL = vSQL & " , " & QuotStr(pvCode)
            vSQL = vSQL & " , " & QuotStr(pvDscp)
            vSQL = vSQL & " , " & QuotStr("")
            vSQL = vSQL & " , " & gGetDate & ")"
            goFC.Execute(vSQL, vRecord) '逾時中斷查詢
            If vRecord < 1 Then GoTo ReturnX
        Else
            'Update
            vSQL = "Update xxCode "
            ' The update matches on CodeType and Code only, so Dscp is rewritten along with
            ' Remark.
            vSQL = vSQL & " Set Dscp = " & QuotStr(pvDscp)
            vSQL = vSQL & " , Remark = " & QuotStr(pvRemark)
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE CodeType = " & QuotStr(pvCodeType)
            vSQL = vSQL & "   And Code = " & QuotStr(pvCode)
            goFC.Execute(vSQL, vRecord) '逾時中斷查詢
            If vRecord < 1 Then
                'Insert
                vSQL = "INSERT INTO xxCODE (CodeType, Code, Dscp, Remark , FileDate) "
                vSQL = vSQL & " VALUES ( " & QuotStr(pvCodeType)
                vSQL = vSQL & " , " & QuotStr(pvCode)
                vSQL = vSQL & " , " & QuotStr(pvDscp)
                vSQL = vSQL & " , " & QuotStr(pvRemark)
                vSQL = vSQL & " , " & gGetDate & ")"
                goFC.Execute(vSQL, vRecord) '逾時中斷查詢
                If vRecord < 1 Then GoTo ReturnX
            End If
        End If
        SetXXCode = True
ReturnX:
        Exit Function
ErrorHandler:
        ErrorSave("SetXXCode")
        Exit Function
        Resume Next
    End Function

    '----------------------------------------
    'VIP log
    '----------------------------------------
    Public Function GetTxnLog_VCard(ByVal pvCardNo As String, _
                                    ByVal pvCheckNo As String, _
                                    ByRef pvTxnType As String, _
                                    ByRef pvPrevBalAmt As Decimal, _
                                    ByRef pvBalAmt As Decimal, _
                                    ByRef pvRemark As String, _
                                    ByRef pvRemark2 As String) As Boolean

        Dim vBuf As Object
        Dim vTmpBalAmt As String
        Dim vTxnAmt As Decimal
        On Error GoTo ErrorHandler
        ' Only pvTxnType and the two amounts are reset here. pvRemark and pvRemark2 are set only
        ' once a row is found.
        GetTxnLog_VCard = False
        pvTxnType = ""
        pvPrevBalAmt = 0
        pvBalAmt = 0
        vSQL = "Select * from vcardlog "
        vSQL = vSQL & " Where CardNo = " & QuotStr(pvCardNo)
        vSQL = vSQL & "   and refcheckno = " & QuotStr(pvCheckNo)
        vSQL = vSQL & "   and txndate = " & goFC.QuotDate(gOPDate)
        ' Newest first, so only the latest log row for this card and check on the business date is
        ' read.
        vSQL = vSQL & " Order by filedate desc "
        Dim rs As FitsRS = goFC.Execute(vSQL)
        ' With no matching row the function returns False, leaving an empty type and zero amounts.
        If rs.EOF Then GoTo ReturnX
        pvTxnType = rs.Item("TxnType") & "" 'TxnType
        pvRemark = rs.Item("Remark") & "" 'VCL調整後餘額
        If pvRemark <> "" Then
            ' Remark holds "balance,remark2". The balance field carries four leading characters
            ' that Mid(...,5) drops. For example, "ABCD120,x" gives pvBalAmt 120 and pvRemark2
            ' "x".
            vBuf = Split(pvRemark, ",")
            vTmpBalAmt = vBuf(0)
            If UBound(vBuf) > 0 Then
                pvRemark2 = vBuf(1)
            Else
                pvRemark2 = ""
            End If
        Else
            vTmpBalAmt = ""
            pvRemark2 = ""
        End If
        ' Stored-value types take their change from TxnAmt and point types from TxnPoint. Both
        ' rebuild the earlier balance the same way.
        Select Case pvTxnType
            '餘額
            Case _T("抵扣", ""), _T("加值", ""), _T("抵扣沖正", ""), _T("加值沖正", "")
                pvBalAmt = ValFS(Mid(vTmpBalAmt, 5))
                vTxnAmt = ValFS(rs.Item("TxnAmt") & "") 'TxnAmt
                ' The earlier balance is the new balance minus the change. With pvBalAmt 120 and
                ' TxnAmt 20 this gives 100, and a negative TxnAmt gives an earlier balance above
                ' the new one.
                pvPrevBalAmt = pvBalAmt - vTxnAmt
            '點數
            Case _T("加點", ""), _T("扣點", ""), _T("加點沖正", ""), _T("扣點沖正", "")
                pvBalAmt = ValFS(Mid(vTmpBalAmt, 5))
                vTxnAmt = ValFS(rs.Item("TxnPoint") & "") 'TxnPoint
                pvPrevBalAmt = pvBalAmt - vTxnAmt
            ' Any other type still returns True, but with both balances at zero.
            Case Else
                pvBalAmt = 0
                pvPrevBalAmt = 0
        End Select
        GetTxnLog_VCard = True
ReturnX:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ' An error is reported through ErrorProc and the function returns False.
        ErrorProc(gPOSID & "_GetTxnLog_VCard")
        Resume ReturnX
        Resume Next
    End Function

    ''' <summary>
    ''' Looks up the control flag and remark of one menu item. Both outputs are cleared first, so
    ''' the caller gets empty strings when no item matches or an error occurs.
    ''' </summary>
    Public Sub getItemInfo(ByVal psTypeNo As String, ByVal psItemName As String, ByRef psCtrlFlag As String, ByRef psMenuRemark As String)

        Dim rs As FitsRS
        Dim sSQL As String
        On Error GoTo ErrorHandler
        psCtrlFlag = ""
        psMenuRemark = ""
        ' Val reads the leading number, so "12A" gives 12 and non-numeric text gives 0. Only the
        ' first matching row is used.
        sSQL = "Select * From MenuItem Where TypeNO = " & Val(psTypeNo)
        sSQL = sSQL & " and Itemname = " & QuotStr(psItemName)
        rs = goFC.Execute(sSQL)
        If rs.EOF = False Then
            psCtrlFlag = rs.Item("CtrlFlag") & ""
            psMenuRemark = rs.Item("Remark") & ""
        End If
ReturnX:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc(gPOSID & "_getItemInfo")
        Resume ReturnX
        Resume Next
    End Sub

#Region "Global Variable"
    Public gBK35EXEPATH As String '//由clsFrom.cls來
    Public gAP7Path As String


    '---Upload RPTWEB parm   
    Public gsAP7CID As String
    Public gsAP7Host As String
    Public gsAP7UpDir As String
    Public gsAP7Port As String
    Public gsUseBKPOS01 As String
    Public gsStartPOS As String
    Public gsTableService As String
    Public gsServerID As String
    Public gvBakPath As String

    Public gvUseInvE As String '電子發票
    Public gvInvE_D As String

    Public gsSingleSEQ As String
    ''' <summary>
    ''' A connection held apart from goFC. Nothing in this module uses it.
    ''' </summary>
    Public goFC_IDMENU As FitsConnection
    Public gvConvUTF8 As String


    Public gvInputCustCheck As String
    Public gsLoginCheck As String

    Public gsCasherNeedCard As String '開班要求輸入收銀員代號
    Public gsServiceNoCheck As String '其他員工代號檢查機制
    Public gsServiceNoReturn As String '其它員工代號可重複登入
    Public gvReturnPassword As String '其它員工作廢免主管開啟
    Public gvCashDrawerPassword As String


    Public gvInvE As String
    Public gvICType As String '加點類型
    Public gvPrintPackALL As String
    Public gvFreeDrinkSet As String '免費第杯飲料



    Public gvCalAmtMode As String '計算稅額方式(兩位)
    Public gvInvELog As String
    Public gvHideCheckNo As String

    Public gdVIPPointRate As Decimal
    Public gvICPointRate As String '加點倍率


    Public gvCalcCashDrawerAmt As String

    Public gvTblStatusCheck As String '客人確認才更新狀態
    Public gOPShift As String '目前時段-供帳單查詢,以時段來查詢
    Public gCashRegWav As String ' 開拔錢箱音效

    Public gsInputCustCount As String
    ''' <summary>
    ''' Declared As Object, so under Option Strict Off it accepts any value and member calls on it
    ''' are late-bound.
    ''' </summary>
    Public gvLastCheckInfo As Object '最近結帳資
    Public gImgFilePath As Object
    Public gvPrintRptSum As Object '報表列印flag

    Public gvProdAPP As Object
    Public gsMatAPP As Object
    Public gsPOAPP As Object
    Public gsVIPAPP As Object

#End Region

    ''' <summary>
    ''' Like the other Object globals here, it is Nothing until some code assigns it.
    ''' </summary>
    Public gvKPSplitS1item As Object
    Public gvKPSplitS2item As Object
    Public gvCheckTblTime As Object

    Public Const gCOLOR_ALERT = 12583104
    Public gvS2ItemDeductAmt As Object

    Public gvInputServID As Object '銷管
    Public gvInputCardNo As Object '銷管
    Public gvInputCardType As Object '銷管
    Public gvKPPrintItemCode As Object

    Public Const C_ITEMPRICEOFF = 0.01
    Public Const C_PREPAYCODE = "NI"


    Public gvCustCheckType As Object '常客優惠方案
    Public gvInputSignID As Object

    Public gvKPFontSize As Integer
    Public gvUseXPay As Object '外送
    Public gvInvNoPrintS2 As Object

    Public gvCheckSetS2 As Object
    Public gvCheckLastOrderTime As Object

    Public gvUseItemReturn As Object
    Public gvSetOrderItemCode As Object
    Public gvCheckLOITEM As Object

    Public gvKPPrintPrice As Object
    Public gvInvPrintTime As Object
    Public gsBatchKey As String


    Public gvDeductAmtCap As Object
    Public gvCalcWeekDayNS As Object
    Public gvHideTimeMark As Object
    Public gvOpenTableFirst As Object
    Public gvPrintCheckSort As Object

End Module
