''' <summary>
''' Releases a COM wrapper through Marshal.ReleaseComObject and clears the caller's variable, even
''' if the release throws.
''' </summary>
Public Class PowerExcelCommon
    Public Shared Sub ReleaseComObject(Of T As Class)(ByRef target As T)
        'HACK:Protected Sharedとすると、クラスがコンパイルされない。警告対象になり、警告は後に出たほうが表示されない傾向が。 
        If target Is Nothing Then
            Exit Sub
        End If

        Try
            If System.Runtime.InteropServices.Marshal.IsComObject(target) Then
                'HACK: 複数回呼び出していると、情報が取得されてしまう 
                Dim count As Int32 = System.Runtime.InteropServices.Marshal.ReleaseComObject(target)
                If count = 0 Then
                Else
                    'HACK: 複数回呼び出している可能性 
                End If
            End If
        Finally

            target = Nothing
        End Try
    End Sub
End Class
