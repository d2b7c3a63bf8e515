' Event handlers for several Foxtable forms: query and filter buttons, edit dialogs that load and
' write back the row held in Vars("r"), font and attachment pickers, and a user log search.
' Several handlers build SQL text from control values, doubling single quotes in the typed values,
' and run it through Functions.Execute. The Query function's result is read back from
' Vars("List"), and the _查询 table's first row carries values between forms. With Option Compare
' Text, string comparisons here ignore case, which affects the duplicate attachment check and the
' "" tests.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode

    Public Sub Click_6260f4b6(ByVal e As Foxtable.ControlEventArgs)
        Dim fo As New FontDialog
        ' The dialog starts from TextBox1's current font, so cancelling changes nothing and OK
        ' applies one font to all three text boxes.
        fo.Font = e.Form.Controls("TextBox1").Font

        If fo.ShowDialog = Windows.Forms.DialogResult.OK Then
            e.Form.Controls("TextBox1").Font = fo.Font
            e.Form.Controls("TextBox2").Font = fo.Font
            e.Form.Controls("TextBox3").Font = fo.Font
        End If
    End Sub

    Public Sub Validating_6317054c(ByVal e As Foxtable.ControlEventArgs)
        ' Values of 10 or more become LoadTop of 查询窗口_Table1; for example 9 is refused, and 10 is
        ' accepted.
        If Not e.Sender.Value < 10 Then '分页设置在10条以上，才有意义!
            GlobalProperties.DataTables("查询窗口_Table1").LoadTop = e.Sender.Value
        Else
            ' Cancelling the validation rejects the value, so LoadTop keeps its earlier setting.
            e.Cancel = True
            MessageBox.Show("为使数据显示更有意义, 请将数据表的每页加载记录设置在10个以上! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub


    Public Sub AfterLoad_631afcbe(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("TextBox1").Value = Vars("r")("广告类型")
        Dim ta As Foxtable.DataTable = GlobalProperties.CurrentTable.DataTable
        ' Limiting the box to the column's MaxLength stops input longer than the 广告类型 column
        ' accepts.
        e.Form.Controls("TextBox1").MaxLength = ta.DataCols("广告类型").MaxLength
    End Sub

    Public Sub Click_63f09fed(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TextBox2").Value = ""
    End Sub

    Public Sub Click_650db313(ByVal e As Foxtable.ControlEventArgs)
        Vars("r")("计价版位") = e.Form.Controls("TextBox1").Value
        Vars("r")("广告类型") = e.Form.Controls("ComboBox1").Value
        e.Form.Close()
    End Sub

    Public Sub Click_65202356(ByVal e As Foxtable.ControlEventArgs)
        ' Column H of the first _查询 row is set before 查询条件 opens, so code reading that row sees
        ' the 交叉统计 mode.
        Tables("_查询").Rows(0)("H") = "交叉统计"

        Forms("查询条件").Open()
    End Sub


    Public Sub Click_65cd838b(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub


    Public Sub Click_66c55141(ByVal e As Foxtable.ControlEventArgs)
        Dim fo As New Windows.Forms.OpenFileDialog

        If fo.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim rp As Integer = 0
            ' The file is rejected if a ListBox1 item already matches it; under Option Compare
            ' Text, paths differing only in letter case count as the same file.
            For Each item As String In e.Form.Controls("ListBox1").Items
                If item = fo.FileName Then '如果附件已存在
                    rp = 1
                    Exit For
                End If
            Next

            If rp = 1 Then  '检测附件是否已存在
                MessageBox.Show("请不要重复添加同一个附件! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                Dim str As String = e.Form.Controls("ListBox1").ComboList
                ' ComboList holds items separated by vbCr, so the separator is added only when the
                ' list already has an entry; for example "a" plus "b" gives "a" & vbCr & "b".
                e.Form.Controls("ListBox1").ComboList = IIf(str = "", str & fo.FileName, str & vbCr & fo.FileName)
            End If
        End If
    End Sub


    Public Sub Click_66f7242e(ByVal e As Foxtable.ControlEventArgs)
        Dim ck As Boolean = e.Form.Controls("CheckBox1").Checked
        ' Checked means FTP mode: the address label changes, the extra fields and Button4 appear
        ' or become usable, and Button3 is disabled; unchecked reverses each of these.
        If ck Then
            e.Form.Controls("Label1").Text = "请输入Ftp服务器的IP地址:"
        Else
            e.Form.Controls("Label1").Text = "请选择图片或文件在局域网中的保存位置:"
        End If
        e.Form.Controls("Button3").Enabled = Not ck
        e.Form.Controls("Label2").Visible = ck
        e.Form.Controls("TextBox2").Visible = ck
        e.Form.Controls("Label3").Visible = ck
        e.Form.Controls("TextBox3").Visible = ck

        e.Form.Controls("Button4").Enabled = ck
    End Sub

    Public Sub Click_670f074d(ByVal e As Foxtable.ControlEventArgs)
        If e.Form.Controls("TextBox1").Value <> "" And e.Form.Controls("TextBox2").Value <> "" Then '网址及名称不能为空!
            Dim str As String = e.Form.Controls("TextBox2").Value.Trim
            If Not str.ToLower.StartsWith("http://") AndAlso Not str.ToLower.StartsWith("https://") Then
                str = "http://" & str
            End If

            ' Name and URL are joined with "ㄉ" as separator into one string that MailEdit receives
            ' along with WebList.Txt.
            str = e.Form.Controls("TextBox1").Value & "ㄉ" & str
            Functions.Execute("MailEdit", "WebList.Txt", str)
            e.Form.Close()
        Else
            MessageBox.Show("网址信息不完整, 请重新设置! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    Public Sub Click_68c10925(ByVal e As Foxtable.ControlEventArgs)
        '清空上一条查询信息后退出!
        Tables("_查询").Item(0, "L") = ""
        e.Form.Close()
    End Sub


    Public Sub CheckedChanged_68f760b9(ByVal e As Foxtable.ControlEventArgs)
        ' CheckBox6 and TextBox5 can be used only while the sender is checked.
        e.Form.Controls("CheckBox6").Enabled = e.Sender.Checked
        e.Form.Controls("TextBox5").Enabled = e.Sender.Checked
    End Sub


    Public Sub Click_69ee4f35(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.Table = GlobalProperties.Tables("价格体系管理_Table2")
        ' Saving first stores pending edits to the table before the checked rows are read and 刷新价格
        ' opens.
        dt.DataTable.Save()

        Dim rg As List(Of Foxtable.Row) = dt.GetCheckedRows()
        If rg.Count = 0 Then
            MessageBox.Show("请先勾选要刷新的广告价格! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Forms("刷新价格").Open()
    End Sub


    Public Sub ValueChanged_6b310c47(ByVal e As Foxtable.ControlEventArgs)
        Dim Rq As Date = e.Form.Controls("DateTimePicker1").Value
        Vars("Dq") = e.Sender.Value
        ' Vars("Mtqx") is inserted as a raw condition, and the date bounds keep only prices whose
        ' 起 to 止 range covers the chosen date.
        Dim sql = "Select distinct 媒体名称 from 采集_价格体系 where " & Vars("Mtqx") & " and 起<='" & Rq & "' and 止>='" & Rq & "' and 区域='" & Replace(CStr(Vars("Dq")), "'", "''") & "'"
        Functions.Execute("Query", sql, "媒体名称") '生成"媒体名称"列表
        ' The media list is read from Vars("List"), which the Query call above is expected to
        ' fill.
        e.Form.Controls("ComboBox2").ComboList = Vars("List")
    End Sub

    Public Sub AfterLoad_6bfd22ac(ByVal e As Foxtable.FormEventArgs)
        Dim sql As String = "Select distinct 来源地 from 采集_来源地 where 1=1"
        Functions.Execute("Query", sql, "来源地") '生成"来源地"列表
        e.Form.Controls("ComboBox1").ComboList = Vars("List")

        e.Form.Controls("ComboBox1").Value = Vars("r")("来源地")
        e.Form.Controls("TextBox1").Value = Vars("r")("一级部门")
        e.Form.Controls("TextBox2").Value = Vars("r")("二级部门")
        e.Form.Controls("TextBox3").Value = Vars("r")("三级部门")

        Dim ta As Foxtable.DataTable = GlobalProperties.CurrentTable.DataTable
        ' Each input gets its column's MaxLength, so values that fit the box also fit the table.
        e.Form.Controls("ComboBox1").MaxLength = ta.DataCols("来源地").MaxLength
        e.Form.Controls("TextBox1").MaxLength = ta.DataCols("一级部门").MaxLength
        e.Form.Controls("TextBox2").MaxLength = ta.DataCols("二级部门").MaxLength
        e.Form.Controls("TextBox3").MaxLength = ta.DataCols("三级部门").MaxLength
    End Sub

    Public Sub Click_6c0d735c(ByVal e As Foxtable.ControlEventArgs)
        Dim sql As String = ""

        Dim userName As String = e.Form.Controls("CheckedComboBox1").Value
        Dim ks As String = e.Form.Controls("DateTimePicker1").Value
        Dim js As String = e.Form.Controls("DateTimePicker2").Value
        Dim ls As String = e.Form.Controls("TextBox1").Value
        If userName <> "" Then
            ' The checked combo returns names joined by commas; each one adds an " or 用户名=..."
            ' term.
            Dim unsp As String() = userName.Split(",")
            For Each un As String In unsp
                sql &= " or 用户名='" & un.Replace("'", "''") & "'"
            Next
            ' Removing the first four characters drops the leading " or ", so "a,b" becomes
            ' "(用户名='a' or 用户名='b')".
            sql = "(" & sql.Remove(0, 4) & ")"
        End If
        ' The date range needs both pickers filled and runs from 0:00:00 on the start day to
        ' 23:59:59 on the end day.
        If ks <> "" And js <> "" Then
            sql &= " and 日期>='" & ks & " 0:00:00' and 日期<='" & js & " 23:59:59'"
        End If
        If ls <> "" Then
            sql &= " and 操作内容 like '%" & ls.Replace("'", "''") & "%'"
        End If

        If sql = "" Then
            MessageBox.Show("请先输入查询条件! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        Else
            ' With no user selected, the text starts with " and "; removing five characters leaves
            ' a valid WHERE clause.
            If sql.StartsWith(" and ") Then
                sql = sql.Remove(0, 5)
            End If

            Tables("日志查询_Table1").Fill("Select * from User_日志 where " & sql & " order by 用户名,日期", "监测数据库", True)
            '设置列宽 
            Tables("日志查询_Table1").SetColVisibleWidth("用户名|78|日期|166|操作内容|286")
            ' The custom format lets the 日期 column show the time of day as well as the date.
            GlobalProperties.DataTables("日志查询_Table1").DataCols("日期").SetDateTimeFormat(DateTimeFormatEnum.Custom)
        End If
    End Sub

    Public Sub Click_6c1cb1df(ByVal e As Foxtable.ControlEventArgs)
        ' Rejecting changes on the row in Vars("r") discards edits made through this form before
        ' it closes.
        Vars("r").DataRow.RejectChanges()
        e.Form.Close()
    End Sub


    Public Sub Click_6c2ece57(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub


    Public Sub Click_6c718e15(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.Table = GlobalProperties.Tables("候选值_Table1")
        ' Clearing the checks and then focusing the table leaves the user ready to check rows
        ' again.
        dt.ClearCheckedRows()
        dt.Focus()
    End Sub


    Public Sub Click_6d5e0aba(ByVal e As Foxtable.ControlEventArgs)
        If e.Form.Controls("ComboBox3").Value = "" Or e.Form.Controls("ComboBox4").Value = "" Then
            MessageBox.Show("设置不完整,系统无法进入版面数据维护状态! ", "警告", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
        Else

            Dim rg As String
            Dim dt As Foxtable.DataTable
            ' Nothing runs unless the Date function returns "Yes" for the chosen date.
            If Functions.Execute("Date", e.Form.Controls("DateTimePicker2").Value) = "Yes" Then
                Dim Rq As Date = e.Form.Controls("DateTimePicker2").Value
                Dim Dq As String = e.Form.Controls("ComboBox3").Value
                Dim Mt As String = e.Form.Controls("ComboBox4").Value

                ' One WHERE clause (date, 区域, 媒体名称) is built once and reused for both the select
                ' and the delete.
                rg = " where 日期='" & Rq & "' and 区域='" & Dq.Replace("'", "''") & "' and 媒体名称='" & Mt.Replace("'", "''") & "'"
                dt = Functions.Execute("Data", "select * from YS_叠版数据" & rg)
                If dt.DataRows.Count = 0 Then
                    ' When no 叠版数据 rows match, the matching YS_版面数据 rows are deleted before the
                    ' message appears.
                    Functions.Execute("Command", "delete from YS_版面数据" & rg)
                    MessageBox.Show("没有找到与当前信息相关联的叠版数据! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    Forms("叠版数据窗口").Open()
                End If
            End If
        End If
    End Sub


    Public Sub Click_6dacea25(ByVal e As Foxtable.ControlEventArgs)
        ' Only rows whose _Locked value is 1 stay visible.
        Tables("编辑审核主窗口_Table1").Filter = "[_Locked] = 1"  '设置过滤
    End Sub

End Module
