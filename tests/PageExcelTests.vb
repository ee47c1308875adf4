Imports ALRIVIK.PowerExcel

Public Class PageExcelTests
    Implements IDisposable

    Private ReadOnly folder As New TestBook
    Private ReadOnly head As New DataTable
    Private ReadOnly detail As New DataTable
    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards. So every test starts
    ''' from these head and detail rows and the one DataTable agent, and writes a new book.
    ''' </summary>
    Private ReadOnly excel As New PageExcel With {.DtHead = head, .DtDetail = detail, .FileMode = PowerExcel.FileModeEnum.NewFileCreateAndNomalSave}

    ''' <summary>Three head rows, keyed by Code (one with a quote in it); the third has no Title.</summary>
    Public Sub New()
        head.Columns.Add("Code")
        head.Columns.Add("Title")
        head.Columns.Add("Manager")
        head.Rows.Add("A", "East", "Sato")
        ' There is no Manager here, so West's A1 stays empty in the first test even though that
        ' entry has text before and after it.
        head.Rows.Add("B'2", "West", Nothing)
        ' There is no Title here, so when sheets are named by Title, this one falls back to its
        ' count, 3.
        head.Rows.Add("C", Nothing, "Ito")
        detail.Columns.Add("Code")
        detail.Columns.Add("Item")
        detail.Columns.Add("Qty", GetType(Integer))
        detail.Rows.Add("A", "pen", 1)
        detail.Rows.Add("B'2", "ink", 2)
        detail.Rows.Add("A", "cap", 3)
        detail.Rows.Add("C", "box", 4)
        excel.FilePath = folder.PathOf("pages.xls")
        excel.KeyColumns.Add(head.Columns("Code"))
        ' With no mDtMain, each sheet gets the detail rows whose Code matches its head row, with
        ' the header at row 3, column 1.
        excel.AgentForDataTable.ArgumentList.Add(New AgentForDataTable.ArgumentInfo With {.mIntStartRow = 3, .mIntStartCol = 1})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        folder.Dispose()
    End Sub

    Private Function Run() As IWorkbook
        excel.RunOperation()
        ' Reads back the saved file, so the asserts check what was written rather than the objects
        ' in memory.
        Return TestBook.Read(excel.FilePath)
    End Function

    Private Shared Function Names(book As IWorkbook) As String
        Return String.Join(" ", Enumerable.Range(0, book.NumberOfSheets).Select(Function(i) book.GetSheetName(i)))
    End Function

    ''' <summary>
    ''' Joins the cells in columns 1 to 3 of each row with "/". An empty row reads "//", which marks
    ''' where the detail rows end.
    ''' </summary>
    Private Shared Function Rows(sheet As ISheet, first As Integer, last As Integer) As String
        Return String.Join(" ", Enumerable.Range(first, last - first + 1).Select(
            Function(row) TestBook.Text(sheet, row, 1) & "/" & TestBook.Text(sheet, row, 2) & "/" & TestBook.Text(sheet, row, 3)))
    End Function

    Private Sub AddHead(col As Integer, name As String, Optional before As String = "", Optional after As String = "")
        excel.AgentForPageHead.ArgumentList.Add(New AgentForPageHead.ArgumentInfo With {
            .mIntRow = 1, .mIntCol = col, .mStrColName = name, .mStrBeforeValue = before, .mStrAfterValue = after})
    End Sub

    <Fact>
    Public Sub EachHeadRowGetsASheetWithItsFieldsItsDetailRowsAndTheOtherAgents()
        excel.SheetColumn = head.Columns("Title")
        AddHead(1, "Manager", "担当:", "様")
        excel.AgentForOneCell.ArgumentList.Add(New AgentForOneCell.ArgumentInfo With {.mIntRow = 1, .mIntCol = 5, .mStrValue = "共通"})
        excel.AgentForRangingCells.ArgumentList.Add(New AgentForRangingCells.ArgumentInfo With {
            .mIntStartRow = 2, .mIntStartCol = 5, .mIntEndRow = 2, .mIntEndCol = 6, .mStrValue = "R", .mIsJoin = True})
        excel.AgentForOneColumn.ArgumentList.Add(New AgentForOneColumn.ArgumentInfo With {.mIntCol = 5, .mColWidth = 25})
        Dim book As IWorkbook = Run()

        ' The new book's own empty Sheet1 stays first, and the head row with no Title is named by
        ' its count.
        Assert.Equal("Sheet1 East West 3", Names(book))
        Assert.Equal(0, book.GetSheet("Sheet1").PhysicalNumberOfRows)
        Assert.Equal("担当:Sato様", TestBook.Text(book.GetSheet("East"), 1, 1))
        Assert.Equal("", TestBook.Text(book.GetSheet("West"), 1, 1))
        ' East holds only Code A rows, in detail order (pen, then cap), and row 6 is empty.
        Assert.Equal("Code/Item/Qty A/pen/1 A/cap/3 //", Rows(book.GetSheet("East"), 3, 6))
        Assert.Equal("B'2/ink/2 //", Rows(book.GetSheet("West"), 4, 5))
        Assert.Equal("C/box/4 //", Rows(book.GetSheet("3"), 4, 5))
        For Each sheet As ISheet In {book.GetSheet("East"), book.GetSheet("West"), book.GetSheet("3")}
            Assert.Equal({"共通", "R", "E2:F2"}, {TestBook.Text(sheet, 1, 5), TestBook.Text(sheet, 2, 5), sheet.GetMergedRegion(0).FormatAsString()})
            ' A width of 25 characters is 25 × 256 in NPOI's units. GetColumnWidth is 0-based, so
            ' 4 is column 5.
            Assert.Equal(25 * 256, sheet.GetColumnWidth(4))
        Next
    End Sub

    <Fact>
    Public Sub TemplateSheetIsCopiedFromTheOpenedBookAndThe7thHeadEntryWritesTheTrialNotice()
        excel.FileMode = PowerExcel.FileModeEnum.OpenFileAndNomalSave
        ' The template book has a sheet Form with 帳票 in E2. Form stays first, and each head row's
        ' sheet is a copy of it.
        excel.TemplateFilePath = folder.Form(Sub(form) form.AgentForOneCell.ArgumentList.Add(
            New AgentForOneCell.ArgumentInfo With {.mIntRow = 2, .mIntCol = 5, .mStrValue = "帳票"}))
        excel.TemplateSheetName = "Form"
        ' Seven entries on Code fill A1 to G1. The seventh, G1, gets the fixed notice, while F1
        ' still gets the Code.
        For col As Integer = 1 To 7
            AddHead(col, "Code")
        Next
        Dim book As IWorkbook = Run()

        Assert.Equal("Form 1 2 3", Names(book))
        Dim sheet As ISheet = book.GetSheet("2")
        Assert.Equal({"帳票", "B'2", "B'2", "お試し版機能制御"}, {TestBook.Text(sheet, 2, 5), TestBook.Text(sheet, 1, 1), TestBook.Text(sheet, 1, 6), TestBook.Text(sheet, 1, 7)})
    End Sub

    <Theory>
    <InlineData(False, False, "Sheet1 1 2 3")>
    <InlineData(True, False, "Sheet1 East West 3")>
    <InlineData(True, True, "Sheet1 1_East 2_West 3")>
    Public Sub SheetsAreNamedByTheSheetColumnOrByTheirCount(bySheetColumn As Boolean, countUp As Boolean, expected As String)
        If bySheetColumn Then excel.SheetColumn = head.Columns("Title")
        excel.IsSheetNameCountUp = countUp
        Assert.Equal(expected, Names(Run()))
    End Sub

    <Theory>
    <InlineData("KeyColumns", "ブレイクキー情報が設定されていません")>
    <InlineData("DtHead", "ヘッダデータテーブルのインスタンスがありません")>
    <InlineData("DtDetail", "明細データテーブルのインスタンスがありません")>
    Public Sub MissingInputStopsTheRunBeforeAFileIsWritten(missing As String, message As String)
        Select Case missing
            Case "KeyColumns" : excel.KeyColumns.Clear()
            Case "DtHead" : excel.DtHead = Nothing
            Case "DtDetail" : excel.DtDetail = Nothing
        End Select
        ' Each missing input throws before anything is written, so the folder is still empty
        ' afterwards.
        Assert.Equal(message, Assert.Throws(Of Exception)(Sub() excel.RunOperation()).Message)
        Assert.Empty(Directory.GetFiles(folder.Folder))
    End Sub

    <Fact>
    Public Sub ATemplateThatCannotBeOpenedStopsTheRunWithItsOwnError()
        excel.FileMode = PowerExcel.FileModeEnum.OpenFileAndNomalSave
        excel.TemplateFilePath = folder.PathOf("missing.xls")
        ' Assert.Throws requires this exact type, so the open error comes through as it is, not
        ' wrapped in the class's own message.
        Assert.Throws(Of FileNotFoundException)(Sub() excel.RunOperation())
    End Sub

    <Fact>
    Public Sub NextSheetIsRefused()
        ' PageExcel makes one sheet per DtHead row, so it refuses NextSheet with this message.
        Assert.Equal("PageExcelクラスでこのメソッドは使用できません、DtHeadの行数分シートが作成される仕様です",
                     Assert.Throws(Of Exception)(Sub() excel.NextSheet("x")).Message)
    End Sub
End Class
