Imports Excel = Microsoft.Office.Interop.Excel
Imports ALRIVIK.PowerExcel.PowerExcelCommon

''' <summary>
''' 各エージェントの基本クラス
''' </summary>
Public Class AgentBase
#Region "エージェント基本クラス"

    ''' <summary>
    ''' エクセルアプリケーション
    ''' </summary>
    ''' <remarks></remarks>
    Protected xlsApplication As Excel.Application = Nothing
    ''' <summary>
    ''' ブックコレクション
    ''' </summary>
    ''' <remarks></remarks>
    Protected xlsBooks As Excel.Workbooks = Nothing
    ''' <summary>
    ''' ブック
    ''' </summary>
    ''' <remarks></remarks>
    Protected xlsBook As Excel.Workbook = Nothing
    ''' <summary>
    ''' シートコレクション
    ''' </summary>
    ''' <remarks></remarks>
    Protected xlsSheets As Excel.Sheets = Nothing
    ''' <summary>
    ''' シート
    ''' </summary>
    ''' <remarks></remarks>
    Protected xlsSheet As Excel.Worksheet = Nothing
    ''' <summary>
    ''' セルコレクション
    ''' </summary>
    ''' <remarks></remarks>
    Protected xlsCells As Excel.Range = Nothing
    ''' <summary>
    ''' レンジ
    ''' </summary>
    ''' <remarks></remarks>
    Protected xlsRange As Excel.Range = Nothing
    ''' <summary>
    ''' エントリフラグ
    ''' </summary>
    ''' <remarks></remarks>
    Protected mEntryFlg As Boolean = False

    ''' <summary>
    ''' エクセルアプリケーション
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property pxlsApplication() As Excel.Application
        Get
            Return xlsApplication
        End Get
        Set(ByVal Value As Excel.Application)
            xlsApplication = Value
        End Set
    End Property
    ''' <summary>
    ''' ブックコレクション
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property pxlsBooks() As Excel.Workbooks
        Get
            Return xlsBooks
        End Get
        Set(ByVal Value As Excel.Workbooks)
            xlsBooks = Value
        End Set
    End Property
    ''' <summary>
    ''' ブック
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property pxlsBook() As Excel.Workbook
        Get
            Return xlsBook
        End Get
        Set(ByVal Value As Excel.Workbook)
            xlsBook = Value
        End Set
    End Property
    ''' <summary>
    ''' シートコレクション
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property pxlsSheets() As Excel.Sheets
        Get
            Return xlsSheets
        End Get
        Set(ByVal Value As Excel.Sheets)
            xlsSheets = Value
        End Set
    End Property
    ''' <summary>
    ''' シート
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property pxlsSheet() As Excel.Worksheet
        Get
            Return xlsSheet
        End Get
        Set(ByVal Value As Excel.Worksheet)
            xlsSheet = Value
        End Set
    End Property
    ''' <summary>
    ''' セル
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property pxlsCells() As Excel.Range
        Get
            Return xlsCells
        End Get
        Set(ByVal Value As Excel.Range)
            xlsCells = Value
        End Set
    End Property
    ''' <summary>
    ''' レンジ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property pxlsRange() As Excel.Range
        Get
            Return xlsRange
        End Get
        Set(ByVal Value As Excel.Range)
            xlsRange = Value
        End Set
    End Property
    ''' <summary>
    ''' エントリフラグ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property _
           pEntryFlg() As Boolean
        Get
            Return mEntryFlg
        End Get
        Set(ByVal Value As Boolean)
            mEntryFlg = Value
        End Set
    End Property
    ''' <summary>
    ''' シート(ブック)/セルの書き込み(実処理)
    ''' </summary>
    ''' <remarks>
    ''' 書き込みを行う基本クラスです。
    ''' 処理の実行後、最後に二つのコレクションのインスタンスは
    ''' 明確に破棄します(このクラス内のRangeセットは必ず一回以
    ''' 上で、繰り返し前の適用範囲セットで開放、リセットを行うた
    ''' め終了時の明確な開放を行わない)
    ''' </remarks>
    Friend Sub Paint()

        ' Subclasses put their writing in WriteOperation. This method then releases the range
        ' and cell collection that the last RangeSet call left in the fields. The book, sheet
        ' and application are not released here, so whoever set them keeps ownership of them.
        Try
            ' 書込み
            WriteOperation()

        Catch ex As Exception
            Throw ex
        Finally
            ' This runs also when WriteOperation throws. Range first, then the Cells
            ' collection it was taken from, the same order RangeSet uses.
            ReleaseComObject(xlsRange)
            ReleaseComObject(xlsCells)
        End Try
    End Sub

    ''' <summary>
    ''' シート(ブック)/セルの書き込み値検査
    ''' </summary>
    ''' <returns>検査結果</returns>
    ''' <remarks>
    ''' 書き込みを行う基本クラスです。
    ''' 閾値検査にて途中で検査失敗を返す可能性があり、
    ''' インスタンスの開放を行わずにすぐ処理を終える
    ''' 事があるので終了時のコレクション、インスタンスの
    ''' 開放は行わない
    ''' </remarks>
    Friend Function Check() As Boolean
        ' This only delegates to CheckArg and releases nothing, so it can be called before
        ' Paint without disturbing the current range.
        Try
            ' 検査
            Return CheckArg()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' 通常エージェント使用着手阻止(サブクラスでオーバーライドしてください)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function CheckArg() As Boolean
        ' The base check always passes. A subclass returns False to stop its write before any
        ' cell is touched.
        Return True
    End Function
    ''' <summary>
    ''' シート(ブック)/セルの書き込み(実処理・サブクラスでオーバーライドしてください)
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub WriteOperation()
        ' Paint reaches this only when a subclass has not overridden WriteOperation, so a bare
        ' AgentBase can be checked but never written.
        Throw New Exception("サブクラスにWriteOperationメソッドが実装されていません")
    End Sub

    ''' <summary>
    ''' 適用範囲セット(単一セル指定)
    ''' </summary>
    ''' <param name="row">行</param>
    ''' <param name="col">列</param>
    ''' <remarks></remarks>
    Protected Sub RangeSet( _
           ByVal row As Integer, _
           ByVal col As Integer)
        ' 一回だけ適用範囲セット解除(初回スルー)
        ReleaseComObject(xlsRange)
        ' The previous range and its Cells collection are dropped before new ones are taken.
        ' Both fields are Nothing on the first call. Every RangeSet overload follows this
        ' pattern, so at most one range and one Cells object are held at a time.
        ReleaseComObject(xlsCells)
        ' xlsSheet must already be set through pxlsSheet, or this line fails.
        xlsCells = xlsSheet.Cells
        ' Excel row and column indexes start at 1, so (1, 1) is cell A1.
        xlsRange = xlsCells(row, col)
    End Sub
    ''' <summary>
    ''' 適用範囲セット(文字列指定)
    ''' </summary>
    ''' <param name="strStartCell">開始位置文字列</param>
    ''' <param name="strEndCell">終了位置文字列</param>
    ''' <remarks></remarks>
    Protected Sub RangeSet( _
           ByVal strStartCell As String, _
           ByVal strEndCell As String)
        ' 一回だけ適用範囲セット解除(初回スルー)
        ReleaseComObject(xlsRange)
        ReleaseComObject(xlsCells)
        xlsCells = xlsSheet.Cells
        ' Both arguments are A1-style addresses on the current sheet. For example, "B2" and
        ' "D5" select a block of 3 columns by 4 rows.
        xlsRange = xlsSheet.Range(strStartCell, strEndCell)
    End Sub
    ''' <summary>
    ''' 適用範囲セット(複数セル指定)
    ''' </summary>
    ''' <param name="intStartRow">開始行</param>
    ''' <param name="intStartCol">開始列</param>
    ''' <param name="intEndRow">終了行</param>
    ''' <param name="intEndCol">終了列</param>
    ''' <remarks></remarks>
    Protected Sub RangeSet( _
           ByVal intStartRow As Integer, _
           ByVal intStartCol As Integer, _
           ByVal intEndRow As Integer, _
           ByVal intEndCol As Integer)
        ' 一回だけ適用範囲セット解除(初回スルー)
        ReleaseComObject(xlsRange)
        ReleaseComObject(xlsCells)
        xlsCells = xlsSheet.Cells
        ' The two corner cells are temporary COM objects. They are needed only to build the
        ' range and are released once it exists, while xlsRange stays held.
        Dim xlsRangeStart As Excel.Range = xlsCells(intStartRow, intStartCol)
        Dim xlsRangeEnd As Excel.Range = xlsCells(intEndRow, intEndCol)
        ' Example: (2, 1, 10, 4) selects A2:D10, which is 9 rows by 4 columns.
        xlsRange = xlsSheet.Range(xlsRangeStart, xlsRangeEnd)

        ' コレクション開放
        ReleaseComObject(xlsRangeStart)
        ReleaseComObject(xlsRangeEnd)
    End Sub
    ''' <summary>
    ''' セルの表示形式指定(共通)
    ''' </summary>
    ''' <param name="format">CellFormatEnumの値</param>
    ''' <remarks></remarks>
    Protected Sub RangeFormat(ByVal format As CellFormatEnum)
        ' NoFormat and any value not listed here leave the range's existing number format
        ' unchanged.
        Select Case format
            Case CellFormatEnum.NumberFormat
                ' デフォルト数値
                pxlsRange.NumberFormatLocal = "G/標準"
            ' This one is set through NumberFormat rather than NumberFormatLocal. Its string
            ' is read in Excel's invariant format syntax, while the other cases use the local
            ' syntax.
            Case CellFormatEnum.MoneyFormat
                ' 通貨
                pxlsRange.NumberFormat = "\¥#,##0"
            Case CellFormatEnum.DateFormat
                ' 日付(yyyy/m/d形式)
                pxlsRange.NumberFormatLocal = "yyyy/m/d"
            ' "@" makes Excel keep later values in the range as text.
            Case CellFormatEnum.StringFormat
                ' 文字列
                pxlsRange.NumberFormatLocal = "@"
        End Select
    End Sub
    ''' <summary>
    ''' 罫線書式を全て統一で設定する
    ''' </summary>
    ''' <param name="Btype"></param>
    ''' <param name="Bptn"></param>
    ''' <param name="IsHead">ヘッダーをその対象に含めるか？</param>
    ''' <remarks>
    ''' IsHead=Trueでヘッダーをその対象に含める
    ''' </remarks>
    Protected Sub WriteBorderAll( _
           ByVal Btype As BorderWeightTypeEnum, _
           ByVal Bptn As BorderWeightChangeEnum, _
           ByVal IsHead As Boolean)
        Dim xlsBorders As Excel.Borders
        Dim xlsBorder As Excel.Border = Nothing
        Dim strWeightEnum As String
        ' The weight starts thin and becomes medium only when the name of the Btype member
        ' contains the marker text. Renaming a BorderWeightTypeEnum member therefore changes
        ' which borders come out medium.
        Dim weight As Excel.XlBorderWeight = Excel.XlBorderWeight.xlThin
        strWeightEnum = Btype.ToString()
        ' With IsHead True, B04_囲みとヘッダが中線 gives medium because it contains "ヘッダ". B02_下線だけ中線
        ' stays thin. B08_全て中線 is medium on either branch.
        If IsHead Then
            If strWeightEnum.IndexOf("ヘッダ") >= 0 Or _
               strWeightEnum.IndexOf("全て中線") >= 0 Then
                weight = Excel.XlBorderWeight.xlMedium
            End If
        Else
            ' With IsHead False, any member whose name contains "囲み" gives medium. That covers
            ' B03 to B07.
            If strWeightEnum.IndexOf("囲み") >= 0 Or _
               strWeightEnum.IndexOf("全て中線") >= 0 Then
                weight = Excel.XlBorderWeight.xlMedium
            End If
        End If
        ' 罫線の変更パターン
        weight = WeightChange(Bptn, weight)

        ' Only the four outer edges are set. Inside lines are left as they are, and
        ' WriteBorderHoriz, WriteBorderHorizDash and WriteBorderVert draw them.
        xlsBorders = xlsRange.Borders
        ' top
        xlsBorder = xlsBorders.Item(Excel.XlBordersIndex.xlEdgeTop)
        xlsBorder.LineStyle = Excel.XlLineStyle.xlContinuous
        xlsBorder.Weight = weight
        ReleaseComObject(xlsBorder)
        ' bottom
        xlsBorder = xlsBorders.Item(Excel.XlBordersIndex.xlEdgeBottom)
        xlsBorder.LineStyle = Excel.XlLineStyle.xlContinuous
        xlsBorder.Weight = weight
        ReleaseComObject(xlsBorder)
        ' left
        xlsBorder = xlsBorders.Item(Excel.XlBordersIndex.xlEdgeLeft)
        xlsBorder.LineStyle = Excel.XlLineStyle.xlContinuous
        xlsBorder.Weight = weight
        ReleaseComObject(xlsBorder)
        ' right
        xlsBorder = xlsBorders.Item(Excel.XlBordersIndex.xlEdgeRight)
        xlsBorder.LineStyle = Excel.XlLineStyle.xlContinuous
        xlsBorder.Weight = weight
        ReleaseComObject(xlsBorder)

        ReleaseComObject(xlsBorders)
    End Sub

    ''' <summary>
    ''' 罫線書式を全て統一で設定する
    ''' </summary>
    ''' <param name="Btype"></param>
    ''' <param name="Bptn"></param>
    ''' <remarks>
    ''' 範囲の四隅のみ罫線設定として太さを指定する
    ''' </remarks>
    Protected Sub WriteBorderAll( _
           ByVal Btype As BorderWeightTypeEnum, _
           ByVal Bptn As BorderWeightChangeEnum)
        ' This is the form SetInfoBase uses, so header weights there always come from the 囲み
        ' branch.
        WriteBorderAll(Btype, Bptn, False)
    End Sub
    ''' <summary>
    ''' 罫線書式(横線指定)
    ''' </summary>
    ''' <param name="Btype">罫線タイプ</param>
    ''' <param name="Bptn">罫線変更タイプ</param>
    ''' <remarks>
    ''' 範囲の横に罫線設定を行う
    ''' </remarks>
    Protected Sub WriteBorderHoriz( _
           ByVal Btype As BorderWeightTypeEnum, _
           ByVal Bptn As BorderWeightChangeEnum)
        Dim xlsBorders As Excel.Borders
        Dim xlsBorder As Excel.Border = Nothing
        Dim strWeightEnum As String
        Dim weight As Excel.XlBorderWeight = Excel.XlBorderWeight.xlThin

        strWeightEnum = Btype.ToString()
        ' "横線" is not a substring of "横点線". So B06_囲みとヘッダと横点線が中線 leaves solid inner
        ' horizontals thin and makes only the dashed ones medium.
        If strWeightEnum.IndexOf("横線") >= 0 Or _
           strWeightEnum.IndexOf("全て中線") >= 0 Then
            weight = Excel.XlBorderWeight.xlMedium
        End If

        ' 罫線の変更パターン
        weight = WeightChange(Bptn, weight)

        xlsBorders = xlsRange.Borders
        ' horizontal
        xlsBorder = xlsBorders.Item(Excel.XlBordersIndex.xlInsideHorizontal)
        ' xlInsideHorizontal covers only the lines between rows of the range. The outer top
        ' and bottom edges are not touched here.
        xlsBorder.LineStyle = Excel.XlLineStyle.xlContinuous
        xlsBorder.Weight = weight
        ReleaseComObject(xlsBorder)
        ReleaseComObject(xlsBorders)
    End Sub
    ''' <summary>
    ''' 罫線書式(横点線指定)
    ''' </summary>
    ''' <param name="Btype">罫線タイプ</param>
    ''' <param name="Bptn">罫線変更タイプ</param>
    ''' <remarks>
    ''' 範囲の横に罫線設定を行う
    ''' </remarks>
    Protected Sub WriteBorderHorizDash( _
           ByVal Btype As BorderWeightTypeEnum, _
           ByVal Bptn As BorderWeightChangeEnum)
        Dim xlsBorders As Excel.Borders
        Dim xlsBorder As Excel.Border = Nothing
        Dim strWeightEnum As String
        Dim weight As Excel.XlBorderWeight = Excel.XlBorderWeight.xlThin

        strWeightEnum = Btype.ToString()
        ' The marker "横点線" matches B06 and B08 only, so this weight is independent of the
        ' solid horizontal lines.
        If strWeightEnum.IndexOf("横点線") >= 0 Or _
           strWeightEnum.IndexOf("全て中線") >= 0 Then
            weight = Excel.XlBorderWeight.xlMedium
        End If

        ' 罫線の変更パターン
        weight = WeightChange(Bptn, weight)
        xlsBorders = xlsRange.Borders
        ' horizontal
        xlsBorder = xlsBorders.Item(Excel.XlBordersIndex.xlInsideHorizontal)
        ' This is the same inner horizontal position as WriteBorderHoriz, but dashed. If both
        ' run on one range, the later call sets the style that remains.
        xlsBorder.LineStyle = Excel.XlLineStyle.xlDash
        xlsBorder.Weight = weight
        ReleaseComObject(xlsBorder)
        ReleaseComObject(xlsBorders)
    End Sub
    ''' <summary>
    ''' 罫線書式(縦線指定)
    ''' </summary>
    ''' <param name="Btype">罫線タイプ</param>
    ''' <param name="Bptn">罫線変更タイプ</param>
    ''' <remarks>
    ''' 範囲の縦に罫線設定を行う
    ''' </remarks>
    Protected Sub WriteBorderVert( _
           ByVal Btype As BorderWeightTypeEnum, _
           ByVal Bptn As BorderWeightChangeEnum)
        Dim xlsBorders As Excel.Borders
        Dim xlsBorder As Excel.Border = Nothing
        Dim strWeightEnum As String
        Dim weight As Excel.XlBorderWeight = Excel.XlBorderWeight.xlThin

        strWeightEnum = Btype.ToString()
        ' Medium only for B07_囲みとヘッダと縦線が中線 and B08_全て中線. Every other member draws thin inner
        ' verticals unless WeightChange raises them.
        If strWeightEnum.IndexOf("縦線") >= 0 Or _
           strWeightEnum.IndexOf("全て中線") >= 0 Then
            weight = Excel.XlBorderWeight.xlMedium
        End If
        ' 罫線の変更パターン
        weight = WeightChange(Bptn, weight)
        xlsBorders = xlsRange.Borders
        ' vertical
        xlsBorder = xlsBorders.Item(Excel.XlBordersIndex.xlInsideVertical)
        xlsBorder.LineStyle = Excel.XlLineStyle.xlContinuous
        xlsBorder.Weight = weight
        ReleaseComObject(xlsBorder)
        ReleaseComObject(xlsBorders)
    End Sub
    ''' <summary>
    ''' 罫線書式(下線だけ指定)
    ''' </summary>
    ''' <param name="Btype">罫線タイプ</param>
    ''' <param name="Bptn">罫線変更タイプ</param>
    ''' <remarks>
    ''' 範囲の下に罫線設定を行う
    ''' </remarks>
    Protected Sub WriteBorderUnder( _
           ByVal Btype As BorderWeightTypeEnum, _
           ByVal Bptn As BorderWeightChangeEnum)
        Dim xlsBorders As Excel.Borders
        Dim xlsBorder As Excel.Border = Nothing
        Dim strWeightEnum As String
        Dim weight As Excel.XlBorderWeight = Excel.XlBorderWeight.xlThin

        strWeightEnum = Btype.ToString()
        ' "下線" appears only in B02_下線だけ中線 among the weight types, so B08 is the only other
        ' member that gives a medium underline.
        If strWeightEnum.IndexOf("下線") >= 0 Or _
           strWeightEnum.IndexOf("全て中線") >= 0 Then
            weight = Excel.XlBorderWeight.xlMedium
        End If
        ' 罫線の変更パターン
        weight = WeightChange(Bptn, weight)

        ' 指定された罫線をセット
        xlsBorders = xlsRange.Borders
        ' bottom
        xlsBorder = xlsBorders.Item(Excel.XlBordersIndex.xlEdgeBottom)
        ' Only the bottom edge of the whole range is set. In a multi-row range the rows above
        ' get no line.
        xlsBorder.LineStyle = Excel.XlLineStyle.xlContinuous
        xlsBorder.Weight = weight

        ' 開放
        ReleaseComObject(xlsBorders)
        ReleaseComObject(xlsBorder)

        ' 開放
        ReleaseComObject(xlsBorders)
    End Sub
    ''' <summary>
    ''' 罫線太さ変更
    ''' </summary>
    ''' <param name="Bptn">罫線変更タイプ</param>
    ''' <param name="lin">デフォルト罫線タイプ</param>
    ''' <returns>返却罫線タイプ</returns>
    ''' <remarks></remarks>
    Protected Function WeightChange( _
           ByVal Bptn As BorderWeightChangeEnum, _
           ByVal lin As Excel.XlBorderWeight) As Excel.XlBorderWeight
        ' At most one rule below applies because Bptn holds one value. Each rule moves a
        ' single weight up by one step.
        Dim ret As Excel.XlBorderWeight = lin
        ' Example: thin becomes medium. A weight that is already medium stays medium, so it is
        ' not raised to thick here.
        If Bptn = BorderWeightChangeEnum.B02_細線を中線へ Then
            If lin = Excel.XlBorderWeight.xlThin Then
                ret = Excel.XlBorderWeight.xlMedium
            End If
        End If
        ' Example: medium becomes thick. A thin weight stays thin under this pattern.
        If Bptn = BorderWeightChangeEnum.B03_中線を太線へ Then
            If lin = Excel.XlBorderWeight.xlMedium Then
                ret = Excel.XlBorderWeight.xlThick
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' 基本書き込み項目設定
    ''' </summary>
    ''' <param name="oneInfo">書き込み情報クラス</param>
    ''' <remarks></remarks>
    Protected Sub SetInfoBase( _
           ByVal oneInfo As CellsInfoBase)
        ' Fontセット
        Dim xlsFont As Excel.Font = xlsRange.Font
        ' A value of 0 means no size was given. The field's default of Nothing on an Integer
        ' is 0. The Boolean options below only switch styles on, so False never clears bold,
        ' italic or underline already in the cell.
        If oneInfo.mFontSize <> 0 Then
            xlsFont.Size = oneInfo.mFontSize
        End If
        If oneInfo.mFontBold Then
            xlsFont.Bold = True
        End If
        If oneInfo.mFontItalic Then
            xlsFont.Italic = True
        End If
        If oneInfo.mFontUnderline Then
            xlsFont.Underline = True
        End If
        If oneInfo.mFontName <> String.Empty Then
            xlsFont.Name = oneInfo.mFontName
        End If
        ' The enum value is passed directly as the Excel palette ColorIndex. color指定しない, which
        ' is 0, leaves the font colour unchanged.
        If Not oneInfo.mFontColor = ColorInfoEnum.color指定しない Then
            xlsFont.ColorIndex = oneInfo.mFontColor
        End If
        ReleaseComObject(xlsFont)

        ' 背景色設定
        Dim xlsInterior As Excel.Interior = xlsRange.Interior
        ' The same rule as the font colour: color指定しない leaves the existing fill in place.
        If Not oneInfo.mBackColor = ColorInfoEnum.color指定しない Then
            xlsInterior.ColorIndex = oneInfo.mBackColor
        End If
        ReleaseComObject(xlsInterior)

        ' 表示形式指定(標準/通貨/日付)
        If oneInfo.mCellFormat <> CellFormatEnum.NoFormat Then
            ' The number format is applied to every cell in the range before any formula is
            ' written.
            RangeFormat(oneInfo.mCellFormat)
        End If

        ' 折り返し
        If oneInfo.mIsWrapText Then
            xlsRange.WrapText = True
        End If

        ' 縮小して表示
        If oneInfo.mIsShrinkToFit Then
            xlsRange.ShrinkToFit = True
        End If

        ' 関数文字
        If oneInfo.mFormula <> String.Empty Then
            ' One formula string is written to every cell of the range. An empty string keeps
            ' the cells' current contents.
            xlsRange.Formula = oneInfo.mFormula
        End If

        ' 横方向の書式設定
        xlsRange.HorizontalAlignment = oneInfo.mHoriAlign
        ' 縦方向の書式設定
        xlsRange.VerticalAlignment = oneInfo.mVertAlign

        ' 罫線処理
        If oneInfo.mBorderInfo <> BorderTypeEnum.B01_罫線なし Then
            ' The alignments above are written every time, even when left at their defaults:
            ' general horizontally and centre vertically. Borders are skipped only for
            ' B01_罫線なし.
            Dim strBorderEnum As String = oneInfo.mBorderInfo.ToString()
            ' The border type is read from the text of the member's name. Each marker found
            ' adds its own set of lines, so one type can trigger several calls.
            If strBorderEnum.IndexOf("下線") >= 0 Then
                WriteBorderUnder(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo)
            End If
            ' Every member from B03 to B17 contains "囲む", including the header variants. All
            ' of them get the outer edges drawn with IsHead False.
            If strBorderEnum.IndexOf("囲む") >= 0 Then
                WriteBorderAll(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo)
            End If
            ' "横線" does not match the dashed types such as B05_囲む_横点線. Those get only
            ' WriteBorderHorizDash below, not both.
            If strBorderEnum.IndexOf("横線") >= 0 Then
                WriteBorderHoriz(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo)
            End If
            ' No BorderTypeEnum member contains both horizontal markers, so solid and dashed
            ' inner lines are never both drawn on one range.
            If strBorderEnum.IndexOf("横点線") >= 0 Then
                WriteBorderHorizDash(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo)
            End If
            If strBorderEnum.IndexOf("縦線") >= 0 Then
                WriteBorderVert(oneInfo.mBorderWeightInfo, oneInfo.mBorderWeightChangeInfo)
            End If
        End If
    End Sub
#End Region
#Region "各種エージェントのOptionクラス"
    ''' <summary>
    ''' セルの書式情報
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CellsInfoBase
        ''' <summary>
        ''' フォントサイズ
        ''' </summary>
        ''' <remarks></remarks>
        Public mFontSize As Integer = Nothing
        ''' <summary>
        ''' フォントボールド
        ''' </summary>
        ''' <remarks></remarks>
        Public mFontBold As Boolean = False
        ''' <summary>
        ''' フォントイタリック
        ''' </summary>
        ''' <remarks></remarks>
        Public mFontItalic As Boolean = False
        ''' <summary>
        ''' フォントアンダーライン
        ''' </summary>
        ''' <remarks></remarks>
        Public mFontUnderline As Boolean = False
        ''' <summary>
        ''' フォント名
        ''' </summary>
        ''' <remarks></remarks>
        Public mFontName As String = String.Empty
        ''' <summary>
        ''' フォント色
        ''' </summary>
        ''' <remarks></remarks>
        Public mFontColor As ColorInfoEnum = ColorInfoEnum.color指定しない
        ''' <summary>
        ''' セル背景色
        ''' </summary>
        ''' <remarks></remarks>
        Public mBackColor As ColorInfoEnum = ColorInfoEnum.color指定しない
        ''' <summary>
        ''' 折り返し
        ''' </summary>
        ''' <remarks></remarks>
        Public mIsWrapText As Boolean = False
        ''' <summary>
        ''' 縮小表示
        ''' </summary>
        ''' <remarks></remarks>
        Public mIsShrinkToFit As Boolean = False
        ''' <summary>
        ''' 関数文字列
        ''' </summary>
        ''' <remarks></remarks>
        Public mFormula As String = String.Empty
        ''' <summary>
        ''' 水平位置
        ''' </summary>
        ''' <remarks></remarks>
        Public mHoriAlign As Excel.XlHAlign = Excel.XlHAlign.xlHAlignGeneral
        ''' <summary>
        ''' 垂直位置
        ''' </summary>
        ''' <remarks></remarks>
        Public mVertAlign As Excel.XlVAlign = Excel.XlVAlign.xlVAlignCenter
        ''' <summary>
        ''' 罫線情報
        ''' </summary>
        ''' <remarks></remarks>
        Public mBorderInfo As BorderTypeEnum = BorderTypeEnum.B01_罫線なし
        ''' <summary>
        ''' 罫線太さ情報
        ''' </summary>
        ''' <remarks></remarks>
        Public mBorderWeightInfo As BorderWeightTypeEnum = BorderWeightTypeEnum.B01_全て細線
        ''' <summary>
        ''' 罫線太さ変更
        ''' </summary>
        ''' <remarks></remarks>
        Public mBorderWeightChangeInfo As BorderWeightChangeEnum = BorderWeightChangeEnum.B01_変更なし
        ''' <summary>
        ''' 表示形式
        ''' </summary>
        ''' <remarks></remarks>
        Public mCellFormat As CellFormatEnum = CellFormatEnum.NoFormat
    End Class



    ''' <summary>
    ''' 表示形式
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum CellFormatEnum
        ''' <summary>
        ''' 指定しない
        ''' </summary>
        ''' <remarks></remarks>
        NoFormat = 0
        ''' <summary>
        ''' 数値
        ''' </summary>
        ''' <remarks></remarks>
        NumberFormat = 1
        ''' <summary>
        ''' 通貨
        ''' </summary>
        ''' <remarks></remarks>
        MoneyFormat = 2
        ''' <summary>
        ''' 文字列
        ''' </summary>
        ''' <remarks></remarks>
        StringFormat = 3
        ''' <summary>
        ''' 日付
        ''' </summary>
        ''' <remarks></remarks>
        DateFormat = 4
    End Enum

    ''' <summary>
    ''' 罫線情報定義
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BorderTypeEnum
        ''' <summary>
        ''' 罫線なし
        ''' </summary>
        ''' <remarks></remarks>
        B01_罫線なし
        ''' <summary>
        ''' 下線
        ''' </summary>
        ''' <remarks></remarks>
        B02_下線
        ''' <summary>
        ''' 囲むだけ
        ''' </summary>
        ''' <remarks></remarks>
        B03_囲むだけ
        ''' <summary>
        ''' 囲みと横線
        ''' </summary>
        ''' <remarks></remarks>
        B04_囲む_横線
        ''' <summary>
        ''' 囲みと横点線
        ''' </summary>
        ''' <remarks></remarks>
        B05_囲む_横点線
        ''' <summary>
        ''' 囲みと横線と縦線
        ''' </summary>
        ''' <remarks></remarks>
        B06_囲む_横線_縦線
        ''' <summary>
        ''' 囲みと横点線と縦線
        ''' </summary>
        ''' <remarks></remarks>
        B07_囲む_横点線_縦線
        ''' <summary>
        ''' ヘッダ囲んで囲むだけ
        ''' </summary>
        ''' <remarks></remarks>
        B08_ヘッダ囲んで囲むだけ
        ''' <summary>
        ''' ヘッダ囲みと横線
        ''' </summary>
        ''' <remarks></remarks>
        B09_ヘッダ囲んで囲む_横線
        ''' <summary>
        ''' ヘッダ囲みと横点線
        ''' </summary>
        ''' <remarks></remarks>
        B10_ヘッダ囲んで囲む_横点線
        ''' <summary>
        ''' ヘッダ囲みと横線と縦線
        ''' </summary>
        ''' <remarks></remarks>
        B11_ヘッダ囲んで囲む_横線_縦線
        ''' <summary>
        ''' ヘッダ囲みと横点線と縦線
        ''' </summary>
        ''' <remarks></remarks>
        B12_ヘッダ囲んで囲む_横点線_縦線
        ''' <summary>
        ''' ヘッダ囲んで１列目も囲んで囲むだけ
        ''' </summary>
        ''' <remarks></remarks>
        B13_ヘッダ囲んで１列目も囲んで囲むだけ
        ''' <summary>
        ''' ヘッダ囲んで１列目も囲み横線
        ''' </summary>
        ''' <remarks></remarks>
        B14_ヘッダ囲んで１列目も囲んで囲む_横線
        ''' <summary>
        ''' ヘッダ囲んで１列目も囲み横点線
        ''' </summary>
        ''' <remarks></remarks>
        B15_ヘッダ囲んで１列目も囲んで囲む_横点線
        ''' <summary>
        ''' ヘッダ囲んで１列目も囲み横線と縦線
        ''' </summary>
        ''' <remarks></remarks>
        B16_ヘッダ囲んで１列目も囲んで囲む_横線_縦線
        ''' <summary>
        ''' ヘッダ囲んで１列目も囲み横点線と縦線
        ''' </summary>
        ''' <remarks></remarks>
        B17_ヘッダ囲んで１列目も囲んで囲む_横点線_縦線
    End Enum

    ''' <summary>
    ''' 罫線の太さ情報
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BorderWeightTypeEnum
        ''' <summary>
        ''' 全て細線
        ''' </summary>
        ''' <remarks></remarks>
        B01_全て細線
        ''' <summary>
        ''' 下線だけ中線
        ''' </summary>
        ''' <remarks></remarks>
        B02_下線だけ中線
        ''' <summary>
        ''' 囲みだけ中線
        ''' </summary>
        ''' <remarks></remarks>
        B03_囲みだけ中線
        ''' <summary>
        ''' 囲み+ヘッダーだけ中線
        ''' </summary>
        ''' <remarks></remarks>
        B04_囲みとヘッダが中線
        ''' <summary>
        ''' 囲み+ヘッダー+横線だけ中線
        ''' </summary>
        ''' <remarks></remarks>
        B05_囲みとヘッダと横線が中線
        ''' <summary>
        ''' 囲み+ヘッダー+横点線だけ中線
        ''' </summary>
        ''' <remarks></remarks>
        B06_囲みとヘッダと横点線が中線
        ''' <summary>
        ''' 囲み+ヘッダー+縦線だけ中線
        ''' </summary>
        ''' <remarks></remarks>
        B07_囲みとヘッダと縦線が中線
        ''' <summary>
        ''' 全て中線
        ''' </summary>
        ''' <remarks></remarks>
        B08_全て中線
    End Enum

    ''' <summary>
    ''' 罫線の太さ変更方法
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum BorderWeightChangeEnum
        ''' <summary>
        ''' 変更なし
        ''' </summary>
        ''' <remarks></remarks>
        B01_変更なし
        ''' <summary>
        ''' 細線を中線へ
        ''' </summary>
        ''' <remarks></remarks>
        B02_細線を中線へ
        ''' <summary>
        ''' 中線を太線へ
        ''' </summary>
        ''' <remarks></remarks>
        B03_中線を太線へ
    End Enum

    ''' <summary>
    ''' Each value is an Excel ColorIndex palette number and is written to ColorIndex as it
    ''' stands. color白 has no explicit value, so it takes 2, one more than color黒. 0 is kept to
    ''' mean "leave the colour unchanged".
    ''' </summary>
    Public Enum ColorInfoEnum
        ''' <summary>
        ''' なし(0)
        ''' </summary>
        ''' <remarks></remarks>
        color指定しない = 0
        ''' <summary>
        ''' 黒(1)
        ''' </summary>
        ''' <remarks></remarks>
        color黒 = 1
        ''' <summary>
        ''' 白(2)
        ''' </summary>
        ''' <remarks></remarks>
        color白
        ''' <summary>
        ''' 茶(53)
        ''' </summary>
        ''' <remarks></remarks>
        color茶 = 53
        ''' <summary>
        ''' オリーブ(52)
        ''' </summary>
        ''' <remarks></remarks>
        colorオリーブ = 52
        ''' <summary>
        ''' 濃い緑(51)
        ''' </summary>
        ''' <remarks></remarks>
        color濃い緑 = 51
        ''' <summary>
        ''' 濃い青緑(49)
        ''' </summary>
        ''' <remarks></remarks>
        color濃い青緑 = 49
        ''' <summary>
        ''' インディゴ(55)
        ''' </summary>
        ''' <remarks></remarks>
        colorインディゴ = 55
        ''' <summary>
        ''' 80%の灰色(56)
        ''' </summary>
        ''' <remarks></remarks>
        color80灰色 = 56
        ''' <summary>
        ''' 濃い赤(9)
        ''' </summary>
        ''' <remarks></remarks>
        color濃い赤 = 9
        ''' <summary>
        ''' オレンジ(46)
        ''' </summary>
        ''' <remarks></remarks>
        colorオレンジ = 46
        ''' <summary>
        ''' 緑(10)
        ''' </summary>
        ''' <remarks></remarks>
        color緑 = 10
        ''' <summary>
        ''' 青緑(14)
        ''' </summary>
        ''' <remarks></remarks>
        color青緑 = 14
        ''' <summary>
        ''' 青(5)
        ''' </summary>
        ''' <remarks></remarks>
        color青 = 5
        ''' <summary>
        ''' 50%灰色(16)
        ''' </summary>
        ''' <remarks></remarks>
        color50灰色 = 16
        ''' <summary>
        ''' 赤(3)
        ''' </summary>
        ''' <remarks></remarks>
        color赤 = 3
        ''' <summary>
        ''' ライム(43)
        ''' </summary>
        ''' <remarks></remarks>
        colorライム = 43
        ''' <summary>
        ''' アクア(42)
        ''' </summary>
        ''' <remarks></remarks>
        colorアクア = 42
        ''' <summary>
        ''' 薄い青(41)
        ''' </summary>
        ''' <remarks></remarks>
        color薄い青 = 41
        ''' <summary>
        ''' 紫(13)
        ''' </summary>
        ''' <remarks></remarks>
        color紫 = 13
        ''' <summary>
        ''' 40%灰色(48)
        ''' </summary>
        ''' <remarks></remarks>
        color40灰色 = 48
        ''' <summary>
        ''' ピンク(7)
        ''' </summary>
        ''' <remarks></remarks>
        colorピンク = 7
        ''' <summary>
        ''' ゴールド(44)
        ''' </summary>
        ''' <remarks></remarks>
        colorゴールド = 44
        ''' <summary>
        ''' 黄(6)
        ''' </summary>
        ''' <remarks></remarks>
        color黄 = 6
        ''' <summary>
        ''' 明るい緑(4)
        ''' </summary>
        ''' <remarks></remarks>
        color明るい緑 = 4
        ''' <summary>
        ''' 水色(8)
        ''' </summary>
        ''' <remarks></remarks>
        color水色 = 8
        ''' <summary>
        ''' スカイブルー(33)
        ''' </summary>
        ''' <remarks></remarks>
        colorスカイブルー = 33
        ''' <summary>
        ''' 25%灰色(15)
        ''' </summary>
        ''' <remarks></remarks>
        color25灰色 = 15
        ''' <summary>
        ''' ローズ(38)
        ''' </summary>
        ''' <remarks></remarks>
        colorローズ = 38
        ''' <summary>
        ''' ベージュ(40)
        ''' </summary>
        ''' <remarks></remarks>
        colorベージュ = 40
        ''' <summary>
        ''' 薄い黄(36)
        ''' </summary>
        ''' <remarks></remarks>
        color薄い黄 = 36
        ''' <summary>
        ''' 薄い緑(35)
        ''' </summary>
        ''' <remarks></remarks>
        color薄い緑 = 35
        ''' <summary>
        ''' 薄い水色(34)
        ''' </summary>
        ''' <remarks></remarks>
        color薄い水色 = 34
        ''' <summary>
        ''' ペールブルー(37)
        ''' </summary>
        ''' <remarks></remarks>
        colorペールブルー = 37
        ''' <summary>
        ''' ラベンダー(39)
        ''' </summary>
        ''' <remarks></remarks>
        colorラベンダー = 39
    End Enum


#End Region
End Class
