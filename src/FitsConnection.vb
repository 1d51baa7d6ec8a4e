''' <summary>
''' The program's database connection: an ADODB.Connection and its connection string, whose provider
''' gives the DBType (Dscp).
''' </summary>
Public Class FitsConnection
    Implements IConnection

    ''' <summary>
    ''' The connection every query in this class runs through; it must be open before any call.
    ''' </summary>
    Private ReadOnly mCnt As ADODB.Connection
    Private ReadOnly mCntStr As String
    Public SQL As String = ""

    Public Sub New(ByVal pCnt As ADODB.Connection, ByVal psCntStr As String)
        mCnt = pCnt
        ' Appending an empty string turns a Nothing argument into an empty string, so Dscp can
        ' upper-case and search it.
        mCntStr = psCntStr & ""
    End Sub

    Public ReadOnly Property Dscp As DBType
        Get
            ' The checks run in this order and the first match wins, so the order settles mixed
            ' strings: "Provider=Microsoft.ACE.OLEDB.12.0" contains ACE.OLEDB and gives Access,
            ' and a string with none of these markers gives Unknow.
            Dim lsCnt As String = UCase(mCntStr)
            If lsCnt.Contains("SQLITE") Then Return DBType.SQLite
            If lsCnt.Contains("POSTGRES") Then Return DBType.Postgres
            If lsCnt.Contains("JET") Or lsCnt.Contains("ACE.OLEDB") Then Return DBType.Access
            If lsCnt.Contains("ORACLE") Then Return DBType.Oracle
            If lsCnt.Contains("SQLOLEDB") Or lsCnt.Contains("SQL SERVER") Or lsCnt.Contains("SQLNCLI") Then Return DBType.MSSQL
            Return DBType.Unknow
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return mCnt IsNot Nothing AndAlso mCnt.State = ADODB.ObjectStateEnum.adStateOpen
        End Get
    End Property

    ''' <summary>Runs psSQL (or SQL when empty); the count of changed rows comes back in piRecAffected.</summary>
    Public Function Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As IRecordSetBase Implements IConnection.Execute
        ' An empty psSQL falls back to the SQL field; a non-empty one leaves that field unchanged.
        If psSQL = "" Then psSQL = SQL
        Return New FitsRS(mCnt.Execute(psSQL, piRecAffected))
    End Function

    Public Function ExecuteParams(ByVal psSQL As String, ByVal ParamArray pValues() As Object) As FitsRS
        Dim lParams As New Dictionary(Of String, Object)
        ' Values are named by position, so the first becomes @p0 and the third @p2; the statement
        ' must use these names.
        For i = 0 To pValues.Length - 1
            lParams("@p" & i) = pValues(i)
        Next
        Return New FitsRS(mCnt.Execute(psSQL, 0, lParams))
    End Function

    Public Function ExecuteCMD(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As Boolean
        ' Returns True whenever Execute returns; an error from Execute is not caught here and
        ' reaches the caller.
        Execute(psSQL, piRecAffected)
        Return True
    End Function

    ''' <summary>The SQL literal of a date: 'yyyy/MM/dd', as the date columns hold it.</summary>
    Public Function QuotDate(ByVal pvDate As Object) As String
        Return "'" & Format(CVDate(pvDate), "yyyy/MM/dd") & "'"
    End Function

    ''' <summary>The SQL text for now, for the UpdDate / FileDate columns.</summary>
    Public Function GetDateString() As String
        Return gGetDate
    End Function

    Public Function TableExists(ByVal psTableName As String) As Boolean
        ' Queries SQLite's sqlite_master catalog with NOCASE, so any returned row means a table of
        ' that name exists, whatever its letter case.
        Return Not ExecuteParams("SELECT name FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", psTableName).EOF
    End Function

    Public Function GetParamValue(ByVal psParamID As String, ByRef psValue As String) As Boolean
        Dim lrs As FitsRS = ExecuteParams("SELECT ParamValue FROM xxPARAM WHERE ParamID = @p0", psParamID)
        If lrs.EOF Then Return False
        ' Read through FitsRS, so a NULL ParamValue comes back as an empty string and still
        ' returns True.
        psValue = lrs("ParamValue")
        Return True
    End Function

    Public Function Param(ByVal psParamID As String, Optional ByVal psDefault As String = "") As String
        Dim lsValue As String = ""
        If GetParamValue(psParamID, lsValue) Then Return lsValue
        Return psDefault
    End Function

    Public Function SetParamValue(ByVal psParamID As String, ByVal psValue As String) As Boolean
        ' Checking first keeps one row per ParamID. A new ID is also stored as its ParamName, and
        ' True comes back whatever the statements changed.
        If GetParamValue(psParamID, "") Then
            ExecuteParams("UPDATE xxPARAM SET ParamValue = @p1 WHERE ParamID = @p0", psParamID, psValue)
        Else
            ExecuteParams("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES (@p0, @p0, @p1)", psParamID, psValue)
        End If
        Return True
    End Function

    ''' <summary>The next number for the keys (1 for new keys), kept in xxNO.</summary>
    Public Function GetNextXXNo(ByVal psKey1 As String, ByVal psKey2 As String, ByRef piNo As Integer, Optional ByVal psTran As String = "") As Boolean
        Try
            Dim lrs As FitsRS = ExecuteParams("SELECT LastNo FROM xxNO WHERE NoKey1 = @p0 AND NoKey2 = @p1", psKey1, psKey2)
            If lrs.EOF Then
                piNo = 1
                ExecuteParams("INSERT INTO xxNO (NoKey1, NoKey2, LastNo) VALUES (@p0, @p1, 1)", psKey1, psKey2)
            Else
                ' The read and the write are separate statements: with LastNo 7 the caller gets 8
                ' and the row then holds 8.
                piNo = CInt(ValFS(lrs("LastNo"))) + 1
                ExecuteParams("UPDATE xxNO SET LastNo = @p2 WHERE NoKey1 = @p0 AND NoKey2 = @p1", psKey1, psKey2, piNo)
            End If
            Return True
        Catch ex As Exception
            ' Any error is logged and reported as False; piNo may already hold 1 or the new number
            ' by then.
            ErrorSave("GetNextXXNo", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>The RNo of the row inserted last.</summary>
    Public Function GetNewRNo() As Integer
        ' SQLite keeps last_insert_rowid per connection, so this must run on this connection right
        ' after the INSERT it reports.
        Return CInt(Execute("SELECT last_insert_rowid() AS RNo")("RNo"))
    End Function

    Public Sub WriteAPLog(ByVal psAPID As String, ByVal psAction As String, ByVal psRemark As String)
        ' LogDate comes from the database clock through gGetDate, while the other four values go
        ' as parameters @p0 to @p3.
        ExecuteParams("INSERT INTO xxAPLOG (APID, UserID, Action, Remark, LogDate) VALUES (@p0, @p1, @p2, @p3, " & gGetDate & ")",
                      psAPID, gUserID, psAction, psRemark)
    End Sub
End Class
