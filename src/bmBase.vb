''' <summary>
''' The program's base functions and globals: captions, number and date text, files, log and error
''' files, the ini, the right check, processes, sockets and ports.
''' </summary>
Public Module bmBase
    Public gAmtFmt As String = "#,##0"
    Public gCalendar As String = "yyyy/MM/dd"
    Public gDateSep As String = "/"
    Public LLID As String = ""
    Public gWorkDir As String = ""
    Public gLOGFile As String = ""
    Public gERRFile As String = ""
    Public gUserID As String = ""
    Public gGrpID As String = ""
    Public gAPID As String = ""
    Public gCustName As String = ""
    Public gIDMENUTitle As String = ""

    Private ReadOnly mCaptions As New Dictionary(Of String, String)
    Private ReadOnly mPorts As New Dictionary(Of IntPtr, Object)
    Private mLastHandle As Integer

#Region "Captions"
    ''' <summary>The caption of a text in the loaded caption list, else the text itself.</summary>
    Public Function _T(ByVal psText As String, Optional ByVal psP1 As String = "", Optional ByVal psP2 As String = "", Optional ByVal psP3 As String = "") As String
        Dim lsCaption As String = ""
        If mCaptions.TryGetValue(psText, lsCaption) Then Return lsCaption
        Return psText
    End Function

    ''' <summary>Loads the captions of LLID from Caption.txt (lines "text=caption") beside the program.</summary>
    Public Function InitMsgDB() As Boolean
        mCaptions.Clear()
        Dim lsFile As String = App.Path & "\Caption" & LLID & ".txt"
        If Not FileExists(lsFile) Then lsFile = App.Path & "\Caption.txt"
        If Not FileExists(lsFile) Then Return True
        For Each lsLine In IO.File.ReadAllLines(lsFile)
            Dim liPos As Integer = InStr(lsLine, "=")
            If liPos > 1 Then mCaptions(Left(lsLine, liPos - 1)) = Mid(lsLine, liPos + 1)
        Next
        Return True
    End Function

    ''' <summary>Puts the captions on the form's title and on every control's text.</summary>
    Public Sub initCaption(ByVal poForm As Control, ByVal pbFlag As Boolean)
        If TypeOf poForm Is Form Then poForm.Text = _T(poForm.Text)
        For Each loCtl As Control In poForm.Controls
            If Not TypeOf loCtl Is TextBoxBase Then loCtl.Text = _T(loCtl.Text)
            If loCtl.HasChildren Then initCaption(loCtl, pbFlag)
        Next
    End Sub
#End Region

#Region "Text, numbers and dates"
    ''' <summary>The number in a text ("1,234.5"); empty or not a number gives 0.</summary>
    Public Function ValFS(ByVal pvValue As Object) As Decimal
        If pvValue Is Nothing OrElse IsDBNull(pvValue) Then Return 0
        If TypeOf pvValue Is Boolean Then Return If(CBool(pvValue), -1, 0)
        Return CDec(Val(Replace(CStr(pvValue), ",", "")))
    End Function

    ''' <summary>
    ''' Format that also takes date text, with the date letters of the old Format: Y, D and m (month
    ''' unless next to hours or ':') in any case.
    ''' </summary>
    Public Function FormatFS(ByVal pvValue As Object, Optional ByVal psFmt As String = "") As String
        If pvValue Is Nothing OrElse IsDBNull(pvValue) Then Return ""
        If TypeOf pvValue Is String AndAlso Not IsNumeric(pvValue) AndAlso IsDate(pvValue) Then pvValue = CVDate(pvValue)
        If TypeOf pvValue Is Date Then
            Dim lsFmt As String = psFmt.Replace("Y", "y").Replace("D", "d")
            lsFmt = Text.RegularExpressions.Regex.Replace(lsFmt, "(?<![hH]\W?)(?<!:)m+(?!\W?s)(?!:)", Function(m) m.Value.ToUpper())
            If lsFmt.Length = 1 Then lsFmt = "%" & lsFmt
            Return CDate(pvValue).ToString(lsFmt)
        End If
        If TypeOf pvValue Is String AndAlso IsNumeric(pvValue) Then pvValue = CDec(pvValue)
        Return Format(pvValue, psFmt)
    End Function

    ''' <summary>Display width of a character: 2 for wide (non-ASCII) characters.</summary>
    Private Function CharWidth(ByVal pc As Char) As Integer
        Return If(AscW(pc) > 255, 2, 1)
    End Function

    ''' <summary>The first piLen characters of a text ("交易餘額350" gives "交易餘額" for 4).</summary>
    Public Function LeftFS(ByVal psText As String, ByVal piLen As Integer) As String
        Return Left(psText & "", piLen)
    End Function

    ''' <summary>The last piLen characters of a text.</summary>
    Public Function RightFS(ByVal psText As String, ByVal piLen As Integer) As String
        Return Right(psText & "", piLen)
    End Function

    ''' <summary>The text cut or padded with spaces to exactly piWidth display columns.</summary>
    Public Function FixLenLeft(ByVal psText As String, ByVal piWidth As Integer) As String
        Dim lsText As String = ""
        Dim liWidth As Integer = 0
        For Each lc In psText & ""
            If liWidth + CharWidth(lc) > piWidth Then Exit For
            liWidth += CharWidth(lc)
            lsText &= lc
        Next
        Return lsText & Space(piWidth - liWidth)
    End Function

    ''' <summary>The SQL literal of a text; pbTrim also trims it.</summary>
    Public Function QuotStr(ByVal psText As Object, Optional ByVal pbTrim As Boolean = True) As String
        Dim lsText As String = psText & ""
        If pbTrim Then lsText = Trim(lsText)
        Return "'" & Replace(lsText, "'", "''") & "'"
    End Function

    ''' <summary>A quoted literal ('x' or "x") back to its text.</summary>
    Public Function UnQuot(ByVal psText As String) As String
        Dim lsText As String = Trim(psText & "")
        If lsText.Length >= 2 AndAlso (lsText.StartsWith("'") AndAlso lsText.EndsWith("'") OrElse lsText.StartsWith("""") AndAlso lsText.EndsWith("""")) Then
            Dim lsQ As String = Left(lsText, 1)
            lsText = Replace(Mid(lsText, 2, lsText.Length - 2), lsQ & lsQ, lsQ)
        End If
        Return lsText
    End Function

    ''' <summary>A date from a Date, date text, or yyyyMMdd digits.</summary>
    Public Function CVDate(ByVal pvDate As Object) As Date
        If TypeOf pvDate Is Date Then Return CDate(pvDate)
        Dim lsDate As String = Trim(pvDate & "")
        If lsDate Like "########" Then lsDate = DateAddSep(lsDate)
        Return CDate(lsDate)
    End Function

    Public Function IsDate(ByVal pvDate As Object) As Boolean
        Dim lsDate As String = Trim(pvDate & "")
        Return Information.IsDate(pvDate) OrElse (lsDate Like "########" AndAlso Information.IsDate(DateAddSep(lsDate)))
    End Function

    ''' <summary>A date as text in psFmt, or gCalendar when empty.</summary>
    Public Function DateDisp(ByVal pvDate As Object, Optional ByVal psFmt As String = "") As String
        Return FormatFS(CVDate(pvDate), If(psFmt = "", gCalendar, psFmt))
    End Function

    ''' <summary>yyyyMMdd to yyyy/MM/dd with gDateSep.</summary>
    Public Function DateAddSep(ByVal psDate As String) As String
        Return Mid(psDate, 1, 4) & gDateSep & Mid(psDate, 5, 2) & gDateSep & Mid(psDate, 7, 2)
    End Function

    ''' <summary>The weekday of a date as the reports print it: 日 一 二 三 四 五 六.</summary>
    Public Function CWeekDay(ByVal pvDate As Object) As String
        Return Mid("日一二三四五六", Weekday(CVDate(pvDate)), 1)
    End Function

    ''' <summary>Bit piBit of piByte, in piStatus (0 or 1).</summary>
    Public Function GetBit(ByVal piByte As Integer, ByVal piBit As Integer, ByRef piStatus As Integer) As Boolean
        If piBit < 0 Or piBit > 7 Then Return False
        piStatus = (piByte >> piBit) And 1
        Return True
    End Function

    ''' <summary>The first piCount bytes in hex, joined by psSep.</summary>
    Public Function HexDumpA(ByVal pBytes() As Byte, ByVal piCount As Integer, Optional ByVal psSep As String = " ") As String
        Dim lsHex As New List(Of String)
        For i = 0 To Math.Min(piCount, pBytes.Length) - 1
            lsHex.Add(pBytes(i).ToString("X2"))
        Next
        Return String.Join(psSep, lsHex)
    End Function
#End Region

#Region "Files, log and errors"
    Public Function FileExists(ByVal psFile As String) As Boolean
        Return psFile <> "" AndAlso IO.File.Exists(psFile)
    End Function

    Public Function DirExists(ByVal psDir As String) As Boolean
        Return psDir & "" <> "" AndAlso IO.Directory.Exists(psDir)
    End Function

    Public Function AddBackslash(ByVal psDir As String, Optional ByVal psSep As String = "\") As String
        If Right(psDir, 1) = psSep Then Return psDir
        Return psDir & psSep
    End Function

    Public Function MakeDirPath(ByVal psDir As String) As Boolean
        Try
            IO.Directory.CreateDirectory(psDir)
            Return True
        Catch ex As Exception
            ErrorSave("MakeDirPath", psDir & ":" & ex.Message)
            Return False
        End Try
    End Function

    Public Function GetFileName(ByVal psPath As String) As String
        Return Mid(psPath, Math.Max(InStrRev(psPath, "\"), InStrRev(psPath, "/")) + 1)
    End Function

    Public Function GetFileNameNoExt(ByVal psPath As String) As String
        Dim lsName As String = GetFileName(psPath)
        If InStrRev(lsName, ".") > 0 Then lsName = Left(lsName, InStrRev(lsName, ".") - 1)
        Return lsName
    End Function

    ''' <summary>Opens a text file for the user in the system's viewer.</summary>
    Public Sub OpenTxtFile(ByVal psFile As String)
        StartDoc(psFile, 1)
    End Sub

    ''' <summary>Appends a line to a text file (in pEncoding, else the system's code page).</summary>
    Public Sub WriteText(ByVal psText As String, ByVal psFile As String, Optional ByVal pEncoding As Text.Encoding = Nothing)
        IO.File.AppendAllText(psFile, psText & vbCrLf, If(pEncoding, Text.Encoding.Default))
    End Sub

    Public Sub WriteLog(ByVal psMsg As String)
        On Error Resume Next
        If gLOGFile = "" Then Exit Sub
        WriteText(Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & psMsg, gLOGFile)
    End Sub

    ''' <summary>Writes an action to the database's log (xxAPLOG) and to the log file.</summary>
    Public Sub WriteAPLog(ByVal psAPID As String, ByVal psAction As String, ByVal psRemark As String, Optional ByVal pCnt As FitsConnection = Nothing)
        On Error Resume Next
        WriteLog(psAPID & ":" & psAction & ":" & psRemark)
        If pCnt Is Nothing Then pCnt = FitsDB.goFC
        pCnt.WriteAPLog(psAPID, psAction, psRemark)
    End Sub

    ''' <summary>Writes the current error (Err) of a procedure to the error file.</summary>
    Public Sub ErrorSave(ByVal psProc As String, Optional ByVal psMsg As String = "")
        Dim lsErr As String = Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & App.EXEName & " " & psProc & " Err " & Err.Number & ": " & Err.Description & " " & psMsg
        On Error Resume Next
        If gERRFile <> "" Then WriteText(lsErr, gERRFile)
        WriteLog(lsErr)
    End Sub

    ''' <summary>Saves the current error and tells the user.</summary>
    Public Sub ErrorProc(ByVal psProc As String)
        Dim lsMsg As String = psProc & ": " & Err.Description
        ErrorSave(psProc, "")
        MsgBox(lsMsg, MsgBoxStyle.Critical, App.EXEName)
    End Sub

    ''' <summary>Shows a message in a label; piFlag 1 shows it as an alert.</summary>
    Public Sub DisplblMsg(ByVal poLabel As Label, ByVal psMsg As String, ByVal piFlag As Integer)
        poLabel.Text = psMsg
        poLabel.ForeColor = If(piFlag = 0, SystemColors.ControlText, Color.Red)
    End Sub

    ''' <summary>Places a form at the bottom right of the screen.</summary>
    Public Sub RBottomForm(ByVal poForm As Form)
        Dim lArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        poForm.StartPosition = FormStartPosition.Manual
        poForm.Location = New Point(lArea.Right - poForm.Width, lArea.Bottom - poForm.Height)
    End Sub

    ''' <summary>A copy of an HTML file in UTF-8, with its charset after the &lt;HEAD&gt; line.</summary>
    Public Function ConvUTF8Html(ByVal psSrcFile As String, ByVal psUTF8File As String) As Boolean
        If Not FileExists(psSrcFile) Then Return False
        Dim lsLines As New List(Of String)
        For Each lsLine In IO.File.ReadAllLines(psSrcFile, Text.Encoding.Default)
            lsLines.Add(lsLine)
            If lsLine = "<HEAD>" Then lsLines.Add("<meta charset=""utf-8"">")
        Next
        IO.File.WriteAllLines(psUTF8File, lsLines, Text.Encoding.UTF8)
        Return True
    End Function
#End Region

#Region "Start: ini, rights, codes"
    ''' <summary>
    ''' Reads App.Path\..\DAT\ini: the connection string ([DB] CntStr, a relative Data Source is in the
    ''' DAT folder), the formats and names ([SYS]), and the user from the launcher's settings SYS/ID.
    ''' </summary>
    Public Sub InitGlobal(ByVal psIniName As String, ByVal psSection As String)
        Dim lsDat As String = App.Path & "\..\DAT"
        If gWorkDir = "" Then gWorkDir = App.Path
        gLOGFile = gWorkDir & "\" & App.EXEName & ".log"
        gERRFile = gWorkDir & "\" & App.EXEName & ".err"
        Dim lIni As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim lsSection As String = ""
        For Each lsLine In IO.File.ReadAllLines(lsDat & "\" & psIniName, Text.Encoding.Default)
            lsLine = Trim(lsLine)
            If lsLine.StartsWith("[") Then
                lsSection = Mid(lsLine, 2, InStr(lsLine, "]") - 2)
            ElseIf InStr(lsLine, "=") > 1 AndAlso Not lsLine.StartsWith(";") Then
                lIni(lsSection & "/" & Trim(Left(lsLine, InStr(lsLine, "=") - 1))) = Trim(Mid(lsLine, InStr(lsLine, "=") + 1))
            End If
        Next
        Dim Ini = Function(psKey As String, psDefault As String) If(lIni.ContainsKey(psKey), lIni(psKey), psDefault)
        bmADODB.gCntStr = Ini("DB/CntStr", "")
        Dim lsDB As String = Text.RegularExpressions.Regex.Match(bmADODB.gCntStr, "Data Source=([^;]*)", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
        If lsDB <> "" AndAlso Not lsDB.StartsWith("/") AndAlso Not lsDB.Contains(":") Then
            bmADODB.gCntStr = Replace(bmADODB.gCntStr, "Data Source=" & lsDB, "Data Source=" & lsDat & "\" & lsDB, , , CompareMethod.Text)
        End If
        bmADODB.gDBPwd = Ini("DB/DBPwd", "")
        LLID = Ini("SYS/LLID", "")
        gAmtFmt = Ini("SYS/AmtFmt", gAmtFmt)
        gCalendar = Ini("SYS/Calendar", gCalendar)
        gDateSep = Ini("SYS/DateSep", gDateSep)
        gCustName = Ini("SYS/CustName", "")
        bmADODB.gIDMENUCNTSTR = GetSetting("SYS", "ID", "IDMENUCNTSTR", bmADODB.gCntStr)
        gAPID = GetSetting("SYS", "ID", "APID", Ini("SYS/APID", "BK"))
        gGrpID = GetSetting("SYS", "ID", "GrpID", "")
        gUserID = GetSetting("SYS", "ID", "UserID", "")
    End Sub

    ''' <summary>
    ''' The run right of a program: the user's group (gGrpID) must hold ProgID with RFlag 'Y' in
    ''' ID_RIGHT of the ID menu database. psMsg tells why not.
    ''' </summary>
    Public Function SetRight(ByVal psProgID As String, ByRef psMsg As String, ByVal pCnt As FitsConnection) As Boolean
        Try
            If pCnt Is Nothing Then
                Dim lCnt As New ADODB.Connection
                If Not bmADODB.ConnectADO(bmADODB.gIDMENUCNTSTR, lCnt, 10) Then
                    psMsg = _T("無法連接資料庫", "")
                    Return False
                End If
                pCnt = New FitsConnection(lCnt, bmADODB.gIDMENUCNTSTR)
            End If
            Dim lrs As FitsRS = pCnt.Execute("SELECT RFlag FROM ID_RIGHT WHERE GrpID = " & QuotStr(gGrpID, False) &
                                             " AND APID = " & QuotStr(gAPID, False) & " AND ProgID = " & QuotStr(psProgID, False))
            If lrs.EOF OrElse UCase(lrs("RFlag")) <> "Y" Then
                psMsg = _T("沒有執行權限", "") & " " & gGrpID & "/" & psProgID
                Return False
            End If
            Return True
        Catch ex As Exception
            psMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>The description of a code in xxCODE.</summary>
    Public Function GetCodeDscp(ByVal psCodeType As String, ByVal psCode As String, ByRef psDscp As String) As Boolean
        Dim lrs As FitsRS = FitsDB.goFC.Execute("SELECT Dscp FROM xxCODE WHERE CodeType = " & QuotStr(psCodeType, False) & " AND Code = " & QuotStr(psCode, False))
        If lrs.EOF Then Return False
        psDscp = lrs("Dscp")
        Return True
    End Function
#End Region

#Region "Processes"
    Public Sub DoEvents()
        Application.DoEvents()
    End Sub

    ''' <summary>Waits pdSeconds while the windows keep working.</summary>
    Public Sub Pause(ByVal pdSeconds As Double)
        Dim ldEnd As Date = Now.AddSeconds(pdSeconds)
        Do While Now < ldEnd
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Public Sub StartProg(ByVal psExe As String, ByVal psArgs As String, ByVal piStyle As Integer)
        Process.Start(psExe, psArgs)
    End Sub

    ''' <summary>Opens a document or program through the system's shell.</summary>
    Public Sub StartDoc(ByVal psFile As String, ByVal piStyle As Integer)
        ' Mono on Unix hands no document to the desktop: xdg-open opens it there.
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start(New ProcessStartInfo("xdg-open", """" & psFile.Replace("\", "/") & """") With {.UseShellExecute = False})
        Else
            Process.Start(New ProcessStartInfo(psFile) With {.UseShellExecute = True})
        End If
    End Sub

    ''' <summary>Runs a command line and waits for it, piTimeout seconds at most.</summary>
    Public Function ShellAndWait(ByVal psCmd As String, ByVal piStyle As Integer, ByVal piTimeout As Integer) As Boolean
        Dim lsArgs() As String = Split(Trim(psCmd), " ", 2)
        Using lp As Process = Process.Start(lsArgs(0), If(lsArgs.Length > 1, lsArgs(1), ""))
            Return lp.WaitForExit(piTimeout * 1000)
        End Using
    End Function
#End Region

#Region "Sockets and ports"
    Public Function SockConnect(ByVal poTcp As Net.Sockets.TcpClient, ByVal psHost As String, ByVal psPort As String, ByRef psErrMsg As String, ByVal piTimeout As Integer) As Boolean
        Try
            If Not poTcp.ConnectAsync(psHost, CInt(psPort)).Wait(piTimeout * 1000) Then
                psErrMsg = "Timeout"
                Return False
            End If
            Return True
        Catch ex As Exception
            psErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Sends a text and reads the answer into psRecv (all that comes when psReadAll is "Y").</summary>
    Public Function SockSendRecv(ByVal poStream As Net.Sockets.NetworkStream, ByVal psSend As String, ByRef psRecv As String, ByVal psReadAll As String, ByVal piTimeout As Integer) As Boolean
        Try
            Dim lEnc As Text.Encoding = Text.Encoding.Default
            Dim lBytes() As Byte = lEnc.GetBytes(psSend)
            poStream.Write(lBytes, 0, lBytes.Length)
            poStream.ReadTimeout = piTimeout * 1000
            Dim lBuf(8191) As Byte, liRead As Integer
            psRecv = ""
            Do
                liRead = poStream.Read(lBuf, 0, lBuf.Length)
                psRecv &= lEnc.GetString(lBuf, 0, liRead)
            Loop While liRead > 0 AndAlso UCase(psReadAll) = "Y" AndAlso poStream.DataAvailable
            Return psRecv <> ""
        Catch ex As Exception
            psRecv = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Opens a serial port (COMn) and gives its handle.</summary>
    Public Function PortOpen(ByVal psPort As String, ByRef phPort As IntPtr, ByVal piBaud As Integer, ByVal piParity As Integer, ByVal piTimeout As Integer, ByVal piDataBits As Integer) As Boolean
        Try
            Dim lPort As New IO.Ports.SerialPort(psPort, piBaud, CType(piParity, IO.Ports.Parity), piDataBits) With {.ReadTimeout = piTimeout, .WriteTimeout = piTimeout}
            lPort.Open()
            mLastHandle += 1
            phPort = New IntPtr(mLastHandle)
            mPorts(phPort) = lPort
            Return True
        Catch ex As Exception
            ErrorSave("PortOpen", psPort & ":" & ex.Message)
            Return False
        End Try
    End Function

    Public Sub PortPut(ByVal phPort As IntPtr, ByVal psData As String)
        Dim lBytes() As Byte = Text.Encoding.Default.GetBytes(psData)
        CType(mPorts(phPort), IO.Ports.SerialPort).Write(lBytes, 0, lBytes.Length)
    End Sub

    Public Function PortRead(ByVal phPort As IntPtr, ByRef pBytes() As Byte, ByVal piCount As Integer, ByRef piRead As Integer) As Boolean
        Try
            piRead = CType(mPorts(phPort), IO.Ports.SerialPort).Read(pBytes, 0, piCount)
        Catch ex As TimeoutException
            piRead = 0
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Sub PortClose(ByVal phPort As IntPtr)
        If Not mPorts.ContainsKey(phPort) Then Exit Sub
        CType(mPorts(phPort), IDisposable).Dispose()
        mPorts.Remove(phPort)
    End Sub

    ''' <summary>Opens a raw (ESC/P) print job to a printer; the text goes out at EscP_Close.</summary>
    Public Function EscP_Open(ByVal psPrinter As String, ByRef phPort As IntPtr) As Boolean
        If psPrinter & "" = "" Then Return False
        mLastHandle += 1
        phPort = New IntPtr(mLastHandle)
        mPorts(phPort) = New KeyValuePair(Of String, Text.StringBuilder)(psPrinter, New Text.StringBuilder)
        Return True
    End Function

    Public Sub EscP_Text(ByVal phPort As IntPtr, ByVal psText As String)
        CType(mPorts(phPort), KeyValuePair(Of String, Text.StringBuilder)).Value.Append(psText)
    End Sub

    ''' <summary>Sends the job's bytes unchanged to the printer through the system's print spooler (lp -o raw).</summary>
    Public Sub EscP_Close(ByVal phPort As IntPtr)
        Dim lJob = CType(mPorts(phPort), KeyValuePair(Of String, Text.StringBuilder))
        mPorts.Remove(phPort)
        Using lp As Process = Process.Start(New ProcessStartInfo("lp", "-d """ & lJob.Key & """ -o raw") With {.UseShellExecute = False, .RedirectStandardInput = True})
            Dim lBytes() As Byte = Text.Encoding.Default.GetBytes(lJob.Value.ToString())
            lp.StandardInput.BaseStream.Write(lBytes, 0, lBytes.Length)
            lp.StandardInput.Close()
            lp.WaitForExit()
        End Using
    End Sub
#End Region
End Module
