Option Compare Text
Imports Foxtable
Imports Foxtable.Event
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports Foxtable.Web

Partial Public Module UserCode

    Public Sub DataColChanged_机构更新(ByVal e As Foxtable.DataColEventArgs)
        If e.DataCol.Name = "贷款余额" Or e.DataCol.Name = "不良贷款" Then
            ' Ratio times 10000, plus 0.5, floored, then over 100 gives a percent rounded half up:
            ' 0.12345 becomes 12.35. With no 贷款余额 (empty or 0) the ratio stays empty.
            e.DataRow("不良率") = If(e.DataRow("贷款余额") = 0, Nothing, Math.Floor((e.DataRow("不良贷款") / e.DataRow("贷款余额")) * 10000 + 0.5) / 100)
        End If
        If e.DataCol.Name = "累放贷款" Or e.DataCol.Name = "当年下甩" Then
            e.DataRow("下甩率") = If(e.DataRow("累放贷款") = 0, Nothing, Math.Floor((e.DataRow("当年下甩") / e.DataRow("累放贷款")) * 10000 + 0.5) / 100)
        End If

    End Sub
End Module
