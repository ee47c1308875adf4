' Stand-in for Microsoft Excel, which src/ reaches over COM and which cannot run here. It is built as
' the assembly Microsoft.Office.Interop.Excel and holds only the members that src/ calls; each does
' Excel's work for real on an .xls (BIFF8) book held by NPOI. Indexes are 1-based, as in Excel.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports NPOI.HSSF.UserModel
Imports NPOI.SS
Imports NPOI.SS.Formula
Imports NPOI.SS.Formula.Udf
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFileFormat
        xlWorkbookNormal = -4143
    End Enum

    Public Enum XlBorderWeight
        xlThin = 2
        xlMedium = -4138
        xlThick = 4
    End Enum

    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
        xlInsideVertical = 11
        xlInsideHorizontal = 12
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
        xlDash = -4115
    End Enum

    Public Enum XlHAlign
        xlHAlignGeneral = 1
        xlHAlignLeft = -4131
        xlHAlignCenter = -4108
        xlHAlignRight = -4152
        xlHAlignFill = 5
        xlHAlignJustify = -4130
        xlHAlignCenterAcrossSelection = 7
        xlHAlignDistributed = -4117
    End Enum

    Public Enum XlVAlign
        xlVAlignTop = -4160
        xlVAlignCenter = -4108
        xlVAlignBottom = -4107
        xlVAlignJustify = -4130
        xlVAlignDistributed = -4117
    End Enum

    Public Class Application
        ''' <summary>
        ''' Setting DisplayAlerts changes nothing in this stub. In Excel, False suppresses prompts
        ''' such as the question asked before SaveAs replaces a file.
        ''' </summary>
        Public Property DisplayAlerts As Boolean = True
        Public ReadOnly Property Workbooks As New Workbooks

        ''' <summary>There is no Excel process to end.</summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Public Function Add() As Workbook
            Dim book As New HSSFWorkbook
            ' A new book always has the one sheet "Sheet1" here. In Excel, the number of sheets
            ' follows the application's SheetsInNewWorkbook setting.
            book.CreateSheet("Sheet1")
            Return New Workbook(book)
        End Function

        ''' <summary>Throws for Nothing or a missing or unreadable file, as Excel does.</summary>
        Public Function Open(Filename As String) As Workbook
            Using stream As New FileStream(Filename, FileMode.Open, FileAccess.Read)
                Return New Workbook(New HSSFWorkbook(stream))
            End Using
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly Book As HSSFWorkbook
        Public ReadOnly Property Sheets As Sheets

        Friend Sub New(book As HSSFWorkbook)
            Me.Book = book
            Me.Sheets = New Sheets(Me)
        End Sub

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Sheets
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return Sheets.Item(Book.ActiveSheetIndex + 1)
            End Get
        End Property

        ''' <summary>Calculates the formulas, as Excel does on saving, then writes the .xls.</summary>
        Public Sub SaveAs(Filename As String, Optional FileFormat As XlFileFormat = XlFileFormat.xlWorkbookNormal)
            Call New Evaluator(Book).EvaluateAll()
            ' FileFormat is ignored and the book is always written as .xls, whereas Excel writes
            ' the format it is given. An existing file is replaced without any prompt.
            Using stream As New FileStream(Filename, FileMode.Create)
                Book.Write(stream)
            End Using
        End Sub

        ''' <summary>NPOI's evaluator with every cell final, so that it records no dependencies between
        ''' cells: its dependency cache takes hash codes as indexes, and under Mono they can be negative.
        ''' Only NPOI's one-argument constructor sets the workbook that EvaluateAll reads.</summary>
        Private Class Evaluator
            Inherits HSSFFormulaEvaluator

            Public Sub New(book As IWorkbook)
                MyBase.New(book, New EveryCellFinal, UDFFinder.DEFAULT)
                workbook = book
            End Sub
        End Class

        Private Class EveryCellFinal
            Inherits IStabilityClassifier

            Public Overrides Function IsCellFinal(sheetIndex As Integer, rowIndex As Integer, columnIndex As Integer) As Boolean
                Return True
            End Function
        End Class

        ''' <summary>Drops the book; nothing is saved.</summary>
        Public Sub Close(Optional SaveChanges As Boolean = False)
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly Owner As Workbook

        Friend Sub New(owner As Workbook)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Owner.Book.NumberOfSheets
            End Get
        End Property

        ''' <summary>A sheet by 1-based position or by name; throws when there is none.</summary>
        Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                Dim position As Integer
                If TypeOf Index Is String Then
                    position = Owner.Book.GetSheetIndex(CStr(Index))
                Else
                    position = CInt(Index) - 1
                End If
                If position < 0 OrElse position >= Count Then
                    ' Excel reports a missing sheet with a COMException, not an ArgumentException.
                    Throw New ArgumentException("No sheet " & CStr(Index))
                End If
                Return New Worksheet(Owner, Owner.Book.GetSheetAt(position))
            End Get
        End Property

        ''' <summary>Adds an empty sheet named "SheetN", the first N unused, and activates it.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing) As Worksheet
            Dim n As Integer = 1
            Do While Owner.Book.GetSheetIndex("Sheet" & n) >= 0
                n += 1
            Loop
            ' Given neither Before nor After, Place leaves the new sheet last, whereas Excel's Add
            ' puts it before the active sheet.
            Return Place(Owner.Book.CreateSheet("Sheet" & n), Before, After)
        End Function

        ''' <summary>Moves a sheet just made at the end before or after the given one.</summary>
        Friend Function Place(sheet As ISheet, Before As Object, After As Object) As Worksheet
            If Before IsNot Nothing Then
                Owner.Book.SetSheetOrder(sheet.SheetName, CType(Before, Worksheet).Index - 1)
            ElseIf After IsNot Nothing Then
                Owner.Book.SetSheetOrder(sheet.SheetName, CType(After, Worksheet).Index)
            End If
            Dim placed As New Worksheet(Owner, sheet)
            placed.Activate()
            Return placed
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly Owner As Workbook
        Friend ReadOnly Sheet As ISheet

        Friend Sub New(owner As Workbook, sheet As ISheet)
            Me.Owner = owner
            Me.Sheet = sheet
        End Sub

        Public Property Name As String
            Get
                Return Sheet.SheetName
            End Get
            Set(value As String)
                Owner.Book.SetSheetName(Index - 1, value)
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Owner.Book.GetSheetIndex(Sheet) + 1
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 0, 0, SpreadsheetVersion.EXCEL97.LastRowIndex, SpreadsheetVersion.EXCEL97.LastColumnIndex)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return Cells.Columns
            End Get
        End Property

        ''' <summary>The rectangle that spans both corners, each an A1 address or a Range.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim first As Range = Corner(Cell1)
                Dim second As Range = Corner(If(Cell2, Cell1))
                Return New Range(Me, Math.Min(first.FirstRow, second.FirstRow), Math.Min(first.FirstCol, second.FirstCol),
                                 Math.Max(first.LastRow, second.LastRow), Math.Max(first.LastCol, second.LastCol))
            End Get
        End Property

        Private Function Corner(cell As Object) As Range
            If TypeOf cell Is Range Then
                Return CType(cell, Range)
            End If
            Dim address As CellRangeAddress = CellRangeAddress.ValueOf(CStr(cell))
            Return New Range(Me, address.FirstRow, address.FirstColumn, address.LastRow, address.LastColumn)
        End Function

        ''' <summary>Places a copy of the sheet (values, styles, merges, widths) and activates it.</summary>
        Public Sub Copy(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            ' With neither Before nor After, the copy stays in this book as the last sheet. Excel
            ' instead puts it alone into a new workbook.
            Owner.Sheets.Place(Owner.Book.CloneSheet(Index - 1), Before, After)
        End Sub

        Public Sub Activate()
            Owner.Book.SetActiveSheet(Index - 1)
            Owner.Book.SetSelectedTab(Index - 1)
        End Sub
    End Class

    ''' <summary>A rectangle on one sheet, held as 0-based corners.</summary>
    Public Class Range
        Friend ReadOnly Owner As Worksheet
        Friend ReadOnly FirstRow, FirstCol, LastRow, LastCol As Integer
        ''' <summary>True on a range got from Columns: Item(n) is then the n-th column.</summary>
        Private ReadOnly ByColumns As Boolean

        Friend Sub New(owner As Worksheet, firstRow As Integer, firstCol As Integer, lastRow As Integer, lastCol As Integer, Optional byColumns As Boolean = False)
            Me.Owner = owner
            Me.FirstRow = firstRow
            Me.FirstCol = firstCol
            Me.LastRow = lastRow
            Me.LastCol = lastCol
            Me.ByColumns = byColumns
        End Sub

        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                If ByColumns AndAlso (ColumnIndex Is Nothing OrElse ColumnIndex Is Missing.Value) Then
                    Dim col As Integer = FirstCol + CInt(RowIndex) - 1
                    Return New Range(Owner, FirstRow, col, LastRow, col)
                End If
                Dim row As Integer = FirstRow + CInt(RowIndex) - 1
                Dim column As Integer = FirstCol + CInt(ColumnIndex) - 1
                Return New Range(Owner, row, column, row, column)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Owner, FirstRow, FirstCol, LastRow, LastCol, True)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Owner, FirstRow, FirstCol, LastRow, LastCol)
            End Get
        End Property

        ''' <summary>The number of columns on a range got from Columns, else of rows.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return If(ByColumns, LastCol - FirstCol + 1, LastRow - FirstRow + 1)
            End Get
        End Property

        ''' <summary>The one value replaces what every cell holds: text, number, date or Boolean; "" empties it.
        ''' Text is read as if typed, unless the cell's number format is "@".</summary>
        Public WriteOnly Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Set(given As Object)
                ' RangeValueDataType is ignored, whereas Excel uses it to choose the form of the
                ' value.
                Dim typed As Object = If(TypeOf given Is String, AsTyped(CStr(given)), given)
                For Each cell As ICell In EachCell()
                    cell.SetCellType(CellType.Blank)
                    Dim value As Object = If(cell.CellStyle.GetDataFormatString() = "@", given, typed)
                    If value Is Nothing OrElse TypeOf value Is DBNull OrElse value.Equals("") Then
                        Continue For
                    ElseIf TypeOf value Is Boolean Then
                        cell.SetCellValue(CBool(value))
                    ElseIf TypeOf value Is Date Then
                        cell.SetCellValue(CDate(value))
                        If cell.CellStyle.DataFormat = 0 Then
                            CellUtil.SetCellStyleProperty(cell, Owner.Owner.Book, CellUtil.DATA_FORMAT, Owner.Owner.Book.CreateDataFormat().GetFormat("yyyy/m/d"))
                        End If
                    ElseIf TypeOf value Is String OrElse Not IsNumeric(value) Then
                        cell.SetCellValue(value.ToString())
                    Else
                        cell.SetCellValue(CDbl(value))
                    End If
                Next
            End Set
        End Property

        ''' <summary>Text that reads as a number or as a y/m/d date becomes one, as in Excel; other text stays.</summary>
        Private Shared Function AsTyped(text As String) As Object
            Dim number As Double, day As Date
            If Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, number) Then Return number
            If Date.TryParseExact(text, "yyyy/M/d", CultureInfo.InvariantCulture, DateTimeStyles.None, day) Then Return day
            Return text
        End Function

        ''' <summary>A text that starts with "=" is a formula; any other is a value.</summary>
        Public WriteOnly Property Formula As Object
            Set(value As Object)
                Dim text As String = CStr(value)
                If Not text.StartsWith("=") Then
                    Me.Value = text
                    Return
                End If
                For Each cell As ICell In EachCell()
                    cell.SetCellFormula(text.Substring(1))
                Next
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        Public WriteOnly Property NumberFormat As Object
            Set(value As Object)
                SetStyle(CellUtil.DATA_FORMAT, Owner.Owner.Book.CreateDataFormat().GetFormat(CStr(value)))
            End Set
        End Property

        ''' <summary>"G/標準" is Japanese Excel's local name for "General".</summary>
        Public WriteOnly Property NumberFormatLocal As Object
            Set(value As Object)
                NumberFormat = If(CStr(value) = "G/標準", "General", value)
            End Set
        End Property

        Public WriteOnly Property WrapText As Object
            Set(value As Object)
                SetStyle(CellUtil.WRAP_TEXT, CBool(value))
            End Set
        End Property

        Public WriteOnly Property ShrinkToFit As Object
            Set(value As Object)
                SetStyle(CellUtil.SHRINK_TO_FIT, CBool(value))
            End Set
        End Property

        Public WriteOnly Property HorizontalAlignment As Object
            Set(value As Object)
                Dim align As HorizontalAlignment
                Select Case CType(value, XlHAlign)
                    Case XlHAlign.xlHAlignLeft : align = UserModel.HorizontalAlignment.Left
                    Case XlHAlign.xlHAlignCenter : align = UserModel.HorizontalAlignment.Center
                    Case XlHAlign.xlHAlignRight : align = UserModel.HorizontalAlignment.Right
                    Case XlHAlign.xlHAlignFill : align = UserModel.HorizontalAlignment.Fill
                    Case XlHAlign.xlHAlignJustify : align = UserModel.HorizontalAlignment.Justify
                    Case XlHAlign.xlHAlignCenterAcrossSelection : align = UserModel.HorizontalAlignment.CenterSelection
                    Case XlHAlign.xlHAlignDistributed : align = UserModel.HorizontalAlignment.Distributed
                    Case Else : align = UserModel.HorizontalAlignment.General
                End Select
                SetStyle(CellUtil.ALIGNMENT, CShort(align))
            End Set
        End Property

        Public WriteOnly Property VerticalAlignment As Object
            Set(value As Object)
                Dim align As VerticalAlignment
                Select Case CType(value, XlVAlign)
                    Case XlVAlign.xlVAlignTop : align = UserModel.VerticalAlignment.Top
                    Case XlVAlign.xlVAlignCenter : align = UserModel.VerticalAlignment.Center
                    Case XlVAlign.xlVAlignJustify : align = UserModel.VerticalAlignment.Justify
                    Case XlVAlign.xlVAlignDistributed : align = UserModel.VerticalAlignment.Distributed
                    Case Else : align = UserModel.VerticalAlignment.Bottom
                End Select
                SetStyle(CellUtil.VERTICAL_ALIGNMENT, CShort(align))
            End Set
        End Property

        ''' <summary>True merges the range, keeping only the top-left value, as Excel does.</summary>
        Public WriteOnly Property MergeCells As Object
            Set(value As Object)
                ' False returns at once and leaves any merge in place, whereas Excel unmerges the
                ' range.
                If Not CBool(value) OrElse (FirstRow = LastRow AndAlso FirstCol = LastCol) Then Return
                Dim sheet As ISheet = Owner.Sheet
                For i As Integer = sheet.NumMergedRegions - 1 To 0 Step -1
                    Dim region As CellRangeAddress = sheet.GetMergedRegion(i)
                    If region.FirstRow <= LastRow AndAlso FirstRow <= region.LastRow AndAlso
                       region.FirstColumn <= LastCol AndAlso FirstCol <= region.LastColumn Then sheet.RemoveMergedRegion(i)
                Next
                For Each cell As ICell In EachCell()
                    If cell.RowIndex <> FirstRow OrElse cell.ColumnIndex <> FirstCol Then cell.SetCellType(CellType.Blank)
                Next
                sheet.AddMergedRegion(New CellRangeAddress(FirstRow, LastRow, FirstCol, LastCol))
            End Set
        End Property

        ''' <summary>The merged region that holds the top-left cell, else that cell alone.</summary>
        Public ReadOnly Property MergeArea As Range
            Get
                For i As Integer = 0 To Owner.Sheet.NumMergedRegions - 1
                    Dim region As CellRangeAddress = Owner.Sheet.GetMergedRegion(i)
                    If region.IsInRange(FirstRow, FirstCol) Then
                        Return New Range(Owner, region.FirstRow, region.FirstColumn, region.LastRow, region.LastColumn)
                    End If
                Next
                Return New Range(Owner, FirstRow, FirstCol, FirstRow, FirstCol)
            End Get
        End Property

        ''' <summary>Sets the width, in characters, of every column the range spans.</summary>
        Public WriteOnly Property ColumnWidth As Object
            Set(value As Object)
                For col As Integer = FirstCol To LastCol
                    Owner.Sheet.SetColumnWidth(col, CInt(CDbl(value) * 256))
                Next
            End Set
        End Property

        Public Sub AutoFit()
            For col As Integer = FirstCol To LastCol
                Owner.Sheet.AutoSizeColumn(col)
            Next
        End Sub

        Friend Iterator Function EachCell() As IEnumerable(Of ICell)
            For row As Integer = FirstRow To LastRow
                Dim sheetRow As IRow = CellUtil.GetRow(row, Owner.Sheet)
                For col As Integer = FirstCol To LastCol
                    Yield CellUtil.GetCell(sheetRow, col)
                Next
            Next
        End Function

        ''' <summary>Each cell takes an equal existing style or a new one.</summary>
        Friend Sub SetStyle(name As String, value As Object)
            For Each cell As ICell In EachCell()
                CellUtil.SetCellStyleProperty(cell, Owner.Owner.Book, name, value)
            Next
        End Sub

        ''' <summary>Gives each cell a found or new font like its own, with one change.</summary>
        Friend Sub ChangeFont(change As Action(Of FontLook))
            Dim book As HSSFWorkbook = Owner.Owner.Book
            For Each cell As ICell In EachCell()
                Dim f As IFont = cell.CellStyle.GetFont(book)
                Dim look As New FontLook With {.Boldweight = f.Boldweight, .Color = f.Color, .Height = CShort(f.FontHeight), .Name = f.FontName,
                                               .Italic = f.IsItalic, .Strikeout = f.IsStrikeout, .TypeOffset = f.TypeOffset, .Underline = f.Underline}
                change(look)
                f = book.FindFont(look.Boldweight, look.Color, look.Height, look.Name, look.Italic, look.Strikeout, look.TypeOffset, look.Underline)
                If f Is Nothing Then
                    f = book.CreateFont()
                    f.Boldweight = look.Boldweight
                    f.Color = look.Color
                    f.FontHeight = look.Height
                    f.FontName = look.Name
                    f.IsItalic = look.Italic
                    f.IsStrikeout = look.Strikeout
                    f.TypeOffset = look.TypeOffset
                    f.Underline = look.Underline
                End If
                CellUtil.SetFont(cell, book, f)
            Next
        End Sub
    End Class

    ''' <summary>What a font looks like, so that an equal one in the book is found before one is made.</summary>
    Friend Class FontLook
        Public Boldweight, Color, Height As Short
        Public Name As String
        Public Italic, Strikeout As Boolean
        Public TypeOffset As FontSuperScript
        Public Underline As FontUnderlineType
    End Class

    Public Class Font
        Private ReadOnly Target As Range

        Friend Sub New(target As Range)
            Me.Target = target
        End Sub

        Public WriteOnly Property Size As Object
            Set(value As Object)
                Target.ChangeFont(Sub(f) f.Height = CShort(CDbl(value) * 20))
            End Set
        End Property

        Public WriteOnly Property Bold As Object
            Set(value As Object)
                Target.ChangeFont(Sub(f) f.Boldweight = If(CBool(value), FontBoldWeight.Bold, FontBoldWeight.Normal))
            End Set
        End Property

        Public WriteOnly Property Italic As Object
            Set(value As Object)
                Target.ChangeFont(Sub(f) f.Italic = CBool(value))
            End Set
        End Property

        ''' <summary>True is a single underline.</summary>
        Public WriteOnly Property Underline As Object
            Set(value As Object)
                ' Any nonzero value counts as True, so Excel's xlUnderlineStyleDouble also comes
                ' out as a single underline here.
                Target.ChangeFont(Sub(f) f.Underline = If(CBool(value), FontUnderlineType.Single, FontUnderlineType.None))
            End Set
        End Property

        Public WriteOnly Property Name As Object
            Set(value As Object)
                Target.ChangeFont(Sub(f) f.Name = CStr(value))
            End Set
        End Property

        ''' <summary>ColorIndex n is the book's palette entry n, HSSF index n + 7.</summary>
        Public WriteOnly Property ColorIndex As Object
            Set(value As Object)
                Target.ChangeFont(Sub(f) f.Color = CShort(CInt(value) + 7))
            End Set
        End Property
    End Class

    Public Class Interior
        Private ReadOnly Target As Range

        Friend Sub New(target As Range)
            Me.Target = target
        End Sub

        ''' <summary>A solid fill of palette entry n.</summary>
        Public WriteOnly Property ColorIndex As Object
            Set(value As Object)
                Target.SetStyle(CellUtil.FILL_FOREGROUND_COLOR, CShort(CInt(value) + 7))
                Target.SetStyle(CellUtil.FILL_PATTERN, CShort(FillPattern.SolidForeground))
            End Set
        End Property
    End Class

    Public Class Borders
        Private ReadOnly Target As Range

        Friend Sub New(target As Range)
            Me.Target = target
        End Sub

        Public ReadOnly Property Item(Index As XlBordersIndex) As Border
            Get
                Return New Border(Target, Index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One edge or the inside lines of a range. An .xls cell keeps line style and weight as one
    ''' value, so each setter keeps the other half from the line as it stands.
    ''' </summary>
    Public Class Border
        Private ReadOnly Target As Range
        Private ReadOnly Index As XlBordersIndex

        Friend Sub New(target As Range, index As XlBordersIndex)
            Me.Target = target
            Me.Index = index
        End Sub

        Public WriteOnly Property LineStyle As Object
            Set(value As Object)
                Dim standing As BorderStyle = StandingLine()
                Dim weight As XlBorderWeight = If(standing = BorderStyle.Medium OrElse standing = BorderStyle.MediumDashed, XlBorderWeight.xlMedium,
                                               If(standing = BorderStyle.Thick, XlBorderWeight.xlThick, XlBorderWeight.xlThin))
                ' Any value other than xlDash draws a continuous line. Excel's xlLineStyleNone,
                ' which removes the line, does not do that here.
                Apply(CType(value, XlLineStyle), weight)
            End Set
        End Property

        Public WriteOnly Property Weight As Object
            Set(value As Object)
                Dim standing As BorderStyle = StandingLine()
                Dim dashed As Boolean = standing = BorderStyle.Dashed OrElse standing = BorderStyle.MediumDashed
                Apply(If(dashed, XlLineStyle.xlDash, XlLineStyle.xlContinuous), CType(value, XlBorderWeight))
            End Set
        End Property

        Private Function StandingLine() As BorderStyle
            Dim row As Integer = If(Index = XlBordersIndex.xlEdgeBottom, Target.LastRow, Target.FirstRow)
            Dim col As Integer = If(Index = XlBordersIndex.xlEdgeRight, Target.LastCol, Target.FirstCol)
            Dim style As ICellStyle = CellUtil.GetCell(CellUtil.GetRow(row, Target.Owner.Sheet), col).CellStyle
            Select Case Index
                Case XlBordersIndex.xlEdgeTop : Return style.BorderTop
                Case XlBordersIndex.xlEdgeLeft : Return style.BorderLeft
                Case XlBordersIndex.xlEdgeRight, XlBordersIndex.xlInsideVertical : Return style.BorderRight
                Case Else : Return style.BorderBottom
            End Select
        End Function

        Private Sub Apply(line As XlLineStyle, weight As XlBorderWeight)
            Dim style As BorderStyle
            If line = XlLineStyle.xlDash Then
                style = If(weight = XlBorderWeight.xlThin, BorderStyle.Dashed, BorderStyle.MediumDashed)
            Else
                ' A weight other than xlThin or xlMedium gives a thick line. So Excel's xlHairline
                ' (1), its thinnest weight, comes out thick here.
                style = If(weight = XlBorderWeight.xlThin, BorderStyle.Thin, If(weight = XlBorderWeight.xlMedium, BorderStyle.Medium, BorderStyle.Thick))
            End If
            Dim value As Short = CShort(style)
            Dim r As Range = Target
            Select Case Index
                Case XlBordersIndex.xlEdgeTop : Edge(r.FirstRow, r.FirstCol, r.FirstRow, r.LastCol, CellUtil.BORDER_TOP, value)
                Case XlBordersIndex.xlEdgeBottom : Edge(r.LastRow, r.FirstCol, r.LastRow, r.LastCol, CellUtil.BORDER_BOTTOM, value)
                Case XlBordersIndex.xlEdgeLeft : Edge(r.FirstRow, r.FirstCol, r.LastRow, r.FirstCol, CellUtil.BORDER_LEFT, value)
                Case XlBordersIndex.xlEdgeRight : Edge(r.FirstRow, r.LastCol, r.LastRow, r.LastCol, CellUtil.BORDER_RIGHT, value)
                Case XlBordersIndex.xlInsideHorizontal
                    Edge(r.FirstRow, r.FirstCol, r.LastRow - 1, r.LastCol, CellUtil.BORDER_BOTTOM, value)
                    Edge(r.FirstRow + 1, r.FirstCol, r.LastRow, r.LastCol, CellUtil.BORDER_TOP, value)
                Case XlBordersIndex.xlInsideVertical
                    Edge(r.FirstRow, r.FirstCol, r.LastRow, r.LastCol - 1, CellUtil.BORDER_RIGHT, value)
                    Edge(r.FirstRow, r.FirstCol + 1, r.LastRow, r.LastCol, CellUtil.BORDER_LEFT, value)
            End Select
        End Sub

        Private Sub Edge(firstRow As Integer, firstCol As Integer, lastRow As Integer, lastCol As Integer, name As String, value As Short)
            If lastRow < firstRow OrElse lastCol < firstCol Then Return
            Call New Range(Target.Owner, firstRow, firstCol, lastRow, lastCol).SetStyle(name, value)
        End Sub
    End Class

End Namespace
