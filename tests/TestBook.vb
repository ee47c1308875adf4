''' <summary>A temporary folder for one test's books, and reading a saved book back with NPOI.</summary>
Public Class TestBook
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Function PathOf(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    ''' <summary>Saves form.xls, whose one sheet "Form" the given agents fill, to serve as a template.</summary>
    Public Function Form(fill As Action(Of ALRIVIK.PowerExcel.PowerExcel)) As String
        Dim excel As New ALRIVIK.PowerExcel.PowerExcel With {.FilePath = PathOf("form.xls"), .SheetName = "Form",
            .FileMode = ALRIVIK.PowerExcel.PowerExcel.FileModeEnum.NewFileCreateAndNomalSave}
        fill(excel)
        excel.RunOperation()
        Return excel.FilePath
    End Function

    Public Shared Function Read(file As String) As IWorkbook
        Using stream As New FileStream(file, FileMode.Open, FileAccess.Read)
            Return New NPOI.HSSF.UserModel.HSSFWorkbook(stream)
        End Using
    End Function

    ''' <summary>The text of a cell, "" where the cell or its row is missing or blank.</summary>
    Public Shared Function Text(sheet As ISheet, row As Integer, col As Integer) As String
        Dim cell As ICell = sheet.GetRow(row - 1)?.GetCell(col - 1)
        Return If(cell Is Nothing, "", New DataFormatter().FormatCellValue(cell))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
