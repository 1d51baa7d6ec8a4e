''' <summary>The shared statement, result and message variables and the database connection globals.</summary>
Public Module bmADODB
    Public vSQL As String = ""
    Public vRecAffected As Integer
    Public vMsg As String = ""
    Public gCnt As ADODB.Connection
    Public gCntStr As String = ""
    Public gIDMENUCNTSTR As String = ""
    Public gDBPwd As String = ""
    ''' <summary>The SQL text for now (SQLite), as the UpdDate / FileDate columns hold it.</summary>
    Public Const gGetDate As String = "strftime('%Y/%m/%d %H:%M:%S', 'now', 'localtime')"

    ''' <summary>Opens poCnt on psCntStr; False (and an error line) when it cannot.</summary>
    Public Function ConnectADO(ByVal psCntStr As String, ByRef poCnt As ADODB.Connection, ByVal piTimeout As Integer) As Boolean
        Try
            If poCnt Is Nothing Then poCnt = New ADODB.Connection
            poCnt.ConnectionTimeout = piTimeout
            poCnt.Open(psCntStr)
            Return True
        Catch ex As Exception
            ErrorSave("ConnectADO", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Opens gCnt on psCntStr, or on gCntStr when empty.</summary>
    Public Function InitGCNT(ByVal psCntStr As String) As Boolean
        If psCntStr <> "" Then gCntStr = psCntStr
        gCnt = New ADODB.Connection
        If ConnectADO(gCntStr, gCnt, 30) Then Return True
        MsgBox(_T("無法連接資料庫", "") & ":" & gCntStr, MsgBoxStyle.Critical)
        Return False
    End Function

    Public Function QuotDate(ByVal pvDate As Object) As String
        Return FitsDB.goFC.QuotDate(pvDate)
    End Function

    Public Function GetParamValue(ByVal psParamID As String, ByRef psValue As String) As Boolean
        Return FitsDB.goFC.GetParamValue(psParamID, psValue)
    End Function
End Module
