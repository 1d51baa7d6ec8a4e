' Manages the two-month invoice term and the number batch held as text files in an invoice folder,
' with their fields mirrored into the BK3/IP saved settings. getInvYearTerm maps a date to a year
' and a term string, and CheckINVTerm compares that term with the one stored in invNOBE.txt. When
' the terms differ and this POS has no open invoice rows, CheckINVTerm gets the next batch file
' and hands it to SetInvNoBE, which saves its fields and renames it to InvNoBE.txt. CheckInvE_Next
' fetches those batch files ahead of time by starting InvPost.exe, so that CheckINVTerm can move a
' waiting file instead of downloading one. CheckUnSendInv and CheckSendInvERR only count .txt
' files in a given folder and show a warning.
Partial Module bmBK3

    ''' <summary>
    ''' Returns True when the batch in invNOBE.txt already matches the current term, or after a term
    ''' switch succeeds; every failure path logs, shows a message and returns False.
    ''' </summary>
    Function CheckINVTerm(pvPath) As Boolean
        On Error GoTo Err_Proc
        Dim lrs As FitsRS
        Dim lsMsg As String = ""
        Dim lsNextInv As String
        Dim lsFilePath As String, lsFileData As String
        Dim lsApplyNumber As String, lsCurrYear As String, lsCurrTerm As String
        Dim InFile As IO.StreamReader, lsData() As String
        Dim lsLastFileName As String
        Dim lsInvNoBEFile As String, lsLine As String
        lsLine = ""
        CheckINVTerm = False 'default
        lsFileData = ""
        lsCurrYear = ""
        lsCurrTerm = ""
        ' Works out the term from the operating date; for example, month 7 or 8 gives "07-08".
        If getInvYearTerm(gOPDate, lsCurrYear, lsCurrTerm) = False Then
            lsMsg = "期別判斷錯誤:" & gOPDate
            WriteLog(lsMsg)
            frmMsg.ShowMsg(lsMsg, "", False)
            Exit Function
        End If
        pvPath = AddBackslash(pvPath, "\")
        lsFilePath = pvPath & "invNOBE.txt"
        lsApplyNumber = ""
        If FileExists(lsFilePath) = False Then
            lsMsg = _T("在備份路徑找不到本批發票設定資料,請重新取號", "") & lsFilePath
            WriteLog("CheckInvTerm:" & lsMsg)
            frmMsg.ShowMsg(lsMsg, "", False)
            Exit Function
        End If

        ' Only the first line is read, and its fifth comma field (index 4) is compared with the
        ' term string, so that line needs at least five fields.
        InFile = New IO.StreamReader(lsFilePath, System.Text.Encoding.Default)
        lsLine = InFile.ReadLine
        InFile.Close()
        lsLine = Trim(lsLine)
        If lsLine <> "" Then
            lsData = Split(lsLine, ",")
            lsApplyNumber = lsData(4)
        End If
        If lsApplyNumber = "" Then
            lsMsg = _T("沒電子發票設定檔資料錯誤(invNOBE.txt),無法開立發票", "")
            WriteLog("CheckInvTerm:" & lsMsg)
            frmMsg.ShowMsg(lsMsg, "", False)
            Exit Function
        ElseIf lsApplyNumber = lsCurrTerm Then
            CheckINVTerm = True : Exit Function
        End If
        ' Any invoice row for this POS with a null opdate blocks the switch, and the function
        ' returns False before any file is changed.
        goFC.SQL = "select * from invoice where opdate is null and posid = " & QuotStr(gPOSID, False)
        lrs = goFC.Execute("", 0)
        If lrs.EOF = False Then
            lsMsg = _T("尚有未結帳交易，不可以換期別", "")
            WriteLog("CheckInvTerm:" & lsMsg)
            frmMsg.ShowMsg(lsMsg, "", False)
            Exit Function
        End If
        ' Windows paths ignore case, so this is the file that CheckInvE_Next requests with GetTerm
        ' for the coming term.
        lsInvNoBEFile = pvPath & "\invNextTerm.txt"

        lsLastFileName = pvPath & "\" & "InvNoBENext.txt"
        ' A leftover InvNoBENext.txt is removed first, so the existence check after the download
        ' reflects the new run only.
        IO.File.Delete(lsLastFileName)
        DoEvents()
        ' With no prefetched next-term file, InvPost GetNext is run and waited on; when that file
        ' exists, it is simply renamed into place.
        If FileExists(lsInvNoBEFile) = False Then
            IO.File.Delete(lsLastFileName)
            DoEvents()
            lsFileData = "InvPost GetNext " & lsCurrYear & "," & lsCurrTerm
            ShellAndWait(lsFileData, 0, 15)
            If FileExists(lsLastFileName) = False Then
                lsMsg = _T("取下一批號碼錯誤, 檔案找不到:" & lsLastFileName, "")
                WriteLog("CheckInvTerm:" & lsMsg)
                frmMsg.ShowMsg(lsMsg, "", False)
                Exit Function
            End If
        Else
            IO.File.Move(lsInvNoBEFile, lsLastFileName)
        End If
        ' The saved LastInvNo is passed through so that SetInvNoBE writes it into InvLast.txt
        ' between the new batch's minimum and maximum.
        lsNextInv = GetSetting("BK3", "IP", "LastInvNo", "")
        If Not SetInvNoBE(pvPath, lsNextInv) Then
            lsMsg = _T("取下一批號碼錯誤, 檔案格式錯誤:" & lsLastFileName, "")
            WriteLog("CheckInvTerm:" & lsMsg)
            frmMsg.ShowMsg(lsMsg, "", False)
            Exit Function
        End If
        lsMsg = _T("發票換期成功:" & lsCurrTerm, "")
        WriteAPLog(
            App.EXEName, "CheckInvTerm", lsMsg, Nothing)
        WriteLog("CheckInvTerm:" & lsMsg)
        CheckINVTerm = True
Exit_Proc:
        On Error Resume Next
        Exit Function
Err_Proc:
        ' Any runtime error ends up here, and the return value keeps its default of False.
        ErrorProc("CheckINVTerm")
        GoTo Exit_Proc
        Resume Next
    End Function


    ''' <summary>
    ''' Returns False only when the folder setting is empty, the folder is absent, or the term can't
    ''' be worked out; otherwise it returns True even when a download fails, because failures only
    ''' show a message.
    ''' </summary>
    Public Function CheckInvE_Next()
        On Error GoTo Err_Proc
        Dim lsCmd As String
        Dim lsOut As String, liMonth As Integer
        Dim ldDateNow As Date, ldDateNext As Object, liDay As Integer
        Dim lsNextTerm As String, lsNextYear As String, i As Integer
        Dim lsNextFile As String
        Dim lsInvE_Dir As String, lsErrMsg As String
        Dim lsMaxInvNo As String
        lsErrMsg = ""
        CheckInvE_Next = False
        lsInvE_Dir = GetSetting("BK3", "IP", "InvE_Dir", "")
        lsMaxInvNo = GetSetting("BK3", "IP", "MaxInvNo", "")
        If lsInvE_Dir = "" Then
            Exit Function
        End If
        If DirExists(lsInvE_Dir) = False Then
            Exit Function
        End If
        lsNextYear = ""
        lsNextTerm = ""
        If getInvYearTerm(gOPDate, lsNextYear, lsNextTerm) = False Then
            lsErrMsg = _T("getInvYearTerm錯誤:", "") & gOPDate
            WriteLog(lsErrMsg)
            Exit Function
        End If

        lsNextFile = lsInvE_Dir & "\InvNoBENext.txt"
        ' When no next batch file is waiting, InvPost.exe GetNext is started without waiting for
        ' it, so the file is only checked again on a later call.
        If FileExists(lsNextFile) = False Then
            lsOut = "GetNext " & lsNextYear & "," & lsNextTerm
            StartProg("InvPost.exe", lsOut, 0)
            lsErrMsg = _T("下載下一批發票:", "") & lsOut

            WriteLog(lsErrMsg)
            WriteAPLog(
                App.EXEName, "CheckinvE_Next", lsErrMsg, Nothing)
        End If

        ldDateNow = CVDate(gOPDate)
        liMonth = Month(ldDateNow)
        ' Terms end on even months, so the next term can only be close in those months.
        If (liMonth Mod 2) = 0 Then
            ldDateNext = DateAdd(DateInterval.Month, 1, ldDateNow)
            ' DateSerial moves the date to day 1 of the following month, which is the first day of
            ' the next term.
            ldDateNext = DateSerial(Year(ldDateNext), Month(ldDateNext), 1)
            ' On day 28 of a 30-day month, the first of the next month is 3 days away, so liDay is
            ' 3 and the next term is fetched; day 27 gives 4 and is skipped.
            liDay = DateDiff(DateInterval.Day, ldDateNow, ldDateNext)
            If liDay <= 3 Then
                ' Recomputes the year and term for that first day, so a date in "11-12" rolls over
                ' to the next year's "01-02".
                If getInvYearTerm(ldDateNext, lsNextYear, lsNextTerm) = False Then
                    lsErrMsg = _T("getInvYearTerm錯誤,", "") & " Date:" & Format(ldDateNext, gCalendar)
                    WriteLog(lsErrMsg)
                    Exit Function
                End If
                lsNextFile = lsInvE_Dir & "\InvNextTerm.txt"
                If FileExists(lsNextFile) = False Then
                    lsErrMsg = _T("下載下期發票:", "") & lsNextYear & "," & lsNextTerm
                    WriteLog(lsErrMsg)
                    lsCmd = "GetTerm " & lsNextYear & "," & lsNextTerm
                    StartProg("InvPost.exe", lsCmd, 0)
                    lsErrMsg = _T("invPost ", "") & lsCmd
                    WriteLog(lsErrMsg)
                    pause(0.5)
                    ' Waits up to ten further pauses of 0.5 for the file to appear before giving
                    ' up.
                    For i = 1 To 10
                        If FileExists(lsNextFile) = False Then
                            pause(0.5)
                        Else
                            Exit For
                        End If
                    Next
                    ' This is only a warning; the function still returns True.
                    If FileExists(lsNextFile) = False Then
                        lsErrMsg = _T("沒有下載下個月的發票:", "") & lsNextYear & "," & lsNextTerm
                        lsErrMsg = lsErrMsg & vbCrLf & _T("請重新登入系統確認後, ", "")
                        lsErrMsg = lsErrMsg & vbCrLf & _T("聯絡會計檢查發票設定", "")
                        frmMsg.ShowMsg(lsErrMsg, "", False)
                    End If
                End If
            End If
        End If
        CheckInvE_Next = True
Exit_Proc:
        On Error Resume Next
        Exit Function
Err_Proc:
        ErrorProc("bmBK3_CheckInvE_Next")
        GoTo Exit_Proc
        Resume Next
    End Function

    ''' <summary>
    ''' Counts every .txt file in pvDir last written on an earlier calendar day and warns with that
    ''' count; returns False only when pvDir is empty or missing.
    ''' </summary>
    Public Function CheckUnSendInv(pvDir As String)
        On Error GoTo Err_Proc

        Dim liDay As Integer, i As Integer, lsFileName As String
        Dim ldFileDate As Date, lsErr As String
        CheckUnSendInv = False
        lsErr = ""
        If pvDir = "" Then Exit Function
        If DirExists(pvDir) = False Then Exit Function
        lsFileName = Dir(pvDir & "\*.txt")
        i = 0
        Do While lsFileName <> ""
            ldFileDate = IO.File.GetLastWriteTime(pvDir & "\" & lsFileName)
            ' DateDiff with "d" counts calendar-day boundaries, so a file written late the
            ' previous day counts as 1 even if it is less than 24 hours old, and any file written
            ' today counts as 0.
            liDay = DateDiff("d", ldFileDate, Now)
            If liDay > 0 Then i = i + 1
            lsFileName = Dir()
        Loop
        If i > 0 Then
            lsErr = _T("有", "") & i & _T("張發票超過1日未上傳", "")
            lsErr = lsErr & vbCrLf & _T("請檢查!", "")
            frmMsg.ShowMsg(lsErr, "", False)
        End If
        CheckUnSendInv = True
Exit_Proc:
        On Error Resume Next
        Exit Function
Err_Proc:
        ErrorProc("fdInvE_CheckUnSendInv")
        GoTo Exit_Proc
        Resume Next
    End Function
    ''' <summary>
    ''' Every .txt file in pvDir counts as one failed upload, whatever its age or content.
    ''' </summary>
    Public Function CheckSendInvERR(pvDir As String)
        On Error GoTo Err_Proc
        Dim i As Integer, lsErrMsg As String
        Dim lsFileName As String
        CheckSendInvERR = False
        If pvDir = "" Then Exit Function
        If DirExists(pvDir) = False Then Exit Function
        lsFileName = Dir(pvDir & "\*.txt")
        i = 0
        Do While lsFileName <> ""
            i = i + 1
            lsFileName = Dir()
        Loop
        lsErrMsg = ""
        If i > 0 Then

            lsErrMsg = _T("有", "") & i & _T("張發票上傳錯誤", "")
            lsErrMsg = lsErrMsg & vbCrLf & _T("請檢查", "") & pvDir & _T("資料夾!", "")
            frmMsg.ShowMsg(lsErrMsg, "", False)
        End If
        CheckSendInvERR = True
Exit_Proc:
        On Error Resume Next
        Exit Function
Err_Proc:
        ErrorProc("fdInvE_CheckSendInvERR")
        GoTo Exit_Proc
        Resume Next
    End Function


    ''' <summary>
    ''' CVDate parses the text first; if the text can't be parsed, an error is raised before either
    ''' ByRef output is set, and the function returns False.
    ''' </summary>
    Public Function getInvYearTerm(ByVal psInvDate As String, ByRef psYear As String, _
                                      ByRef psTerm As String) As Boolean
        On Error GoTo Err_Proc
        Dim ldInvDate As Date
        getInvYearTerm = False
        ldInvDate = CVDate(psInvDate)
        psYear = Year(ldInvDate)
        ' Each pair of months forms one term, and the six cases cover all twelve months, so psTerm
        ' is always set on success.
        Select Case Month(ldInvDate)
            Case 1, 2
                psTerm = "01-02"
            Case 3, 4
                psTerm = "03-04"
            Case 5, 6
                psTerm = "05-06"
            Case 7, 8
                psTerm = "07-08"
            Case 9, 10
                psTerm = "09-10"
            Case 11, 12
                psTerm = "11-12"
        End Select
        getInvYearTerm = True
Exit_Proc:
        On Error Resume Next
        Exit Function
Err_Proc:
        ErrorProc("getInvYearTerm")
        GoTo Exit_Proc
        Resume Next
    End Function
    ''' <summary>
    ''' Uses the same mapping as the string version but skips the parsing; CheckInvE_Next calls it
    ''' with a computed date.
    ''' </summary>
    Public Function getInvYearTerm(ByVal pdInvDate As Date, ByRef psYear As String, _
                                      ByRef psTerm As String) As Boolean
        On Error GoTo Err_Proc
        Dim ldInvDate As Date
        getInvYearTerm = False
        ldInvDate = pdInvDate
        psYear = Year(ldInvDate)
        Select Case Month(ldInvDate)
            Case 1, 2
                psTerm = "01-02"
            Case 3, 4
                psTerm = "03-04"
            Case 5, 6
                psTerm = "05-06"
            Case 7, 8
                psTerm = "07-08"
            Case 9, 10
                psTerm = "09-10"
            Case 11, 12
                psTerm = "11-12"
        End Select
        getInvYearTerm = True
Exit_Proc:
        On Error Resume Next
        Exit Function
Err_Proc:
        ErrorProc("getInvYearTerm")
        GoTo Exit_Proc
        Resume Next
    End Function

    ''' <summary>
    ''' Reads the first line of InvNoBENext.txt as minimum number, maximum number, apply number,
    ''' year and month; a missing or empty file, or fewer than five fields, returns False and
    ''' changes nothing.
    ''' </summary>
    Function SetInvNoBE(ByVal psInvE_Dir As String, ByVal psLastInvNo As String) As Boolean
        On Error GoTo Err_Proc
        Dim lsFileName As String, lsFileData As String, lsErrMsg As String
        Dim lsLine As String, lsToken() As String
        Dim lsMinInvNo As String, lsApplyNumber As String, lsMaxInvNo As String
        Dim lsInvYear As String, lsInvMonth As String
        Dim InFile As IO.StreamReader
        SetInvNoBE = False
        lsFileName = psInvE_Dir & "\InvNoBENext.txt"
        If FileExists(lsFileName) = False Then
            Exit Function
        End If
        InFile = New IO.StreamReader(lsFileName, System.Text.Encoding.Default)
        If InFile.EndOfStream Then
            InFile.Close()
            GoTo Exit_Proc
        End If
        lsFileData = InFile.ReadLine()
        InFile.Close()
        If lsFileData <> "" Then
            lsToken = Split(lsFileData, ",")
            If lsToken.Length >= 5 Then
                lsMinInvNo = lsToken(0) : lsMaxInvNo = lsToken(1)
                lsApplyNumber = lsToken(2)
                lsInvYear = lsToken(3) : lsInvMonth = lsToken(4)
                ' NextInvNo is reset to the minimum, so numbering starts again at the beginning of
                ' the new batch.
                SaveSetting("BK3", "IP", "InvNoBE_Next", lsFileData)
                SaveSetting("BK3", "IP", "MinInvNo", lsMinInvNo)
                SaveSetting("BK3", "IP", "MaxInvNo", lsMaxInvNo)
                SaveSetting("BK3", "IP", "NextInvNo", lsMinInvNo)
                SaveSetting("BK3", "IP", "InvYear", lsInvYear)
                SaveSetting("BK3", "IP", "InvMonth", lsInvMonth)
                SaveSetting("BK3", "IP", "ApplyNumber", lsApplyNumber)
                lsLine = psInvE_Dir & "\InvNoBE.txt"
                ' RenameFile raises an error if the target already exists, so the old InvNoBE.txt
                ' is deleted first.
                If FileExists(lsLine) Then  'Del invnoBE.txt
                    IO.File.Delete(lsLine)
                    DoEvents()
                End If
                My.Computer.FileSystem.RenameFile(lsFileName, "InvNoBE.txt")

                lsFileName = psInvE_Dir & "\InvLast.txt"
                If FileExists(lsFileName) Then
                    IO.File.Delete(lsFileName)
                End If
                ' InvLast.txt keeps the new minimum, the last number passed in by the caller, and
                ' the new maximum, separated by commas.
                lsLine = lsMinInvNo & "," & psLastInvNo & "," & lsMaxInvNo
                WriteText(lsLine, lsFileName, Nothing)
                lsErrMsg = "SetInvNoBE:" & _T("發票換批成功:" & lsLine, "")
                WriteLog(lsErrMsg)
                WriteAPLog(
                    App.EXEName, "SetInvNoBE", lsErrMsg, Nothing)
                SetInvNoBE = True
            End If
        End If
Exit_Proc:
        On Error Resume Next
        Exit Function
Err_Proc:
        ErrorProc("SetInvNoBE")
        GoTo Exit_Proc
        Resume Next
    End Function


End Module
