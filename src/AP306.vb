' Declares shared enums and two contracts: IConnection.Execute returns an IRecordSetBase, which
' callers read as strings by field name or position, walk with cursor moves, and export as
' delimited text, without depending on a concrete database class.
Option Explicit On

Public Enum FitsDataType
    Text
    Numeric
    DateTime
    Unknown
End Enum

Public Enum FormMode
    AddNew
    Update
    Delete
    Browse
    Print
    Init
End Enum

Public Enum DBType
    MSSQL = 1
    Access = 2
    Postgres = 3
    SQLite = 4
    Oracle = 5
    ''' <summary>
    ''' Because this member is 0, a DBType variable that is never assigned holds Unknow.
    ''' </summary>
    Unknow = 0
End Enum

Public Interface IRecordSetBase
    ''' <summary>
    ''' The two default indexers allow both rs("Name") and rs(0); each returns String whatever the
    ''' column's type, which DataType(Index) reports separately.
    ''' </summary>
    Default ReadOnly Property Item(FieldName As String) As String
    Default ReadOnly Property Item(Index As Integer) As String
    ReadOnly Property EOF As Boolean
    Function MoveNext() As Boolean
    Function MovePrevious() As Boolean
    Function MoveLast() As Boolean
    Function MoveFirst() As Boolean
    ReadOnly Property FieldCount() As Integer
    ReadOnly Property DataType(Index As Integer) As FitsDataType
    ReadOnly Property IndexOf(psFieldName As String) As Integer
    ReadOnly Property IsNull() As Boolean

    Function WriteToFile(psFileName As String, Optional psTableName As String = "", Optional pbAppend As Boolean = False, _
                        Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean
    ''' <summary>
    ''' This differs from the previous overload only by the explicit Encoding parameter.
    ''' </summary>
    Function WriteToFile(psFileName As String, ByVal pEncoding As System.Text.Encoding, Optional psTableName As String = "", Optional pbAppend As Boolean = False, _
                        Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean
    Function WriteToLine(Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As String
    Function WriteToCSV(psFileName As String, Optional psTableName As String = "", Optional pbAppend As Boolean = False) As Boolean
End Interface

Public Interface IConnection
    ''' <summary>
    ''' piRecAffected is ByRef, so an implementation can write a value back into the caller's
    ''' variable.
    ''' </summary>
    Function Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As IRecordSetBase
End Interface
