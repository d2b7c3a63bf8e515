Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Loads review data into 编辑审核主窗口_Table1. It follows the same count-then-load steps as the
    ''' detail query, offers paging above 5000 rows, and then swaps the visible panels to show the
    ''' loaded table.
    ''' </summary>
    Public Sub Click_91c7540b(ByVal e As Foxtable.ControlEventArgs)
        Dim Filter As String = e.Form.Controls("TextBox1").Value
        If Filter = "" Then
            MessageBox.Show("请先设置加载条件! ", "警告", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        '判断语句是否可以执行
        If Foxtable.GlobalProperties.Functions.Execute("SQL", Filter) = "NO" Then
            Exit Sub
        End If

        ' The parentheses keep an OR in the user's condition from escaping the four Vars clauses
        ' ANDed on after it.
        Filter = "(" & Filter & ") and " & Foxtable.GlobalProperties.Vars("Rqqx") & " and " & Foxtable.GlobalProperties.Vars("Mtqx") & " and " & Foxtable.GlobalProperties.Vars("Hyqx") & " and " & Foxtable.GlobalProperties.Vars("Bmqx")
        Dim Dt As Foxtable.DataTable
        Dt = Foxtable.GlobalProperties.Functions.Execute("Data", "select count(*) as A from ys_广告数据 where " + Filter)

        If Dt.DataRows(0)("A") = 0 Then
            MessageBox.Show("系统没有发现指定条件的数据! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Panel4 holds the paging controls. It is enabled only if the user accepts paging, and its
        ' state is read back below to choose between paged and full loading.
        e.Form.Controls("Panel4").Enabled = False
        If Dt.DataRows(0)("A") > 5000 Then
            If MessageBox.Show("您查询的明细数据已经超过了5000条! 为提高处理速度, 建议分页加载. 确认吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                e.Form.Controls("Panel4").Enabled = True
            Else
                MessageBox.Show("友情提示: 由于数据量比较大, 使用完毕请点击右上角的【启动界面】, 以释放内存空间! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If

        RibbonMenu.StatusBar.Message2 = "正在加载数据, 请稍候...".PadLeft(30)
        Application.DoEvents()

        Dim Tb As Table = Foxtable.GlobalProperties.Tables("编辑审核主窗口_Table1")
        Tb.Cols("备注").Visible = False
        Tb.Cols("ID").Visible = False
        Tb.DataTable.LoadFilter = Filter
        ' Clearing LoadTop keeps an earlier paged load from limiting a full load.
        Tb.DataTable.LoadTop = ""
        If e.Form.Controls("Panel4").Enabled = True Then
            Tb.DataTable.LoadTop = e.Form.Controls("NumericComboBox1").Value
            ' The page box counts from 1 and LoadPage from 0, so page 1 loads block 0.
            Tb.DataTable.LoadPage = e.Form.Controls("NumericComboBox2").Value - 1
        End If
        Tb.DataTable.Load(True)
        Tb.Filter = ""
        Tb.AutoSizeCols(2)
        e.Form.Controls("SplitContainer2").Visible = True
        e.Form.Controls("Panel2").Visible = False
        e.Form.Controls("Panel3").Visible = True
        Foxtable.GlobalProperties.Functions.Execute("Menu_SH")
        RibbonMenu.StatusBar.Reset()
    End Sub

    ''' <summary>
    ''' Writes the nine customer fields into the row held in Vars("r"), which was set when the row
    ''' was added, then closes. Nothing is saved here.
    ''' </summary>
    Public Sub Click_91cca645(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.GlobalProperties.Vars("r")("客户全称") = e.Form.Controls("TextBox1").Value
        Foxtable.GlobalProperties.Vars("r")("详细地址") = e.Form.Controls("TextBox2").Value
        Foxtable.GlobalProperties.Vars("r")("邮政编码") = e.Form.Controls("TextBox3").Value
        Foxtable.GlobalProperties.Vars("r")("联系人") = e.Form.Controls("TextBox4").Value
        Foxtable.GlobalProperties.Vars("r")("职务") = e.Form.Controls("TextBox5").Value
        Foxtable.GlobalProperties.Vars("r")("联系电话") = e.Form.Controls("TextBox6").Value
        Foxtable.GlobalProperties.Vars("r")("传真电话") = e.Form.Controls("TextBox7").Value
        Foxtable.GlobalProperties.Vars("r")("网站地址") = e.Form.Controls("TextBox8").Value
        Foxtable.GlobalProperties.Vars("r")("电子邮件") = e.Form.Controls("TextBox9").Value

        e.Form.Close()
    End Sub

    Public Sub Click_925e5193(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TextBox2").Value = Nothing
    End Sub

    Public Sub Click_92faed20(ByVal e As Foxtable.ControlEventArgs)
        ' Writes the industry levels and code into the row held in Vars("r"), then closes.
        foxtable.GlobalProperties.Vars("r")("一级行业") = e.Form.Controls("TextBox1").Value
        foxtable.GlobalProperties.Vars("r")("二级行业") = e.Form.Controls("TextBox2").Value
        foxtable.GlobalProperties.Vars("r")("三级行业") = e.Form.Controls("TextBox3").Value
        foxtable.GlobalProperties.Vars("r")("代码") = e.Form.Controls("NumericComboBox1").Value
        e.Form.Close()
    End Sub

    Public Sub CheckedChanged_932493c4(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Panel1").Visible = e.Sender.Checked
    End Sub

    Public Sub AfterLoad_93461995(ByVal e As Foxtable.FormEventArgs)
        ' The entry form copies both checkbox states from 主窗口 and reuses the 计价周期 column's list,
        ' so both windows offer the same choices.
        Foxtable.GlobalProperties.DataTables("录入窗口_Table1").SysStyles("EmptyArea").BackColor = System.Drawing.Color.White
        e.Form.Controls("CheckBox1").Checked = Foxtable.GlobalProperties.Forms("主窗口").Controls("CheckBox1").Checked
        e.Form.Controls("CheckBox2").Checked = Foxtable.GlobalProperties.Forms("主窗口").Controls("CheckBox2").Checked
        e.Form.Controls("ComboBox1").ComboList = Foxtable.GlobalProperties.Tables("_录入").Cols("计价周期").ComboList
        e.Form.Controls("Panel1").Visible = False
    End Sub


    ''' <summary>
    ''' Runs when an entry control gets focus. A locked current row disables the checkboxes, clears
    ''' Vars("ColName") and hides the pick panel. Otherwise the bound column is recorded in
    ''' Vars("ColName"), the grid cell is selected, and Panel1 is shown only for the listed columns.
    ''' </summary>
    Public Sub Enter_93461995(ByVal e As Foxtable.ControlEventArgs)
        Dim CurRow As Foxtable.Row = Foxtable.GlobalProperties.Tables("_录入").Current
        If CurRow.Locked Then
            e.Form.Controls("CheckBox1").Enabled = False
            e.Form.Controls("CheckBox2").Enabled = False
            e.Form.Controls("CheckBox3").Enabled = False
            Foxtable.GlobalProperties.Vars("ColName") = ""
            e.Form.Controls("Label33").Visible = True
            e.Form.Controls("Panel1").Visible = False
            Exit Sub
        Else
            e.Form.Controls("CheckBox1").Enabled = True
            e.Form.Controls("CheckBox2").Enabled = True
            e.Form.Controls("CheckBox3").Enabled = True
        End If

        ' Entering the panel itself shows Panel1 without changing Vars("ColName").
        If e.Sender.GetType.Name = "Panel" Then
            e.Form.Controls("Label33").Visible = False
            e.Form.Controls("Panel1").Visible = True
            Exit Sub
        End If

        If e.Sender.BindCol Is Nothing Then
            Foxtable.GlobalProperties.Vars("ColName") = ""
            e.Form.Controls("Label33").Visible = True
            e.Form.Controls("Panel1").Visible = False
        Else
            Foxtable.GlobalProperties.Vars("ColName") = e.Sender.BindCol.Name
            Foxtable.GlobalProperties.Tables("_录入").Select(CurRow.Index, Foxtable.GlobalProperties.Tables("_录入").Cols.Item(Foxtable.GlobalProperties.Vars("ColName")).Index)
            ' Contains does a substring test on this text, and Option Compare Text makes it ignore
            ' case. So any column name that appears inside the list, such as "版面", also counts as
            ' a match.
            If "版面叠次,版面名称,广告类型,计价版位,发布形式,套色,规格,品牌,商品名称,关联信息,来源地,人员,代理机构".Contains(Foxtable.GlobalProperties.Vars("ColName")) Then
                e.Form.Controls("Label33").Visible = False
                e.Form.Controls("Panel1").Visible = True
            Else
                e.Form.Controls("Label33").Visible = True
                e.Form.Controls("Panel1").Visible = False
            End If
        End If
    End Sub

End Module
