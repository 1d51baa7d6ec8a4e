''' <summary>Grid helpers: fill a grid from a query or a recordset.</summary>
Public Module GridFunc
    ''' <summary>
    ''' Replaces the grid's rows under its header with the rows of pvSource (SQL text or an
    ''' IRecordSetBase), one column a field; empty header cells get the field names.
    ''' </summary>
    Public Function FGLoad(ByVal pFG As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic, ByVal pvSource As Object) As Boolean
        Dim lrs As FitsRS = If(TypeOf pvSource Is String, FitsDB.goFC.Execute(pvSource), pvSource)
        pFG.Rows = pFG.FixedRows
        pFG.Cols = lrs.FieldCount
        For c = 0 To lrs.FieldCount - 1
            If pFG.FixedRows > 0 AndAlso pFG(0, c) & "" = "" Then pFG(0, c) = lrs.FieldName(c)
        Next
        Do While Not lrs.EOF
            pFG.Rows += 1
            For c = 0 To lrs.FieldCount - 1
                pFG(pFG.Rows - 1, c) = lrs(c)
            Next
            lrs.MoveNext()
        Loop
        Return True
    End Function

    ''' <summary>Sets the header row from captions joined by "|" (a leading &gt; or &lt; marks the alignment).</summary>
    Public Sub FGSetHeader(ByVal pFG As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic, ByVal psCaption As String)
        Dim lsCaps() As String = Split(psCaption, "|")
        pFG.Cols = lsCaps.Length
        If pFG.Rows < 1 Then pFG.Rows = 1
        For c = 0 To lsCaps.Length - 1
            pFG(0, c) = lsCaps(c).TrimStart(">"c, "<"c, "^"c)
        Next
    End Sub
End Module
