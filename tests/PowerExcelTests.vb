Imports ALRIVIK.PowerExcel

Public Class PowerExcelTests

    <Fact>
    Public Sub NewBookHoldsTheSheetNameAndTheTwoCellValues()
        Using folder As New TestBook
            Dim excel As New PowerExcel With {.FilePath = folder.PathOf("report.xls"), .SheetName = "売上",
                                              .FileMode = PowerExcel.FileModeEnum.NewFileCreateAndNomalSave}
            excel.AgentForOneCell.ArgumentList.Add(New AgentForOneCell.ArgumentInfo With {.mIntRow = 1, .mIntCol = 1, .mStrValue = "Title"})
            excel.AgentForOneCell.ArgumentList.Add(New AgentForOneCell.ArgumentInfo With {.mIntRow = 3, .mIntCol = 2, .mStrValue = "B3"})
            excel.RunOperation()

            Dim sheet As ISheet = TestBook.Read(folder.PathOf("report.xls")).GetSheet("売上")
            Assert.Equal("Title", TestBook.Text(sheet, 1, 1))
            Assert.Equal("B3", TestBook.Text(sheet, 3, 2))
        End Using
    End Sub
End Class
