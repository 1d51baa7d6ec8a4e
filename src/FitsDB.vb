''' <summary>The program's database connection.</summary>
Public Module FitsDB
    Public goFC As FitsConnection
End Module
