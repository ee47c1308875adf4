' Writes text into single cells, with one ArgumentInfo per cell giving its row, column and string.
' For each entry WriteOperation selects the cell with RangeSet, applies the inherited
' CellsInfoBase settings through SetInfoBase, writes mStrValue, and hands xlsRange and xlsCells to
' ReleaseComObject before the next entry. CheckArg rejects entries whose row or column is left at
' 0.
Imports Microsoft.Office.Interop
Imports System
Imports system.Collections
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' １セルを内容としてエージェント
''' (1)任意のセルを基準に相対セルへ文字を記入する
''' </summary>
''' <remarks></remarks>
Public Class AgentForOneCell
    Inherits AgentBase

#Region "エージェント引数情報クラス"
    ''' <summary>
    ''' エージェント引数情報クラス
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ArgumentInfo
        Inherits CellsInfoBase

        Public mIntRow As Integer = 0                       '記入スタート行インデックス
        Public mIntCol As Integer = 0                       '記入スタート列インデックス
        Public mStrValue As String = ""                     '記入文字列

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

        ' cntTest numbers the entries from 1. From the 11th entry on, the cell gets the trial
        ' notice instead of mStrValue, even when mStrValue is empty.
        Dim cntTest As Integer = 0

        '------------------------------------
        '   決定したセルに対して依頼文字を設定する
        '------------------------------------
        For Each oneInfo In mInfoList
            '------------------------------------
            '   試用制御
            '------------------------------------
            cntTest += 1

            '------------------------------------
            '   該当セル設定
            '------------------------------------
            RangeSet(oneInfo.mIntRow, oneInfo.mIntCol)
            ' SetInfoBase runs before the value is written, so a non-empty mStrValue is what the
            ' cell holds at the end.
            SetInfoBase(oneInfo)
            '------------------------------------
            '   文字をセット
            '------------------------------------
            If cntTest > 10 Then
                xlsRange.Value(Missing.Value) = "お試し版機能制御"
            ElseIf oneInfo.mStrValue <> "" Then
                ' An empty mStrValue keeps what SetInfoBase wrote, such as mFormula.
                xlsRange.Value(Missing.Value) = oneInfo.mStrValue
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
            ' Only 0 is rejected, and both fields start at 0, so an entry without a row or column
            ' set fails here.
            If oneInfo.mIntRow = 0 Then
                Throw New Exception("行インデックスが設定されていません")
            End If
            If oneInfo.mIntCol = 0 Then
                Throw New Exception("列インデックスが設定されていません")
            End If
        Next

        Return True

    End Function
#End Region

End Class
