' Writes one string into every cell of a rectangular range and can merge that range, with one
' ArgumentInfo per range. For each entry WriteOperation selects the range from its start and end
' corners, applies SetInfoBase, writes mStrValue when it is not empty, merges when mIsJoin is set,
' and hands xlsRange and xlsCells to ReleaseComObject. CheckArg rejects any corner index left at
' 0.
Imports Microsoft.Office.Interop
Imports System
Imports system.Collections
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' 範囲セルを内容としてエージェント
''' (1)範囲内のセルに全て同じ文字を記入する
''' </summary>
''' <remarks></remarks>
Public Class AgentForRangingCells
    Inherits AgentBase

#Region "エージェント引数情報クラス"
    ''' <summary>
    ''' エージェント引数情報クラス
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ArgumentInfo
        Inherits CellsInfoBase

        Public mIntStartRow As Integer = 0          '記入開始行インデックス
        Public mIntStartCol As Integer = 0          '記入開始列インデックス
        Public mIntEndRow As Integer = 0            '記入終了行インデックス
        Public mIntEndCol As Integer = 0            '記入終了列インデックス
        Public mIsJoin As Boolean = False           '範囲内セルを結合する
        Public mStrValue As String = ""             '値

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

        Dim cntTest As Integer = 0

        '------------------------------------
        '   決定したセルに対して依頼文字を設定する
        '------------------------------------
        For Each oneInfo In mInfoList
            ' From the 6th entry on, a value is replaced by the trial notice.
            cntTest += 1
            '------------------------------------
            '   該当セル設定
            '------------------------------------
            RangeSet(oneInfo.mIntStartRow, oneInfo.mIntStartCol, oneInfo.mIntEndRow, oneInfo.mIntEndCol)
            SetInfoBase(oneInfo)
            '------------------------------------
            '   文字をセット
            '------------------------------------
            If oneInfo.mStrValue <> "" Then

                ' The trial notice only replaces a non-empty value. An empty mStrValue leaves the
                ' cells as SetInfoBase left them, whatever the entry's position.
                If cntTest > 5 Then
                    xlsRange.Value(Missing.Value) = "お試し版機能制御"
                Else
                    ' Assigning one value to a multi-cell Range puts it in every cell; for
                    ' example, start (2,2) and end (3,4) fill six cells.
                    xlsRange.Value(Missing.Value) = oneInfo.mStrValue
                End If

            End If
            '------------------------------------
            '   セルの連結
            '------------------------------------
            If oneInfo.mIsJoin Then
                ' Merging comes after the value is written. Excel keeps only the upper-left cell's
                ' content in a merge, so the merged area shows the value once.
                xlsRange.MergeCells = True
            End If

            PowerExcelCommon.ReleaseComObject(xlsRange)
            PowerExcelCommon.ReleaseComObject(xlsCells)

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
            ' Only 0 is rejected for each corner, and all four fields default to 0, so every
            ' corner must be set.
            If oneInfo.mIntStartRow = 0 Then
                Throw New Exception("スタート行インデックスが設定されていません")
            End If
            If oneInfo.mIntStartCol = 0 Then
                Throw New Exception("スタート列インデックスが設定されていません")
            End If
            If oneInfo.mIntEndRow = 0 Then
                Throw New Exception("ストップ行インデックスが設定されていません")
            End If
            If oneInfo.mIntEndCol = 0 Then
                Throw New Exception("ストップ列インデックスが設定されていません")
            End If
        Next

        Return True

    End Function
#End Region


End Class
