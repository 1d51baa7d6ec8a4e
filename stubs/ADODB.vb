' Small working replacement of Microsoft ActiveX Data Objects (ADODB.Connection, ADODB.Recordset), which
' is COM and cannot be had here. It hands the SQL on to SQLite through Mono.Data.Sqlite, which does the
' real work; the Data Source of the ADO connection string names the database file. What SQLite lacks of
' the SQL that the program sends (Year, Month, Len) is added on the connection.
Imports System.Data
Imports Mono.Data.Sqlite

Namespace ADODB
    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection
        Private mCnt As SqliteConnection

        Public Property ConnectionString As String = ""
        Public Property ConnectionTimeout As Integer = 15
        Public Property CommandTimeout As Integer = 30

        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(mCnt IsNot Nothing AndAlso mCnt.State = ConnectionState.Open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Public Sub Open(Optional cntStr As String = "")
            If cntStr <> "" Then ConnectionString = cntStr
            Dim file = ""
            For Each part In ConnectionString.Split(";"c)
                Dim kv = part.Split({"="c}, 2)
                If kv.Length = 2 AndAlso kv(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then file = kv(1).Trim()
            Next
            If file = "" Then Throw New ArgumentException("No Data Source in the connection string")
            file = file.Replace("\", "/")
            If Not IO.File.Exists(file) Then Throw New IO.FileNotFoundException("Database not found", file)
            mCnt = New SqliteConnection("Data Source=" & file & ";Version=3;")
            mCnt.Open()
            SqlFunctions.Register()
        End Sub

        Public Sub Close()
            ' Closing a connection that is not open does nothing here, whereas ADO raises an error
            ' for it.
            If mCnt IsNot Nothing Then mCnt.Close()
            mCnt = Nothing
        End Sub

        ''' <summary>Runs a statement; a query's rows come back in a Recordset, the count of changed rows in recAffected.</summary>
        Public Function Execute(sql As String, Optional ByRef recAffected As Object = Nothing,
                                Optional params As IDictionary(Of String, Object) = Nothing) As Recordset
            Using cmd = mCnt.CreateCommand()
                cmd.CommandText = sql
                cmd.CommandTimeout = CommandTimeout
                If params IsNot Nothing Then
                    For Each p In params
                        cmd.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                End If
                Dim table As New DataTable()
                Using rd = cmd.ExecuteReader()
                    If rd.FieldCount > 0 Then
                        For i = 0 To rd.FieldCount - 1
                            Dim name = rd.GetName(i)
                            table.Columns.Add(If(table.Columns.Contains(name), name & "_" & i, name), GetType(Object))
                        Next
                        While rd.Read()
                            Dim values(rd.FieldCount - 1) As Object
                            rd.GetValues(values)
                            table.Rows.Add(values)
                        End While
                    End If
                    recAffected = Math.Max(rd.RecordsAffected, 0)
                End Using
                Return New Recordset(table)
            End Using
        End Function
    End Class

    Public Class Field
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object
        Public Sub New(name As String, value As Object)
            Me.Name = name : Me.Value = value
        End Sub
    End Class

    ''' <summary>The rows of one query, read forward and backward.</summary>
    Public Class Recordset
        Private ReadOnly mTable As DataTable
        Private mPos As Integer

        Public Sub New(table As DataTable)
            mTable = table
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return mPos >= mTable.Rows.Count
            End Get
        End Property
        Public ReadOnly Property BOF As Boolean
            Get
                Return mPos < 0 OrElse mTable.Rows.Count = 0
            End Get
        End Property
        ''' <summary>
        ''' The row count is always known here, whereas ADO gives -1 for a forward-only recordset.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return mTable.Rows.Count
            End Get
        End Property
        Public ReadOnly Property FieldCount As Integer
            Get
                Return mTable.Columns.Count
            End Get
        End Property
        Public ReadOnly Property Fields(index As Object) As Field
            Get
                Dim col = If(TypeOf index Is String, mTable.Columns(CStr(index)), mTable.Columns(CInt(index)))
                If col Is Nothing Then Throw New IndexOutOfRangeException("No field " & CStr(index))
                ' At BOF or EOF the value comes back as DBNull here, where ADO raises an error for
                ' reading a current record that does not exist.
                Return New Field(col.ColumnName, If(EOF OrElse BOF, DBNull.Value, mTable.Rows(mPos)(col)))
            End Get
        End Property

        Public Sub MoveNext()
            ' Moving past EOF, or past BOF in MovePrevious, is ignored here, whereas ADO raises an
            ' error for both.
            If mPos < mTable.Rows.Count Then mPos += 1
        End Sub
        Public Sub MovePrevious()
            If mPos >= 0 Then mPos -= 1
        End Sub
        Public Sub MoveFirst()
            mPos = 0
        End Sub
        Public Sub MoveLast()
            mPos = mTable.Rows.Count - 1
        End Sub
        ''' <summary>
        ''' Close does nothing here, so the rows stay readable afterwards, whereas ADO rejects any
        ''' use of a closed recordset.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    ''' <summary>SQL functions of the program's other databases, given to SQLite.</summary>
    Friend Module SqlFunctions
        Private mDone As Boolean
        Sub Register()
            If mDone Then Exit Sub
            For Each t In {GetType(YearFn), GetType(MonthFn), GetType(LenFn)}
                SqliteFunction.RegisterFunction(t)
            Next
            mDone = True
        End Sub

        Function AsDate(v As Object) As Object
            If v Is Nothing OrElse IsDBNull(v) OrElse Not IsDate(v) Then Return Nothing
            Return CDate(v)
        End Function
    End Module

    <SqliteFunction(Name:="Year", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class YearFn
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d = AsDate(args(0))
            Return If(d Is Nothing, Nothing, CObj(CDate(d).Year))
        End Function
    End Class

    <SqliteFunction(Name:="Month", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class MonthFn
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d = AsDate(args(0))
            Return If(d Is Nothing, Nothing, CObj(CDate(d).Month))
        End Function
    End Class

    <SqliteFunction(Name:="Len", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class LenFn
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return If(IsDBNull(args(0)), Nothing, CObj(CStr(args(0)).Length))
        End Function
    End Class

End Namespace
