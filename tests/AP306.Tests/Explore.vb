Public Class Explore
    <Fact>
    Public Sub DumpAll()
        Data.Load()
        Dim o As New Text.StringBuilder
        For Each name In {"cmdPrint", "cmdPrint1", "cmdPrint_S", "cmdPrintJ", "cmdPrint_U", "cmdPrintK", "cmdPrintH", "cmdPrint_M", "cmdPrintDiscountT", "cmdPrintIC", "cmdICCard", "cmdPrintICBalance"}
            Dim seen = Run("2026/11/01", "2026/11/03", Sub(f) Click(CType(f.GetType().GetField("_" & name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), Button)))
            o.AppendLine("=== " & name)
            For Each s In seen
                o.AppendLine("-- " & s.Form & " [" & s.Text & "] pages=" & s.Pages)
                For Each r In s.Rows
                    o.AppendLine(String.Join(" | ", r))
                Next
            Next
        Next
        IO.File.WriteAllText("/tmp/dump.txt", o.ToString())
    End Sub
End Class
