Imports C1.Win.C1FlexGrid
Imports System.Text
Imports System.IO
Imports VB = Microsoft.VisualBasic

Partial Module bmBK3
    Public Function LoadPOFile(ByVal pvDir As String, ByVal pvFileName As String, ByRef pvStoreID As String, ByRef pvOrderNo As String, Optional ByVal pbOverWrite As Boolean = False) As Boolean
        'Return True=Success
        On Error GoTo Err_Handler
        Dim lvReturn As Boolean
        Dim lFS As FitsRS, lsFileNameFull As String, lrSTMP1 As System.IO.StreamReader, lsFileName As String, lsErrMsg As String, lvArr
        LoadPOFile = False : lsFileNameFull = "" : lsFileName = "" : lsErrMsg = ""
        ' These early exits return False without logging and skip Err_Exit, since no reader is
        ' open yet.
        If pvDir = "" Then Exit Function
        If Not DirExists(pvDir) Then Exit Function
        If pvFileName = "" Then Exit Function
        lsFileNameFull = bmBase.AddBackslash(pvDir, "\") & pvFileName
        If Not FileExists(lsFileNameFull) Then Exit Function
        lsFileName = GetFileNameNoExt(pvFileName)
        ' After the first two characters are dropped, the name without its extension is split at
        ' the first underscore, so "1234_S01" gives order "1234" and store "S01". With no
        ' underscore, or one in first position, the whole remainder is the order number and the
        ' store is empty.
        lsFileName = VB.Mid(lsFileName, 3)
        Dim liPos = InStr(1, lsFileName, "_", CompareMethod.Text)
        Dim lvStoreID, lvOrderNo
        If liPos > 1 Then
            lvStoreID = VB.Mid(lsFileName, liPos + 1)
            lvOrderNo = VB.Mid(lsFileName, 1, liPos - 1)
        Else
            lvOrderNo = lsFileName : lvStoreID = ""
        End If
        pvOrderNo = lvOrderNo : pvStoreID = lvStoreID
        ' pvStoreID and pvOrderNo are already filled before this prefix test, so a caller gets
        ' them even when the function returns False here.
        If UCase(VB.Mid(pvFileName, 1, 2)) <> "PO" Then Exit Function
        vSQL = "Select * from PO_H "
        vSQL = vSQL & " Where OrderNO = " & QuotStr(lvOrderNo, False)
        lFS = goFC.Execute(vSQL, 0)
        Dim lbFound As Boolean = Not lFS.EOF
        lFS.Close()
        ' With pbOverWrite the existing order is removed, items before header. Without it the
        ' existing rows stay and the file's rows are still inserted.
        If lbFound Then
            If pbOverWrite = True Then
                vSQL = "Delete from PO_I "
                vSQL = vSQL & " Where OrderNO = " & QuotStr(lvOrderNo, False)
                goFC.Execute(vSQL, 0)
                vSQL = "Delete from PO_H "
                vSQL = vSQL & " Where OrderNO = " & QuotStr(lvOrderNo, False)
                goFC.Execute(vSQL, 0)
            End If
        End If
        ' Read in the system default code page, the same encoding DailyTXNbackup writes with.
        lrSTMP1 = New StreamReader(lsFileNameFull, System.Text.Encoding.Default)
        Dim lsFID As String = "", lvValue As String = ""
        Dim lsTmp As String, lsTableName As Object, lsTable As Object, liRec As Integer, lvCreate As Boolean
        Dim i As Object, lvLine As Object, liRNO As Object = -1
        lsTmp = "" : liRec = 0 : lvReturn = False : lsTableName = "" : lsTable = "" : lvLine = 0
        While lrSTMP1.EndOfStream = False
            lsTmp = lrSTMP1.ReadLine
            lvLine = lvLine + 1
            If LeftFS(lsTmp, 8) = "TABLECSV" Then
                ' Text from the tenth character on is the table name, so "TABLECSV_PO_H" names
                ' PO_H. A section named DELETE, in any case, ends the import with success and
                ' ignores the rest of the file.
                lsTableName = VB.Mid(lsTmp, 10)
                If UCase(lsTableName) = "DELETE" Then
                    LoadPOFile = True : GoTo Err_Exit
                End If
                lvCreate = goFC.TableExists(lsTableName)
                ' A table missing from the database stops the import. The message is logged at
                ' Err_Exit and the result stays False.
                If lvCreate = False Then
                    lsErrMsg = "Table" & _T("不存在", "") & ",TableName = " & lsTableName
                    GoTo Err_Exit
                Else
                    liRec = 0
                End If
                ' The line after a marker must be the column list. An RNO column there is
                ' remembered by position and left out of lsFID.
                lsTmp = lrSTMP1.ReadLine : lvLine = lvLine + 1
                If VB.Len(lsTmp) < 1 Then
                    lsErrMsg = _T("欄位定義行的格式錯誤", "") & ",TableName = " & lsTableName : GoTo Err_Exit
                End If
                liRNO = -1 : lsFID = ""
                lvArr = Split(lsTmp, ",")
                For i = 0 To UBound(lvArr)
                    Select Case UCase(lvArr(i))
                        Case "RNO" : liRNO = i
                        Case Else
                            If lsFID = "" Then
                                lsFID = lvArr(i)
                            Else
                                lsFID = lsFID & "," & lvArr(i)
                            End If
                    End Select
                Next
                ' The data rows, if any, are read by the loop, so a table with none is followed
                ' by the next table's marker line.
                Continue While
            End If

            ' Lines before the first marker are skipped.
            If lsTableName = "" Then Continue While 'Now , Nothing to do
            lvArr = Split(lsTmp, ",")
            Dim lValues As New List(Of Object)
            For i = 0 To UBound(lvArr)
                ' The RNO column is left out of the values as it is of the field list.
                If i = liRNO Then Continue For
                ' An empty field becomes NULL, and a field wrapped in # has its first and last
                ' characters dropped and the rest quoted through QuotStr.
                If VB.Len(lvArr(i)) < 1 Then
                    lvArr(i) = "NULL"
                End If
                If LeftFS(lvArr(i), 1) = "#" Then
                    lvArr(i) = QuotStr(VB.Mid(lvArr(i), 2, VB.Len(lvArr(i)) - 2), False)
                End If
                ' Length 21 fits a quoted 'yyyy/MM/dd HH:mm:ss' value, 19 characters plus two
                ' quotes. If it reads as a date, a midnight time is cut so only the date is
                ' stored.
                Select Case VB.Len(lvArr(i))
                    Case 12 'Date Format
                        If IsDate(UnQuot(lvArr(i))) Then
                        End If
                    Case 21
                        If IsDate(UnQuot(lvArr(i))) Then
                            If InStr(lvArr(i), " 00:00:00") > 1 Then
                                lvArr(i) = Replace(lvArr(i), " 00:00:00", "")
                            End If
                        End If
                End Select
                lValues.Add(ImportValue(lvArr(i)))
            Next
            liRec = liRec + 1
            ' Each data row is inserted at once with the current section's table and column list,
            ' so a row's field count must match its header's.
            InsertImportRow(lsTableName, lsFID, lValues)
            ' DoEvents lets the interface process messages between rows of a large file.
            DoEvents()
        End While
        lvReturn = True : LoadPOFile = True
        GoTo Err_Exit
' The last SQL text is logged, then control goes to Err_Exit with the result False. The Resume
' Next is never reached.
Err_Handler:
        ErrorProc("LoadPOFile:" & vSQL)
        Resume Err_Exit
        Resume Next
' Close also runs when the reader was never opened. The error from closing Nothing is ignored by
' Resume Next.
Err_Exit:
        On Error Resume Next
        If lsErrMsg <> "" Then WriteLog("LoadPOFile:" & lsErrMsg)
        lrSTMP1.Close()
    End Function
    ''' <summary>
    ''' Reads the same section format as LoadPOFile, but with no PO handling, no DELETE marker, no
    ''' table check at the marker and no RNO skipping. Every error goes to the handler. On success
    ''' piRecCount is the number of data rows inserted across all sections.
    ''' </summary>
    Public Function LoadBK3DDfile(ByVal psFileName As String, ByRef piRecCount As Integer) As Boolean
        On Error GoTo Err_Handler

        LoadBK3DDfile = False
        Dim lsErrMsg As String, lrSTMP1 As System.IO.StreamReader
        Dim lvArr As Object, i As Integer, liRec As Integer, liMNC As Integer : Dim lsTableName As String
        Dim lsFileName = GetFileName(psFileName) : Dim lsTmp As Object, lsFID As String
        Dim lsDate = Mid(lsFileName, 3, 8) : lsDate = DateAddSep(lsDate)
        Dim lsSlipNo = Mid(lsFileName, 12)
        Dim liPos = InStr(1, lsSlipNo, ".txt", CompareMethod.Text)
        If liPos > 1 Then
            lsSlipNo = Mid(lsSlipNo, 1, liPos - 1)
        End If
        lrSTMP1 = New StreamReader(psFileName, System.Text.Encoding.Default)
        lsTableName = "" : lsFID = ""
        Dim liLine As Integer = 0
        Dim liFileDateKey As Integer, liUpdDateKey As Integer
        While lrSTMP1.EndOfStream = False
            lsTmp = lrSTMP1.ReadLine : liLine = liLine + 1
            If LeftFS(lsTmp, 8) = "TABLECSV" Then
                lsTableName = VB.Mid(lsTmp, 10)
                liMNC = 0
                ' The positions of FileDate and UpdDate are kept for the time rule applied to each
                ' row.
                liFileDateKey = -1 : liUpdDateKey = -1
                ' For M_SLIP and MATORDER the first column is skipped in the header and in each
                ' row. In DailyTXNbackup that column is the StoreID constant, so the exported
                ' store is not imported for these tables.
                Select Case lsTableName
                    Case "M_SLIP", "MATORDER"
                        liMNC = 1
                End Select
                lsTmp = lrSTMP1.ReadLine : liLine = liLine + 1
                ' An empty column line ends the whole read, and the function still returns True
                ' with the rows counted so far.
                If VB.Len(lsTmp) < 1 Then
                    Exit While
                End If
                lvArr = Split(lsTmp, ",")
                For i = liMNC To UBound(lvArr)
                    If i = liMNC Then
                        lsFID = lvArr(liMNC)
                    Else
                        lsFID = lsFID & "," & lvArr(i)
                    End If
                    Select Case UCase(lvArr(i))
                        Case "FILEDATE" : liFileDateKey = i
                        Case "UPDDATE" : liUpdDateKey = i
                    End Select
                Next
                ' The data rows, if any, are read by the loop, so a table with none is followed
                ' by the next table's marker line.
                Continue While
            End If
            lvArr = Split(lsTmp, ",")
            Dim lValues As New List(Of Object)
            For i = liMNC To UBound(lvArr)
                If VB.Len(lvArr(i)) < 1 Then
                    lvArr(i) = "NULL"
                End If
                If LeftFS(lvArr(i), 1) = "#" Then
                    lvArr(i) = QuotStr(VB.Mid(lvArr(i), 2, VB.Len(lvArr(i)) - 2), False)
                End If
                Select Case VB.Len(lvArr(i))
                    Case 12 'Date Format
                        If IsDate(UnQuot(lvArr(i))) Then

                        End If
                    ' Dates other than FileDate and UpdDate lose a midnight or noon time, so
                    ' 'yyyy/MM/dd 12:00:00' becomes 'yyyy/MM/dd'. The two timestamp columns keep
                    ' their time.
                    Case 21
                        If IsDate(UnQuot(lvArr(i))) Then
                            Select Case i
                                Case liFileDateKey, liUpdDateKey
                                Case Else
                                    lvArr(i) = Replace(lvArr(i), " 00:00:00", "")
                                    lvArr(i) = Replace(lvArr(i), " 12:00:00", "")
                            End Select
                        End If
                End Select
                lValues.Add(ImportValue(lvArr(i)))
            Next
            liRec = liRec + 1
            InsertImportRow(lsTableName, lsFID, lValues)
        End While
        ' piRecCount is set only here, so on error the caller's value is left unchanged.
        piRecCount = liRec
        LoadBK3DDfile = True
Err_Exit:
        On Error Resume Next
        lrSTMP1.Close()
        Exit Function
Err_Handler:
        ' liLine counts every physical line, markers and headers included, so it points to the
        ' failing line in the file.
        lsErrMsg = "LoadDDfile_" & lsFileName & "_ERR> Line: " & liLine & ", Rec: " & liRec
        ErrorProc(lsErrMsg)
        Resume Err_Exit
        Resume Next
    End Function
    ''' <summary>
    ''' Returns True with the name from the first SHIFT row for the ID. A missing row returns False
    ''' and leaves pvShiftName unchanged. Concatenating "" turns a NULL name into an empty string.
    ''' </summary>
    Public Function getShiftName(ByVal pvShiftID As String, ByRef pvShiftName As String) As Boolean
        On Error GoTo Err_Handler
        getShiftName = False
        vSQL = "Select * " : vSQL = vSQL & " from SHIFT "
        vSQL = vSQL & " WHERE ShiftID = " & QuotStr(pvShiftID, False)
        Dim lRS As FitsRS = goFC.Execute(vSQL, 0)
        If lRS.EOF Then
            GoTo Err_Exit
        Else
            pvShiftName = lRS("ShiftName") & ""
        End If
        getShiftName = True
        GoTo Err_Exit
Err_Handler:
        ErrorProc("getShiftName")
        Resume Err_Exit
        Resume Next
Err_Exit:
        ' lRS is Nothing when the query itself failed, so Close is skipped.
        If Not lRS Is Nothing Then lRS.Close()
    End Function

    ''' <summary>A value of an import file as a parameter: empty or NULL is NULL, 'text' is the text.</summary>
    Private Function ImportValue(ByVal psValue As String) As Object
        ' "NULL" is matched in any case, so the "NULL" put in for empty fields becomes DBNull.
        ' Other text goes through UnQuot.
        If psValue = "" OrElse UCase(psValue) = "NULL" Then Return DBNull.Value
        Return UnQuot(psValue)
    End Function

    ''' <summary>
    ''' Inserts a row of an import file into the table psTable, an existing one, with the column
    ''' names psFields (comma separated); the values go in as parameters.
    ''' </summary>
    Private Sub InsertImportRow(ByVal psTable As String, ByVal psFields As String, ByVal pValues As List(Of Object))
        ' The table and column names are built into the SQL text, so they are checked first. The
        ' table must exist and the list must be words separated by commas. A failure raises an
        ' error, which the callers' handlers turn into a False result.
        If Not goFC.TableExists(psTable) OrElse Not RegularExpressions.Regex.IsMatch(psFields, "^\s*\w+\s*(,\s*\w+\s*)*$") Then
            Err.Raise(vbObjectError + 1, , "TableName = " & psTable & ", " & psFields)
        End If
        vSQL = "INSERT INTO " & psTable & " ( " & psFields & " ) Values ( "
        ' Placeholders are numbered by position, so three values give "@p0,@p1,@p2", matched in
        ' order to the column list.
        vSQL = vSQL & String.Join(",", Enumerable.Range(0, pValues.Count).Select(Function(i) "@p" & i)) & " ) "
        goFC.ExecuteParams(vSQL, pValues.ToArray())
    End Sub
End Module
