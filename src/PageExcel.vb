' Builds a workbook with one sheet per row of the head table. For each head row it copies a
' template sheet to the end of the book and names it. It then hands that sheet to the page-head
' and data-table agents, together with the detail rows that match the row's key columns, and runs
' the other entered agents. The book is saved once after the last page. The current sheet lives in
' inherited fields and is pushed to the agents before each page is painted.
Imports System
Imports Microsoft.Office.Interop
Imports System.Data
Imports Microsoft.VisualBasic
Public Class PageExcel
    Inherits PowerExcel

    'Publicプロパティの作成 
    Protected mDtHead As New DataTable
    Protected mDtDetail As New DataTable
    ''' <summary>
    ''' Head column that names each sheet; if its ColumnName is empty or the row's value is null,
    ''' the counter alone becomes the name.
    ''' </summary>
    Protected mSheetColumn As New DataColumn
    ''' <summary>
    ''' Break keys read from the head row to select detail rows; AgentCheck rejects Nothing or an
    ''' empty list.
    ''' </summary>
    Protected mKeyColumns As New List(Of DataColumn)
    Protected mAgPageHead As New AgentForPageHead

    ''' <summary>
    ''' Incremented for every page and never reset in this class, so a second run on the same
    ''' instance continues the numbering.
    ''' </summary>
    Protected mIntSheetCnt As Integer = 1
    ''' <summary>
    ''' With this on, counter 3 and sheet value East give the name 3_East.
    ''' </summary>
    Protected mIsSheetNameCountUp As Boolean = False

    Public Property DtHead() As DataTable
        Get
            Return Me.mDtHead
        End Get
        Set(ByVal value As DataTable)
            Me.mDtHead = value
        End Set
    End Property
    Public Property DtDetail() As DataTable
        Get
            Return Me.mDtDetail
        End Get
        Set(ByVal value As DataTable)
            Me.mDtDetail = value
        End Set
    End Property
    Public Property SheetColumn() As DataColumn
        Get
            Return Me.mSheetColumn
        End Get
        Set(ByVal value As DataColumn)
            Me.mSheetColumn = value
        End Set
    End Property
    Public Property KeyColumns() As List(Of DataColumn)
        Get
            Return Me.mKeyColumns
        End Get
        Set(ByVal value As List(Of DataColumn))
            Me.mKeyColumns = value
        End Set
    End Property
    Public Property IsSheetNameCountUp() As Boolean
        Get
            Return Me.mIsSheetNameCountUp
        End Get
        Set(ByVal value As Boolean)
            Me.mIsSheetNameCountUp = value
        End Set
    End Property

    Public Property AgentForPageHead() As AgentForPageHead
        Get
            Return Me.mAgPageHead
        End Get
        Set(ByVal value As AgentForPageHead)
            Me.mAgPageHead = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        Me.lstAgent.Add(Me.mAgOneCell)
        Me.lstAgent.Add(Me.mAgRangingCells)
        Me.lstAgent.Add(Me.mAgOneColumn)

    End Sub
    ''' <summary>
    ''' Validation runs before the Try, so a bad setup throws before Excel starts. In new-file mode
    ''' the blank book's first sheet becomes the template; in open mode TemplateSheetName must name
    ''' a sheet of the template file.
    ''' </summary>
    Public Overrides Sub RunOperation()
        'エージェントの入力チェック 
        Me.AgentCheck()

        Try
            Me.xlsApplication = New Excel.Application
            Me.xlsApplication.DisplayAlerts = False
            Me.xlsBooks = Me.xlsApplication.Workbooks

            If Me.mFileMode = FileModeEnum.NewFileCreateAndNomalSave OrElse Me.mFileMode = FileModeEnum.NewFileCreateAndDateTimeSave Then
                Me.xlsBook = Me.xlsBooks.Add()
                Me.xlsSheets = Me.xlsBook.Worksheets
                Me.xlsSheet = Me.xlsSheets.Item(1)
                Me.mTemplateSheetName = Me.xlsSheet.Name
            Else
                Me.xlsBook = Me.xlsBooks.Open(Me.TemplateFilePath)
                Me.xlsSheets = Me.xlsBook.Worksheets
            End If
            Me.SetCommonArg()

            For Each drHead As DataRow In Me.mDtHead.Rows
                Me.CreateSheetInstans(drHead)
                Dim dt As DataTable = Me.GetDetailDt(drHead)

                ' Only the first argument entry is fed, so ArgumentList needs at least one entry;
                ' each page replaces the previous page's table.
                Me.mAgDataTable.ArgumentList(0).mDtMain = dt
                Me.mAgPageHead.mDrMain = drHead

                ' The page-head agent is not in lstAgent, so it is checked, wired and painted by
                ' hand.
                If Me.mAgPageHead.pEntryFlg Then
                    Me.mAgPageHead.Paint()
                End If

                Me.mAgDataTable.Paint()

                'エージェントの呼び出し 
                Me.AgentCall()
            Next

            Me.SaveProcess()

        Catch ex As Exception
            Throw ex
        Finally

            ' Release children before parents; the book is closed unsaved because SaveProcess has
            ' already written it.
            PowerExcelCommon.ReleaseComObject(Of Object)(Me.xlsRange)
            PowerExcelCommon.ReleaseComObject(Of Object)(Me.xlsSheet)
            PowerExcelCommon.ReleaseComObject(Of Object)(Me.xlsSheets)

            'HACK: ブックを閉じる時に、勝手に保存されてしまう（警告を無効にしても） 
            If Me.xlsBook IsNot Nothing Then Me.xlsBook.Close(False)

            PowerExcelCommon.ReleaseComObject(Of Object)(Me.xlsBook)
            PowerExcelCommon.ReleaseComObject(Of Object)(Me.xlsBooks)
            If Me.xlsApplication IsNot Nothing Then Me.xlsApplication.Quit()
            PowerExcelCommon.ReleaseComObject(Of Object)(Me.xlsApplication)

            Me.xlsRange = Nothing
            Me.xlsSheet = Nothing
            Me.xlsSheets = Nothing
            Me.xlsBook = Nothing
            Me.xlsBooks = Nothing
            Me.xlsApplication = Nothing
            GC.Collect()
        End Try

    End Sub

    ''' <summary>
    ''' Always throws; sheets here come only from DtHead rows.
    ''' </summary>
    Public Overrides Sub NextSheet(ByVal strSheetName As String)
        Throw New Exception("PageExcelクラスでこのメソッドは使用できません、DtHeadの行数分シートが作成される仕様です")
    End Sub

    ''' <summary>
    ''' Adds to the base agent checks: the page-head agent, both tables, and at least one key
    ''' column; each failure throws with a message.
    ''' </summary>
    Protected Overrides Function AgentCheck() As Boolean
        Dim agent As AgentBase = Nothing

        For Each agent In Me.lstAgent
            If agent.pEntryFlg Then
                agent.Check()
            End If
        Next

        If Me.mAgPageHead.pEntryFlg Then
            Me.mAgPageHead.Check()
        End If

        If Me.mDtDetail Is Nothing Then
            Throw New Exception("明細データテーブルのインスタンスがありません")
        End If
        If Me.mDtHead Is Nothing Then
            Throw New Exception("ヘッダデータテーブルのインスタンスがありません")
        End If

        If Me.mKeyColumns Is Nothing OrElse Me.mKeyColumns.Count = 0 Then
            Throw New Exception("ブレイクキー情報が設定されていません")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Also wires the data-table and page-head agents regardless of their flags; the page-head
    ''' agent gets the current sheet, which in open mode stays Nothing until CreateSheetInstans
    ''' runs.
    ''' </summary>
    Protected Overrides Sub SetCommonArg()
        Dim agent As AgentBase

        For Each agent In Me.lstAgent
            If agent.pEntryFlg Then
                agent.pxlsApplication = Me.xlsApplication
                agent.pxlsBooks = Me.xlsBooks
                agent.pxlsBook = Me.xlsBook
                agent.pxlsSheets = Me.xlsSheets
            End If
        Next

        Me.mAgDataTable.pxlsApplication = Me.xlsApplication
        Me.mAgDataTable.pxlsBooks = Me.xlsBooks
        Me.mAgDataTable.pxlsBook = Me.xlsBook
        Me.mAgDataTable.pxlsSheets = Me.xlsSheets

        Me.mAgPageHead.pxlsApplication = Me.xlsApplication
        Me.mAgPageHead.pxlsBooks = Me.xlsBooks
        Me.mAgPageHead.pxlsBook = Me.xlsBook
        Me.mAgPageHead.pxlsSheet = Me.xlsSheet
    End Sub

    ''' <summary>
    ''' The copy is placed after the current last sheet, so it sits at that sheet's index plus one.
    ''' Range and sheet wrappers are released before each reassignment.
    ''' </summary>
    Private Sub CreateSheetInstans(ByVal drHead As DataRow)

        Dim xlsSheetLast As Excel.Worksheet
        Dim sheetname As String
        xlsSheetLast = xlsSheets.Item(xlsSheets.Count)
        PowerExcelCommon.ReleaseComObject(Of Excel.Range)(xlsRange)
        PowerExcelCommon.ReleaseComObject(Of Excel.Worksheet)(xlsSheet)
        xlsRange = Nothing
        xlsSheet = Nothing
        xlsSheet = xlsSheets.Item(mTemplateSheetName)

        xlsSheet.Copy(, xlsSheetLast)
        PowerExcelCommon.ReleaseComObject(Of Excel.Range)(xlsRange)
        PowerExcelCommon.ReleaseComObject(Of Excel.Worksheet)(xlsSheet)

        xlsRange = Nothing
        xlsSheet = Nothing

        xlsSheet = xlsSheets.Item(xlsSheetLast.Index + 1)
        xlsSheet.Activate()
        PowerExcelCommon.ReleaseComObject(Of Excel.Worksheet)(xlsSheetLast)

        ' Duplicate names from repeated head values without counting are refused by Excel when
        ' Name is assigned.
        If mSheetColumn.ColumnName = "" OrElse drHead.IsNull(mSheetColumn) Then
            sheetname = mIntSheetCnt.ToString
        Else
            sheetname = drHead(mSheetColumn).ToString

            If mIsSheetNameCountUp Then
                sheetname = mIntSheetCnt.ToString & "_" & sheetname
            End If

        End If
        mIntSheetCnt += 1
        xlsSheet.Name = sheetname
        Dim agent As AgentBase

        For Each agent In Me.lstAgent
            If agent.pEntryFlg Then
                agent.pxlsSheet = Me.xlsSheet
            End If
        Next

        Me.mAgDataTable.pxlsSheet = Me.xlsSheet
        Me.mAgPageHead.pxlsSheet = Me.xlsSheet


    End Sub

    ''' <summary>
    ''' Returns a schema copy of DtDetail holding only rows whose key values equal the head row's;
    ''' with no match it is empty but keeps the columns.
    ''' </summary>
    Private Function GetDetailDt(ByVal drHead As DataRow) As DataTable
        Dim filter As String = ""
        Dim drDetail() As DataRow
        Dim dt As DataTable = mDtDetail.Clone

        drDetail = Nothing

        ' Each key becomes a quoted string comparison joined by AND, with single quotes doubled:
        ' key Code with value A'1 gives Code = 'A''1'. Key names are reused on the detail table,
        ' so it needs columns of the same names.
        For Each dc As DataColumn In mKeyColumns
            If filter <> "" Then
                filter &= " AND "
            End If
            filter &= dc.ColumnName & " = '"
            filter &= drHead(dc).ToString.Replace("'", "''")
            filter &= "'"
        Next
        drDetail = mDtDetail.Select(filter)

        If drDetail.Length > 0 Then
            For Each dr As DataRow In drDetail
                ' ItemArray copies the values into a new row owned by dt.
                dt.Rows.Add(dr.ItemArray)
            Next
        End If
        Return dt
    End Function
End Class
