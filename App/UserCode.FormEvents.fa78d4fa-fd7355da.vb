' Three control event handlers: one adds a row to 机构库, one refills ComboBox7's list from 设置 on
' entry, one advances the 数据 table's current row.
Imports System.Data.SqlClient

Imports Foxtable
Imports Foxtable.Data
Imports Microsoft.Office.Interop
Imports Foxtable.WinForm

Partial Public Module UserCode

	Public Sub Click_fa78d4fa(ByVal e As Foxtable.ControlEventArgs)
		GlobalProperties.Tables("机构库").AddNew()
	End Sub

	Public Sub Enter_fafc5007(ByVal e As Foxtable.ControlEventArgs)
		Dim cmb As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("报告制数据").Controls("ComboBox7")
		' The list is rebuilt on every entry, so it reflects 学历 values present at that moment.
		cmb.ComboList = GlobalProperties.DataTables("设置").GetComboListString("学历", "", "")
	End Sub

	Public Sub Click_fd7355da(ByVal e As Foxtable.ControlEventArgs)
		With GlobalProperties.Tables("数据")
			.Position += 1
		End With
	End Sub

End Module
