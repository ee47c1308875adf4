' Adjusts whole worksheet columns. Each ArgumentInfo names a sheet column by its 1-based index and
' can set a fixed width, ask for auto-fit, or both. WriteOperation takes the column straight from
' xlsSheet.Columns instead of through RangeSet, and for each entry hands the column, the Columns
' collection and the shared xlsRange to ReleaseComObject.
Imports Microsoft.Office.Interop
Imports System
Imports system.Collections
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' １列を内容としてエージェント
'''　(1)１列に対しての属性を反映する
''' </summary>
''' <remarks></remarks>
Public Class AgentForOneColumn
    Inherits AgentBase

#Region "エージェント引数情報クラス"
    ''' <summary>
    ''' エージェント引数情報クラス
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ArgumentInfo

        Public mIntCol As Integer = 0                       '記入スタート列インデックス
        ''' <summary>
        ''' -1 leaves the current width unchanged; any other value, including 0, is assigned as the
        ''' ColumnWidth.
        ''' </summary>
        Public mColWidth As Integer = -1                    '列幅
        Public mColAutoFit As Boolean = False               '列幅自動調整

    End Class
#End Region

#Region "プロパティ定義"
    Private mInfoList As New List(Of ArgumentInfo)
    Public Property ArgumentList() As List(Of ArgumentInfo)
        Get
            mEntryFlg = True
            Return mInfoList
        End Get
        Set(ByVal value As List(Of ArgumentInfo))
            mEntryFlg = True
            mInfoList = value
        End Set
    End Property
#End Region

#Region "一般メソッド"
    ''' <summary>
    ''' 値の記載を行う
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub WriteOperation()

        For Each oneInfo In mInfoList
            '------------------------------------
            '   該当列の取得
            '------------------------------------
            PowerExcelCommon.ReleaseComObject(xlsRange)
            Dim xlsColumns As Excel.Range = xlsSheet.Columns
            Dim xlsColumn As Excel.Range = xlsColumns.Item(oneInfo.mIntCol, Missing.Value)

            If oneInfo.mColWidth <> -1 Then
                xlsColumn.ColumnWidth = oneInfo.mColWidth     '列幅
            End If

            ' AutoFit runs after any fixed width, so when both are set the fitted width is the one
            ' that remains.
            If oneInfo.mColAutoFit = True Then
                xlsColumn.AutoFit()
            End If

            '------------------------------------
            '   終了処理
            '------------------------------------
            PowerExcelCommon.ReleaseComObject(xlsColumn)
            PowerExcelCommon.ReleaseComObject(xlsColumns)
            PowerExcelCommon.ReleaseComObject(xlsRange)
        Next
    End Sub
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

        For Each oneInfo In mInfoList
            ' Only 0 is rejected, which is also the field's default, so each entry needs mIntCol
            ' set.
            If oneInfo.mIntCol = 0 Then
                Throw New Exception("列インデックスが設定されていません")
            End If
        Next

        Return True
    End Function
#End Region

End Class
