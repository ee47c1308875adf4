' The README's short example: a report sheet through PowerExcel, a second sheet through NextSheet,
' then one sheet per region through PageExcel, with the report book as the template.
' Usage: Example.exe <output folder>
Imports System.Data
Imports System.IO
Imports ALRIVIK.PowerExcel
Imports ALRIVIK.PowerExcel.AgentBase

Module Program
    Sub Main(args As String())
        ' The first argument, else "out" under the working directory, made absolute so that the
        ' printed paths are full ones; CreateDirectory does nothing when the folder already
        ' exists.
        Dim folder As String = Path.GetFullPath(If(args.Length > 0, args(0), "out"))
        Directory.CreateDirectory(folder)

        Dim sales As New DataTable
        sales.Columns.Add("Region")
        sales.Columns.Add("Item")
        sales.Columns.Add("Amount", GetType(Integer))
        sales.Rows.Add("East", "Pen", 120)
        sales.Rows.Add("East", "Notebook", 300)
        sales.Rows.Add("West", "Pen", 80)
        sales.Rows.Add("West", "Ink", 45)

        Dim report As New PowerExcel With {.FilePath = Path.Combine(folder, "report.xls"), .SheetName = "Sales",
                                           .FileMode = PowerExcel.FileModeEnum.NewFileCreateAndNomalSave}
        report.AgentForOneCell.ArgumentList.Add(New AgentForOneCell.ArgumentInfo With {
            .mIntRow = 1, .mIntCol = 1, .mStrValue = "Sales report", .mFontSize = 14, .mFontBold = True})
        report.AgentForRangingCells.ArgumentList.Add(New AgentForRangingCells.ArgumentInfo With {
            .mIntStartRow = 2, .mIntStartCol = 1, .mIntEndRow = 2, .mIntEndCol = 3, .mStrValue = "First quarter", .mIsJoin = True,
            .mHoriAlign = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter})
        report.AgentForDataTable.ArgumentList.Add(New AgentForDataTable.ArgumentInfo With {
            .mDtMain = sales, .mIntStartRow = 4, .mIntStartCol = 1, .mHeaderColor = ColorInfoEnum.color薄い青,
            .mBorderInfo = BorderTypeEnum.B11_ヘッダ囲んで囲む_横線_縦線})
        report.AgentForOneColumn.ArgumentList.Add(New AgentForOneColumn.ArgumentInfo With {.mIntCol = 2, .mColWidth = 20})
        report.RunOperation()
        Console.WriteLine(report.FilePath)

        report.ClearAllAgent()
        ' regions.xls below takes its template sheet, Notes, from this book, so this run has to
        ' come before pages.RunOperation.
        report.NextSheet("Notes")
        report.AgentForOneCell.ArgumentList.Add(New AgentForOneCell.ArgumentInfo With {.mIntRow = 1, .mIntCol = 1, .mStrValue = "Amounts are in yen."})
        report.RunOperation()
        Console.WriteLine(report.FilePath)

        Dim regions As New DataTable
        regions.Columns.Add("Region")
        regions.Rows.Add("East")
        regions.Rows.Add("West")
        ' In the opening mode with a template, as the tests show, each head row gets a copy of the
        ' template sheet. Here each copy also carries "Amounts are in yen." and is named by its
        ' Region value.
        Dim pages As New PageExcel With {.FilePath = Path.Combine(folder, "regions.xls"), .FileMode = PowerExcel.FileModeEnum.OpenFileAndNomalSave,
                                         .TemplateFilePath = report.FilePath, .TemplateSheetName = "Notes",
                                         .DtHead = regions, .DtDetail = sales, .SheetColumn = regions.Columns("Region")}
        ' Region is the key that gives each head row the sales rows with the same Region, so
        ' East's sheet lists Pen 120 and Notebook 300.
        pages.KeyColumns.Add(regions.Columns("Region"))
        ' Puts the head row's Region with the suffix into A2, so the East sheet reads "East
        ' region".
        pages.AgentForPageHead.ArgumentList.Add(New AgentForPageHead.ArgumentInfo With {
            .mIntRow = 2, .mIntCol = 1, .mStrColName = "Region", .mStrAfterValue = " region", .mFontBold = True})
        ' With no mDtMain, the page's own detail rows are written from A4, with a header row
        ' first.
        pages.AgentForDataTable.ArgumentList.Add(New AgentForDataTable.ArgumentInfo With {
            .mIntStartRow = 4, .mIntStartCol = 1, .mBorderInfo = BorderTypeEnum.B03_囲むだけ})
        pages.RunOperation()
        Console.WriteLine(pages.FilePath)
    End Sub
End Module
