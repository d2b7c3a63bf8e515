Option Compare Text

Imports Foxtable

Partial Public Module UserCode


    '---------------------------------------------
    '类型:单元格事件
    '事件:DoubleClick
    '说明:来源地的双击事件，打开数据系列表单 
    Public Sub DoubleClick_5344768b(ByVal e As Foxtable.ControlEventArgs)
        Dim SeriesName As String
        SeriesName = e.Sender.Value

        If SeriesName > "" Then

            '修改传递过去的参数，只传发送者名字部分，去掉序列号
            SeriesName = SeriesName.Substring(SeriesName.IndexOf(")") + 1)

            ' Text after the first ")" is kept, so "(3)Sender" becomes "Sender". Without a ")"
            ' IndexOf gives -1 and the whole value is kept. The prefixed name is written to field
            ' N of the first 查询 row before the series form opens.
            GlobalProperties.Tables("_查询")(0, "N", False) = "C数据系列_" & SeriesName
            GlobalProperties.Forms("图表数据系列").Open(Integer.MaxValue, Integer.MaxValue)
        End If
    End Sub

    '---------------------------------------------
    '类型:按钮事件
    '事件:Click
    '说明:显示或者隐藏主窗口 
    Sub Click_5357cf03(ByVal e As Foxtable.ControlEventArgs)

        ' Table1 is late-bound as Object, so Visible is resolved at run time.
        Dim Table1 As Object = GlobalProperties.Forms("主窗口").Controls("Table1")

        Table1.Visible = Not Table1.Visible
        ' The button caption follows the new visibility state, so it always names the action the
        ' next click will take.
        If Table1.Visible Then
            e.Sender.Text = "隐藏主表"
        Else
            e.Sender.Text = "显示主表"
        End If
        Table1 = Nothing
    End Sub


    '---------------------------------------------
    '类型:按钮事件
    '事件:Click
    '说明:取消所做修改,不保存 
    Sub Click_551d196b(ByVal e As Foxtable.ControlEventArgs)
        ' Vars("r") must already hold the row that was put there before this form opened, for
        ' example by the remark button below. Edits are reverted before closing, so the form
        ' cannot save them.
        GlobalProperties.Vars.Var("r").DataRow.RejectChanges()
        e.Form.Close()
    End Sub


    '---------------------------------------------
    '类型:按钮事件
    '事件:Click
    '说明:打开备注窗口 
    Sub Click_557c8d22(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row
        ' Current is Nothing when no row is selected, and then no form opens.
        r = GlobalProperties.Tables("编辑审核主窗口_Table1").Current
        If r IsNot Nothing Then
            ' The shared var "r" carries the row to the remark form, and that form's cancel
            ' handler reverts that same row.
            GlobalProperties.Vars.Var("r") = r
            GlobalProperties.Forms("备注信息").Open(Integer.MaxValue, Integer.MaxValue)
        End If
    End Sub


    '---------------------------------------------
    '类型:按钮事件
    '事件:Click
    '说明:新增候选值 ，整个表体被覆盖 
    Sub Click_55d6761a(ByVal e As Foxtable.ControlEventArgs)

        GlobalProperties.Tables("候选值2_Table1").AddNew
        ' KeyToDb gets the table and the TextBox1 text right after AddNew, and the row current
        ' afterwards becomes the shared "r" for the editor form.
        GlobalProperties.Functions.Execute("KeyToDb", GlobalProperties.Tables("候选值2_Table1"), e.Form.Controls("TextBox1").Text)
        GlobalProperties.Vars.Var("r") = GlobalProperties.Tables("候选值2_Table1").Current

        ' YN1 picks the editor: "报型" opens 媒体报型, "关联部门" opens 部门关联, and any other value, including
        ' empty, opens 单值.
        If GlobalProperties.Vars.Var("YN1") = "报型" Then
            GlobalProperties.Forms("媒体报型").Open(Integer.MaxValue, Integer.MaxValue)
        ElseIf GlobalProperties.Vars.Var("YN1") = "关联部门" Then
            GlobalProperties.Forms("部门关联").Open(Integer.MaxValue, Integer.MaxValue)
        Else
            GlobalProperties.Forms("单值").Open(Integer.MaxValue, Integer.MaxValue)
        End If
        ' Focus goes back to the grid after the editor form is opened.
        e.Form.Controls("Table1").Select

    End Sub


    '---------------------------------------------
    '类型:按钮事件
    '事件:Click
    '说明:清除所勾选按钮行
    Sub Click_55dec322(ByVal e As Foxtable.ControlEventArgs)

        Dim Table As Table
        Table = GlobalProperties.Tables("价格体系管理_Table3")

        Table.ClearCheckedRows()  '清除所有勾选行
        Table.Focus()       '获得焦点

    End Sub

    '---------------------------------------------
    '类型:按钮事件
    '事件:Click
    '说明:关闭窗口 
    Sub Click_56cad368(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub


    '---------------------------------------------
    '类型:控件事件
    '事件:ValueChanged
    '说明:获取相同的区域 
    Sub ValueChanged_580b39d5(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Date = e.Form.Controls("DateTimePicker1").Value
        e.Form.Controls("TextBox1").Value = Format(dt, "dddd")
        ' Rows match when their 起..止 period covers the picked date, and dt is turned into text by
        ' the date-to-string conversion. Vars("Mtqx") is inserted as-is, so it must be a complete
        ' condition.
        Dim SqlCmd As String = "Select distinct 区域 from 采集_价格体系 where " & GlobalProperties.Vars.Var("Mtqx") & " and 起<='" & dt & "' and 止>='" & dt & "'"
        GlobalProperties.Functions.Execute("Query", SqlCmd, "区域")
        e.Form.Controls("ComboBox1").ComboList = GlobalProperties.Vars.Var("List")   '赋值给组合下拉框
        ' The end date follows the start date, so a new pick always begins as a one-day range.
        e.Form.Controls("DateTimePicker2").Value = dt  '给终止日期赋相同的值
    End Sub

    '---------------------------------------------
    '类型:控件事件
    '事件:Validating
    '说明:判断不能为空 
    Sub Validating_580b39d5(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.Value Is Nothing Then
            ' Cancel keeps focus in the date control, which means ValueChanged never works with an
            ' empty date.
            e.Cancel = True
            MessageBox.Show("日期不能为空,请重新设置! ", "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub


    '---------------------------------------------
    '类型:按钮事件
    '事件:Click
    '说明:克隆候选值、部门代码、部门限制 
    Sub Click_580be6d3(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Vars.Var("r") = GlobalProperties.Tables("候选值_Table1").Current

        ' With no current row nothing is cloned and no form opens.
        If GlobalProperties.Vars.Var("r") IsNot Nothing Then
            GlobalProperties.Vars.Var("r").Clone()
            GlobalProperties.Vars.Var("r") = GlobalProperties.Tables("候选值_Table1").Current

            ' Column 0 gets a suffix, so "华东" becomes "华东(克隆)".
            GlobalProperties.Vars.Var("r")(0) = GlobalProperties.Vars.Var("r")(0) & "(克隆)"


            ' Contains does a substring test on the comma list, so any part of a listed name, or
            ' an empty ColName, also opens 单值. Other values open the form named by ColName.
            If "区域,报型,来源地,叠次种类,版块种类,发布形式".Contains(GlobalProperties.Vars.Var("ColName")) Then
                GlobalProperties.Forms("单值").Open(Integer.MaxValue, Integer.MaxValue)
            Else
                GlobalProperties.Forms(GlobalProperties.Vars.Var("ColName")).Open(Integer.MaxValue, Integer.MaxValue)
            End If


            e.Form.Controls("Table1").Select
        End If
    End Sub


    '---------------------------------------------
    '类型:按钮事件
    '事件:Click
    '说明:上一页 
    Sub Click_581a42b5(ByVal e As Foxtable.ControlEventArgs)

        Dim DataTable As Foxtable.DataTable
        DataTable = GlobalProperties.DataTables("查询窗口_Table1")

        Dim Page As Integer
        Page = e.Form.Controls("NumericComboBox2").Value
        ' The page number shown is 1-based, and page 1 has no earlier page.
        If Page = 1 Then
            e.Cancel = True
            MessageBox.Show("已经到了第一页! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            e.Form.Controls("NumericComboBox2").Value = Page - 1
            ' LoadPage counts from 0, so moving from displayed page 3 to page 2 loads index 1. The
            ' displayed number is therefore decreased by one here and by two.
            DataTable.LoadPage = Page - 2
            DataTable.Load(True)
        End If
    End Sub

    '---------------------------------------------
    '类型:按钮事件
    '事件:Click
    '说明:克隆候选值、部门代码、部门限制 
    Sub Click_59ec4bba(ByVal e As Foxtable.ControlEventArgs)
        ' This works like the other clone handler but on 候选值2_Table1, and it picks the editor form
        ' by YN1 instead of ColName.
        GlobalProperties.Vars.Var("r") = GlobalProperties.Tables("候选值2_Table1").Current

        If GlobalProperties.Vars.Var("r") IsNot Nothing Then
            GlobalProperties.Vars.Var("r").Clone()
            GlobalProperties.Vars.Var("r") = GlobalProperties.Tables("候选值2_Table1").Current

            ' Column 0 gets the suffix, so "报A" becomes "报A(克隆)".
            GlobalProperties.Vars.Var("r")(0) = GlobalProperties.Vars.Var("r")(0) & "(克隆)"


            If GlobalProperties.Vars.Var("YN1") = "报型" Then
                GlobalProperties.Forms("媒体报型").Open(Integer.MaxValue, Integer.MaxValue)
            ElseIf GlobalProperties.Vars.Var("YN1") = "关联部门" Then
                GlobalProperties.Forms("部门关联").Open(Integer.MaxValue, Integer.MaxValue)
            Else
                GlobalProperties.Forms("单值").Open(Integer.MaxValue, Integer.MaxValue)
            End If


            e.Form.Controls("Table1").Select
        End If
    End Sub


    '---------------------------------------------
    '类型:按钮事件
    '事件:Click
    '说明:关闭 
    Sub Click_5a3abec2(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    '---------------------------------------------
    '类型:表单事件
    '事件:AfterLoad
    '说明:页面加载后，加载数据表格，默认情况填充采集_媒体列表的的区域、媒体名称、面积
    Sub AfterLoad_5ad69ab6(ByVal e As Foxtable.FormEventArgs)
        Dim t As Foxtable.Table = GlobalProperties.Tables("占版调整_Table1")

        t.DataTable.SysStyles("EmptyArea").BackColor = Color.White
        ' These three columns are locked, so the user changes only the other columns, such as 规格.
        t.Cols("区域").AllowEdit = False
        t.Cols("媒体名称").AllowEdit = False
        t.Cols("面积").AllowEdit = False
        Dim qySelectRow As String  '区域、媒体名称、报型、面积，根据自己所需的列进行添加
        ' The first open form among the three statistics forms supplies the request text. If none
        ' is open, qySelectRow stays Nothing, which compares equal to "" below.
        If GlobalProperties.Forms("分组统计").Opened Then
            qySelectRow = GlobalProperties.Forms("分组统计").Controls("TextBox2").Value    '获取前面窗口传递过来的请求区域的值
        ElseIf GlobalProperties.Forms("交叉统计").Opened Then
            qySelectRow = GlobalProperties.Forms("交叉统计").Controls("TextBox2").Value    '获取前面窗口传递过来的请求区域的值
        ElseIf GlobalProperties.Forms("序列统计").Opened Then
            qySelectRow = GlobalProperties.Forms("序列统计").Controls("TextBox1").Value    '获取前面窗口传递过来的请求区域的值
        End If


        Dim BadCount As Integer = 0               '初始化非法区域，这样处理就不会报错
        Dim Parts As String()
        ' The request looks like "区域;媒体;规格;面积|…". Every "|" segment must split into exactly four
        ' parts.
        If qySelectRow <> "" Then
            For Each str1 As String In qySelectRow.Split("|")    '获取多个区域赋给str
                Parts = str1.Split(";")                       '把区域拆分为单个行
                If Parts.Length <> 4 Then               '查看是否区域是否非法
                    BadCount = BadCount + 1  '增加非法计数器
                End If
            Next
        End If

        ' One malformed segment is enough to drop the whole request. For example,
        ' "东区;报A;整版;100|西区;报B" gives BadCount 1, so the full media list loads instead.
        If qySelectRow = "" Or BadCount > 0 Then
            Dim strsql As String
            ' The aliases rename 报型 and 整版面积 to the grid's 规格 and 面积 column names.
            strsql = "select [_Identify],区域,媒体名称,报型 as 规格,整版面积 as 面积 from 采集_媒体列表"
            t.Fill(strsql, "监测数据库", False)
            ' Size and area are blanked on every loaded row, so only region and media name are
            ' prefilled.
            For Each row As Row In t.Rows
                row("规格") = Nothing
                row("面积") = Nothing
            Next
        Else
            Dim str1() As String
            For Each str As String In qySelectRow.Split("|")    '获取多个区域赋给str
                Dim row As Row
                ' Each segment adds one row, and its fields are filled in the order region, media,
                ' size, area.
                row = t.AddNew
                str1 = str.Split(";")                   '把区域拆分为单个行
                row("区域") = str1(0)
                row("媒体名称") = str1(1)
                row("规格") = str1(2)
                row("面积") = str1(3)

            Next


        End If

    End Sub


    '---------------------------------------------
    '类型:表单事件
    '事件:AfterLoad
    '说明:加载字体设置 
    Sub AfterLoad_5b84b810(ByVal e As Foxtable.FormEventArgs)

        Dim path As String
        path = GlobalProperties.ProjectPath & "Net\PageSetup.Txt"


        Dim allText As String
        Dim Lines As String()
        allText = GlobalProperties.FileSys.ReadAllText(path)
        ' Lines are split on CR only. Any LF that remains sits at the start of a line and is
        ' dropped together with the text before "=".
        Lines = allText.Split(Chr(13))

        ' Settings are read by fixed line position (19 to 32), so the file must keep that order
        ' and hold at least 33 lines. A line without "=" is taken whole.
        e.Form.Controls("TextBox1").Value = Lines(19).Substring(Lines(19).IndexOf("=") + 1)
        e.Form.Controls("TextBox2").Value = Lines(20).Substring(Lines(20).IndexOf("=") + 1)
        e.Form.Controls("TextBox3").Value = Lines(21).Substring(Lines(21).IndexOf("=") + 1)


        ' A font spec looks like "宋体,12,1", which gives size 12 and style 1 (Bold). An empty spec
        ' leaves the default font.
        Dim sfont As String = Lines(22).Substring(Lines(22).IndexOf("=") + 1)  '如果有字体设置就设置一下
        If sfont <> "" Then
            Dim FontPageName As String()                        '字体界面的控件名称
            Dim FontName As String                              '字体名称
            Dim FontSize As Integer                             '字体大小
            Dim FontStyle As FontStyle                          '字体式样
            Dim font1 As Font                                   '字体
            FontPageName = sfont.Split(",")                     '字体界面元素
            FontName = FontPageName(0)                          '字体名称
            FontSize = CInt(FontPageName(1))                    '字体大小
            ' The integer is cast to FontStyle flags, so 3 gives Bold plus Italic.
            FontStyle = CInt(FontPageName(2))                   '字体类型
            font1 = New Font(FontName, FontSize, FontStyle)     '设置字体
            e.Form.Controls("TextBox1").Font = font1
            e.Form.Controls("TextBox2").Font = font1
            e.Form.Controls("TextBox3").Font = font1
        End If


        e.Form.Controls("NumericComboBox1").Value = Lines(23).Substring(Lines(23).IndexOf("=") + 1)
        ' The text after "=" must convert to Boolean, such as "True" or "False".
        e.Form.Controls("CheckBox1").Checked = Lines(24).Substring(Lines(24).IndexOf("=") + 1)
        e.Form.Controls("TextBox4").Value = Lines(25).Substring(Lines(25).IndexOf("=") + 1)
        e.Form.Controls("TextBox5").Value = Lines(26).Substring(Lines(26).IndexOf("=") + 1)
        e.Form.Controls("TextBox6").Value = Lines(27).Substring(Lines(27).IndexOf("=") + 1)

        ' The second font spec applies only to TextBox4 to TextBox6 and is parsed the same way as
        ' the first.
        sfont = Lines(28).Substring(Lines(28).IndexOf("=") + 1)  '如果有字体设置就设置一下
        If sfont <> "" Then
            Dim FontPageName As String()                        '字体界面的控件名称
            Dim FontName As String                              '字体名称
            Dim FontSize As Integer                             '字体大小
            Dim FontStyle As FontStyle                          '字体式样
            Dim font1 As Font                                   '字体
            FontPageName = sfont.Split(",")                     '字体界面元素
            FontName = FontPageName(0)                          '字体名称
            FontSize = CInt(FontPageName(1))                    '字体大小
            FontStyle = CInt(FontPageName(2))                   '字体类型
            font1 = New Font(FontName, FontSize, FontStyle)     '设置字体
            e.Form.Controls("TextBox4").Font = font1
            e.Form.Controls("TextBox5").Font = font1
            e.Form.Controls("TextBox6").Font = font1
        End If


        e.Form.Controls("NumericComboBox2").Value = Lines(29).Substring(Lines(29).IndexOf("=") + 1)
        e.Form.Controls("CheckBox2").Checked = Lines(30).Substring(Lines(30).IndexOf("=") + 1)
        e.Form.Controls("CheckBox3").Checked = Lines(31).Substring(Lines(31).IndexOf("=") + 1)
        e.Form.Controls("CheckBox4").Checked = Lines(32).Substring(Lines(32).IndexOf("=") + 1)
    End Sub


    '---------------------------------------------
    '类型:表单事件
    '事件:AfterLoad
    '说明:增加客户列表信息到显示界面 
    Sub AfterLoad_5bbebc5c(ByVal e As Foxtable.FormEventArgs)
        Dim dr As Foxtable.DataRow
        Dim dt2 As Foxtable.DataTable

        ' Vars("YN1") is inserted as the whole WHERE condition, and only the first matching
        ' customer is fetched.
        dt2 = GlobalProperties.Functions.Execute("Data", "Select top 1 * from YS_客户资料 where " & GlobalProperties.Vars.Var("YN1"))
        ' Row 0 is read with no count check, so YN1 must match at least one customer row.
        dr = dt2.DataRows(0)

        ' Each customer field is copied into its own text box, and the values are shown as the
        ' database holds them.
        e.Form.Controls("TextBox1").Value = dr("品牌")
        e.Form.Controls("TextBox2").Value = dr("一级行业")
        e.Form.Controls("TextBox3").Value = dr("二级行业")
        e.Form.Controls("TextBox4").Value = dr("三级行业")
        e.Form.Controls("TextBox5").Value = dr("广告主")
        e.Form.Controls("TextBox7").Value = dr("客户全称")
        e.Form.Controls("TextBox8").Value = dr("详细地址")
        e.Form.Controls("TextBox9").Value = dr("邮政编码")
        e.Form.Controls("TextBox10").Value = dr("联系人")
        e.Form.Controls("TextBox11").Value = dr("职务")
        e.Form.Controls("TextBox12").Value = dr("联系电话")
        e.Form.Controls("TextBox13").Value = dr("传真电话")
        e.Form.Controls("TextBox14").Value = dr("网站地址")
        e.Form.Controls("TextBox15").Value = dr("电子邮件")

    End Sub

End Module
