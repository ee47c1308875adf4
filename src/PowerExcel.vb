' Drives one Excel automation run. RunOperation validates the entered agents, opens a template or
' creates a blank book, gives each entered agent the shared application, book and sheet
' references, and lets them paint in list order. It then saves, and in the Finally block releases
' the COM objects and quits Excel. The agents live in lstAgent, and the agent property setters
' swap an instance in place so list order is kept. Calling NextSheet after a run makes the next
' run reopen the file just saved.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System
Imports System.IO

Public Class PowerExcel
    ''' <summary>
    ''' Two choices in one value: start from a new book or open TemplateFilePath, and save to
    ''' FilePath as is or with a timestamp added.
    ''' </summary>
    Public Enum FileModeEnum As Integer
        '■以下の定数定義を、定数でなく、型定義にしておくことで、変更不能になる 
        NewFileCreateAndNomalSave
        NewFileCreateAndDateTimeSave
        OpenFileAndNomalSave
        OpenFileAndDateTimeSave
    End Enum

    ''' <summary>
    ''' COM references shared with the agents through SetCommonArg and released, then set to
    ''' Nothing, at the end of RunOperation.
    ''' </summary>
    Protected xlsApplication As Application = Nothing
    Protected xlsBooks As Workbooks = Nothing
    Protected xlsBook As Workbook = Nothing
    Protected xlsSheets As Sheets = Nothing
    Protected xlsSheet As Worksheet = Nothing
    Protected xlsCells As Range = Nothing
    Protected xlsRange As Range = Nothing


    'Publicプロパティの作成 
    Protected mFilePath As String
    Protected mSheetName As String
    ''' <summary>
    ''' The default mode opens the template and saves under FilePath unchanged.
    ''' </summary>
    Protected mFileMode As FileModeEnum = FileModeEnum.OpenFileAndNomalSave

    Protected mTemplateFilePath As String
    Protected mTemplateSheetName As String
    Protected mAgDataTable As New AgentForDataTable
    Protected mAgOneCell As New AgentForOneCell
    Protected mAgRangingCells As New AgentForRangingCells
    Protected mAgOneColumn As New AgentForOneColumn
    ''' <summary>
    ''' Agents visited in order by AgentCheck, SetCommonArg and AgentCall; only those with pEntryFlg
    ''' set take part.
    ''' </summary>
    Protected lstAgent As New List(Of AgentBase)

    Protected mFlgFirst As Boolean = True

    ''' <summary>
    ''' Stored as an absolute path via Path.GetFullPath, resolved against the current directory; a
    ''' null or malformed value throws there.
    ''' </summary>
    Public Overridable Property FilePath() As String
        Get
            Return Me.mFilePath
        End Get
        Set(ByVal value As String)
            Me.mFilePath = Path.GetFullPath(value)
        End Set
    End Property
    Public Overridable Property SheetName() As String
        Get
            Return Me.mSheetName
        End Get
        Set(ByVal value As String)
            Me.mSheetName = value
        End Set
    End Property
    Public Overridable Property FileMode() As FileModeEnum
        Get
            Return Me.mFileMode
        End Get
        Set(ByVal value As FileModeEnum)
            Me.mFileMode = value
        End Set
    End Property
    Public Overridable Property TemplateFilePath() As String
        Get
            Return Me.mTemplateFilePath
        End Get
        Set(ByVal value As String)
            Me.mTemplateFilePath = Path.GetFullPath(value)
        End Set
    End Property
    Public Overridable Property TemplateSheetName() As String
        Get
            Return Me.mTemplateSheetName
        End Get
        Set(ByVal value As String)
            Me.mTemplateSheetName = value
        End Set
    End Property
    Public Overridable Property AgentForDataTable() As AgentForDataTable
        Get
            Return Me.mAgDataTable
        End Get
        Set(ByVal value As AgentForDataTable)
            ' ConvertAll builds a new list with the old instance replaced by value at the same
            ' position, so paint order is unchanged.
            Me.lstAgent = Me.lstAgent.ConvertAll(Function(agent) If(agent Is Me.mAgDataTable, value, agent))
            Me.mAgDataTable = value
        End Set
    End Property
    Public Overridable Property AgentForOneCell() As AgentForOneCell
        Get
            Return Me.mAgOneCell
        End Get
        Set(ByVal value As AgentForOneCell)
            Me.lstAgent = Me.lstAgent.ConvertAll(Function(agent) If(agent Is Me.mAgOneCell, value, agent))
            Me.mAgOneCell = value
        End Set
    End Property
    Public Overridable Property AgentForRangingCells() As AgentForRangingCells
        Get
            Return Me.mAgRangingCells
        End Get
        Set(ByVal value As AgentForRangingCells)
            Me.lstAgent = Me.lstAgent.ConvertAll(Function(agent) If(agent Is Me.mAgRangingCells, value, agent))
            Me.mAgRangingCells = value
        End Set
    End Property
    Public Overridable Property AgentForOneColumn() As AgentForOneColumn
        Get
            Return Me.mAgOneColumn
        End Get
        Set(ByVal value As AgentForOneColumn)
            Me.lstAgent = Me.lstAgent.ConvertAll(Function(agent) If(agent Is Me.mAgOneColumn, value, agent))
            Me.mAgOneColumn = value
        End Set
    End Property

    ''' <summary>
    ''' Registration order here (data table, one cell, ranging cells, one column) is the order in
    ''' which agents are checked, wired and painted.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.lstAgent.Add(Me.mAgDataTable)
        Me.lstAgent.Add(Me.mAgOneCell)
        Me.lstAgent.Add(Me.mAgRangingCells)
        Me.lstAgent.Add(Me.mAgOneColumn)
    End Sub

    ''' <summary>
    ''' AgentCheck runs before the Try, so invalid agent input throws before Excel is started.
    ''' </summary>
    Public Overridable Sub RunOperation()
        Me.AgentCheck()
        Try
            '■Excelインスタンスの作成 
            Me.CreateExcelInstans()
            Me.SetCommonArg()
            Me.AgentCall()
            Me.SaveProcess()

        Catch ex As Exception
            'HACK: 何か問題が起こっても、例外を排除せずに上の階層に投げて、画面上伝えることが必要 
            Throw ex
        Finally
            '■後始末をして終了 
            ' Excelは立ち上がっても、適切に終了しないことがあり、必ず適切な終了処理を行う必要がある 
            ' 特に、プロパティにてアクセスした値が対象である。何か値を取得するたびにどうやらExcel 
            ' アプリケーションをもう一つ立ち上げているのかはわからないが、いくつか明らかにメ 
            ' モリーリークをするプロパティや関数がある。そのため、すべてのプロパティにアクセス 
            ' した場合、必ず取得・設定したプロパティの値を解放する必要がある 

            PowerExcelCommon.ReleaseComObject(Of Range)(Me.xlsRange)
            ' Wrappers are released child before parent. The book is closed without saving since
            ' SaveProcess already wrote it, Excel is quit, and the fields are cleared so another
            ' run starts fresh. GC.Collect and DoEvents let remaining wrappers be finalized.
            PowerExcelCommon.ReleaseComObject(Of Range)(Me.xlsCells)
            PowerExcelCommon.ReleaseComObject(Of Worksheet)(Me.xlsSheet)
            PowerExcelCommon.ReleaseComObject(Of Sheets)(Me.xlsSheets)

            'HACK: ブックを閉じた時に、勝手に保存されてしまう（警告を無効にしても） 
            If Me.xlsBook IsNot Nothing Then Me.xlsBook.Close(False)

            PowerExcelCommon.ReleaseComObject(Of Workbook)(Me.xlsBook)
            PowerExcelCommon.ReleaseComObject(Of Workbooks)(Me.xlsBooks)
            If Me.xlsApplication IsNot Nothing Then Me.xlsApplication.Quit()
            PowerExcelCommon.ReleaseComObject(Of Application)(Me.xlsApplication)

            Me.xlsRange = Nothing
            Me.xlsCells = Nothing
            Me.xlsSheet = Nothing
            Me.xlsSheets = Nothing
            Me.xlsBook = Nothing
            Me.xlsBooks = Nothing
            Me.xlsApplication = Nothing

            GC.Collect()
            System.Windows.Forms.Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Empties all four argument lists and clears every entry flag, so a following run paints
    ''' nothing until agents are set up again.
    ''' </summary>
    Public Overridable Sub ClearAllAgent()
        Me.mAgDataTable.ArgumentList = New List(Of AgentForDataTable.ArgumentInfo)
        Me.mAgOneCell.ArgumentList = New List(Of AgentForOneCell.ArgumentInfo)
        Me.mAgOneColumn.ArgumentList = New List(Of AgentForOneColumn.ArgumentInfo)
        Me.mAgRangingCells.ArgumentList = New List(Of AgentForRangingCells.ArgumentInfo)

        Me.mAgDataTable.pEntryFlg = False
        Me.mAgOneCell.pEntryFlg = False
        Me.mAgOneColumn.pEntryFlg = False
        Me.mAgRangingCells.pEntryFlg = False
    End Sub

    ''' <summary>
    ''' Call after a run. mFilePath then holds the name actually saved, which becomes the template;
    ''' the next run opens that file, selects or adds strSheetName, and saves back to the same path.
    ''' </summary>
    Public Overridable Sub NextSheet(ByVal strSheetName As String)
        '２シート目以降を作成するときに現在の状態を自動でセットする 
        Me.mTemplateFilePath = Me.mFilePath
        Me.mTemplateSheetName = strSheetName
        Me.mSheetName = strSheetName

        'HACK: 一度保存したらテンプレート無しで編集する？（テスト用にOpenFileにしている） 
        Me.mFileMode = FileModeEnum.OpenFileAndNomalSave
    End Sub

    ''' <summary>
    ''' Only entered agents are checked; each agent's Check decides what to reject, and this method
    ''' returns True unless one of those calls throws.
    ''' </summary>
    Protected Overridable Function AgentCheck() As Boolean
        Dim agent As AgentBase = Nothing

        For Each agent In Me.lstAgent
            If agent.pEntryFlg Then
                agent.Check()
            End If
        Next

        Return True
    End Function

    Protected Overridable Sub CreateExcelInstans()
        Me.mFlgFirst = False
        Me.xlsApplication = New Application
        Me.xlsApplication.DisplayAlerts = False
        ' For a new book, its first sheet is renamed to SheetName.
        If Me.mFileMode = FileModeEnum.NewFileCreateAndNomalSave OrElse Me.mFileMode = FileModeEnum.NewFileCreateAndDateTimeSave Then
            Me.xlsBooks = Me.xlsApplication.Workbooks
            Me.xlsBook = Me.xlsBooks.Add()
            Me.xlsSheets = Me.xlsBook.Worksheets
            Me.xlsSheet = Me.xlsSheets.Item(1)
            Me.xlsSheet.Name = Me.mSheetName
        Else
            ' If the template cannot be opened, a blank book is used instead, as in new-file mode,
            ' and the sheet lookup below is skipped.
            Try
                Me.xlsBooks = Me.xlsApplication.Workbooks
                Me.xlsBook = Me.xlsBooks.Open(Me.TemplateFilePath)
                Me.xlsSheets = Me.xlsBook.Worksheets
            Catch ex As Exception
                Me.xlsBooks = Me.xlsApplication.Workbooks
                Me.xlsBook = Me.xlsBooks.Add()
                Me.xlsSheets = Me.xlsBook.Worksheets
                Me.xlsSheet = Me.xlsSheets.Item(1)
                Me.xlsSheet.Name = Me.mSheetName
                Exit Sub
            End Try

            ' Looks up TemplateSheetName; if that fails, a sheet is added after the last one and,
            ' as Sheets.Add makes it active, ActiveSheet picks it up.
            Try
                PowerExcelCommon.ReleaseComObject(Of Range)(Me.xlsRange)
                PowerExcelCommon.ReleaseComObject(Of Range)(Me.xlsCells)
                PowerExcelCommon.ReleaseComObject(Of Worksheet)(Me.xlsSheet)

                Me.xlsSheet = Me.xlsSheets.Item(Me.mTemplateSheetName)
            Catch ex As Exception
                Dim lastSheet As Worksheet
                Dim addedSheet As Object
                Dim bookSheets As Sheets

                lastSheet = Me.xlsSheets.Item(Me.xlsSheets.Count)
                bookSheets = Me.xlsBook.Sheets
                addedSheet = bookSheets.Add(, lastSheet)

                PowerExcelCommon.ReleaseComObject(Of Worksheet)(lastSheet)
                PowerExcelCommon.ReleaseComObject(Of Object)(addedSheet)
                PowerExcelCommon.ReleaseComObject(Of Sheets)(bookSheets)

                Me.xlsSheet = Me.xlsBook.ActiveSheet
            End Try
            ' The chosen sheet is renamed to SheetName, so TemplateSheetName only selects which
            ' sheet gets written.
            Me.xlsSheet.Name = Me.mSheetName


        End If

    End Sub

    ''' <summary>
    ''' Agents with pEntryFlg off receive no references.
    ''' </summary>
    Protected Overridable Sub SetCommonArg()
        Dim agent As AgentBase

        For Each agent In Me.lstAgent
            If agent.pEntryFlg Then
                agent.pxlsApplication = Me.xlsApplication
                agent.pxlsBooks = Me.xlsBooks
                agent.pxlsBook = Me.xlsBook
                agent.pxlsSheets = Me.xlsSheets
                agent.pxlsSheet = Me.xlsSheet
            End If
        Next
    End Sub

    Protected Overridable Sub AgentCall()
        Dim agent As AgentBase = Nothing

        For Each agent In Me.lstAgent
            If agent.pEntryFlg Then
                agent.Paint()
            End If
        Next

    End Sub

    Protected Overridable Sub SaveProcess()
        Dim saveFileName As String = String.Empty
        ' Timestamp modes insert an underscore and Now as yyyyMMddHHmmss before the extension, so
        ' report.xls becomes report_ followed by 14 digits and .xls in the same directory. The
        ' book is written in xlWorkbookNormal format whatever the extension.
        If Me.mFileMode = FileModeEnum.OpenFileAndDateTimeSave OrElse Me.mFileMode = FileModeEnum.NewFileCreateAndDateTimeSave Then
            Dim fileName As String
            Dim extention As String
            Dim dirName As String
            Dim sysdate As String

            dirName = Path.GetDirectoryName(Me.mFilePath)
            fileName = Path.GetFileNameWithoutExtension(Me.mFilePath)
            extention = Path.GetExtension(Me.mFilePath)
            sysdate = Now.ToString("yyyyMMddHHmmss")
            saveFileName = dirName & "\"
            saveFileName &= fileName & "_" & sysdate
            saveFileName &= extention
        Else
            saveFileName = Me.mFilePath
        End If
        'Excelブックを保存し閉じる 
        Me.xlsBook.SaveAs(saveFileName _
                        , FileFormat:=XlFileFormat.xlWorkbookNormal)
        System.Windows.Forms.Application.DoEvents()
        ' mFilePath is updated to the name actually written, which NextSheet then uses as the next
        ' template.
        Me.mFilePath = saveFileName
    End Sub
End Class
