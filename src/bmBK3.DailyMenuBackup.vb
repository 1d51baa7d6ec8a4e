' Copies the store's menu and setup tables into one text file, each table's rows added as CSV
' under a "TABLECSV_" label line. Each step builds a query in the shared vSQL, runs it through
' goFC and, if rows come back, writes the label and then the rows. The result stays False unless
' every section finishes; a failed CSV write or a runtime error jumps to one shared exit. The menu
' item query falls back to a shorter column list if the full query raises an error. If the area
' table is empty, nothing is written.
Partial Module bmBK3

#Region "Daily Menu Backup"
    Public Function DailyMenuBackup(pvStoreID As String, pvTxnFile As String)

        On Error GoTo Errhand
        ' False is the default result; only the line just before NextStep sets True, so any early
        ' exit reports failure.
        DailyMenuBackup = False

        Dim vItems As String
        ' The label goes into the file just before that table's rows, so a reader of the file can
        ' tell where each table's rows begin.
        vItems = "TABLECSV_TBLAREA" 'Table Name
        Dim RS As FitsRS

        'TblArea:  20070218
        vSQL = "SELECT AreaNo, AreaName, Remark"
        vSQL += " FROM TBLAREA ORDER BY AreaNo"
        ' vSQL and goFC are not declared here; each section overwrites vSQL and replaces RS with a
        ' new result.
        RS = goFC.Execute(vSQL)
        ' An empty TBLAREA sends control straight to NextStep, ending the whole backup with False;
        ' later empty tables only skip their own section.
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then
                GoTo NextStep
            End If
        Else
            GoTo NextStep
        End If

        'TblInfo 20070208 - 20130524
        vItems = "TABLECSV_TBLINFO" 'Table Name
        vSQL = "SELECT AreaNo, TblNo, TblName, TblType"
        ' SeqCount is not read from the table; every exported row gets the constant 0 in that
        ' column.
        vSQL += " , TblSeat, 0 as SeqCount, DispTop, DispLeft"
        vSQL += " , DispWidth, DispHeight, Remark"
        vSQL += " From TBLINFO  ORDER BY AreaNo, TblNo"
        RS = goFC.Execute(vSQL)   '20040222
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            ' Each section is added to the file after its label; a failed write ends the backup at
            ' NextStep with False.
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If

        'MenuType 20081219
        vItems = "TABLECSV_MENUTYPE" 'Table Name
        vSQL = "SELECT TypeNo, TypeName, Price1Cap, "
        vSQL += " Price2Cap , Price3Cap, Discount, Remark"
        vSQL += " FROM MENUTYPE ORDER BY TypeNo"
        RS = goFC.Execute(vSQL)
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If

        'MenuItem 20061221 - 20080210
        On Error Resume Next
        Err.Clear()
        vItems = "TABLECSV_MENUITEM" 'Table Name
        vSQL = "SELECT TypeNo, ItemNo, ItemName, ItemCode, "
        vSQL += " ItemType, Price1, Price2, Price3,"
        vSQL += " KPtype , OpenCode, ImgFile, Remark "
        vSQL += " , CtrlFlag, AvailTime "
        vSQL += " FROM MENUITEM  ORDER BY TypeNo, ItemNo "
        RS = goFC.Execute(vSQL)
        ' When the full query raises an error, the query is rerun without CtrlFlag and AvailTime.
        ' The MENUITEM section then has 12 columns instead of 14.
        If Err.Number <> 0 Then '### Old Version
            vSQL = "SELECT TypeNo, ItemNo, ItemName, ItemCode, "
            vSQL += " ItemType, Price1, Price2, Price3,"
            vSQL += " KPtype , OpenCode, ImgFile, Remark"
            vSQL += " FROM MENUITEM  ORDER BY TypeNo, ItemNo "
            RS = goFC.Execute(vSQL)
        End If
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If
        ' The normal handler is restored so errors in the remaining sections are logged and end
        ' the backup.
        On Error GoTo Errhand

        'MenuNote 20061221 - 20080218
        vItems = "TABLECSV_MENUNOTE" 'Table Name
        vSQL = "SELECT TypeNo, ListNo, ItemNote, Remark"
        vSQL += " FROM MENUNOTE ORDER BY TypeNo, ListNo"
        RS = goFC.Execute(vSQL)
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If

        'MatList 20061221 - 20080222
        vItems = "TABLECSV_MATLIST" 'Table Name
        vSQL = "SELECT MatNo, MatType, MatName, "
        vSQL += " MatUnit, MatPrice, Remark"
        ' Rows are sorted by MatNo and then MatName, so equal numbers come out in name order.
        vSQL += " FROM MATLIST ORDER BY MatNo, MatName"
        RS = goFC.Execute(vSQL)
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If

        'MatUsage 20061221 - 20080222
        vItems = "TABLECSV_MATUSAGE" 'Table Name
        vSQL = "SELECT MatName, ItemName, UQty1, "
        vSQL += " UQty2, UQty3, Remark, StkNo, UUnit "
        vSQL += " FROM MATUSAGE ORDER BY MatName, ItemName"
        ' MATUSAGE refers to materials and items by name (MatName, ItemName), not by number, and
        ' is ordered the same way.
        RS = goFC.Execute(vSQL)
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If

        '[KPort] - 20080715
        vItems = "TABLECSV_KPORT" 'Table Name
        vSQL = "SELECT KPort, KPortType, KPortName, PrintList, PrintItem, Remark"
        vSQL += " FROM KPORT  ORDER BY KPort"
        RS = goFC.Execute(vSQL)
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If

        '[Shift] - 20080807
        vItems = "TABLECSV_SHIFT" 'Table Name
        vSQL = "SELECT ShiftID, ShiftName, TimeB, TimeE, Remark"
        vSQL += " FROM SHIFT  ORDER BY ShiftID "
        RS = goFC.Execute(vSQL)
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If

        '[RptTimeSet] - 20080917
        vItems = "TABLECSV_RPTTIMESET" 'Table Name
        vSQL = "SELECT ListNo, RptTimeName, TimeB, TimeE, Remark"
        vSQL += "  From RPTTIMESET"
        vSQL += " ORDER BY ListNo"
        RS = goFC.Execute(vSQL)
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If

        'CodeType 20061219
        vItems = "TABLECSV_xxCODETYPE" 'Table Name
        vSQL = "SELECT CodeType, CodeDscp, SysFlag, CodeLen"
        vSQL += " FROM xxCODETYPE ORDER BY CodeType"
        RS = goFC.Execute(vSQL)
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If

        'Code 20061219 - 20080218
        vItems = "TABLECSV_xxCODE" 'Table Name
        vSQL = "SELECT CodeType, Code, Dscp, Remark, ProgCode "
        vSQL += " FROM xxCODE  ORDER BY CodeType, Code"
        RS = goFC.Execute(vSQL)
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If

        'Param 20061219 - 20080220
        vItems = "TABLECSV_xxPARAM" 'Table Name
        vSQL = "SELECT ParamID, ParamName, ParamValue, Remark"
        ' The rows follow RNo order even though RNo itself is not among the exported columns.
        vSQL += " FROM xxPARAM  ORDER BY RNo"
        RS = goFC.Execute(vSQL)
        If Not RS.EOF Then
            WriteText(vItems, pvTxnFile)
            If RS.WriteToCSV(pvTxnFile, "", True) = False Then GoTo NextStep
        End If

        ' Reached only when each section was either skipped for having no rows or written without
        ' a False result.
        DailyMenuBackup = True

' Shared exit for success, failed writes and handled errors; Resume Next keeps the exit itself
' from raising again.
NextStep:
        On Error Resume Next
        Exit Function

Errhand:
        ' The routine name is passed so the logged error can be traced here; control then returns
        ' to NextStep with the result still False.
        ErrorProc("bmBK3_DailyMenuBackup")
        GoTo NextStep
        Resume Next

    End Function

#End Region

End Module
