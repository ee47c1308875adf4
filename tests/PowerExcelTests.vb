Imports ALRIVIK.PowerExcel
Imports ALRIVIK.PowerExcel.AgentBase
Imports ALRIVIK.PowerExcel.AgentForDataTable.ArgumentInfo

''' <summary>
''' xUnit builds a new instance of this class for each test, so every test gets its own temporary
''' folder and its own PowerExcel, and Dispose deletes the folder with whatever the test saved. Rows
''' and columns passed to the helpers below are 1-based, as the agents take them.
''' </summary>
Public Class PowerExcelTests
    Implements IDisposable

    Private ReadOnly folder As New TestBook
    ''' <summary>
    ''' Every test starts from a new book whose sheet is 売上. Tests that need a template switch the
    ''' mode through OpenTemplate, and the date-stamped test sets FileMode directly.
    ''' </summary>
    Private ReadOnly excel As New PowerExcel With {.SheetName = "売上", .FileMode = PowerExcel.FileModeEnum.NewFileCreateAndNomalSave}

    Public Sub New()
        ' report.xls sits inside the test's own folder. The tests that count files in that folder
        ' rely on nothing else being saved there.
        excel.FilePath = folder.PathOf("report.xls")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        folder.Dispose()
    End Sub

    ''' <summary>
    ''' Runs every queued agent, then reopens the saved file with a separate NPOI workbook, so the
    ''' assertions see what reached disk rather than the writer's memory. FilePath and SheetName are
    ''' read after the run because the date-time save and NextSheet change them.
    ''' </summary>
    Private Function Run() As ISheet
        excel.RunOperation()
        Return TestBook.Read(excel.FilePath).GetSheet(excel.SheetName)
    End Function

    ''' <summary>
    ''' Turns the 1-based position into NPOI's 0-based indexes. Unlike TestBook.Text it does not
    ''' check for a missing row, so using it on a row that was never created throws
    ''' NullReferenceException.
    ''' </summary>
    Private Shared Function Cell(sheet As ISheet, row As Integer, col As Integer) As ICell
        Return sheet.GetRow(row - 1).GetCell(col - 1)
    End Function

    ''' <summary>The top, bottom, left and right lines of a cell.</summary>
    Private Shared Function Edges(sheet As ISheet, row As Integer, col As Integer) As String
        Dim style As ICellStyle = Cell(sheet, row, col).CellStyle
        ' Enum names joined in the fixed order top, bottom, left, right. For example, "None Thin
        ' Thin None" means only the bottom and left lines are thin.
        Return String.Join(" ", style.BorderTop, style.BorderBottom, style.BorderLeft, style.BorderRight)
    End Function

    ''' <summary>Rows of (Region, Item, Amount, Memo).</summary>
    Private Shared Function Sales(ParamArray rows As Object()()) As DataTable
        ' Amount is typed Integer, so the writer receives numbers for that column. Calling this
        ' with no rows gives a table that has columns but no data.
        Dim table As New DataTable
        table.Columns.Add("Region", GetType(String))
        table.Columns.Add("Item", GetType(String))
        table.Columns.Add("Amount", GetType(Integer))
        table.Columns.Add("Memo", GetType(String))
        For Each row As Object() In rows
            table.Rows.Add(row)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Queues the table at its 1-based top-left cell and returns the same info object. The tests
    ''' set options on it after queuing and expect those options to apply at RunOperation.
    ''' </summary>
    Private Function AddTable(table As DataTable, row As Integer, col As Integer) As AgentForDataTable.ArgumentInfo
        Dim info As New AgentForDataTable.ArgumentInfo With {.mDtMain = table, .mIntStartRow = row, .mIntStartCol = col}
        excel.AgentForDataTable.ArgumentList.Add(info)
        Return info
    End Function

    Private Sub OpenTemplate(file As String, sheetName As String)
        ' Only this switch makes the run start from the template. A path that does not exist, or a
        ' sheet name the template lacks, is still accepted (see the two tests that use them).
        excel.FileMode = PowerExcel.FileModeEnum.OpenFileAndNomalSave
        excel.TemplateFilePath = file
        excel.TemplateSheetName = sheetName
    End Sub

    Private Sub AddCell(row As Integer, col As Integer, value As String)
        ' Adds to whichever AgentForOneCell the property holds at call time. A row or column of 0
        ' counts as unset and makes RunOperation throw.
        excel.AgentForOneCell.ArgumentList.Add(New AgentForOneCell.ArgumentInfo With {.mIntRow = row, .mIntCol = col, .mStrValue = value})
    End Sub

    <Fact>
    Public Sub NewBookHoldsTheSheetNameAndTheTwoCellValues()
        AddCell(1, 1, "Title")
        AddCell(3, 2, "B3")
        Dim sheet As ISheet = Run()
        Assert.Equal("Title", TestBook.Text(sheet, 1, 1))
        Assert.Equal("B3", TestBook.Text(sheet, 3, 2))
    End Sub

    <Fact>
    Public Sub AnAgentAssignedThroughItsPropertyIsTheOneThatWrites()
        ' The replacement is assigned before AddCell, so the entry goes onto the new agent's list.
        ' The test shows that agent is the one RunOperation uses.
        excel.AgentForOneCell = New AgentForOneCell
        AddCell(1, 1, "Title")
        Assert.Equal("Title", TestBook.Text(Run(), 1, 1))
    End Sub

    <Fact>
    Public Sub DataTableWritesHeaderAndFiveRowsAndBoxesTheWholeTable()
        Dim rows As New List(Of Object())
        For i As Integer = 1 To 7
            ' Seven data rows with Amount i*100. Row 2's Memo is Nothing, which is expected to
            ' come out as a blank cell at D4.
            rows.Add({"R" & i, "I" & i, i * 100, If(i = 2, Nothing, "M" & i)})
        Next
        Dim info = AddTable(Sales(rows.ToArray()), 2, 2)
        info.mHeaderColor = ColorInfoEnum.color黄
        info.mBorderInfo = BorderTypeEnum.B03_囲むだけ
        ' Deleting Item shifts Region, Amount and Memo into columns B, C and D, with the header on
        ' row 2.
        info.mDtColumns.Add(New DtColumn With {.mColName = "Item", .mIsDelete = True})
        Dim sheet As ISheet = Run()

        Assert.Equal({"Region", "Amount", "Memo"}, {TestBook.Text(sheet, 2, 2), TestBook.Text(sheet, 2, 3), TestBook.Text(sheet, 2, 4)})
        Assert.Equal(NPOI.HSSF.Util.HSSFColor.Yellow.Index, Cell(sheet, 2, 3).CellStyle.FillForegroundColor)
        Assert.Equal({"R1", "100", "M1"}, {TestBook.Text(sheet, 3, 2), TestBook.Text(sheet, 3, 3), TestBook.Text(sheet, 3, 4)})
        ' Data row 5 lands on sheet row 7 (header on row 2 plus five rows) and keeps Amount as the
        ' number 500.
        Assert.Equal(500.0, Cell(sheet, 7, 3).NumericCellValue)
        Assert.Equal("", TestBook.Text(sheet, 4, 4))
        ' Data rows 6 and 7 would fall on sheet rows 8 and 9, but they hold no text. The box still
        ' reaches row 9: B9 carries the bottom-left corner and D2 the top-right corner, and
        ' nothing is written in E.
        Assert.Equal("", TestBook.Text(sheet, 8, 2) & TestBook.Text(sheet, 9, 3))
        Assert.Equal("None Thin Thin None", Edges(sheet, 9, 2))
        Assert.Equal("Thin None None Thin", Edges(sheet, 2, 4))
        Assert.Equal("", TestBook.Text(sheet, 2, 5))
    End Sub

    <Theory>
    <InlineData("Region Item", "East/a/1 /b/2 //3 West coast office/b/4")>
    <InlineData("Branch Item Region", "East/a/1 East/b/2 //3 West coast office//4")>
    Public Sub GroupColumnsLeaveAValueBlankThatRepeatsWithTheGroupsListedBeforeItAndAutoFitWidens(groups As String, expected As String)
        ' In column order Region, Item, Amount, Memo: East/a/1, East/b/2, East/b/3, West coast
        ' office/b/4. With no header, row n of the table lands on sheet row n.
        Dim table As DataTable = Sales({"East", "a", 1, "x"}, {"East", "b", 2, "x"}, {"East", "b", 3, "x"}, {"West coast office", "b", 4, "x"})
        Dim info = AddTable(table, 1, 1)
        info.mIsHeader = False
        info.mIsAutoFit = True
        For Each name As String In groups.Split(" "c)
            ' DataColumnCollection returns Nothing for an unknown name, so "Branch" is passed as a
            ' new column the table lacks. The second case shows such a column blanks nothing
            ' itself.
            info.mGroupColumn.Add(If(table.Columns(name), New DataColumn(name)))
        Next
        Dim sheet As ISheet = Run()
        Dim written As New List(Of String)
        For row As Integer = 1 To 4
            written.Add(TestBook.Text(sheet, row, 1) & "/" & TestBook.Text(sheet, row, 2) & "/" & TestBook.Text(sheet, row, 3))
        Next
        ' A value is blanked when it and every group column listed before it repeat the previous
        ' row. With "Region Item", row 4 shows b because Region changed. With Item listed before
        ' Region, row 4's b is blank, while row 2's East shows because Item changed.
        Assert.Equal(expected, String.Join(" ", written))
        ' Column A is autofitted to "West coast office" and compared with column J, which nothing
        ' touches.
        Assert.True(sheet.GetColumnWidth(0) > sheet.GetColumnWidth(9))
    End Sub

    <Fact>
    Public Sub ExcelColumnsFormatTheirColumnFromHeaderToLastRow()
        Dim rows As New List(Of Object())
        For i As Integer = 1 To 7
            rows.Add({"a rather long region name " & i, "I", i * 1000, "M"})
        Next
        ' The table starts at B1, so ExcelColumn numbers count from the table's first column.
        ' Column 1 is sheet column B (Region) and column 3 is sheet column D (Amount).
        Dim info = AddTable(Sales(rows.ToArray()), 1, 2)
        info.mExcelColumns.Add(New ExcelColumn With {.mIntCol = 1, .mColAutoFit = True})
        info.mExcelColumns.Add(New ExcelColumn With {.mIntCol = 3, .mFontBold = True, .mFontColor = ColorInfoEnum.color赤,
            .mCellFormat = CellFormatEnum.MoneyFormat, .mHoriAlign = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight, .mColWidth = 20})
        Dim sheet As ISheet = Run()

        ' Row 1 is the header and row 8 the seventh data row, so the format covers the column from
        ' header to last row.
        For Each row As Integer In {1, 8}
            Dim style As ICellStyle = Cell(sheet, row, 4).CellStyle
            Assert.True(style.GetFont(sheet.Workbook).IsBold)
            Assert.Equal(NPOI.HSSF.Util.HSSFColor.Red.Index, style.GetFont(sheet.Workbook).Color)
            Assert.Equal("\¥#,##0", style.GetDataFormatString())
            Assert.Equal(HorizontalAlignment.Right, style.Alignment)
        Next
        ' C1 stays unbold, showing the formatting of column 3 does not spill into the neighbouring
        ' column.
        Assert.False(Cell(sheet, 1, 3).CellStyle.GetFont(sheet.Workbook).IsBold)
        ' NPOI widths are in 1/256ths of a character, so mColWidth 20 should read back as 5120.
        Assert.Equal(20 * 256, sheet.GetColumnWidth(3))
        Assert.True(sheet.GetColumnWidth(1) > sheet.GetColumnWidth(0))
    End Sub

    ''' <summary>A 3 x 3 table with its header at A1: without a header box the body box spans A1:C4.</summary>
    <Theory>
    <InlineData(BorderTypeEnum.B06_囲む_横線_縦線, BorderWeightTypeEnum.B01_全て細線, BorderWeightChangeEnum.B01_変更なし,
                "Thin Thin Thin Thin", "Thin Thin Thin Thin", "Thin Thin Thin Thin")>
    <InlineData(BorderTypeEnum.B05_囲む_横点線, BorderWeightTypeEnum.B03_囲みだけ中線, BorderWeightChangeEnum.B01_変更なし,
                "Medium Dashed Medium None", "Dashed Dashed Medium None", "Dashed Dashed None None")>
    <InlineData(BorderTypeEnum.B08_ヘッダ囲んで囲むだけ, BorderWeightTypeEnum.B04_囲みとヘッダが中線, BorderWeightChangeEnum.B01_変更なし,
                "Medium Medium Medium Thin", "Medium None Medium None", "None None None None")>
    <InlineData(BorderTypeEnum.B13_ヘッダ囲んで１列目も囲んで囲むだけ, BorderWeightTypeEnum.B08_全て中線, BorderWeightChangeEnum.B03_中線を太線へ,
                "Thick Thick Thick Thick", "Thick Thick Thick Thick", "None None Thick None")>
    <InlineData(BorderTypeEnum.B11_ヘッダ囲んで囲む_横線_縦線, BorderWeightTypeEnum.B01_全て細線, BorderWeightChangeEnum.B02_細線を中線へ,
                "Medium Medium Medium Medium", "Medium Medium Medium Medium", "Medium Medium Medium Medium")>
    Public Sub BordersAreDrawnAsTheirNamesAsk(border As BorderTypeEnum, weight As BorderWeightTypeEnum, change As BorderWeightChangeEnum,
                                              headerA1 As String, bodyA2 As String, bodyB3 As String)
        ' Memo is deleted, so the header is A1:C1 and the body is A2:C4. A1 is the header's
        ' corner, A2 the body's top-left cell and B3 an inner cell. In the B13 case, B3's left
        ' edge is Thick because it is the line along the right side of column A.
        Dim info = AddTable(Sales({"E", "a", 1, "x"}, {"E", "b", 2, "x"}, {"W", "c", 3, "x"}), 1, 1)
        info.mDtColumns.Add(New DtColumn With {.mColName = "Memo", .mIsDelete = True})
        info.mBorderInfo = border
        info.mBorderWeightInfo = weight
        info.mBorderWeightChangeInfo = change
        Dim sheet As ISheet = Run()
        Assert.Equal({headerA1, bodyA2, bodyB3}, {Edges(sheet, 1, 1), Edges(sheet, 2, 1), Edges(sheet, 3, 2)})
    End Sub

    ''' <summary>The template's merged B3:C3, on the row under the start row, makes column B step over C.</summary>
    <Fact>
    Public Sub OpenedTemplateSheetIsRenamedAndItsMergedSpanIsSteppedOver()
        ' The template is saved by TestBook.Form with B3:C3 merged on its sheet "Form". The table
        ' below starts at A2, so B3:C3 lies on its first data row.
        OpenTemplate(folder.Form(Sub(form) form.AgentForRangingCells.ArgumentList.Add(New AgentForRangingCells.ArgumentInfo With {
            .mIntStartRow = 3, .mIntStartCol = 2, .mIntEndRow = 3, .mIntEndCol = 3, .mIsJoin = True})), "Form")
        ' After Memo is deleted, Region, Item and Amount would fill A:C. The merge makes Item take
        ' B and Amount skip to D, leaving C empty on every table row.
        AddTable(Sales({"E", "a", 1, "x"}, {"W", "b", 2, "y"}), 2, 1).mDtColumns.Add(New DtColumn With {.mColName = "Memo", .mIsDelete = True})
        Dim sheet As ISheet = Run()

        ' The one sheet left is the template's, now found under 売上 by Run.
        Assert.Equal(1, sheet.Workbook.NumberOfSheets)
        For Each expected In {({2, "Region", "Item", "", "Amount"}), ({4, "W", "b", "", "2"})}
            ' The first element of each array is the sheet row and the rest are columns 1 to 4.
            ' CObj makes both sides Object arrays so Assert.Equal compares them element by
            ' element.
            Assert.Equal(expected.Skip(1).ToArray(), Enumerable.Range(1, 4).Select(Function(col) CObj(TestBook.Text(sheet, CInt(expected(0)), col))).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub MissingTemplateFileGivesANewBook()
        ' none.xls is never created, and the sheet name is Nothing.
        OpenTemplate(folder.PathOf("none.xls"), Nothing)
        AddCell(1, 1, "new")
        Dim sheet As ISheet = Run()
        Assert.Equal(1, sheet.Workbook.NumberOfSheets)
        Assert.Equal("new", TestBook.Text(sheet, 1, 1))
    End Sub

    <Fact>
    Public Sub TemplateSheetNameTheBookLacksAddsANewSheetAfterTheLast()
        ' The template's only sheet is "Form", with "form" in A1, so "Missing" cannot be found in
        ' it.
        OpenTemplate(folder.Form(Sub(form) form.AgentForOneCell.ArgumentList.Add(
            New AgentForOneCell.ArgumentInfo With {.mIntRow = 1, .mIntCol = 1, .mStrValue = "form"})), "Missing")
        AddCell(2, 2, "added")
        Dim sheet As ISheet = Run()
        ' Index 1 means 売上 was added after Form rather than replacing it.
        Assert.Equal(1, sheet.Workbook.GetSheetIndex(sheet))
        Assert.Equal("form", TestBook.Text(sheet.Workbook.GetSheet("Form"), 1, 1))
        Assert.Equal("added", TestBook.Text(sheet, 2, 2))
    End Sub

    <Fact>
    Public Sub DateTimeSaveAddsTheTimeToTheNameInTheSameFolder()
        excel.FileMode = PowerExcel.FileModeEnum.NewFileCreateAndDateTimeSave
        AddCell(1, 1, "x")
        Dim sheet As ISheet = Run()
        ' Assert.Single proves that only the stamped file was saved, with no plain report.xls
        ' beside it.
        Dim saved As String() = Directory.GetFiles(folder.Folder)
        Assert.Single(saved)
        Assert.Matches("^report_\d{14}\.xls$", Path.GetFileName(saved(0)))
        ' After the run, FilePath ends with the stamped file name, which is why Run reads the
        ' right file.
        Assert.EndsWith(Path.GetFileName(saved(0)), excel.FilePath)
        Assert.Equal("x", TestBook.Text(sheet, 1, 1))
    End Sub

    <Fact>
    Public Sub NextSheetAddsASheetToTheFileJustSaved()
        AddCell(1, 1, "one")
        ' The first run saves 売上 with "one". Its queued entry stays on the list, so editing it and
        ' running again writes "two" to the sheet NextSheet adds.
        excel.RunOperation()
        excel.NextSheet("二枚目")
        excel.AgentForOneCell.ArgumentList(0).mStrValue = "two"
        Dim sheet As ISheet = Run()
        Assert.Equal(2, sheet.Workbook.NumberOfSheets)
        Assert.Equal("one", TestBook.Text(sheet.Workbook.GetSheet("売上"), 1, 1))
        Assert.Equal("two", TestBook.Text(sheet, 1, 1))
    End Sub

    <Fact>
    Public Sub ClearAllAgentLeavesOnlyWhatIsAddedAfterIt()
        AddTable(Sales({"E", "a", 1, "x"}), 1, 1)
        AddCell(5, 5, "old")
        excel.AgentForRangingCells.ArgumentList.Add(New AgentForRangingCells.ArgumentInfo With {
            .mIntStartRow = 6, .mIntStartCol = 1, .mIntEndRow = 6, .mIntEndCol = 2, .mStrValue = "r"})
        excel.AgentForOneColumn.ArgumentList.Add(New AgentForOneColumn.ArgumentInfo With {.mIntCol = 1, .mColWidth = 30})
        ' The table, the cell at E5, the range on row 6 and the width of column A all go to the
        ' first sheet.
        excel.RunOperation()
        excel.ClearAllAgent()
        excel.NextSheet("next")
        AddCell(2, 2, "new")
        Dim sheet As ISheet = Run()
        ' One physical row (row 2) and an unchanged column A show that ClearAllAgent left none of
        ' the earlier entries to replay on the "next" sheet.
        Assert.Equal(1, sheet.PhysicalNumberOfRows)
        Assert.Equal("new", TestBook.Text(sheet, 2, 2))
        Assert.NotEqual(30 * 256, sheet.GetColumnWidth(0))
    End Sub

    <Fact>
    Public Sub OneCellAppliesItsSettingsAndFromThe11thEntryWritesTheTrialNotice()
        excel.AgentForOneCell.ArgumentList.Add(New AgentForOneCell.ArgumentInfo With {.mIntRow = 1, .mIntCol = 1, .mStrValue = "styled",
            .mFontSize = 14, .mFontBold = True, .mFontItalic = True, .mFontUnderline = True, .mFontName = "Arial",
            .mFontColor = ColorInfoEnum.color赤, .mBackColor = ColorInfoEnum.color黄, .mIsWrapText = True, .mIsShrinkToFit = True,
            .mHoriAlign = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter, .mVertAlign = Microsoft.Office.Interop.Excel.XlVAlign.xlVAlignTop,
            .mBorderInfo = BorderTypeEnum.B02_下線, .mBorderWeightInfo = BorderWeightTypeEnum.B02_下線だけ中線})
        ' The cells written below hold 40 at A4 and 50 at A5, so the SUM reads back as 90.
        excel.AgentForOneCell.ArgumentList.Add(New AgentForOneCell.ArgumentInfo With {.mIntRow = 2, .mIntCol = 1, .mFormula = "=SUM(A4:A5)"})
        ' With DateFormat the text "2024/1/2" is expected to be stored as a date, not as text.
        excel.AgentForOneCell.ArgumentList.Add(New AgentForOneCell.ArgumentInfo With {.mIntRow = 3, .mIntCol = 1, .mStrValue = "2024/1/2",
            .mCellFormat = CellFormatEnum.DateFormat})
        ' Eight more entries bring the list to eleven. The tenth (A10) still writes 100, but the
        ' eleventh (A11) writes the trial notice instead of 110.
        For row As Integer = 4 To 11
            AddCell(row, 1, CStr(row * 10))
        Next
        Dim sheet As ISheet = Run()

        Dim style As ICellStyle = Cell(sheet, 1, 1).CellStyle
        Dim font As IFont = style.GetFont(sheet.Workbook)
        Assert.Equal({"14", "True", "True", "Single", "Arial", "10"},
                     {font.FontHeightInPoints.ToString(), font.IsBold.ToString(), font.IsItalic.ToString(), font.Underline.ToString(), font.FontName, font.Color.ToString()})
        ' Only the bottom edge is drawn, as Medium, matching a bottom-only line whose weight is
        ' medium.
        Assert.Equal({"13", "True", "True", "Center", "Top", "None Medium None None"},
                     {style.FillForegroundColor.ToString(), style.WrapText.ToString(), style.ShrinkToFit.ToString(),
                      style.Alignment.ToString(), style.VerticalAlignment.ToString(), Edges(sheet, 1, 1)})
        Assert.Equal("styled", TestBook.Text(sheet, 1, 1))
        Assert.Equal(90.0, Cell(sheet, 2, 1).NumericCellValue)
        Assert.Equal("yyyy/m/d", Cell(sheet, 3, 1).CellStyle.GetDataFormatString())
        Assert.Equal(New Date(2024, 1, 2), Cell(sheet, 3, 1).DateCellValue)
        Assert.Equal({"100", "お試し版機能制御"}, {TestBook.Text(sheet, 10, 1), TestBook.Text(sheet, 11, 1)})
    End Sub

    <Fact>
    Public Sub OneCellTextThatReadsAsANumberIsSavedAsANumberUnlessItsFormatIsText()
        ' The text "1234567" is stored as the number 1234567 and shown through the money format as
        ' ¥1,234,567.
        excel.AgentForOneCell.ArgumentList.Add(New AgentForOneCell.ArgumentInfo With {.mIntRow = 1, .mIntCol = 1, .mStrValue = "1234567",
            .mCellFormat = CellFormatEnum.MoneyFormat})
        ' StringFormat keeps "007" as text, so the leading zeros survive.
        excel.AgentForOneCell.ArgumentList.Add(New AgentForOneCell.ArgumentInfo With {.mIntRow = 2, .mIntCol = 1, .mStrValue = "007",
            .mCellFormat = CellFormatEnum.StringFormat})
        Dim sheet As ISheet = Run()
        Assert.Equal(1234567.0, Cell(sheet, 1, 1).NumericCellValue)
        Assert.Equal("¥1,234,567", TestBook.Text(sheet, 1, 1))
        Assert.Equal("007", Cell(sheet, 2, 1).StringCellValue)
    End Sub

    <Fact>
    Public Sub RangingCellsFillsEveryCellMergesOnJoinKeepsCellsWithoutAValueAndFromThe6thEntryWritesTheTrialNotice()
        ' "keep" comes from the one-cell agent. The range entry on A5 below has a colour but no
        ' value, and the cell should keep this text while taking the colour.
        AddCell(5, 1, "keep")
        Dim list As List(Of AgentForRangingCells.ArgumentInfo) = excel.AgentForRangingCells.ArgumentList
        ' Only this entry merges, so A1:B2 must be the sheet's only merged region. The non-joined
        ' A3:B3 writes "S" into both cells.
        list.Add(New AgentForRangingCells.ArgumentInfo With {.mIntStartRow = 1, .mIntStartCol = 1, .mIntEndRow = 2, .mIntEndCol = 2, .mStrValue = "J", .mIsJoin = True})
        list.Add(New AgentForRangingCells.ArgumentInfo With {.mIntStartRow = 3, .mIntStartCol = 1, .mIntEndRow = 3, .mIntEndCol = 2, .mStrValue = "S"})
        list.Add(New AgentForRangingCells.ArgumentInfo With {.mIntStartRow = 5, .mIntStartCol = 1, .mIntEndRow = 5, .mIntEndCol = 1, .mBackColor = ColorInfoEnum.color黄})
        ' Entries four and five write v6 and v7, but the sixth entry, at A8, gets the trial notice
        ' instead of v8.
        For row As Integer = 6 To 8
            list.Add(New AgentForRangingCells.ArgumentInfo With {.mIntStartRow = row, .mIntStartCol = 1, .mIntEndRow = row, .mIntEndCol = 1, .mStrValue = "v" & row})
        Next
        Dim sheet As ISheet = Run()

        Assert.Equal({"A1:B2"}, Enumerable.Range(0, sheet.NumMergedRegions).Select(Function(i) sheet.GetMergedRegion(i).FormatAsString()))
        Assert.Equal({"J", "S", "S", "keep"}, {TestBook.Text(sheet, 1, 1), TestBook.Text(sheet, 3, 1), TestBook.Text(sheet, 3, 2), TestBook.Text(sheet, 5, 1)})
        Assert.Equal(NPOI.HSSF.Util.HSSFColor.Yellow.Index, Cell(sheet, 5, 1).CellStyle.FillForegroundColor)
        Assert.Equal({"v7", "お試し版機能制御"}, {TestBook.Text(sheet, 7, 1), TestBook.Text(sheet, 8, 1)})
    End Sub

    <Fact>
    Public Sub OneColumnSetsAWidthOrAutoFits()
        ' The long text in C1 gives column C's autofit something to widen for.
        AddCell(1, 3, "a long text that needs a wide column")
        excel.AgentForOneColumn.ArgumentList.Add(New AgentForOneColumn.ArgumentInfo With {.mIntCol = 2, .mColWidth = 30})
        excel.AgentForOneColumn.ArgumentList.Add(New AgentForOneColumn.ArgumentInfo With {.mIntCol = 3, .mColAutoFit = True})
        Dim sheet As ISheet = Run()
        Assert.Equal(30 * 256, sheet.GetColumnWidth(1))
        ' Column C is compared with column J, which nothing touches.
        Assert.True(sheet.GetColumnWidth(2) > sheet.GetColumnWidth(9))
    End Sub

    <Theory>
    <InlineData("OneCellRow", "行インデックスが設定されていません")>
    <InlineData("OneCellCol", "列インデックスが設定されていません")>
    <InlineData("RangingStartRow", "スタート行インデックスが設定されていません")>
    <InlineData("RangingStartCol", "スタート列インデックスが設定されていません")>
    <InlineData("RangingEndRow", "ストップ行インデックスが設定されていません")>
    <InlineData("RangingEndCol", "ストップ列インデックスが設定されていません")>
    <InlineData("OneColumnCol", "列インデックスが設定されていません")>
    <InlineData("TableStartRow", "スタート行インデックスが設定されていません")>
    <InlineData("TableStartCol", "スタート列インデックスが設定されていません")>
    <InlineData("TableMissing", "データテーブルのインスタンスがありません")>
    <InlineData("ExcelColumnCol", "ExcelColumnの列インデックスが設定されていません")>
    <InlineData("DtColumnName", "DtColumnの列名が設定されていません")>
    Public Sub WrongArgumentsStopTheRunBeforeAFileIsWritten(wrong As String, message As String)
        ' This baseline is valid: a one-cell range and an empty table, both at A1. Each case sets
        ' one field to 0, leaves it unset, or removes the table, so every field alone produces its
        ' own message.
        Dim ranging As New AgentForRangingCells.ArgumentInfo With {.mIntStartRow = 1, .mIntStartCol = 1, .mIntEndRow = 1, .mIntEndCol = 1}
        Dim table As AgentForDataTable.ArgumentInfo = AddTable(Sales(), 1, 1)
        excel.AgentForRangingCells.ArgumentList.Add(ranging)
        Select Case wrong
            Case "OneCellRow" : AddCell(0, 1, "x")
            Case "OneCellCol" : AddCell(1, 0, "x")
            Case "RangingStartRow" : ranging.mIntStartRow = 0
            Case "RangingStartCol" : ranging.mIntStartCol = 0
            Case "RangingEndRow" : ranging.mIntEndRow = 0
            Case "RangingEndCol" : ranging.mIntEndCol = 0
            ' A default ArgumentInfo leaves mIntCol at 0, which counts as unset.
            Case "OneColumnCol" : excel.AgentForOneColumn.ArgumentList.Add(New AgentForOneColumn.ArgumentInfo)
            Case "TableStartRow" : table.mIntStartRow = 0
            Case "TableStartCol" : table.mIntStartCol = 0
            Case "TableMissing" : table.mDtMain = Nothing
            Case "ExcelColumnCol" : table.mExcelColumns.Add(New ExcelColumn)
            Case "DtColumnName" : table.mDtColumns.Add(New DtColumn)
        End Select
        ' xUnit's Assert.Throws(Of Exception) requires exactly Exception, not a subclass, so the
        ' message check also pins the exception type.
        Assert.Equal(message, Assert.Throws(Of Exception)(Sub() excel.RunOperation()).Message)
        ' The folder stays empty, so validation finishes before anything is saved.
        Assert.Empty(Directory.GetFiles(folder.Folder))
    End Sub
End Class
