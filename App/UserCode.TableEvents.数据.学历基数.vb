' When a row's 学历 column changes, finds the row with the same 学历 in the 设置 table and copies its
' 学历基数 into the changed row.
Option Compare Text
Imports System
Imports System.Data
Imports System.Math
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports Foxtable
Imports Foxtable.Entities
Imports Foxtable.Util
Imports Microsoft.VisualBasic

Partial Public Module UserCode

    'DataColChanged事件用于控制数据列的值发生变化后执行的行为    
    'DataColChangedEventArgs变量说明：
    'e.DataCol是发生值变化的数据列对象
    'e.DataRow是该数据列所在的行
    'e.NewValue是该数据列变化后的值
    'e.OldValue是该数据列变化前的值
    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        If e.DataCol.Name = "学历" AndAlso e.NewValue > Nothing Then
            ' Single quotes are doubled so a value like a'b stays one quoted literal in the
            ' filter.
            Dim rr As Foxtable.DataRow = GlobalProperties.DataTables("设置").Find("学历 = '" & CStr(e.NewValue).Replace("'", "''") & "'", "", 0)
            ' With no match, 学历基数 keeps its value.
            If rr IsNot Nothing Then
                e.DataRow("学历基数") = rr("学历基数")
            End If
        End If
    End Sub

End Module
