Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Module bmBK3

    ''' <summary>
    ''' Asks for a new invoice number range. SetInvNoBE is called with the InvE_Dir folder and the
    ''' LastInvNo setting. Only when it succeeds is InvPost run with "GetNext year,term" for
    ''' gOPDate's period. Returns True only when InvNoBENext.txt exists in InvE_Dir after the run. A
    ''' failed SetInvNoBE, a failed period lookup or a missing file all return False.
    ''' </summary>
    Public Function ChangeNextInvNo() As Boolean
        On Error GoTo ErrorHandler
        ChangeNextInvNo = False
        Dim sProg As String
        Dim sFile As String
        Dim sCountBegEnd As String
        Dim sParam As String
        Dim sTermYear As String
        Dim sTermBegEnd As String
        '讀取目前機台的最後使用發票號碼
        sCountBegEnd = GetSetting("BK3", "IP", "LastInvNo")
        sParam = GetSetting("BK3", "IP", "InvE_Dir")
        '本機直接求發票號碼
        If Not SetInvNoBE(sParam, sCountBegEnd) Then
        Else
            '開始執行取下一期發票號碼
            '取目前 termyear,termbegend
            sTermYear = "" : sTermBegEnd = ""
            ' If the year and period cannot be derived for gOPDate, the function returns False
            ' without running InvPost.
            If Not getInvYearTerm(gOPDate, sTermYear, sTermBegEnd) Then
                GoTo ExitProc
            End If
            sFile = sParam & "\InvNoBENext.txt"
            '呼叫 InvPost.exe PSI 準備發票號碼
            sCountBegEnd = "InvPost GetNext " & sTermYear & "," & sTermBegEnd
            ShellAndWait(sCountBegEnd, 0, 15)
            '檢查是否完成
            If Not FileExists(sFile) Then
                Dim sMsg As String
                sMsg = _T("取下一批號碼錯誤, 檔案找不到:" & sFile, "")
                frmMsg.ShowMsg(sMsg, "", False)
                GoTo ExitProc
            End If
            '執行 ok
            ChangeNextInvNo = True
        End If
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("ChangeNextInvNo")
        GoTo ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Returns True at once when InvNoBENext.txt already exists in InvE_Dir. Otherwise it starts
    ''' InvPost.exe with "GetNext year,term" for gOPDate's period and returns False without checking
    ''' for the file, so the caller sees True only on a later call after the file has appeared. A
    ''' failed period lookup returns False and starts nothing.
    ''' </summary>
    Public Function CheckInvNOBENext() As Boolean
        On Error GoTo ErrorHandler
        CheckInvNOBENext = False
        Dim sProg As String
        Dim sFile As String
        Dim sCountBegEnd As String
        Dim sParam As String
        Dim sTermYear As String
        Dim sTermBegEnd As String
        sParam = GetSetting("BK3", "IP", "InvE_Dir")
        '取目前 termyear,termbegend
        sTermYear = "" : sTermBegEnd = ""
        If Not getInvYearTerm(gOPDate, sTermYear, sTermBegEnd) Then
            GoTo ExitProc
        End If
        sFile = sParam & "\InvNoBENext.txt"
        ' Checked before InvPost is started, so once the file is in place repeated calls start
        ' nothing.
        If FileExists(sFile) Then
            CheckInvNOBENext = True
            GoTo ExitProc
        End If
        '呼叫 InvPost.exe PSI 準備發票號碼
        sCountBegEnd = "GetNext " & sTermYear & "," & sTermBegEnd
        StartProg("InvPost.exe", sCountBegEnd, 0)
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("CheckInvNOBENext")
        GoTo ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Always returns True, and no check is made.
    ''' </summary>
    Public Function ChkAuthKey() As Boolean
        On Error GoTo ErrorHandler
        ChkAuthKey = False
        ChkAuthKey = True
        GoTo ExitProc
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("ChkAuthKey")
        GoTo ExitProc
        Resume Next
    End Function
    ''' <summary>
    ''' Maps a program ID to its AP-style ID by its first three characters. Replace is called with
    ''' count -1, so every occurrence is replaced, not only the prefix. Unmatched IDs come back
    ''' unchanged.
    ''' </summary>
    Public Function getAP7ProgID(ByVal psProgID As String) As String
        getAP7ProgID = ""
        On Error GoTo ErrorHandler
        Dim sRet As String
        Select Case LeftFS(psProgID, 3)
            ' "VIP101" gives "APV101", "BHQ0601" gives "AP601" and "ID0101" gives "APS01". An ID0
            ' ID without "ID01" in it, such as "ID0201", is returned unchanged.
            Case "VIP"
                sRet = Replace(psProgID, "VIP", "APV", 1, -1)
            Case "BHQ"
                sRet = Replace(psProgID, "BHQ0", "AP", 1, -1)
            Case "ID0"
                sRet = Replace(psProgID, "ID01", "APS", 1, -1)
            Case Else
                Select Case psProgID
                    Case "BKPO"
                        sRet = "AP402"
                    Case "BKSendBHQ"
                        sRet = "APSendHQ"
                    ' These BK0 IDs are named here so they keep their ID instead of falling
                    ' through to the BK0 rule below.
                    Case "BK0216", "BK0003", "BK0214"
                        sRet = psProgID
                    Case "BKPunch"
                        sRet = psProgID
                    Case "BKSQLbackup" '是 ID0 用
                        sRet = psProgID
                    Case Else
                        ' Any other BK0 ID has BK0 replaced by AP, so "BK0101" gives "AP101".
                        If LeftFS(psProgID, 3) = "BK0" Then
                            sRet = Replace(psProgID, "BK0", "AP", 1, -1)
                        Else
                            sRet = psProgID
                        End If
                End Select
        End Select
        getAP7ProgID = sRet
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("getAP7ProgID")
        GoTo ExitProc
        Resume Next
    End Function
    ''' <summary>
    ''' Maps an AP-style ID back to its BK-style ID through a fixed table. The input is upper-cased
    ''' only for matching, so unlisted IDs come back exactly as given, in their original case.
    ''' </summary>
    Public Function getBKProgID(ByVal psProgID As String) As String
        On Error GoTo ErrorHandler
        getBKProgID = ""
        Select Case UCase(psProgID)
            Case "AP101" : getBKProgID = "BK0101"
            Case "AP102" : getBKProgID = "BK0102"
            Case "AP103" : getBKProgID = "BK0103"
            Case "AP104" : getBKProgID = "BK0104"
            Case "AP105" : getBKProgID = "BK0105"
            Case "AP201" : getBKProgID = "BK0201"
            Case "AP208" : getBKProgID = "BK0208"
            Case "AP209" : getBKProgID = "BK0209"
            Case "AP220" : getBKProgID = "BK0220"
            ' Select Case takes the first matching case, so APSENDHQ always gives BKSendBHQ here.
            Case "APSENDHQ" : getBKProgID = "BKSendBHQ"
            Case "AP213" : getBKProgID = "BK0213"
            Case "AP301" : getBKProgID = "BK0301"
            Case "AP302" : getBKProgID = "BK0302"
            Case "AP303" : getBKProgID = "BK0303"
            Case "AP306" : getBKProgID = "BK0306"
            Case "AP309" : getBKProgID = "BK0309"
            Case "AP401" : getBKProgID = "BK0401"
            Case "AP402" : getBKProgID = "BKPO"
            Case "AP403" : getBKProgID = "BK0403"
            Case "APS01" : getBKProgID = "ID0101"
            Case "APS03" : getBKProgID = "ID0103"
            Case "APS04" : getBKProgID = "ID0104"
            Case "APSENDHQ" : getBKProgID = "BKSQLBackup"
            Case "AP011" : getBKProgID = "BK0011"
            Case "AP012" : getBKProgID = "BK0012"
            Case "AP215" : getBKProgID = "BK0215"
            Case "AP216" : getBKProgID = "BK0216"
            Case "AP217" : getBKProgID = "BK0217"
            Case "AP110" : getBKProgID = "BK0110"
            Case "AP111" : getBKProgID = "BK0111"
            Case "AP002" : getBKProgID = "BK0002"
            Case "APV101" : getBKProgID = "VIP101"
            Case "APV201" : getBKProgID = "VIP201"
            Case "AP601" : getBKProgID = "BHQ0601"
            Case "AP611" : getBKProgID = "BHQ0611"
            Case Else
                getBKProgID = psProgID
        End Select
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorSave("getBKProgID", "")
        GoTo ExitProc
        Resume Next
    End Function
    ''' <summary>
    ''' Exports master tables to text files in pvDir, one file per table named after it with a .TXT
    ''' extension and written with WriteToCSV, and copies the local IDPARAM.INI as BKINI.TXT. A
    ''' failed export is added to the error text, and the remaining tables are still exported. True
    ''' comes back only when no table failed. Otherwise pvErrMsg receives the list of failed tables.
    ''' </summary>
    Public Function SaveLocalData(ByVal pvDir As String, ByRef pvErrMsg As String) As Boolean
        On Error GoTo ErrorHandler
        Dim pvPath As String
        Dim pvRst As FitsRS
        SaveLocalData = False
        Dim sTblName As String
        Dim pvFile As String
        Dim sErr As String
        pvPath = pvDir
        sErr = ""
        ' The folder is checked again after MkDir. If it is still missing, the function returns
        ' False before any export.
        If Not DirExists(pvPath) Then
            MkDir(pvPath)
        End If
        If Not DirExists(pvPath) Then
            sErr = _T("下載目錄不存在.." & pvPath, "")
            GoTo ExitProc
        End If
        '----轉出主檔 -----
        sTblName = "TBLAREA"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT AreaNo, AreaName, Remark"
        vSQL = vSQL & " FROM TBLAREA ORDER BY AreaNo"
        pvRst = goFC.Execute(vSQL, 0)
        ' A table with no rows is skipped and leaves neither a file nor an error. The same pattern
        ' repeats for every table below.
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                ' Each failure adds a line break before the table name, so the collected message
                ' starts with a line break.
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '----- TBLINFO ----
        sTblName = "TBLINFO"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        ' SeqCount is exported as the constant 0 and is not read from the table.
        vSQL = "SELECT AreaNo, TblNo, TblName, TblType"
        vSQL = vSQL & " , TblSeat, 0 as SeqCount, DispTop, DispLeft"
        vSQL = vSQL & " , DispWidth, DispHeight, Remark"
        vSQL = vSQL & " From TBLINFO  ORDER BY AreaNo, TblNo"
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '----- MENUTYPE ----
        sTblName = "MENUTYPE"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT TypeNo, TypeName, Price1Cap, "
        vSQL = vSQL & " Price2Cap , Price3Cap, Discount, Remark"
        vSQL = vSQL & " FROM MENUTYPE ORDER BY TypeNo"
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '----- MENUITEM ----
        sTblName = "MENUITEM"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT TypeNo, ItemNo, ItemName, ItemCode, "
        vSQL = vSQL & " ItemType, Price1, Price2, Price3,"
        vSQL = vSQL & " KPtype , OpenCode, ImgFile, Remark, CtrlFlag, AvailTime "
        vSQL = vSQL & " FROM MENUITEM  ORDER BY TypeNo, ItemNo "
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '----- MENUNOTE ----
        sTblName = "MENUNOTE"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT TypeNo, ListNo, ItemNote, Remark"
        vSQL = vSQL & " FROM MENUNOTE ORDER BY TypeNo, ListNo"
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '--- KPORT ---
        sTblName = "KPORT"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT KPort, KPortType, KPortName, PrintList, PrintItem, Remark"
        vSQL = vSQL & " FROM KPORT  ORDER BY KPort"
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '-----MATLIST----
        sTblName = "MATLIST"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT MatNo, MatType, MatName, "
        vSQL = vSQL & " MatUnit, MatPrice, Remark"
        vSQL = vSQL & " FROM MATLIST ORDER BY MatNo, MatName"
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '----MATUSAGE---
        sTblName = "MATUSAGE"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT MatName, ItemName, UQty1, "
        vSQL = vSQL & " UQty2, UQty3, Remark, StkNo, UUnit"
        vSQL = vSQL & " FROM MATUSAGE ORDER BY MatName, ItemName"
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '-----SHIFT----
        sTblName = "SHIFT"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT ShiftID, ShiftName, TimeB, TimeE, Remark"
        vSQL = vSQL & " FROM SHIFT  ORDER BY ShiftID "
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '----RPTTIMESET----
        sTblName = "RPTTIMESET"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT ListNo, RptTimeName, TimeB, TimeE, Remark"
        vSQL = vSQL & "  From RPTTIMESET"
        vSQL = vSQL & " ORDER BY ListNo"
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '----- xxCODETYPE----
        sTblName = "xxCODETYPE"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT CodeType, CodeDscp, SysFlag, CodeLen"
        vSQL = vSQL & " FROM xxCODETYPE ORDER BY CodeType"
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '----xxCODE----
        sTblName = "xxCODE"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT CodeType, Code, Dscp, Remark, ProgCode"
        vSQL = vSQL & " FROM xxCODE  ORDER BY CodeType, Code"
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '----xxPARAM----
        sTblName = "xxPARAM"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        vSQL = "SELECT ParamID, ParamName, ParamValue, Remark"
        ' Rows are ordered by RNo, which is not one of the exported columns.
        vSQL = vSQL & " FROM xxPARAM  ORDER BY RNo"
        pvRst = goFC.Execute(vSQL, 0)
        If Not pvRst.EOF Then
            If Not pvRst.WriteToCSV(pvFile, "", False) Then
                sErr = sErr & vbCrLf & sTblName & _T("-轉出錯誤", "")
            End If
        End If
        '---BKINI-----
        sTblName = "BKINI"
        pvFile = pvPath & "\" & sTblName & ".TXT"
        ' A missing IDPARAM.INI is not counted as an error.
        If FileExists(App.Path & "\..\DAT\IDPARAM.INI") Then
            FileCopy(App.Path & "\..\DAT\IDPARAM.INI", pvFile)
        End If
        If sErr <> "" Then
            pvErrMsg = sErr
        Else
            SaveLocalData = True
        End If
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorSave("SaveLocalData", "")
        GoTo ExitProc
        Resume Next
    End Function
    ''' <summary>
    ''' Inserts one xxCODE row with the four given values and a FileDate from goFC.GetDateString.
    ''' Returns True when Execute reports at least one affected row through iCnt.
    ''' </summary>
    Public Function xxCodeAddNew(ByVal psCodeType As String, ByVal psCode As String, ByVal psDscp As String, ByVal psRemark As String, Optional ByRef piRNo As Integer = 0) As Boolean
        On Error GoTo ErrorHandler
        Dim sMsg As String : sMsg = ""
        Dim psSQL As String
        Dim iCnt As Integer
        Dim sWhere As String : sWhere = ""
        xxCodeAddNew = False
        psSQL = "INSERT INTO xxCODE (CodeType, Code, Dscp, Remark, FileDate) "
        psSQL = psSQL & " VALUES ( " & QuotStr(psCodeType, False)
        psSQL = psSQL & " , " & QuotStr(psCode, False)
        psSQL = psSQL & " , " & QuotStr(psDscp, False)
        psSQL = psSQL & " , " & QuotStr(psRemark, False)
        psSQL = psSQL & " , " & goFC.GetDateString & ")"
        Call goFC.Execute(psSQL, iCnt)
        ' piRNo is read from GetNewRNo right after the insert, whatever iCnt reports.
        piRNo = goFC.GetNewRNo()
        If iCnt >= 1 Then
            xxCodeAddNew = True
        End If
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("xxCodeAddNew")
        GoTo ExitProc
        Resume Next
    End Function
    ''' <summary>
    ''' Reads the last three characters of NextInvNo as a number and takes it modulo 250. Returns
    ''' True with piCountLeft 0 when that value is a multiple of 250. Otherwise it returns False
    ''' with piCountLeft set to 250 minus the remainder.
    ''' </summary>
    Public Function CheckINVRollEnd(ByRef piCountLeft As Integer) As Boolean
        On Error GoTo ErrorHandler
        CheckINVRollEnd = False
        Dim iCount As Integer
        Dim sCountBegEnd As String
        '讀取目前機台的最後使用發票號碼
        sCountBegEnd = GetSetting("BK3", "IP", "NextInvNo")
        ' For "AB12345610", 610 Mod 250 is 110, so piCountLeft is 140. For "AB12345750" the
        ' remainder is 0 and the result is True.
        iCount = ValFS(RightFS(sCountBegEnd, 3))
        iCount = iCount Mod 250
        If iCount = 0 Then
            piCountLeft = 0
            CheckINVRollEnd = True
        Else
            piCountLeft = 250 - iCount
            CheckINVRollEnd = False
        End If
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("CheckINVRollEnd")
        GoTo ExitProc
        Resume Next
    End Function
    ''' <summary>
    ''' Opens the invoice printer port, sends a command, reads back up to three bytes and tests bit
    ''' 3 of the first byte. Returns True only when the port opens and, for the listed printer
    ''' types, a reply arrives with that bit clear. Non-COM ports, unlisted types, open or read
    ''' failures and a set bit all return False. Every one of these is logged except the non-COM
    ''' case.
    ''' </summary>
    Public Function CheckINVPrint(ByVal pvInvPrintType As String, ByVal pvInvPrintPort As String) As Boolean
        On Error GoTo ErrorHandler
        CheckINVPrint = False
        Dim hPort As IntPtr
        Dim sMsg As String
        ' Case is ignored, so "com1" is accepted. Ports with other names leave without a log
        ' entry.
        If UCase(Mid(pvInvPrintPort, 1, 3)) <> "COM" Then
            '判斷其他型別
            GoTo ExitProc
        End If
        sMsg = ""
        Select Case UCase(Mid(pvInvPrintPort, 1, 3))
            Case "COM", "LPT"
            Case Else
                sMsg = _T("只支援 COM/LPT 連接埠:", "") & pvInvPrintPort
                WriteLog("CheckInvPrint:" & sMsg)
                GoTo ExitProc
        End Select
        WriteLog("CheckInvPrint: " & pvInvPrintPort)
        ' When the port cannot be opened, the failure is logged and the function returns False.
        If Not PortOpen(pvInvPrintPort, hPort, 9600, 0, 1000, 8) Then
            sMsg = _T("無法開啟連接埠:", "") & pvInvPrintPort
            WriteLog("CheckInvPrint:" & sMsg)
        Else
            DoEvents()
            '有開
            Select Case pvInvPrintType
                Case "RP420", "DAYEH", "FE", "CF", "T70E2"
                    '送指令
                    Dim vCmd As String
                    vCmd = ""
                    PortPut(hPort, vCmd)
                    Pause(0.1)
                    '等候回應
                    Dim byReadA(3) As Byte
                    Dim iCntRead As Integer
                    ' The buffer has four elements, but only three bytes are requested.
                    If Not PortRead(hPort, byReadA, 3, iCntRead) Then
                        sMsg = _T("連接埠無法讀取:", "") & pvInvPrintPort
                        WriteLog("CheckInvPrint:" & sMsg)
                        GoTo ExitProc
                    Else
                        ' A successful read with zero bytes counts as no reply.
                        If iCntRead < 1 Then
                            sMsg = _T("連接埠無回應", "")
                            WriteLog("CheckInvPrint:" & sMsg)
                            GoTo ExitProc
                        End If
                        'ok
                        Dim iByte0 As Integer
                        Dim iStatus As Integer
                        iByte0 = byReadA(0)
                        ' GetBit puts bit 3 of the first byte into iStatus. A value of 1 is logged
                        ' with a hex dump of the reply and fails the check.
                        If Not GetBit(iByte0, 3, iStatus) Then
                            sMsg = _T("狀態有問題", "")
                            WriteLog("CheckInvPrint:" & sMsg)
                            GoTo ExitProc
                        Else
                            If iStatus = 1 Then
                                sMsg = _T("設備有問題:" & HexDumpA(byReadA, 10, " "), "")
                                WriteLog("CheckInvPrint:" & sMsg)
                                GoTo ExitProc
                            End If
                            Exit Select
                        End If
                    End If
                Case Else
                    '不支援
                    sMsg = _T("不支援此型別" & pvInvPrintType, "")
                    WriteLog("CheckInvPrint:" & sMsg)
                    GoTo ExitProc
            End Select
            CheckINVPrint = True
        End If
ExitProc:
        On Error Resume Next
        '關閉
        PortClose(hPort)
        Exit Function
ErrorHandler:
        ErrorSave("CheckINVPrint", "")
        GoTo ExitProc
        Resume Next
    End Function
    ''' <summary>
    ''' Always returns True, and nothing is checked.
    ''' </summary>
    Private Function CheckNextTermFile() As Boolean
        On Error GoTo ErrorHandler
        CheckNextTermFile = False
        CheckNextTermFile = True
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("CheckNextTermFile")
        GoTo ExitProc
        Resume Next
    End Function
    ''' <summary>
    ''' Returns True when getInvYearTerm can derive the invoice year and period for gOPDate. On
    ''' failure the date is written to the log and False is returned. The derived values are not
    ''' used further.
    ''' </summary>
    Public Function CheckChangeTerm() As Boolean
        On Error GoTo ErrorHandler
        Dim sYearTerm As String
        Dim sTermBegEnd As String
        Dim sMsg As String : sMsg = ""
        CheckChangeTerm = False
        sYearTerm = "" : sTermBegEnd = ""
        If Not getInvYearTerm(gOPDate, sYearTerm, sTermBegEnd) Then
            sMsg = "CheckChangeTerm/getinvYearTerm Error:" & gOPDate
            WriteLog(sMsg)
        Else
            CheckChangeTerm = True
        End If
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("CheckChangeTerm")
        GoTo ExitProc
        Resume Next
    End Function
End Module
