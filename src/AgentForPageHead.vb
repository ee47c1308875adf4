' Fills single cells from one DataRow, mDrMain. Each ArgumentInfo names a cell and a column of
' that row, plus text to put before and after the value. WriteOperation selects each cell, applies
' SetInfoBase, writes the row value wrapped in the prefix and suffix, and hands xlsRange to
' ReleaseComObject. mDrMain must be set before WriteOperation runs.
Imports Microsoft.Office.Interop
Imports System
Imports system.Collections
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' 伝票フォームの機能エージェント
''' (1)シートに対して単一行レコードとして記入する
''' ###   DataTableの１行目を使用する
''' </summary>
''' <remarks></remarks>
Public Class AgentForPageHead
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
        Public mStrColName As String = ""                   '格納列名
        Public mStrBeforeValue As String = ""               '前置文字
        Public mStrAfterValue As String = ""                '後置文字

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

        ' cntTest numbers the entries from 1. From the 7th entry on, the cell gets the trial
        ' notice instead of the row value.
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
            SetInfoBase(oneInfo)
            '------------------------------------
            '   文字をセット
            '------------------------------------
            If cntTest > 6 Then
                xlsRange.Value(Missing.Value) = "お試し版機能制御"
            Else
                ' A null value writes an empty string, without the prefix or suffix. mStrColName
                ' must name a column of mDrMain's table, because DataRow.IsNull throws
                ' ArgumentException for an unknown name.
                If mDrMain.IsNull(oneInfo.mStrColName) Then
                    xlsRange.Value(Missing.Value) = ""
                Else
                    ' Example: prefix "No.", value 12 and suffix "-A" give "No.12-A". The value
                    ' goes through ToString, so numbers and dates take their default text form.
                    xlsRange.Value(Missing.Value) = oneInfo.mStrBeforeValue & _
                                          mDrMain.Item(oneInfo.mStrColName).ToString & _
                                          oneInfo.mStrAfterValue
                End If
            End If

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


    ''' <summary>
    ''' Declared Friend, so only code in the same assembly can set the row this agent reads.
    ''' </summary>
    Friend mDrMain As DataRow = Nothing
End Class
