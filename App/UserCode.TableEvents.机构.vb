' Keeps the 机构 table's derived columns in step with their sources and fills in new rows. When a
' source column changes, its dependent columns are recomputed: a yes/no conclusion from the 安保条件
' string, image file names from 编号, and notice years from their dates. A row being added gets
' defaults from the current 报表 row and the first 设置 row, plus a yearly sequence number. A row is
' saved as soon as it is added.
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable

Partial Public Module UserCode
    Sub DataColChanged_机构(ByVal e As DataColEventArgs)
        If e.DataCol.Name = "安保条件" Then
            If e.DataRow.IsNull("安保条件") Then
                e.DataRow("安保结论") = Nothing
            Else
                ' Option Compare Text makes this comparison case-insensitive. Only this exact
                ' 13-character sequence gives 是, and any other non-null value gives 否.
                If e.DataRow("安保条件") = "是是是是是否是是是是是是是" Then
                    e.DataRow("安保结论") = "是"
                Else
                    e.DataRow("安保结论") = "否"

                End If
            End If
        End If
        If e.DataCol.Name = "编号" Then
            If e.DataRow.IsNull("编号") Then

                e.DataRow("房产证") = Nothing
                e.DataRow("金融许可证") = Nothing
                e.DataRow("房屋租赁合同") = Nothing
                e.DataRow("数码证件") = Nothing
            Else
                ' For 编号 A0125013 these become fA0125013.jpg, jA0125013.jpg and hA0125013.jpg, and
                ' 数码证件 joins the three with CRLF line breaks.
                e.DataRow("房产证") = "f" & e.DataRow("编号") & ".jpg"
                e.DataRow("金融许可证") = "j" & e.DataRow("编号") & ".jpg"
                e.DataRow("房屋租赁合同") = "h" & e.DataRow("编号") & ".jpg"
                e.DataRow("数码证件") = e.DataRow("房产证") & vbCrLf & e.DataRow("金融许可证") & vbCrLf & e.DataRow("房屋租赁合同")
            End If

            ' Saves the whole table on every 编号 change, including when it is cleared.
            e.DataTable.Save()
        End If

        If e.DataCol.Name = "不予受理日期" Then

            ' Stores only the year of the date, and clears it when the date is cleared. The next
            ' two blocks follow the same pattern.
            e.DataRow("不予受理字") = If(e.DataRow.IsNull("不予受理日期"), Nothing, e.DataRow("不予受理日期").year)

        End If
        If e.DataCol.Name = "受理日期" Then

            e.DataRow("受理通知书字") = If(e.DataRow.IsNull("受理日期"), Nothing, e.DataRow("受理日期").year)

        End If
        If e.DataCol.Name = "补正日期" Then


            e.DataRow("补正通知书字") = If(e.DataRow.IsNull("补正日期"), Nothing, e.DataRow("补正日期").year)

        End If

    End Sub

    Sub DataRowAdding_机构(ByVal e As DataRowEventArgs)
        ' When the import flag is "ggdr", the row keeps the values it arrived with and gets no
        ' defaults or number.
        If Vars("daorushibie") = "ggdr" Then
            Return
        End If

        ' Needs a current row in 报表 and at least one row in 设置.
        Dim drb As Row = Tables("报表").Current
        e.DataRow("申请事项") = drb("机构审批")

        Dim drs As Foxtable.DataRow = DataTables("设置").DataRows(0)
        e.DataRow("申请单位") = drs("申请单位")
        e.DataRow("联系人") = drs("联系人")
        e.DataRow("联系电话") = drs("联系电话")
        e.DataRow("传真电话") = drs("传真电话")
        e.DataRow("电子邮箱") = drs("电子邮箱")
        e.DataRow("通讯地址") = drs("通讯地址")
        e.DataRow("邮政编码") = drs("邮政编码")
        e.DataRow("上级单位") = drs("上级单位")
        e.DataRow("使用单位") = drs("使用单位")
        e.DataRow("使用单位简称") = drs("使用单位简称")

        '=规定前面编号 
        Dim bianhao As String
        Dim sqlstr, format_num As String
        Dim cmd, checkCmd As SQLCommand
        Dim Strbhprefix, Strbhtime, Strdydw As String
        Strbhprefix = Tables("报表").Current("首字符")

        Dim dd As DateTime
        dd = DateTime.Today
        Strbhtime = Format(dd, "yyyy")
        e.DataRow("业务年度") = Strbhtime

        Dim yearhou2 As String
        yearhou2 = Format(dd, "yy")

        Strdydw = drs("机构编号")

        Dim NumBh As Integer '虚拟字段取得当年有多少数据记录
        cmd = New SQLCommand
        ' The sequence is this year's row count plus one, padded to three digits. With prefix A,
        ' code 01 and 12 existing rows, this gives A01, then the two-digit year, then 013. After
        ' deletions the count can repeat an existing number, which the check below detects.
        cmd.CommandText = "SELECT count(编号)+1 FROM {机构} WHERE 业务年度='" & e.DataRow("业务年度") & "'"
        NumBh = cmd.ExecuteScalar()
        format_num = Format(NumBh, "000")
        bianhao = Strbhprefix & Strdydw & yearhou2 & format_num


        e.DataRow("编号") = bianhao
        Dim NumTB As String
        checkCmd = New SQLCommand
        ' Apostrophes are doubled so the number stays inside the SQL string literal.
        sqlstr = "SELECT count(编号) FROM {机构} WHERE 编号='" & Replace(bianhao, "'", "''") & "'"
        checkCmd.CommandText = sqlstr
        NumTB = checkCmd.ExecuteScalar()

        If NumTB > 0 Then
            MessageBox.Show("自动生成的编号:" & bianhao & ",系统中已经存在.这是由于编号空缺造成的.请检查!", "错误")
            e.DataRow("编号") = " "
            Return
        End If


    End Sub

    Sub DataRowAdded_机构(ByVal e As DataRowEventArgs)
        ' Writes each new row to the database as soon as it is added.
        e.DataTable.Save()
    End Sub

End Module
