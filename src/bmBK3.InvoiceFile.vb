Option Strict Off
Option Explicit On

Imports C1.Win.C1FlexGrid
Imports System.IO
Imports ADODB
Partial Module bmBK3
    ''' <summary>
    ''' Imports a comma-separated file into InvE. The first line supplies the column list, and each
    ''' later line becomes one row through InsertImportRow. piRecCount gets the number of rows
    ''' inserted, and any raised error returns False.
    ''' </summary>
    Function LoadBK3InvEFile(ByVal psFileName As String, ByRef piRecCount As Integer) As Boolean
        Dim lsMsg, lsStr As String
        Dim loStrm As StreamReader
        Dim laryStr As Object
        Dim liIndex As Integer, liRecCount As Integer
        Dim liCol As Integer
        On Error GoTo LoadInvEfile_ERR
        LoadBK3InvEFile = True
        Dim lsFNameX As String = GetFileName(psFileName)
        ' For "ABCD20130206_S01.txt", characters 5 to 12 give "20130206". The text from character
        ' 14, cut before ".txt" in either case, gives "S01".
        Dim lsTranDate As String = Mid(lsFNameX, 5, 8)
        '130206
        lsTranDate = DateAddSep(lsTranDate)
        Dim lsBranch As String
        lsBranch = Mid(lsFNameX, 14)
        Dim liInString As Integer
        liInString = InStr(1, lsBranch, ".txt", CompareMethod.Text)
        If liInString > 1 Then lsBranch = Mid(lsBranch, 1, liInString - 1) '150316
        Dim lsHdr, lsVal, ls_Table As String

        loStrm = New StreamReader(psFileName, System.Text.Encoding.Default)
        lsHdr = "" : lsVal = ""
        ls_Table = "InvE"
        liIndex = 0
        While loStrm.EndOfStream = False
            '150601
            If liIndex = 0 Then
                ' On the first pass the header line is read, and the same pass then reads the
                ' first data line.
                lsStr = loStrm.ReadLine()
                liIndex = liIndex + 1
                If Len(lsStr) < 1 Then Exit While
                laryStr = Split(lsStr, ",")
                For liCol = 0 To UBound(laryStr)
                    If liCol = 0 Then
                        lsHdr = laryStr(0)
                    Else
                        lsHdr = lsHdr & "," & laryStr(liCol)
                    End If
                Next
                liRecCount = 0
            End If
            lsStr = loStrm.ReadLine
            ' An empty line or the end of the file stops the import.
            If Len(lsStr) < 1 Then Exit While
            liIndex = liIndex + 1
            laryStr = Split(lsStr, ",")
            Dim lValues As New List(Of Object)
            For liCol = 0 To UBound(laryStr)
                ' Empty fields become NULL. A field starting with # loses its first and last
                ' characters and is quoted, so "#2013/02/06#" becomes the quoted text 2013/02/06.
                If Len(laryStr(liCol)) < 1 Then laryStr(liCol) = "NULL"
                If LeftFS(laryStr(liCol), 1) = "#" Then laryStr(liCol) = QuotStr(Mid(laryStr(liCol), 2, Len(laryStr(liCol)) - 2), False)
                lValues.Add(ImportValue(laryStr(liCol)))
            Next
            liRecCount = liRecCount + 1 '1401005
            InsertImportRow(ls_Table, lsHdr, lValues)
        End While
        piRecCount = liRecCount 'for create ImportRept
        LoadBK3InvEFile = True
LoadInvEfile_END:
        On Error Resume Next
        loStrm.Close()
        Exit Function
' The log text holds the lines read and rows inserted so far, and Resume goes on to close the
' reader.
LoadInvEfile_ERR:
        LoadBK3InvEFile = False
        lsMsg = "LoadInvEfile_" & lsFNameX & "_ERR> Line: " & liIndex & ", Rec: " & liRecCount
        ErrorProc(lsMsg)
        Resume LoadInvEfile_END
    End Function
    ''' <summary>
    ''' Rounds an amount by gAmtFmt and psDiscountRoundType, and returns pdAmt unchanged if an error
    ''' is raised.
    ''' </summary>
    Function RoundDiscAmt(ByVal pdAmt As Decimal, ByVal psDiscountRoundType As String) As Decimal
        Dim ldAmt As Decimal
        On Error GoTo RoundDiscAmt_ERR
        RoundDiscAmt = pdAmt
        ldAmt = pdAmt
        If gAmtFmt = "#,##0" Then
            Select Case psDiscountRoundType
                Case "1" 'Truncate
                    ' Int floors, so 2.7 gives 2 and -2.3 gives -3. Type "2" lifts any fraction,
                    ' so 2.1 gives 3. Other types turn 2.5 into 3.
                    ldAmt = Int(ldAmt)
                Case "2" 'Round Up
                    If Int(ldAmt) < ldAmt Then
                        ldAmt = Int(ldAmt) + 1
                    End If
                Case Else 'Round to Nearest
                    ldAmt = Int(CDbl(ldAmt) + 0.5)
            End Select
        ElseIf UCase(gAmtFmt) = "GENERAL NUMBER" Then
            Select Case psDiscountRoundType
                Case "1" 'Truncate
                    ' Type "1" floors at tenths, so 2.37 gives 2.3. "R" and other types add 0.05
                    ' first, so 2.35 gives 2.4.
                    ldAmt = Int(ldAmt * 10) / 10
                Case "R" 'Round to Nearest
                    ldAmt = Int((CDbl(ldAmt) + 0.05) * 10) / 10
                Case Else 'Round Up
                    ldAmt = Int((CDbl(ldAmt) + 0.05) * 10) / 10
            End Select
        Else
            ldAmt = ValFS(FormatFS(ldAmt, gAmtFmt))
        End If
        RoundDiscAmt = ldAmt
RoundDiscAmt_END:
        On Error Resume Next
        Exit Function
RoundDiscAmt_ERR:
        ErrorProc(gPOSID & "_RoundDiscAmt")
        Resume RoundDiscAmt_END
    End Function
End Module
