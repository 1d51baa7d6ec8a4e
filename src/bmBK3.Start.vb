' Prepares the BK3 point-of-sale program's settings and starts it. StartBKProg copies session
' values (connection string, database password, group and user IDs) into stored settings. For
' BKPOS01.EXE it also maps AP7 printer settings onto BK3 printer keys, then launches the
' executable. initBK3 reads parameters through goFC.GetParamValue into module-level globals,
' usually upper-casing them or falling back to a default when a parameter is missing. It then
' reconciles the POS ID and customer-display settings, may create the electronic-invoice
' structures, and calls UpdDB. Both routines send errors to ErrorProc with their own name and
' exit, skipping the remaining steps.
Option Strict Off
Option Explicit On

Partial Module bmBK3

    '電子收銀機用

    Public Sub StartBKProg(ByVal psBKEXE As String, ByVal psExePath As String)

        ' An error in any settings write or in StartDoc jumps to ErrorHandler, so the program is
        ' not launched once a write fails.
        On Error GoTo ErrorHandler

        '把基礎資料的設定存入SYS.ID
        SaveSetting("SYS", "ID", "IDMENUCNTSTR", gIDMENUCNTSTR)
        ' These writes all come before StartDoc, so the values are already stored when the
        ' executable is started.
        SaveSetting("SYS", "ID", "APID", "BK")
        SaveSetting("ID_KIT", "ADOCntStr", "BK", gCntStr)
        SaveSetting("ID_KIT", "DBPWD", "BK", gDBPwd)
        SaveSetting("SYS", "ID", "GrpID", gGrpID)
        SaveSetting("SYS", "ID", "UserID", gUserID)

        '若是其他分店POS端程式取AP7的bill printer取代 BK3的print
        If UCase(psBKEXE) = "BKPOS01.EXE" Then
            Dim lsPrinter As String
            ' The AP7 order printer always replaces BK3's OPrinter when it is set. PrintOrder is
            ' seeded with TM-88S1 only when it is blank, so an existing choice survives.
            lsPrinter = GetSetting("AP7", "KP", "OrderPrinter", "")
            If lsPrinter <> "" Then
                If GetSetting("BK3", "KP", "PrintOrder", "") = "" Then   'SV12 20090807 配合AP7.ini的重設
                    SaveSetting("BK3", "KP", "PrintOrder", "TM-88S1")
                End If
                SaveSetting("BK3", "KP", "OPrinter", lsPrinter)
            End If

            ' The bill printer follows the same pattern: CPrinter is overwritten, while PrintCheck
            ' is seeded only when empty.
            lsPrinter = GetSetting("AP7", "KP", "BillPrinter", "")
            If lsPrinter <> "" Then
                If GetSetting("BK3", "KP", "PrintCheck", "") = "" Then   'SV12 20090807 配合AP7.ini的重設
                    SaveSetting("BK3", "KP", "PrintCheck", "TM-88S1")
                End If
                SaveSetting("BK3", "KP", "CPrinter", lsPrinter)
            End If

            ' Unlike the two printers above, OPrinter2 is filled from OK_Printer only when it is
            ' still empty, so an existing value is never replaced.
            lsPrinter = GetSetting("AP7", "KP", "OK_Printer", "")
            If lsPrinter <> "" Then
                If GetSetting("BK3", "KP", "OPrinter2", "") = "" Then
                    SaveSetting("BK3", "KP", "OPrinter2", lsPrinter)
                End If
            End If
        End If

        ' The executable is resolved relative to psExePath, e.g. psExePath "C:\POS" and psBKEXE
        ' "BKPOS01.EXE" give "C:\POS\BKPOS01.EXE".
        StartDoc(psExePath & "\" & psBKEXE, 1)

ExitProc:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("StartBKProg")
        GoTo ExitProc
        Resume Next
    End Sub

    Public Sub initBK3()
        Dim lsPrt As String = ""
        Dim lsTmp As String

        On Error GoTo ErrorHandler
        ' A missing VIPPointRate parameter yields a rate of 0; otherwise the text is converted
        ' with ValFS.
        If Not goFC.GetParamValue("VIPPointRate", lsPrt) Then
            gdVIPPointRate = 0
        Else
            gdVIPPointRate = ValFS(lsPrt)
        End If
        If Not goFC.GetParamValue("AP7CID", gsAP7CID) Then
            gsAP7CID = ""
        End If
        If Not goFC.GetParamValue("AP7Host", gsAP7Host) Then
            gsAP7Host = "203.0.113.10"
        End If
        ' When no AP7UpDir is stored, it is derived from the CID, e.g. CID "AB1234" gives
        ' "/AB/AB1234". An empty CID gives an empty directory.
        If Not goFC.GetParamValue("AP7UpDir", gsAP7UpDir) Then
            If gsAP7CID = "" Then
                gsAP7UpDir = ""
            Else
                gsAP7UpDir = "/" & LeftFS(gsAP7CID, 2) & "/" & gsAP7CID
            End If
        End If
        ' Ensures the Upload folder under the application path exists before anything writes
        ' there.
        If Not DirExists(App.Path & "\Upload") Then
            System.IO.Directory.CreateDirectory(App.Path & "\Upload")
        End If
        If Not goFC.GetParamValue("AP7Port", gsAP7Port) Then
            gsAP7Port = "3456"
        End If
        ' When TableService is missing, the global keeps whatever value it already had; SingleSEQ,
        ' CustApp, ProdApp and InvE_D behave the same way.
        If Not goFC.GetParamValue("TableService", gsTableService) Then
        Else
            gsTableService = UCase(gsTableService)
        End If
        If Not goFC.GetParamValue("CheckTblTime", gvCheckTblTime) Then
            gvCheckTblTime = ""
        Else
            gvCheckTblTime = UCase(gvCheckTblTime)
        End If
        If Not goFC.GetParamValue("OPDate", gOPDate) Then
            gOPDate = ""
        End If
        ' An absent or unparsable business date is replaced by today, formatted with gCalendar. It
        ' is written back as a parameter and shown to the user.
        If IsDate(gOPDate) Then
        Else
            gOPDate = FormatFS(Now, gCalendar)
            lsTmp = _T("營業日重設為: ", "") & gOPDate
            goFC.SetParamValue("OPDate", gOPDate)
            My.Forms.frmMsg.ShowMsg(lsTmp, "", False)
        End If
        ' Takes characters 1–4, 6–7 and 9–10, so a value laid out as yyyy/mm/dd becomes yyyymmdd.
        ' This relies on gOPDate having that layout.
        gvNoByDate = Mid(gOPDate, 1, 4) & Mid(gOPDate, 6, 2) & Mid(gOPDate, 9, 2)
        '以下新功能
        If Not goFC.GetParamValue("SingleSEQ", gsSingleSEQ) Then    '是否由一起算最後一碼(y/n)
        Else
            gsSingleSEQ = UCase(gsSingleSEQ)
        End If
        If Not goFC.GetParamValue("PrintCheckSort", gvPrintCheckSort) Then   '印帳單時，是要照單號排列，還是照菜色排列
            gvPrintCheckSort = ""
        Else
            gvPrintCheckSort = UCase(gvPrintCheckSort)
        End If
        If Not goFC.GetParamValue("InvNoPrintS2", gvInvNoPrintS2) Then   '印倒瓜專用發票S2時，是否要列印發票號碼(y/n)
            gvInvNoPrintS2 = ""
        Else
            gvInvNoPrintS2 = UCase(gvInvNoPrintS2)
        End If
        If Not goFC.GetParamValue("KPFontSize", lsPrt) Then   '廚房列印時的字型大小設定
            gvKPFontSize = 14
        Else
            gvKPFontSize = CInt(ValFS(lsPrt))
        End If
        ' Any font size outside 5..30, including 0 from unreadable text, falls back to 14. For
        ' example, "40" becomes 14.
        If gvKPFontSize < 5 Or gvKPFontSize > 30 Then   '不合法值，給內定值
            gvKPFontSize = 14
        End If
        If Not goFC.GetParamValue("InputCardNo", gvInputCardNo) Then
            gvInputCardNo = ""
        Else
            gvInputCardNo = UCase(gvInputCardNo)
        End If
        If Not goFC.GetParamValue("InputCardType", gvInputCardType) Then
            gvInputCardType = ""
        Else
            gvInputCardType = UCase(gvInputCardType)
        End If
        If Not goFC.GetParamValue("CustCheckType", gvCustCheckType) Then
            gvCustCheckType = ""
        Else
            gvCustCheckType = UCase(gvCustCheckType)
        End If
        If Not goFC.GetParamValue("CustApp", gvCustApp) Then
        Else
            gvCustApp = UCase(gvCustApp)
        End If
        If Not goFC.GetParamValue("ProdApp", gvProdAPP) Then
        Else
            gvProdAPP = UCase(gvProdAPP)
        End If
        If Not goFC.GetParamValue("StoreID", gStoreID) Then
            gStoreID = ""
        End If
        If Not goFC.GetParamValue("LoginCheck", gsLoginCheck) Then
            gsLoginCheck = ""
        Else
            gsLoginCheck = UCase(gsLoginCheck)
        End If
        If Not goFC.GetParamValue("CasherNeedCard", gsCasherNeedCard) Then
            gsCasherNeedCard = ""
        Else
            gsCasherNeedCard = UCase(gsCasherNeedCard)
        End If
        If Not goFC.GetParamValue("ServiceNoCheck", gsServiceNoCheck) Then
            gsServiceNoCheck = ""
        Else
            gsServiceNoCheck = UCase(gsServiceNoCheck)
        End If
        If Not goFC.GetParamValue("ServiceNoReturn", gsServiceNoReturn) Then
            gsServiceNoReturn = ""
        Else
            gsServiceNoReturn = UCase(gsServiceNoReturn)
        End If
        If Not goFC.GetParamValue("ReturnPassword", gvReturnPassword) Then
            gvReturnPassword = ""
        End If
        If Not goFC.GetParamValue("CashDrawerPassword", gvCashDrawerPassword) Then
            gvCashDrawerPassword = ""
        End If
        If Not goFC.GetParamValue("CalcCashDrawerAmt", gvCalcCashDrawerAmt) Then
            gvCalcCashDrawerAmt = "" 'N:不顯示結帳幣別的金額, Y:顯示
        Else
            gvCalcCashDrawerAmt = UCase(gvCalcCashDrawerAmt)
        End If
        If Not goFC.GetParamValue("CalAmtMode", gvCalAmtMode) Then '調整金額運算時是以壓縮前或後計算 (1:後 2:前)
            gvCalAmtMode = "1"
        End If
        ' Normalises the customer-count setting: missing, "N" and "1" become "", "Y" becomes "2",
        ' and any other value is kept as stored.
        If Not goFC.GetParamValue("InputCustCount", gsInputCustCount) Then '要不要KEY客人個數
            gsInputCustCount = "" '不要KEY客人個數
        Else
            If gsInputCustCount = "N" Then '後來要改為不要KEY客人個數, 且轉TEMPTABLE時要清0
                gsInputCustCount = ""
            End If
            If gsInputCustCount = "1" Then '兼容舊值
                gsInputCustCount = ""
            End If
            If gsInputCustCount = "Y" Then '兼容舊值
                gsInputCustCount = "2"
            End If
        End If

        ' After this block, the BK3 and AP7 POSID keys hold the same value. BK3's value wins;
        ' otherwise AP7's is copied; if both are empty, both get WS01.
        gPOSID = GetSetting("BK3", "SYS", "POSID")
        If gPOSID = "" Then
            gPOSID = GetSetting("AP7", "SYS", "POSID")
            If gPOSID = "" Then
                gPOSID = "WS01"
                SaveSetting("AP7", "SYS", "POSID", gPOSID)
                SaveSetting("BK3", "SYS", "POSID", gPOSID)
            Else
                SaveSetting("BK3", "SYS", "POSID", gPOSID)
            End If
        Else
            SaveSetting("AP7", "SYS", "POSID", gPOSID)
        End If

        '********  for NT500  ************************************
        gvCDType = Trim(GetSetting("AP7", "CD", "CDtype"))
        gvCDPort = Trim(GetSetting("AP7", "CD", "CDport"))
        ' For the screen display types the port is set to the type name itself. Afterwards, if
        ' either type or port is blank, both are cleared.
        If gvCDType = "SCREEN" Then gvCDPort = "SCREEN"
        If gvCDType = "SCREENFS" Then gvCDPort = "SCREENFS"
        If gvCDType = "SCREEN2" Then gvCDPort = "SCREEN2"
        If gvCDPort = "" Then gvCDType = ""
        If gvCDType = "" Then gvCDPort = ""
        '********  End of NT500  *****************************

        gvInvE = UCase(GetSetting("BK3", "SYS", "InvE"))
        ' Only "Y" and "ML" trigger Create_InvE, but the block below treats any non-empty InvE as
        ' enabling electronic invoices.
        If gvInvE = "Y" Or gvInvE = "ML" Then   '有可能會使用Invoice_E
            Create_InvE()
        End If

        If Not goFC.GetParamValue("UseInvE", gvUseInvE) Then
            gvUseInvE = ""
        Else
            gvUseInvE = UCase(gvUseInvE)
        End If

        ' A non-empty InvE setting forces UseInvE to "Y" and persists it, overriding a stored "N".
        If gvInvE <> "" Then
            If gvUseInvE <> "Y" Then
                Call goFC.SetParamValue("UseInvE", "Y")
                gvUseInvE = "Y"
            End If
        End If

        If Not goFC.GetParamValue("InvE_D", gvInvE_D) Then
        Else
            gvInvE_D = UCase(gvInvE_D)
        End If

        ' ConvUTF8 defaults to "N" rather than "", unlike most flags here.
        If Not goFC.GetParamValue("ConvUTF8", gvConvUTF8) Then
            gvConvUTF8 = "N"
        Else
            gvConvUTF8 = UCase(gvConvUTF8)
        End If

        If Not goFC.GetParamValue("BatchKey", gsBatchKey) Then
            gsBatchKey = ""
        End If

        If Not goFC.GetParamValue("ICType", gvICType) Then
            gvICType = ""
        Else
            gvICType = UCase(gvICType)
        End If

        If Not goFC.GetParamValue("UseBKPOS01", gsUseBKPOS01) Then
            gsUseBKPOS01 = ""
        Else
            gsUseBKPOS01 = UCase(gsUseBKPOS01)
        End If

        If Not goFC.GetParamValue("KPDelay", gsKPDelay) Then
            gsKPDelay = ""
        Else
            gsKPDelay = UCase(gsKPDelay)
        End If


        ' gsStartPOS is only ever set to "Y" here; any other AP7 value leaves the global
        ' unchanged.
        If GetSetting("AP7", "AP03", "StartPOS", "") = "Y" Then
            gsStartPOS = "Y"
        End If

        ' UpdDB runs after all parameters above are loaded, so it sees the final values.
        Call UpdDB()

        ' Records once whether Caption.txt exists; later checks of gbUseCaptionFile do not re-test
        ' the file.
        If FileExists(App.Path & "\Caption.txt") Then
            gbUseCaptionFile = True
        Else
            gbUseCaptionFile = False
        End If

ExitProc:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ' A failure at any step leaves the globals after it unset, since ErrorProc is followed by
        ' an exit rather than a resume.
        ErrorProc("initBK3")
        GoTo ExitProc
        Resume Next
    End Sub
End Module
