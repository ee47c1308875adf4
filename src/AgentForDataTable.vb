' Writes DataTables onto the worksheet, one ArgumentInfo entry each, in a fixed order per entry:
' header captions, formats for the configured sheet columns, data values, borders, then optional
' column auto-fit. The row and column cursors are passed ByRef, so each step leaves them one past
' what it wrote, and the border step uses them as the far edge. Column and row steps follow merged
' cells found on the row below the start cell and in the column right of it, so a template's
' merges shape the layout. Deleted columns take no sheet column, and group columns hide values
' repeated from the previous row.
Imports Microsoft.Office.Interop
Imports System
Imports system.Collections
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' データテーブルを内容としてエージェント
''' (1)任意のセルからデータテーブルの情報を記入する
''' </summary>
''' <remarks></remarks>
Public Class AgentForDataTable
    Inherits AgentBase

#Region "エージェント引数情報クラス"
    ''' <summary>
    ''' エージェント引数情報クラス
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ArgumentInfo

        ''' <summary>
        ''' The defaults give a header with no fill, no borders and a start cell of (1,1), so
        ''' CheckArg's zero checks only catch a start explicitly set to 0. The three lists start
        ''' empty, which means no grouping, no column formats and no deleted columns.
        ''' </summary>
        Sub New()
            Me.mDtMain = New DataTable
            Me.mIsHeader = True
            Me.mHeaderColor = ColorInfoEnum.color指定しない
            Me.mIntStartRow = 1
            Me.mIntStartCol = 1
            Me.mIsStringFormat = False
            Me.mBorderInfo = BorderTypeEnum.B01_罫線なし
            Me.mBorderWeightInfo = BorderWeightTypeEnum.B01_全て細線
            Me.mBorderWeightChangeInfo = BorderWeightChangeEnum.B01_変更なし
            Me.mIsAutoFit = False
            Me.mGroupColumn = New List(Of DataColumn)
            Me.mExcelColumns = New List(Of ExcelColumn)
            Me.mDtColumns = New List(Of DtColumn)
        End Sub

        ''' <summary>
        ''' Source table whose column order sets the output order; each column not marked for
        ''' deletion in mDtColumns takes one sheet column, or one merged span.
        ''' </summary>
        Public mDtMain As DataTable

        ''' <summary>見出し項目出力の有無</summary>
        ''' <remarks>true=出力する、false=出力しない(default true)</remarks>
        Public mIsHeader As Boolean
        ''' <summary>見出し項目の背景色</summary>
        ''' <remarks>default 背景色指定なし</remarks>
        Public mHeaderColor As ColorInfoEnum
        ''' <summary>開始行インデックス</summary>
        ''' <remarks>必ず指定する事</remarks>
        Public mIntStartRow As Integer
        ''' <summary>開始列インデックス</summary>
        ''' <remarks>必ず指定する事</remarks>
        Public mIntStartCol As Integer
        ''' <summary>数値書式指定</summary>
        ''' <remarks>
        ''' 常に文字列として取り扱い出力する(0落ち対策)
        ''' False=しない
        ''' True=常にの文字列として取り扱う
        ''' </remarks>
        Public mIsStringFormat As Boolean
        ''' <summary>罫線基本形</summary>
        ''' <remarks>default 罫線なし</remarks>
        Public mBorderInfo As BorderTypeEnum
        ''' <summary>罫線太さ基本形</summary>
        ''' <remarks>default 太さ細線</remarks>
        Public mBorderWeightInfo As BorderWeightTypeEnum
        ''' <summary>全ての罫線の太さ変更</summary>
        ''' <remarks>default 指定なし</remarks>
        Public mBorderWeightChangeInfo As BorderWeightChangeEnum
        ''' <summary>列幅の自動調整</summary>
        ''' <remarks>True=調整するfalse=しない</remarks>
        Public mIsAutoFit As Boolean
        ''' <summary>入力中値制御項目</summary>
        ''' <remarks>複数入力が可能。指定順序は制御順序</remarks>
        Public mGroupColumn As List(Of DataColumn)
        ''' <summary>
        ''' Formats applied by PaintColumn. Each mIntCol is a 1-based position counted from
        ''' mIntStartCol, so mIntCol 1 targets the start column, and CheckArg rejects values of 0 or
        ''' less.
        ''' </summary>
        Public mExcelColumns As List(Of ExcelColumn)
        ''' <summary>データテーブル列情報項目</summary>
        ''' <remarks></remarks>
        Public mDtColumns As List(Of DtColumn)

        ''' <summary>エクセル内での列情報</summary>
        ''' <remarks></remarks>
        Public Class ExcelColumn
            Inherits AgentBase.CellsInfoBase

            ''' <summary>
            ''' mColWidth -1 means the width is left alone, and mIntCol 0 fails CheckArg, so each
            ''' ExcelColumn needs mIntCol set before use.
            ''' </summary>
            Public Sub New()
                Me.mIntCol = 0
                Me.mColWidth = -1
                Me.mColAutoFit = False
            End Sub

            ''' <summary>出力先の列インデックス</summary>
            Public mIntCol As Integer
            ''' <summary>列幅</summary>
            ''' <remarks>デフォルト -1</remarks>
            Public mColWidth As Integer
            ''' <summary>列幅自動調整</summary>
            ''' <remarks>true=にする、false-しない(default false)</remarks>
            Public mColAutoFit As Boolean
        End Class

        ''' <summary>データテーブル列情報(メイン)</summary>
        ''' <remarks></remarks>
        Public Class DtColumn
            ''' <summary>
            ''' An empty mColName fails CheckArg; IsDeleteCol compares the name against DataTable
            ''' column names.
            ''' </summary>
            Sub New()
                Me.mColName = ""
                Me.mIsDelete = False
            End Sub
            ''' <summary>列名</summary>
            Public mColName As String
            ''' <summary>削除の是非</summary>
            ''' <remarks>true=削除する、false=削除しない</remarks>
            Public mIsDelete As Boolean
        End Class

    End Class
#End Region

#Region "プロパティ定義"
    ''' <summary>
    ''' Each entry is written on its own, in list order, by WriteOperation.
    ''' </summary>
    Private mInfoList As List(Of ArgumentInfo)
    Public Property ArgumentList() As List(Of ArgumentInfo)
        Get
            ' Reading the list sets mEntryFlg just as assigning one does, so entries added through
            ' the getter count the same as a newly assigned list.
            mEntryFlg = True
            Return mInfoList
        End Get
        Set(ByVal value As List(Of ArgumentInfo))
            mEntryFlg = True
            mInfoList = value
        End Set
    End Property

    ''' <summary>
    ''' Starts with an empty list, so an agent with nothing added writes nothing.
    ''' </summary>
    Public Sub New()
        Me.mInfoList = New List(Of ArgumentInfo)
    End Sub

#End Region

#Region "一般メソッド"
    ''' <summary>
    ''' データテーブル内容を記入する
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub WriteOperation()

        Dim rowIdx As Integer                       '記入演算行インデックス
        Dim colIdx As Integer                       '記入演算列インデックス

        ' rowIdx and colIdx are reset from each entry's start cell, so one entry never continues
        ' from another entry's cursors.
        For Each oneInfo In Me.mInfoList
            '------------------------------------
            '   開始行インデックスの取得
            '------------------------------------
            rowIdx = oneInfo.mIntStartRow
            colIdx = oneInfo.mIntStartCol
            '------------------------------------
            '   ヘッダ機能編
            '------------------------------------
            If oneInfo.mIsHeader = True Then
                ' With a header, PaintHeader leaves rowIdx on the row below the captions and
                ' colIdx one past the last caption column; without one, rowIdx stays on the start
                ' row.
                PaintHeader(oneInfo, rowIdx, colIdx)
            End If
            '------------------------------------
            '   列機能の編集
            '------------------------------------
            Dim intStopRowIdx As Integer = rowIdx + oneInfo.mDtMain.Rows.Count
            ' When each data row takes one sheet row, intStopRowIdx is one past the last data row:
            ' start row 3 with a header gives rowIdx 4, and 4 data rows give 8, so PaintColumn
            ' formats rows 3 to 7. Column formats are applied before any value is written.
            PaintColumn(oneInfo, intStopRowIdx)
            '------------------------------------
            '   記録部の記入
            '------------------------------------
            PaintDetail_Sample(oneInfo, rowIdx, colIdx)
            '------------------------------------
            '   罫線の編集
            '------------------------------------
            If oneInfo.mBorderInfo <> AgentBase.BorderTypeEnum.B01_罫線なし Then
                ' PaintBorder reads rowIdx and colIdx as the detail pass left them, one past the
                ' last row and column written, so the borders end at the last data cell.
                PaintBorder(oneInfo, rowIdx, colIdx)
            End If
            '------------------------------------
            '   列のフォーマット
            '------------------------------------
            If oneInfo.mIsAutoFit Then
                ' Counts every DataTable column from mIntStartCol, deleted or not, and does not
                ' follow merged spans the way the writing steps do.
                For i As Integer = 0 To oneInfo.mDtMain.Columns.Count - 1
                    Dim intIdx As Integer = oneInfo.mIntStartCol + i
                    PowerExcelCommon.ReleaseComObject(xlsRange)
                    ' This pass works through xlsSheet.Columns instead of RangeSet, and hands each
                    ' column object and the Columns collection to ReleaseComObject once AutoFit is
                    ' done.
                    Dim xlsColumns As Excel.Range = xlsSheet.Columns
                    ' Columns.Item with a single number picks the whole sheet column at that
                    ' 1-based index.
                    Dim xlsColumn As Excel.Range = xlsColumns.Item(intIdx, Missing.Value)
                    xlsColumn.AutoFit()
                    PowerExcelCommon.ReleaseComObject(xlsColumn)
                    PowerExcelCommon.ReleaseComObject(xlsColumns)
                    PowerExcelCommon.ReleaseComObject(xlsRange)
                Next
            End If
            ' The shared xlsRange goes to ReleaseComObject after each entry, whichever optional
            ' steps ran.
            PowerExcelCommon.ReleaseComObject(xlsRange)
        Next

    End Sub

    ''' <summary>
    ''' ヘッダの記入
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PaintHeader(oneInfo As ArgumentInfo, ByRef rowIdx As Integer, ByRef colIdx As Integer)
        ' Captions are written, not column names; a column whose Caption was never set shows its
        ' ColumnName, which is what DataColumn returns by default.
        Dim lstColCaption As New List(Of String)      '1行目に表示するヘッダリスト

        ' Deleted columns are dropped here, so lstColCaption holds the same columns, in the same
        ' order, that the detail pass writes.
        For Each oneCol As System.Data.DataColumn In oneInfo.mDtMain.Columns
            If IsDeleteCol(oneInfo, oneCol.ColumnName) = True Then
                '------------------------------------
                '   削除された列は出力しない
                '------------------------------------
            Else
                lstColCaption.Add(oneCol.Caption)
            End If
        Next

        '------------------------------------
        '   最初の列インデックスをセット
        '------------------------------------
        colIdx = oneInfo.mIntStartCol

        '------------------------------------
        '   ヘッダを書き込む
        '------------------------------------
        For intcolCnt As Integer = 0 To lstColCaption.Count - 1

            ' Each caption goes to the current cell, and GetNextColIndex then steps over any merge
            ' on the row below the start row. With columns 2-3 merged there, a caption at column 2
            ' is followed by one at column 4.
            RangeSet(rowIdx, colIdx)                '再設定
            If oneInfo.mHeaderColor <> AgentBase.ColorInfoEnum.color指定しない Then
                Dim xlsInterior As Excel.Interior = xlsRange.Interior
                ' The enum value is used directly as an Excel ColorIndex; color指定しない skips the
                ' fill, so the cell keeps its existing color.
                xlsInterior.ColorIndex = oneInfo.mHeaderColor
                PowerExcelCommon.ReleaseComObject(xlsInterior)
            End If
            xlsRange.Value(Missing.Value) = lstColCaption.Item(intcolCnt)

            colIdx = GetNextColIndex(oneInfo, colIdx)

        Next

        '------------------------------------
        '   次の行へ
        '------------------------------------
        rowIdx += 1

    End Sub

    ''' <summary>
    ''' 記入部を記入処理
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PaintDetail(oneInfo As ArgumentInfo, ByRef rowIdx As Integer, ByRef colIdx As Integer)

        Dim lstActGroupValue As New List(Of String)         '入力中文字群
        Dim lstBefGroupValue As New List(Of String)         '直前文字群

        '------------------------------------
        '   列名をもとに記入していく
        '------------------------------------
        For Each oneRow As System.Data.DataRow In oneInfo.mDtMain.Rows

            '------------------------------------
            '   入力中のグループ値を取得
            '------------------------------------
            lstActGroupValue = getActGroupValue(oneRow, oneInfo)

            '------------------------------------
            '   始まりの列番号をセット
            '------------------------------------
            colIdx = oneInfo.mIntStartCol

            '------------------------------------
            '   記入を全列に対して行う
            '------------------------------------
            For Each oneCol As System.Data.DataColumn In oneInfo.mDtMain.Columns

                If IsDeleteCol(oneInfo, oneCol.ColumnName) = True Then
                    '------------------------------------
                    '   削除された列は出力しない
                    '------------------------------------
                Else
                    '------------------------------------
                    '   列、行ごとに判断して記入するかを確定する
                    '   判断するか値の結合などを演算する
                    '------------------------------------
                    If oneRow.IsNull(oneCol) = False AndAlso _
                        IsGroupValuePaint(oneInfo, lstActGroupValue, lstBefGroupValue, oneCol) = True Then

                    '------------------------------------
                    '   記入する
                    '------------------------------------
                        RangeSet(rowIdx, colIdx)                '再設定
                        xlsRange.Value() = oneRow.Item(oneCol)
                    Else
                        '------------------------------------
                        '   値がnullの場合は書いてはいけない
                        '------------------------------------
                    End If

                    '------------------------------------
                    '   次の列インデックスを取得
                    '------------------------------------
                    colIdx = GetNextColIndex(oneInfo, colIdx)

                End If
            Next

            '------------------------------------
            '   次の行インデックスを取得
            '------------------------------------
            rowIdx = GetNextRowIndex(oneInfo, rowIdx)

            '------------------------------------
            '   グループ比較値を立てて記録
            '------------------------------------
            lstBefGroupValue = New List(Of String)
            lstBefGroupValue.AddRange(lstActGroupValue.ToArray)
        Next

    End Sub

    ''' <summary>
    ''' 記入部を記入処理
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PaintDetail_Sample(oneInfo As ArgumentInfo, ByRef rowIdx As Integer, ByRef colIdx As Integer)

        ' cntTest counts data rows from 1. Only rows 1 to 5 pass the cntTest < 6 test below, so
        ' from the 6th row on no value is written, while the cursors still move over those rows.
        Dim cntTest As Integer = 0
        Dim lstActGroupValue As New List(Of String)         '入力中文字群
        ' lstBefGroupValue starts empty, which makes IsGroupValuePaint write every value of the
        ' first row.
        Dim lstBefGroupValue As New List(Of String)         '直前文字群

        '------------------------------------
        '   列名をもとに記入していく
        '------------------------------------
        For Each oneRow As System.Data.DataRow In oneInfo.mDtMain.Rows

            '------------------------------------
            '   入力中のグループ値を取得
            '------------------------------------
            lstActGroupValue = getActGroupValue(oneRow, oneInfo)

            '------------------------------------
            '   始まりの列番号をセット
            '------------------------------------
            colIdx = oneInfo.mIntStartCol

            cntTest += 1

            '------------------------------------
            '   記入を全列に対して行う
            '------------------------------------
            For Each oneCol As System.Data.DataColumn In oneInfo.mDtMain.Columns

                ' A deleted column is skipped before GetNextColIndex, so it takes no sheet column,
                ' and the columns after it shift left into its place.
                If IsDeleteCol(oneInfo, oneCol.ColumnName) = True Then
                    '------------------------------------
                    '   削除された列は出力しない
                    '------------------------------------
                Else
                    '------------------------------------
                    '   列、行ごとに判断して記入するかを確定する
                    '   判断するか値の結合などを演算する
                    '------------------------------------
                    If cntTest < 6 AndAlso _
                        oneRow.IsNull(oneCol) = False AndAlso _
                        IsGroupValuePaint(oneInfo, lstActGroupValue, lstBefGroupValue, oneCol) = True Then

                    '------------------------------------
                    '   記入する
                    '------------------------------------
                        RangeSet(rowIdx, colIdx)                '再設定
                        ' A null value, or a group value repeated from the previous row, is not
                        ' written but still uses up its sheet column, so that cell keeps whatever
                        ' the sheet already had.
                        xlsRange.Value() = oneRow.Item(oneCol)
                    Else
                        '------------------------------------
                        '   値がnullの場合は書いてはいけない
                        '------------------------------------
                    End If

                    '------------------------------------
                    '   次の列インデックスを取得
                    '------------------------------------
                    colIdx = GetNextColIndex(oneInfo, colIdx)

                End If

            Next

            '------------------------------------
            '   次の行インデックスを取得
            '------------------------------------
            rowIdx = GetNextRowIndex(oneInfo, rowIdx)

            '------------------------------------
            '   グループ比較値を立てて記録
            '------------------------------------
            lstBefGroupValue = New List(Of String)
            ' The values are copied into a fresh list so that the next row compares against this
            ' one; rows left unwritten still update it. Before this step rowIdx moved down by the
            ' merged height found in column mIntStartCol + 1, so a row spanning rows 5-6 there
            ' moves the cursor to 7.
            lstBefGroupValue.AddRange(lstActGroupValue.ToArray)

        Next

    End Sub

    ''' <summary>
    ''' アクティブなグループ値を取得
    ''' </summary>
    ''' <param name="row">カレントレコード</param>
    ''' <param name="oneInfo">ArgumentInfoオブジェクト</param>
    ''' <returns>リストグループ値</returns>
    ''' <remarks></remarks>
    Private Function getActGroupValue(row As DataRow, oneInfo As ArgumentInfo) As List(Of String)

        ' Values are listed in mGroupColumn order, as IsGroupValuePaint reads them. Null, and a
        ' group column the table lacks, become "", so they count as equal to an empty string.
        Dim rt As New List(Of String)

        ' A table column whose ColumnName equals the group column's name adds its value.
        ' IsGroupValuePaint reads lstAct by position, so it expects one entry per group column, in
        ' mGroupColumn order.
        For Each grpCol As DataColumn In oneInfo.mGroupColumn
            If oneInfo.mDtMain.Columns.Contains(grpCol.ColumnName) = False Then rt.Add("")
            '------------------------------------
            '   Group項目を取得
            '------------------------------------
            For Each col As DataColumn In oneInfo.mDtMain.Columns

                If col.ColumnName = grpCol.ColumnName Then
                    '------------------------------------
                    '   Group項目から値を抽出しリスト追加
                    '------------------------------------
                    If row.IsNull(col) = False Then
                        rt.Add(row.Item(col).ToString)
                    Else
                        rt.Add("")
                    End If
                End If
            Next
        Next

        Return rt

    End Function

    ''' <summary>
    ''' グループ値を比較し書き込みの是非
    ''' </summary>
    ''' <param name="oneInfo">ArgumentInfoオブジェクト</param>
    ''' <param name="lstAct">入力中グループリスト値</param>
    ''' <param name="lstBef">直前のグループリスト値</param>
    ''' <param name="col">現在のDtColumnオブジェクト</param>
    ''' <returns>True=書き込む false=書き込まない</returns>
    ''' <remarks></remarks>
    Private Function IsGroupValuePaint(oneInfo As ArgumentInfo, lstAct As List(Of String), lstBef As List(Of String), col As DataColumn) As Boolean

        '------------------------------------
        '   比較対象がなければ書き込む
        '------------------------------------
        If lstBef.Count = 0 Then Return True
        ' With no previous row, which is the case for the first data row, or with no group
        ' columns, every value is written.
        If oneInfo.mGroupColumn.Count = 0 Then Return True

        '------------------------------------
        '   判定対象列が比較対象でない場合は書き込む
        '------------------------------------
        Dim flg As Boolean = False
        ' Columns that are not in mGroupColumn are always written, whatever the group values are.
        For Each grpCol As DataColumn In oneInfo.mGroupColumn
            If grpCol.ColumnName = col.ColumnName Then flg = True
        Next
        If flg = False Then Return True


        '------------------------------------
        '   判定
        '------------------------------------
        flg = False
        ' A difference at any group level up to and including this column writes the value, so a
        ' change in an outer group shows every inner group value again.
        Dim intPnt As Integer = 0
        For Each grpCol As DataColumn In oneInfo.mGroupColumn
            ' lstAct is indexed by position in mGroupColumn. Example: groups (A, B) and rows
            ' (x,1), (x,2), (x,2). Row 2 writes B but not A, and row 3 writes neither.
            If lstAct.Item(intPnt) <> lstBef.Item(intPnt) Then
                '------------------------------------
                '   Actの前の値が異なる場合は書き込み
                '------------------------------------
                Return True
            End If
            '------------------------------------
            '   判断対象列まで全て等しければ書き込まない
            '------------------------------------
            If grpCol.ColumnName = col.ColumnName Then Return False
            intPnt += 1
        Next

        Return False

    End Function

    ''' <summary>
    ''' 罫線を記入する
    ''' </summary>
    ''' <param name="oneInfo">ArgumentInfo</param>
    ''' <remarks></remarks>
    Private Sub PaintBorder(oneInfo As ArgumentInfo, ByRef rowIdx As Integer, ByRef colIdx As Integer)
        ' Border areas are worked out from the start cell and from rowIdx and colIdx as the detail
        ' pass left them, which are one past the last written row and column.
        Dim rowNow As Integer = oneInfo.mIntStartRow                     '記入行演算インデックス
        Dim colNow As Integer = oneInfo.mIntStartCol                     '記入列演算インデックス
        ' The border style is chosen by matching keywords in the enum member's name. One member
        ' can therefore combine several parts, such as a header band together with horizontal
        ' lines.
        Dim strBorderEnum As String = oneInfo.mBorderInfo.ToString       '罫線情報名

        '------------------------------------
        '   ヘッダ部の罫線設定
        '------------------------------------
        If strBorderEnum.IndexOf("ヘッダ") >= 0 Then
            ' Example: start (2,1), three output columns and four data rows leave rowIdx 7 and
            ' colIdx 4. The header band is then row 2, columns 1-3, and the body starts at row 3.
            RangeSet(rowNow, colNow, rowNow, colIdx - 1)                '再設定
            WriteBorderAll(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo, True)
            WriteBorderVert(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo)
            rowNow += 1
        End If

        If strBorderEnum.IndexOf("１列目") >= 0 Then
            ' The first-column band runs from the row under any header band down to the last data
            ' row, in the start column only, and the body then starts one column to the right.
            RangeSet(rowNow, colNow, rowIdx - 1, oneInfo.mIntStartCol)  '再設定
            WriteBorderAll(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo, True)
            WriteBorderHoriz(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo)
            colNow += 1
        End If

        ' The body range starts at whatever rowNow and colNow the header and first-column bands
        ' left, so those bands are kept out of it.
        RangeSet(rowNow, colNow, rowIdx - 1, colIdx - 1)                '再設定
        If strBorderEnum.IndexOf("囲む") >= 0 Then
            WriteBorderAll(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo)
        End If
        If strBorderEnum.IndexOf("横線") >= 0 Then
            WriteBorderHoriz(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo)
        End If
        ' 横点線 does not contain 横線 as a substring, so the two keywords select different drawing
        ' calls.
        If strBorderEnum.IndexOf("横点線") >= 0 Then
            WriteBorderHorizDash(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo)
        End If
        If strBorderEnum.IndexOf("縦線") >= 0 Then
            WriteBorderVert(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo)
        End If

    End Sub

    ''' <summary>
    ''' 列情報の設定
    ''' </summary>
    ''' <param name="oneInfo">ArgumentInfo</param>
    ''' <remarks></remarks>
    Private Sub PaintColumn(oneInfo As ArgumentInfo, ByRef intStopRowIdx As Integer)

        ' The last row formatted is intStopRowIdx - 1.
        Dim intStartColWk As Integer
        Dim intStopColWk As Integer

        '------------------------------------
        '   列の指定で書式を反映する
        '------------------------------------
        For Each oneCol In oneInfo.mExcelColumns

            ' mIntCol + mIntStartCol - 1 turns the 1-based mIntCol into a sheet column before
            ' merges are taken into account. Start column 2 and mIntCol 3 give 4, which
            ' GetActiveColIndex returns unchanged when no merges come before it.
            intStartColWk = GetActiveColIndex(oneInfo, oneCol.mIntCol + oneInfo.mIntStartCol - 1)
            ' The stop column is one before the next column's start, so a span merged across
            ' columns 4-5 on the probe row is formatted as a single unit.
            intStopColWk = GetNextColIndex(oneInfo, intStartColWk) - 1
            RangeSet(oneInfo.mIntStartRow, intStartColWk, intStopRowIdx - 1, intStopColWk)

            ' AutoFit runs before the fixed width, so when both are set the mColWidth value is the
            ' width that remains.
            If oneCol.mColAutoFit = True Then xlsRange.AutoFit()
            If oneCol.mColWidth <> -1 Then xlsRange.ColumnWidth = oneCol.mColWidth

            ' This column's inherited CellsInfoBase settings go to SetInfoBase while xlsRange
            ' still covers the column range.
            SetInfoBase(oneCol)
        Next

    End Sub

    ''' <summary>
    ''' 次の列インデックスを取得する
    ''' </summary>
    ''' <param name="oneInfo">ArgumentInfoオブジェクト</param>
    ''' <param name="colIdx">現在の列インデックス</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetNextColIndex(oneInfo As ArgumentInfo, colIdx As Integer) As Integer

        Dim intNextColIndex As Integer                              '列の進める数
        Dim xlsMergeArea As Excel.Range                             '統合演算用変数

        '------------------------------------
        '   一旦、列インデックスを現在のものにして
        '   行インデックスは仮にヘッダインデックスを設定
        '------------------------------------
        Dim idxRow As Integer = oneInfo.mIntStartRow + 1            '仮の行インデックス
        intNextColIndex = colIdx                                    '戻り値モト
        '------------------------------------
        '   セル群獲得
        '------------------------------------
        RangeSet(idxRow, colIdx)
        ' The probe row is always mIntStartRow + 1, whichever row is being written, so every row's
        ' column steps follow the merges on that one row. An unmerged cell's MergeArea is the cell
        ' itself, giving colIdx + 1, and a three-column merge starting at colIdx gives colIdx + 3.
        xlsMergeArea = xlsRange.MergeArea
        '------------------------------------
        '   マージされたセル数を取得
        '   次の列インデックスを決定する
        '------------------------------------
        Dim xlsColumns As Excel.Range = xlsMergeArea.Columns
        intNextColIndex += xlsColumns.Count
        '------------------------------------
        '   終了処理
        '------------------------------------
        PowerExcelCommon.ReleaseComObject(xlsColumns)
        PowerExcelCommon.ReleaseComObject(xlsMergeArea)

        Return intNextColIndex

    End Function

    ''' <summary>
    ''' 次の行インデックスを取得する
    ''' </summary>
    ''' <param name="oneInfo">ArgumentInfoオブジェクト</param>
    ''' <param name="rowIdx">現在の行インデックス</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetNextRowIndex(oneInfo As ArgumentInfo, rowIdx As Integer) As Integer

        Dim intNextRowIndex As Integer                              '行の進める数
        Dim xlsMergeArea As Excel.Range                             '結合演算用変数

        '------------------------------------
        '   現在の行インデックスとする
        '   列インデックスは仮にスタート列設定
        '------------------------------------
        intNextRowIndex = rowIdx                                    '戻り値モト
        ' The probe column is always mIntStartCol + 1, so row steps follow the merges in that one
        ' column: rows 5-6 merged there turn rowIdx 5 into 7, and an unmerged cell turns it into
        ' 6.
        Dim idxCol As Integer = oneInfo.mIntStartCol + 1            '仮の列インデックス

        '------------------------------------
        '   セル群獲得
        '------------------------------------
        RangeSet(rowIdx, idxCol)
        xlsMergeArea = xlsRange.MergeArea

        '------------------------------------
        '   マージされたセル数を取得
        '   次の行インデックスを決定する
        '------------------------------------
        Dim xlsRows As Excel.Range = xlsMergeArea.Rows
        intNextRowIndex += xlsRows.Count

        '------------------------------------
        '   終了処理
        '------------------------------------
        PowerExcelCommon.ReleaseComObject(xlsRows)
        PowerExcelCommon.ReleaseComObject(xlsMergeArea)

        Return intNextRowIndex

    End Function

    ''' <summary>
    ''' アクティブな列インデックスを取得
    ''' (あり得ない場合で例外をスロー）
    ''' </summary>
    ''' <param name="oneInfo">DTの列情報オブジェクト</param>
    ''' <param name="colIdx">オリジナルの列インデックス</param>
    ''' <returns>形式上の削除されない列インデックス</returns>
    ''' <remarks></remarks>
    Private Function GetActiveColIndex(oneinfo As ArgumentInfo, colIdx As Integer) As Integer

        Dim idxActiveCol As Integer             '有効なExcel列インデックス
        Dim xlsCol As Excel.Range               '列情報オブジェクト
        Dim xlsMergeArea As Excel.Range         '結合ジオブジェクト

        '------------------------------------
        '   仮制を行って有効な列インデックス
        '   を取り出す
        '------------------------------------
        Dim idxRow As Integer = oneinfo.mIntStartRow + 1
        ' idxActiveCol starts at the start column and, for each logical column before colIdx,
        ' grows by the merge width found at that column on the probe row. With no merges the
        ' result equals colIdx.
        idxActiveCol = oneinfo.mIntStartCol
        ' The loop covers one logical column per DataTable column, so a colIdx outside that range,
        ' or a table with no columns, ends in the exception below.
        For idx As Integer = oneinfo.mIntStartCol To oneinfo.mIntStartCol + oneinfo.mDtMain.Columns.Count - 1
            '------------------------------------
            '   確定なら戻り値を返す
            '------------------------------------
            If idx = colIdx Then Return idxActiveCol

            '------------------------------------
            '   仮の目的列にて有効セルを取得
            '------------------------------------
            RangeSet(idxRow, idx)
            xlsMergeArea = xlsRange.MergeArea
            xlsCol = xlsMergeArea.Columns
            '------------------------------------
            '   アクティブセルなら一つ進める
            '------------------------------------
            idxActiveCol += xlsCol.Count
            '------------------------------------
            '   終了処理
            '------------------------------------
            PowerExcelCommon.ReleaseComObject(xlsCol)
            PowerExcelCommon.ReleaseComObject(xlsMergeArea)
        Next

        '------------------------------------
        '   ほぼあり得ない場合だが例外をスロー
        '   （ＤＴが空の場合はあり得る)
        '------------------------------------
        Throw New Exception("アクティブ列インデックスが見つかりませんでした")

    End Function

    ''' <summary>
    ''' 列削除の是非を確定する
    ''' </summary>
    ''' <param name="oneInfo">DTの列情報オブジェクト</param>
    ''' <param name="strColName">目的のDT上の列名</param>
    ''' <returns>
    ''' True=削除する False=削除しない
    ''' </returns>
    ''' <remarks></remarks>
    Private Function IsDeleteCol(oneInfo As ArgumentInfo, strColName As String) As Boolean

        Dim rtDelete As Boolean = False

        ' Every DtColumn entry is checked, and duplicate names are allowed. Any matching entry
        ' with mIsDelete True makes the column deleted, in whatever order the entries come.
        For Each info As ArgumentInfo.DtColumn In oneInfo.mDtColumns

            If info.mColName = strColName AndAlso _
               info.mIsDelete = True Then
                '------------------------------------
                '   一致した列名が削除予定なら確定
                '------------------------------------
                rtDelete = True
            End If
        Next

        Return rtDelete

    End Function

#End Region

#Region "処理メソッド"
    ''' <summary>
    ''' 引数のチェック
    ''' </summary>
    ''' <returns>
    ''' True => 成功 False => 失敗（エラー処理を行う）
    ''' </returns>
    ''' <remarks></remarks>
    Protected Overrides Function CheckArg() As Boolean

        ' Problems are raised as exceptions, so a normal return is always True. Only a start row
        ' or column of exactly 0 is rejected here.
        For Each oneInfo In mInfoList

            If oneInfo.mDtMain Is Nothing Then
                Throw New Exception("データテーブルのインスタンスがありません")
            End If

            If oneInfo.mIntStartRow = 0 Then
                Throw New Exception("スタート行インデックスが設定されていません")
            End If

            If oneInfo.mIntStartCol = 0 Then
                Throw New Exception("スタート列インデックスが設定されていません")
            End If

            For Each Excelcol In oneInfo.mExcelColumns
                If Excelcol.mIntCol <= 0 Then
                    Throw New Exception("ExcelColumnの列インデックスが設定されていません")
                End If
            Next

            For Each Dtcol In oneInfo.mDtColumns
                If Dtcol.mColName = "" Then
                    Throw New Exception("DtColumnの列名が設定されていません")
                End If
            Next

        Next

        Return True

    End Function
#End Region

End Class
