''' <summary>The program's report constants.</summary>
Public Module Enums
    ''' <summary>The column count of the horizontal (landscape) reports.</summary>
    Public Const rptHR As Integer = 16
End Module
