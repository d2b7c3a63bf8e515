Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Module UserCode
#Region "窗口代码"
#Region "AfterLoad"
    ''' <summary>
    ''' Runs when the price form loads. It shows the current entry row's region, media, ad type and
    ''' size in four labels. It then loads at most one matching list-price record into 刊例价格_Table1
    ''' and binds the price boxes and the cycle box to that record. It relies on Vars("Filter") and
    ''' Vars("Price") being set before the form opens.
    ''' </summary>
    Public Sub AfterLoad_fc878967(ByVal e As FormEventArgs)
        Dim r As Row = Tables("_录入").Current
        e.Form.Controls("Label5").Text = r("区域") & " - " & r("媒体名称")
        e.Form.Controls("Label6").Text = Vars("Price")
        e.Form.Controls("Label7").Text = r("广告类型") & " - " & r("计价版位")
        e.Form.Controls("Label8").Text = r("规格") & " - " & r("尺寸")
        ' The cycle test uses LIKE '%…%' because 适应周期 may hold several cycles. For example, a
        ' stored value "月,周" matches a row whose 计价周期 is "周". The query text is identical to the
        ' one in the button handler that opens this form, so both look up the same record.
        Dim str As String = "Select top 1 * from 采集_刊例价格 where " & Vars("Filter") & " and 价格体系='" & SqlText(Vars("Price")) & "' and 广告类型='" & SqlText(r("广告类型")) & "' and 计价版位='" & SqlText(r("计价版位")) & "' and 规格='" & SqlText(r("规格")) & "' and 尺寸='" & SqlText(r("尺寸")) & "' and 适应周期 like '%" & SqlText(r("计价周期")) & "%'" '筛选刊例价格
        Tables("刊例价格_Table1").Fill(str, "监测数据库", False)
        ' Editing is switched on so that changes made in the bound boxes below can update the
        ' loaded record.
        Tables("刊例价格_Table1").AllowEdit = True
        e.Form.Controls("NumericComboBox1").BinDingField = "刊例价格_Table1.黑白"
        e.Form.Controls("NumericComboBox2").BinDingField = "刊例价格_Table1.套红"
        e.Form.Controls("NumericComboBox3").BinDingField = "刊例价格_Table1.彩色"
        e.Form.Controls("NumericComboBox4").BinDingField = "刊例价格_Table1.豪华"
        e.Form.Controls("CheckedComboBox1").BinDingField = "刊例价格_Table1.适应周期"
    End Sub
#End Region

#Region "Click"
    ''' <summary>
    ''' Opens the list-price form for the current entry row. Before that, it makes sure a matching
    ''' price record exists and, if the user agrees, inserts one that holds only the key columns.
    ''' </summary>
    Public Sub Click_fd379a56(ByVal e As ControlEventArgs)
        ' A hidden SplitContainer2 is treated as "not in entry mode", and the handler does nothing
        ' further.
        If e.Form.Controls("SplitContainer2").Visible = False Then
            MessageBox.Show("请先进入数据录入状态! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim r As Row = Tables("_录入").Current
        If r Is Nothing Then Exit Sub
        ' All five fields must be filled. Four of them are part of the lookup below; 套色 is
        ' required here but is not part of the query.
        If r("广告类型") = "" Or r("计价版位") = "" Or r("规格") = "" Or r("尺寸") = "" Or r("套色") = "" Then
            MessageBox.Show("请将【广告类型.计价版位.规格(尺寸).套色】输入完整后再使用本功能! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim str As String = "Select top 1 * from 采集_刊例价格 where " & Vars("Filter") & " and 价格体系='" & SqlText(Vars("Price")) & "' and 广告类型='" & SqlText(r("广告类型")) & "' and 计价版位='" & SqlText(r("计价版位")) & "' and 规格='" & SqlText(r("规格")) & "' and 尺寸='" & SqlText(r("尺寸")) & "' and 适应周期 like '%" & SqlText(r("计价周期")) & "%'" '筛选广告价格体系中相应的广告类型,计价版位,规格,尺寸,适应周期是否存在,如果不存在提示添加,存在直接打开
        Dim dt As Foxtable.DataTable = Functions.Execute("Data", str)
        ' When nothing matches, a row with only the key columns is inserted, so the price form's
        ' load query finds it afterwards. Region and media come from Vars("Dq") and Vars("Media"),
        ' not from the row. Answering No leaves the form unopened.
        If dt.DataRows.Count = 0 Then
            If MessageBox.Show("数据库中没有找到与当前信息相对应的广告价格, 是否需要在价格体系中自动增加一条? ", "信息提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Exit Sub
            Dim sql As String = "insert into 采集_刊例价格(区域,媒体名称,价格体系,广告类型,计价版位,规格,尺寸,适应周期) Values('" & SqlText(Vars("Dq")) & "','" & SqlText(Vars("Media")) & "','" & SqlText(Vars("Price")) & "','" & SqlText(r("广告类型")) & "','" & SqlText(r("计价版位")) & "','" & SqlText(r("规格")) & "','" & SqlText(r("尺寸")) & "','" & SqlText(r("计价周期")) & "')"
            Functions.Execute("Command", sql)
        End If
        Forms("刊例价格").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub
#End Region

#Region "Click"
    ''' <summary>
    ''' Builds a WHERE clause from the condition form's controls and stores the raw inputs so the
    ''' form can be refilled later. It then passes the clause to the window named in column H of the
    ''' first _查询 row and closes.
    ''' </summary>
    Public Sub Click_ff698bba(ByVal e As ControlEventArgs)
        Dim time1 As String = e.Form.Controls("DateTimePicker1").Value
        Dim time2 As String = e.Form.Controls("DateTimePicker2").Value
        Dim media As String = e.Form.Controls("TextBox1").Value
        Dim industry As String = e.Form.Controls("TextBox2").Value
        Dim dept As String = e.Form.Controls("TextBox3").Value
        Dim brand As String = e.Form.Controls("TextBox4").Value
        Dim advertiser As String = e.Form.Controls("TextBox5").Value
        Dim field1 As String = e.Form.Controls("ComboBox1").Value
        Dim values1 As String = e.Form.Controls("CheckedComboBox1").Value
        Dim field2 As String = e.Form.Controls("ComboBox2").Value
        Dim values2 As String = e.Form.Controls("CheckedComboBox2").Value
        Dim field3 As String = e.Form.Controls("ComboBox3").Value
        Dim values3 As String = e.Form.Controls("CheckedComboBox3").Value
        Dim sql As String = ""
        ' Each piece is added with a leading " and ". The first one is stripped off later with
        ' Remove(0, 5). Empty dates add nothing.
        If time1 <> "" Then sql = " and 日期>='" & time1 & "'"
        If time2 <> "" Then sql = sql & " and 日期<='" & time2 & "'"
        ' Menu_MH is handed the typed text and the columns to search, and its result is appended
        ' as one more AND condition.
        If media <> "" Then sql = sql & " and " & Functions.Execute("Menu_MH", media, "区域,媒体名称")
        If industry <> "" Then sql = sql & " and " & Functions.Execute("Menu_MH", industry, "一级行业,二级行业,三级行业")
        If dept <> "" Then sql = sql & " and " & Functions.Execute("Menu_MH", dept, "来源地,一级部门,二级部门,三级部门")
        ' Brand and advertiser use fixed column names. The three combo pairs supply both the
        ' column and the value list. A pair with an empty column or an empty value is skipped.
        Dim fields() As String = {"品牌", "广告主", field1, field2, field3}
        Dim values() As String = {brand, advertiser, values1, values2, values3}
        For n As Integer = 0 To fields.Length - 1
            If fields(n) <> "" And values(n) <> "" Then
                ' Square brackets are dropped, quotes are doubled, and * becomes [*] so it is
                ' matched literally in a LIKE pattern, before splitting on commas. Example: brand
                ' "A*,B'" gives "(品牌 like '%A[*]%' or 品牌 like '%B''%')". Remove(0, 4) then drops
                ' the leading " or ".
                Dim parts() As String = values(n).Replace("[", "").Replace("'", "''").Replace("*", "[*]").Split(","c)
                Dim s As String = ""
                For Each part As String In parts
                    s = s & " or " & fields(n) & " like '%" & part & "%'"
                Next
                sql = sql & " and (" & s.Remove(0, 4) & ")"
            End If
        Next
        ' An empty clause means no condition was set at all.
        If sql = "" Then MessageBox.Show("条件不能为空, 请重新设置! ", "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
        ' All raw inputs and both radio states are joined with ㄉ in a fixed order. Whatever reads
        ' this string back must split it in the same order. It is built before the exact-match
        ' rewrite, so the stored inputs stay as typed.
        Dim cond As String = time1 & "ㄉ" & time2 & "ㄉ" & media & "ㄉ" & industry & "ㄉ" & dept & "ㄉ" & brand & "ㄉ" & advertiser & "ㄉ" & field1 & "ㄉ" & values1 & "ㄉ" & field2 & "ㄉ" & values2 & "ㄉ" & field3 & "ㄉ" & values3 & "ㄉ" & e.Form.Controls("RadioButton1").Checked & "ㄉ" & e.Form.Controls("RadioButton2").Checked
        ' Exact mode rewrites every "like '%" to "='" and every "%'" to "'". For example, "品牌 like
        ' '%A%'" becomes "品牌='A'". Date clauses end in a plain quote and are left untouched.
        If e.Form.Controls("RadioButton2").Checked Then sql = sql.Replace("like '%", "='").Replace("%'", "'")
        sql = sql.Remove(0, 5)
        ' Each target writes cond into its own column (I1 to I9) of the first _查询 row and the
        ' clause into its window's text box. An H value not listed here stores nothing, but the
        ' form still closes.
        Select Case Tables("_查询").Rows(0)("H")
            Case "分组统计"
                Tables("_查询")(0, "I1", False) = cond
                Forms("分组统计").Controls("TextBox1").Value = sql
            Case "交叉统计"
                Tables("_查询")(0, "I2", False) = cond
                Forms("交叉统计").Controls("TextBox1").Value = sql
            Case "序列统计"
                Tables("_查询")(0, "I3", False) = cond
                Forms("序列统计").Controls("TextBox7").Value = sql
            Case "部门人员"
                Tables("_查询")(0, "I4", False) = cond
                Forms("部门人员").Controls("TextBox4").Value = sql
            Case "编辑审核"
                Tables("_查询")(0, "I5", False) = cond
                Forms("编辑审核主窗口").Controls("TextBox1").Value = sql
            Case "明细查询"
                Tables("_查询")(0, "I6", False) = cond
                Forms("查询窗口").Controls("TextBox3").Value = sql
            Case "数据合并"
                Tables("_查询")(0, "I7", False) = cond
                Forms("数据合并").Controls("TextBox1").Value = sql
            Case "定制报表"
                Tables("_查询")(0, "I8", False) = cond
                Forms("定制报表").Controls("TextBox3").Value = sql
            Case "客户统计"
                Tables("_查询")(0, "I9", False) = cond
                Forms("统计区间设置").Controls("TextBox1").Value = sql
        End Select
        e.Form.Close()
    End Sub
#End Region

#Region "ValueChanged"
    ''' <summary>
    ''' When the date changes, ComboBox3 is refilled with the regions whose price-system period 起 to
    ''' 止 contains the date, further limited by Vars("Mtqx"). Query is expected to leave its result
    ''' in Vars("List").
    ''' </summary>
    Public Sub ValueChanged_ff91023f(ByVal e As ControlEventArgs)
        Dim time1 As Date = e.Sender.Value
        Dim sql As String = "Select distinct 区域 from 采集_价格体系 where " & Vars("Mtqx") & " and 起<='" & time1 & "' and 止>='" & time1 & "'"
        Functions.Execute("Query", sql, "区域")
        e.Form.Controls("ComboBox3").ComboList = Vars("List")
    End Sub
#End Region

#Region "Validating"
    ''' <summary>
    ''' An empty date cancels validation, so focus stays in the date box until a value is set.
    ''' </summary>
    Public Sub Validating_ff91023f(ByVal e As ControlEventArgs)
        If e.Sender.Value Is Nothing Then
            e.Cancel = True
            MessageBox.Show("日期不能为空,请重新设置! ", "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
    End Sub
#End Region
#End Region

End Module
