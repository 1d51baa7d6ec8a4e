''' <summary>
''' The rows of one query (an ADODB.Recordset) read as text: a NULL reads as "", so rs("X") &amp; "" works.
''' </summary>
Public Class FitsRS
    Implements IRecordSetBase

    ''' <summary>
    ''' The one cursor that the readers, moves and file writers below all share and advance.
    ''' </summary>
    Private ReadOnly mRS As ADODB.Recordset

    Public Sub New(ByVal pRS As ADODB.Recordset)
        mRS = pRS
    End Sub

    Default Public ReadOnly Property Item(FieldName As String) As String Implements IRecordSetBase.Item
        Get
            ' Reads the current row, so a row must exist; check EOF before reading.
            Return AsText(mRS.Fields(FieldName).Value)
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Integer) As String Implements IRecordSetBase.Item
        Get
            Return AsText(mRS.Fields(Index).Value)
        End Get
    End Property

    Private Function AsText(ByVal pValue As Object) As String
        ' NULL and Nothing both read as an empty string, so callers cannot tell them apart from
        ' stored empty text.
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        If TypeOf pValue Is Double OrElse TypeOf pValue Is Single OrElse TypeOf pValue Is Decimal Then
            ' Floating and decimal values go through Decimal with the invariant culture, so 12.5
            ' reads as "12.5" with a dot whatever the regional settings.
            Return CDec(pValue).ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return CStr(pValue)
    End Function

    Public ReadOnly Property EOF As Boolean Implements IRecordSetBase.EOF
        Get
            Return mRS.EOF
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IRecordSetBase.MoveNext
        mRS.MoveNext()
        ' Returns False once the move reaches EOF, so a loop can keep going while this returns
        ' True.
        Return Not mRS.EOF
    End Function

    Public Function MovePrevious() As Boolean Implements IRecordSetBase.MovePrevious
        mRS.MovePrevious()
        ' Returns False when the move goes before the first row (BOF).
        Return Not mRS.BOF
    End Function

    Public Function MoveLast() As Boolean Implements IRecordSetBase.MoveLast
        mRS.MoveLast()
        Return Not mRS.EOF
    End Function

    Public Function MoveFirst() As Boolean Implements IRecordSetBase.MoveFirst
        mRS.MoveFirst()
        Return Not mRS.EOF
    End Function

    Public ReadOnly Property FieldCount As Integer Implements IRecordSetBase.FieldCount
        Get
            Return mRS.FieldCount
        End Get
    End Property

    Public ReadOnly Property FieldName(ByVal Index As Integer) As String
        Get
            Return mRS.Fields(Index).Name
        End Get
    End Property

    ''' <summary>The kind of the field's value in the current row (SQLite keeps types by value).</summary>
    Public ReadOnly Property DataType(Index As Integer) As FitsDataType Implements IRecordSetBase.DataType
        Get
            Dim v = mRS.Fields(Index).Value
            ' The kind comes from this row's value, not from the column, so one column can give
            ' different kinds on different rows; NULL gives Unknown.
            If v Is Nothing OrElse IsDBNull(v) Then Return FitsDataType.Unknown
            If TypeOf v Is String Then
                ' Text counts as a date only in a field whose name ends with Date, ignoring case,
                ' and only when IsDate accepts it. Other text stays Text even when it looks
                ' numeric.
                If FieldName(Index).EndsWith("Date", StringComparison.OrdinalIgnoreCase) AndAlso IsDate(v) Then Return FitsDataType.DateTime
                Return FitsDataType.Text
            End If
            If TypeOf v Is DateTime Then Return FitsDataType.DateTime
            If IsNumeric(v) Then Return FitsDataType.Numeric
            Return FitsDataType.Unknown
        End Get
    End Property

    Public ReadOnly Property IndexOf(psFieldName As String) As Integer Implements IRecordSetBase.IndexOf
        Get
            For i = 0 To mRS.FieldCount - 1
                ' The match ignores case and the first matching field wins; -1 means no field has
                ' the name.
                If String.Equals(FieldName(i), psFieldName, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Get
    End Property

    ''' <summary>True when the query gave no rows.</summary>
    Public ReadOnly Property IsNull As Boolean Implements IRecordSetBase.IsNull
        Get
            Return mRS.RecordCount = 0
        End Get
    End Property

    Public Sub Close()
        mRS.Close()
    End Sub

    ''' <summary>The current row as one line of fields joined by psSeparator, text quoted when pbQuot.</summary>
    Public Function WriteToLine(Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As String Implements IRecordSetBase.WriteToLine
        Dim lsFields As New List(Of String)
        For i = 0 To FieldCount - 1
            ' Every field not judged Numeric for this row is quoted when pbQuot is set, NULL, date
            ' and Unknown fields included.
            lsFields.Add(If(pbQuot AndAlso DataType(i) <> FitsDataType.Numeric, QuotStr(Item(i), False), Item(i)))
        Next
        Return String.Join(psSeparator, lsFields)
    End Function

    Public Function WriteToFile(psFileName As String, Optional psTableName As String = "", Optional pbAppend As Boolean = False,
                                Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
        Return WriteToFile(psFileName, System.Text.Encoding.Default, psTableName, pbAppend, pbQuot, psSeparator)
    End Function

    ''' <summary>Writes the table name (when given), the field names and then every row from the current one on.</summary>
    Public Function WriteToFile(psFileName As String, ByVal pEncoding As System.Text.Encoding, Optional psTableName As String = "", Optional pbAppend As Boolean = False,
                                Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
        Try
            Using lsw As New IO.StreamWriter(psFileName, pbAppend, pEncoding)
                ' The field-name line is always written, so a query with no rows still gives the
                ' table-name and header lines; with pbAppend these lines repeat in the existing
                ' file.
                If psTableName <> "" Then lsw.WriteLine(psTableName)
                Dim lsNames As New List(Of String)
                For i = 0 To FieldCount - 1
                    lsNames.Add(FieldName(i))
                Next
                lsw.WriteLine(String.Join(psSeparator, lsNames))
                ' Rows are written from the current position to EOF, and the cursor stays at EOF
                ' afterwards, so call MoveFirst before reading or writing the rows again.
                Do While Not EOF
                    lsw.WriteLine(WriteToLine(pbQuot, psSeparator))
                    MoveNext()
                Loop
            End Using
            Return True
        Catch ex As Exception
            ' An error is logged and gives False; lines written before it stay in the file once
            ' the writer is disposed.
            ErrorSave("FitsRS_WriteToFile", ex.Message)
            Return False
        End Try
    End Function

    Public Function WriteToCSV(psFileName As String, Optional psTableName As String = "", Optional pbAppend As Boolean = False) As Boolean Implements IRecordSetBase.WriteToCSV
        ' Always quotes the non-numeric fields and separates them with commas, in the default
        ' encoding.
        Return WriteToFile(psFileName, psTableName, pbAppend, True, ",")
    End Function
End Class
