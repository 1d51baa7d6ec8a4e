''' <summary>The store's import, restore and rounding rules of module bmBK3, on files in the work folder.</summary>
Public Class ImportTests
    Public Sub New()
        ' Data.Load starts the program, which these tests need for goFC and the work folder, and
        ' inserts the shared rows only once.
        Data.Load()
    End Sub

    Private Shared Function WriteFile(psName As String, ParamArray psLines() As String) As String
        Dim lsFile = IO.Path.Combine(WorkDir, psName)
        IO.File.WriteAllLines(lsFile, psLines, Text.Encoding.Default)
        Return lsFile
    End Function

    Private Shared Function Scalar(psSQL As String) As String
        ' First column of the first row of the recordset; & "" turns a Null value into an empty
        ' string before CStr.
        Return OnUI(Function() CStr(FitsDB.goFC.Execute(psSQL)(0) & ""))
    End Function

    <Fact>
    Public Sub StoreFile_ShortLinesSkippedRestLoaded()
        ' The first and third lines are too short and are skipped. The second yields P2=V2 and the
        ' fourth CT/C1/D1, which the loader records in gLOGFile.
        Dim lsFile = WriteFile("Store.txt", "PARAM,P1", "PARAM,P2,V2", "CODE,CT,C0", "CODE,CT,C1,D1,R1")
        Assert.True(OnUI(Function() bmBK3.LoadStoreXXFile(lsFile)))
        Assert.Contains("P2=V2", IO.File.ReadAllText(gLOGFile))
        Assert.Contains("CT/C1/D1", IO.File.ReadAllText(gLOGFile))
    End Sub

    <Fact>
    Public Sub ImportFiles_ValuesAsWrittenEmptyTablesRnoAndCounts()
        ' a table with no rows, then two with one each; quoted text keeps its quote and its #
        Dim lsDD = WriteFile("DD20260901_1.txt", "TABLECSV_RPTTIMESET", "ListNo,RptTimeName,TimeB,TimeE",
                             "TABLECSV_SHIFT", "ShiftID,ShiftName,Remark", "'7','Joe''s',#A#1#",
                             "TABLECSV_TBLAREA", "AreaNo,AreaName,Remark", "'9',#三樓#,")
        Dim liCount As Integer
        ' liCount is passed by reference and receives 2, the rows loaded; the empty RPTTIMESET
        ' section adds none.
        Assert.True(OnUI(Function() bmBK3.LoadBK3DDfile(lsDD, liCount)))
        Assert.Equal(2, liCount)
        ' 'Joe''s' comes back as Joe's and #A#1# as A#1: the outer marks are stripped, the doubled
        ' quote is halved and the inner # is kept.
        Assert.Equal("Joe's|A#1", Scalar("SELECT ShiftName || '|' || Remark FROM SHIFT WHERE ShiftID = '7'"))
        ' The empty Remark after the trailing comma is stored as NULL, not as an empty string.
        Assert.Equal("三樓", Scalar("SELECT AreaName FROM TBLAREA WHERE AreaNo = '9' AND Remark IS NULL"))
        ' Removed so SHIFT and TBLAREA stay as Data.Load left them for the report tests.
        Exec("DELETE FROM SHIFT WHERE ShiftID = '7'", "DELETE FROM TBLAREA WHERE AreaNo = '9'")
        ' a purchase order whose header carries the RNO column
        Exec("CREATE TABLE IF NOT EXISTS PO_H (OrderNo TEXT)")
        WriteFile("PO123_S1.txt", "TABLECSV_PO_I", "RNO,ShipDate,ItemName,Qty,Amt", "5,'2026/09/02','珍奶',2,200")
        ' Qty 2 and Amt 200 land in their own columns, showing the RNO value 5 did not shift the
        ' fields after it.
        Assert.True(OnUI(Function() bmBK3.LoadPOFile(WorkDir, "PO123_S1.txt", "", "")))
        Assert.Equal("2|200", Scalar("SELECT Qty || '|' || Amt FROM PO_I WHERE ShipDate = '2026/09/02'"))
    End Sub

    <Fact>
    Public Sub InvoiceFile_EveryLineLoaded()
        Exec("CREATE TABLE IF NOT EXISTS InvE (InvNo TEXT, Amt NUMERIC)")
        Dim lsFile = WriteFile("InvE20260901_B1.txt", "InvNo,Amt", "#A1#,100", "#A2#,200")
        Dim liCount As Integer
        Assert.True(OnUI(Function() bmBK3.LoadBK3InvEFile(lsFile, liCount)))
        ' 2 counts only data lines, and the header line names the columns; 100 + 200 gives the
        ' 300.
        Assert.Equal(2, liCount)
        Assert.Equal("300", Scalar("SELECT Sum(Amt) FROM InvE"))
    End Sub

    <Fact>
    Public Sub VoidedInvoice_OnlyTheOneRestored()
        Exec("CREATE TABLE IF NOT EXISTS INVOICE (RNo TEXT, InvNo TEXT, InvDate TEXT, OPDate TEXT, DelMark TEXT, CheckNo TEXT, POSID TEXT, BNo TEXT, UpdDate TEXT)",
             "INSERT INTO INVOICE (RNo, InvNo, InvDate, OPDate, DelMark, CheckNo) VALUES ('T1', 'AB001', '2026/09/01', '2026/09/01', 'X', 'C901'), ('T1', 'AB002', '2026/09/01', '2026/09/01', 'X', 'C901')")
        Assert.True(OnUI(Function() bmBK3.InvoiceUnVoid("AB001", False)))
        ' Ordered by InvNo, the DelMark of AB001 comes first. The leading '|' shows it is an empty
        ' string, since Group_Concat skips NULLs, while AB002 keeps X.
        Assert.Equal("|X", Scalar("SELECT Group_Concat(DelMark, '|') FROM (SELECT DelMark FROM INVOICE ORDER BY InvNo)"))
    End Sub

    <Fact>
    Public Sub DiscountRounding_NearestKeepsOneDecimal()
        Dim lsFmt = gAmtFmt
        ' gAmtFmt is global, so it is swapped only for this test and restored in Finally, keeping
        ' #,##0 for the report tests.
        gAmtFmt = "General Number"
        Try
            ' 12.34 rounded to the nearest at one decimal gives 12.3.
            Assert.Equal(12.3D, bmBK3.RoundDiscAmt(12.34D, "R"))
        Finally
            gAmtFmt = lsFmt
        End Try
    End Sub
End Class
