' Event handlers for the 数据 table. DataRowAdding fills a new row with defaults from the current 报表
' row and the first 设置 row, then builds its 编号 from a per-year, per-上报性质 row count. DataColChanged
' derives photo file names from 编号 and year or date fields from the date columns. DataRowAdded
' saves the row. Option Compare Text makes the string comparisons below, such as the "核准制" test,
' ignore case.
Option Compare Text
Imports Foxtable
Imports System
Imports System.Data
Imports System.Windows.Forms

Partial Public Module UserCode

    Public Sub DataColChanged_数据(ByVal e As Foxtable.DataColEventArgs)
        If e.DataCol.Name = "编号" Then
            If e.DataRow.IsNull("编号") Then
                e.DataRow("照片") = Nothing
                e.DataRow("数码身份证") = Nothing
                e.DataRow("数码学历证") = Nothing
                e.DataRow("数码职称证") = Nothing
                e.DataRow("数码证件") = Nothing
            Else
                ' Each file name is a prefix letter plus 编号, so "g1224005" gives "pg1224005.jpg",
                ' "sg1224005.jpg" and so on.
                e.DataRow("照片") = "p" & e.DataRow("编号") & ".jpg"
                e.DataRow("数码身份证") = "s" & e.DataRow("编号") & ".jpg"
                e.DataRow("数码学历证") = "x" & e.DataRow("编号") & ".jpg"
                e.DataRow("数码职称证") = "z" & e.DataRow("编号") & ".jpg"
                ' 数码证件 lists the four file names just set, separated by CRLF.
                e.DataRow("数码证件") = e.DataRow("照片") & vbCrLf & e.DataRow("数码身份证") & vbCrLf & e.DataRow("数码学历证") & vbCrLf & e.DataRow("数码职称证")
            End If
            ' Each change of 编号 is saved to the database immediately.
            e.DataTable.Save()
        End If
        If e.DataCol.Name = "补正日期" Then
            ' Only the year is kept, and it is cleared when the date is cleared.
            e.DataRow("补正通知书字") = If(e.DataRow.IsNull("补正日期"), Nothing, e.DataRow("补正日期").year)
        End If

        If e.DataCol.Name = "不予受理日期" Then
            e.DataRow("不予受理字") = If(e.DataRow.IsNull("不予受理日期"), Nothing, e.DataRow("不予受理日期").year)
        End If
        If e.DataCol.Name = "受理日期" Then
            e.DataRow("受理通知书字") = If(e.DataRow.IsNull("受理日期"), Nothing, e.DataRow("受理日期").year)
        End If

        If e.DataCol.Name = "考试日期及时间" Then
            e.DataRow("考试日期") = If(e.DataRow.IsNull("考试日期及时间"), Nothing, e.DataRow("考试日期及时间").Date)
        End If
        If e.DataCol.Name = "批复日期" Then
            e.DataRow("台帐年度") = If(e.DataRow.IsNull("批复日期"), Nothing, e.DataRow("批复日期").year)
        End If

    End Sub

    Public Sub DataRowAdding_数据(ByVal e As Foxtable.DataRowEventArgs)
        ' An import run that sets this flag gets no defaults and no generated 编号.
        If Vars("daorushibie") = "ggdr" Then  '如果是高管倒入,就不再执行以下代码.
            Exit Sub
        End If


        Dim 报表1 As Foxtable.Table = Tables("报表")
        Dim 报表1_R0 As Foxtable.Row = 报表1.Current

        e.DataRow("上报性质") = 报表1_R0("高管审批") '这个字段之所以是从报表里读取，是因为这个字段需要录入。


        Dim 设置1 As Foxtable.DataTable = DataTables("设置") '#获取软件设置的数据
        ' Uses DataRows(0), so 设置 must have at least one row.
        Dim 设置_第二行 As Foxtable.DataRow = 设置1.DataRows(0)

        '• 从设置表里，把单位的每一项复制过来
        e.DataRow("使用单位") = 设置_第二行("使用单位")
        e.DataRow("使用单位简称") = 设置_第二行("使用单位简称")
        e.DataRow("申请单位") = 设置_第二行("申请单位")

        e.DataRow("申请人联系人") = 设置_第二行("联系人")
        e.DataRow("监管评级") = 设置_第二行("监管评级")

        e.DataRow("申请人联系人员电话") = 设置_第二行("联系电话")
        e.DataRow("传真电话") = 设置_第二行("传真电话")
        e.DataRow("电子邮箱") = 设置_第二行("电子邮箱")
        e.DataRow("通讯地址") = 设置_第二行("通讯地址")
        e.DataRow("邮政编码") = 设置_第二行("邮政编码")


        ' Four separators hold five empty fields; the 简历 values below hold four.
        e.DataRow("成员1") = "||||"
        e.DataRow("成员2") = "||||"
        e.DataRow("成员3") = "||||"
        e.DataRow("成员4") = "||||"

        e.DataRow("简历1") = "|||"
        e.DataRow("简历2") = "|||"
        e.DataRow("简历3") = "|||"
        e.DataRow("简历4") = "|||"
        e.DataRow("简历5") = "|||"
        e.DataRow("简历6") = "|||"

        e.DataRow("个案") = "否" '新建的一行,都要把个案先设置为否.
        e.DataRow("拟任级别") = "信用社"


        Dim 业务日期 As Date = Today

        Dim 业务年度 As String = Format(业务日期, "yyyy")
        e.DataRow("业务年度") = 业务年度
        Dim 业务年度的后面两位 = Format(业务日期, "yy")

        '计算生成编号====================================
        Dim 机构编号 As String

        机构编号 = 设置_第二行("机构编号")
        Dim cmd As New SQLCommand

        ' The next sequence number is one more than the count of existing rows with the same year
        ' and 上报性质. Quotes in 高管审批 are doubled.
        cmd.CommandText = "SELECT count(编号)+1 FROM {数据} WHERE 业务年度='" & e.DataRow("业务年度") & "' and 上报性质='" & Replace(报表1_R0("高管审批") & "", "'", "''") & "'"
        Dim 行数 As Integer = cmd.ExecuteScalar() '得到结果，第一行第一列的值

        Dim 行数字串 As String = Format(行数, "000")
        Dim 自动编号 As String

        ' For example, 机构编号 "12", year 2024 and a count of 4 give "g1224005". Other 上报性质 values
        ' get prefix "b".
        If 报表1_R0("高管审批") = "核准制" Then
            自动编号 = "g" & 机构编号 & 业务年度的后面两位 & 行数字串
        Else
            自动编号 = "b" & 机构编号 & 业务年度的后面两位 & 行数字串
        End If

        e.DataRow("编号") = 自动编号 '先设置自动编号.
        '设置自动编号完成.

        '开始检查新生成的自动编号是否已经有事项.
        Dim cmd1 As New SQLCommand
        ' A count-based number can collide with an existing 编号 when earlier rows were deleted.
        cmd1.CommandText = "SELECT count(编号) FROM {数据} WHERE 编号='" & Replace(自动编号, "'", "''") & "'"
        Dim 是否已存在 As String = cmd1.ExecuteScalar()
        If 是否已存在 > 0 Then
            MessageBox.Show("自动生成的编号:" & 自动编号 & ",系统中已经存在.这是由于编号空缺造成的.请检查!", "错误")
            ' On a collision, 编号 is set to a single space.
            e.DataRow("编号") = " "
        End If

    End Sub

    Public Sub DataRowAdded_数据(ByVal e As Foxtable.DataRowEventArgs)
        ' Each new row is saved as soon as it is added.
        e.DataTable.Save()
    End Sub

End Module
