' Event handlers for several forms, tied together by shared Vars entries and the Query helper. The
' customer-detail load handler reads the selected summary row and a settings string, builds SQL
' over YS_广告数据, and fills four of eight grids. It either compares one media against the others or
' compares this period against a history period. The user-management handlers style two permission
' grids, feed group names into a dropdown, and delete incomplete rows before saving. Each call to
' the Query function is followed by a read of Vars("List"), so the call must come first.
Option Compare Text
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

#Region " 窗口:客户管理(@408e0c16)"

    '代码事件:客户管理_AfterLoad
    Public Sub AfterLoad_213e67c9(ByVal e As Foxtable.FormEventArgs)
        Dim Fields() As String, sWhere As String, sHistoryWhere As String
        Dim sCode_1 As String, sCode_2 As String
        Dim sClientField As String, sSource As String, sHistorySource As String
        Dim dt As Foxtable.Table() '定义要返回的表格对象集合
        Dim sql As String, i As Integer
        Dim sMedia As String, sCategory As String, sRegion As String
        ' Depends on the summary grid having a current row; its region, media and industry values
        ' drive both the title and every filter below.
        Dim r As Foxtable.Row = Tables("输出_Table1").Current
        sRegion = r.Item("区域")
        sMedia = r.Item("媒体名称")
        sCategory = r.Item("行业类别")

        '指定窗口标题
        e.Form.Text = "【" & sRegion & " - " & sMedia & "】     查询行业: " & sCategory

        ' Single quotes are doubled only after the title is set, so the caption shows the raw text
        ' while the SQL literals stay well formed.
        sRegion = Replace(sRegion, "'", "''")
        sMedia = Replace(sMedia, "'", "''")
        sCategory = Replace(sCategory, "'", "''")

        '取出客户字段,根据客户字段做条件
        Fields = Tables("_查询")(0, "G2").Split("§")
        sClientField = Fields(1)

        sWhere = Fields(2) & " and 区域='" & sRegion & "'"
        sHistoryWhere = Fields(3) & " and 区域='" & sRegion & "'"

        ' Groups by media, industry and client, and reports fees in units of 10,000 rounded to two
        ' places, e.g. 123456 becomes 12.35.
        sSource = "(select 媒体名称,一级行业," & sClientField & " as 客户,sum(广告条数) as 广告条数,sum(面积) as 面积,round(sum(刊例费用)/10000,2) as 刊例费用,round(sum(推算费用)/10000,2) as 推算费用 from YS_广告数据 where " & sWhere & " group by 媒体名称,一级行业," & sClientField & ") A"
        ' Plain text substitution, so the current filter text must appear verbatim inside sSource
        ' for the history source to get the history filter.
        sHistorySource = sSource.Replace(sWhere, sHistoryWhere)

        '取出所有表
        ReDim dt(7)
        ' All eight detail grids are collected here, but only the even indexes get data below; the
        ' odd ones are only styled and resized in the last loop.
        For i = 0 To 7
            dt(i) = Tables("客户明细_Table" & (i + 1))
        Next

        '客户开发统计视图
        If Fields(0) = "客户开发统计" Then
            ' "小计" is the subtotal row, so it drops the industry filter and compares across all
            ' industries.
            If sCategory = "小计" Then
                sCode_1 = "(SELECT * FROM " & sSource & " where 媒体名称='" & sMedia & "') Z LEFT JOIN (SELECT * FROM " & sSource & " WHERE 媒体名称<>'" & sMedia & "') Y on Z.一级行业=Y.一级行业 and Z.客户=Y.客户"
            Else
                sCode_1 = "(SELECT * FROM " & sSource & " where 媒体名称='" & sMedia & "' and 一级行业='" & sCategory & "') Z LEFT JOIN (SELECT * FROM " & sSource & " WHERE 媒体名称<>'" & sMedia & "' and 一级行业='" & sCategory & "') Y on Z.一级行业=Y.一级行业 and Z.客户=Y.客户"
            End If

            '==================================================================================
            '执行的sql语句,生成第一张表(行业结构),第一张表(行业结构)中可以添加客户的汇总
            '==================================================================================
            e.Form.Controls("Label1").Text = "现有客户 (" & r.Item("客户总量_客户数") & "个)"
            ' Z holds the chosen media's clients and Y holds the same client and industry on other
            ' media. The left join repeats a Z row once per matching Y row, and distinct folds
            ' those repeats back to one.
            sql = "select distinct Z.一级行业 as 行业类别,Z.客户,Z.广告条数,Z.面积,Z.刊例费用 as 刊例额,Z.推算费用 as 推算额 from (" & sCode_1 & ") order by 推算额 desc"
            dt(0).Fill(sql, "监测数据库", True)
            '执行的sql语句,生成缺少客户表(第二张表)
            e.Form.Controls("SplitContainer1").Panel2Collapsed = True
            e.Form.Controls("Label3").Text = "缺少客户 (" & r.Item("缺少客户_客户数") & "个)"
            ' Turning the join into a right join keeps Y rows with no Z match. These are clients
            ' placed only with other media, summed across those media.
            sql = "select Y.一级行业 as 行业类别,Y.客户,sum(Y.广告条数) as 广告条数,sum(Y.面积) as 面积,sum(Y.刊例费用) as 刊例额,sum(Y.推算费用) as 推算额 from (" & sCode_1.Replace("LEFT", "RIGHT") & ") where Z.客户 is null group by Y.一级行业,Y.客户 order by 推算额 desc"
            dt(2).Fill(sql, "监测数据库", True)
            '执行的sql语句,生成重叠客户表(第三张表)
            e.Form.Controls("Label5").Text = "重叠客户 (" & r.Item("重叠客户_客户数_值") & "个)"
            ' A matching Y row means the client also placed ads on another media.
            sql = "select distinct Z.一级行业 as 行业类别,Z.客户,Z.广告条数,Z.面积,Z.刊例费用 as 刊例额,Z.推算费用 as 推算额 from (" & sCode_1 & ") where Y.客户 is not null order by 推算额 desc"
            dt(4).Fill(sql, "监测数据库", True)
            '执行的sql语句,生成独家客户表(第四张表)
            e.Form.Controls("Label7").Text = "独家客户 (" & r.Item("独家客户_客户数_值") & "个)"
            ' No match on any other media marks the client as exclusive to the chosen media.
            sql = "select Z.一级行业 as 行业类别,Z.客户,Z.广告条数,Z.面积,Z.刊例费用 as 刊例额,Z.推算费用 as 推算额 from (" & sCode_1 & ") where Y.客户 is null order by 推算额 desc"
            dt(6).Fill(sql, "监测数据库", True)
            e.Form.Controls("SplitContainer10").Panel2Collapsed = True
        Else
            ' Y is now the same media in the history period, so the comparison is period against
            ' period instead of media against media.
            If sCategory = "小计" Then
                sCode_1 = "(SELECT * FROM " & sSource & " where 媒体名称='" & sMedia & "') Z LEFT JOIN (SELECT * FROM " & sHistorySource & " WHERE 媒体名称='" & sMedia & "') Y on Z.一级行业=Y.一级行业 and Z.客户=Y.客户"
            Else
                sCode_1 = "(SELECT * FROM " & sSource & " where 媒体名称='" & sMedia & "' and 一级行业='" & sCategory & "') Z LEFT JOIN (SELECT * FROM " & sHistorySource & " WHERE 媒体名称='" & sMedia & "' and 一级行业='" & sCategory & "') Y on Z.一级行业=Y.一级行业 and Z.客户=Y.客户"
            End If

            e.Form.Controls("Label1").Text = "稳定客户 (" & r.Item("稳定客户_客户数_值") & "个)"
            ' The client appears in both periods.
            sql = "select Z.一级行业 as 行业类别,Z.客户,Z.广告条数,Z.面积,Z.刊例费用 as 刊例额,Z.推算费用 as 推算额 from (" & sCode_1 & ") where Y.客户 is not null order by 推算额 desc"
            dt(0).Fill(sql, "监测数据库", True)
            '执行的sql语句,生成新增客户表(第二张表)
            e.Form.Controls("Label3").Text = "新增客户 (" & r.Item("新增客户_客户数_值") & "个)"
            ' The client is present now and absent from the history period.
            sql = "select Z.一级行业 as 行业类别,Z.客户,Z.广告条数,Z.面积,Z.刊例费用 as 刊例额,Z.推算费用 as 推算额 from (" & sCode_1 & ") where Y.客户 is null order by 推算额 desc"
            dt(2).Fill(sql, "监测数据库", True)
            e.Form.Controls("SplitContainer4").Panel2Collapsed = True
            e.Form.Controls("Label5").Text = "流失客户 (" & r.Item("流失客户_客户数") & "个)"
            ' The right join keeps history-period clients with no current-period row, i.e. clients
            ' that were lost.
            sql = "select Y.一级行业 as 行业类别,Y.客户,Y.广告条数,Y.面积,Y.刊例费用 as 刊例额,Y.推算费用 as 推算额 from (" & sCode_1.Replace("LEFT", "RIGHT") & ") where Z.客户 is null order by 推算额 desc"
            dt(4).Fill(sql, "监测数据库", True)
            e.Form.Controls("SplitContainer7").Panel2Collapsed = True
            e.Form.Controls("Label7").Text = "转投客户 (下表为本期转投到其它媒体的广告量, 共" & r.Item("流失客户_转投客户_客户数") & "个客户)"
            If sCategory = "小计" Then
                ' Takes the lost clients and left joins them to clients seen on other media in the
                ' current period. A match means the client moved its spending elsewhere.
                sCode_2 = "(select Y.一级行业,Y.客户,Y.广告条数,Y.面积,Y.刊例费用,Y.推算费用 from (" & sCode_1.Replace("LEFT", "RIGHT") & ") where Z.客户 is null) Z left join (select distinct 一级行业,客户 from " & sSource & " where 媒体名称<>'" & sMedia & "') Y on Z.一级行业 = Y.一级行业 and Z.客户=Y.客户"
            Else
                sCode_2 = "(select Y.一级行业,Y.客户,Y.广告条数,Y.面积,Y.刊例费用,Y.推算费用 from (" & sCode_1.Replace("LEFT", "RIGHT") & ") where Z.客户 is null) Z left join (select distinct 一级行业,客户 from " & sSource & " where 媒体名称<>'" & sMedia & "' and 一级行业='" & sCategory & "') Y on Z.一级行业 = Y.一级行业 and Z.客户=Y.客户"
            End If

            ' Only lost clients found on another media are kept, with their history-period figures
            ' from Z.
            sql = "select Z.一级行业 as 行业类别,Z.客户,Z.广告条数,Z.面积,Z.刊例费用 as 刊例额,Z.推算费用 as 推算额 from (" & sCode_2 & ") where Y.客户 is not null order by 推算额 desc"
            dt(6).Fill(sql, "监测数据库", True)
        End If

        ' Styles all eight grids; the even grids list clients and the odd grids list placing
        ' media, so their visible columns differ.
        For i = 0 To 7
            dt(i).DataTable.SysStyles("EmptyArea").BackColor = Color.White
            Functions.Execute("Format", dt(i))
            '调整列宽
            Select Case i
                Case 0, 2, 4, 6
                    dt(i).SetColVisibleWidth("客户|111|广告条数|60|面积|70|刊例额|70|推算额|70")
                Case 1, 3, 5, 7
                    dt(i).SetColVisibleWidth("投放媒体|128|广告条数|60|面积|70|刊例额|70|推算额|70")
            End Select
        Next
    End Sub

#End Region

#Region "折线图Series.ValueChanged(227d78ea)"
    '代码事件:折线图Series_ValueChanged
    Public Sub ValueChanged_227d78ea(ByVal e As Foxtable.ControlEventArgs)
        ' Both data-label series follow the colour just picked, so the labels match the line.
        Vars("s1").DataLabelForeColor = e.Sender.Color
        Vars("s2").DataLabelForeColor = e.Sender.Color
    End Sub

#End Region

#Region "客户管理_SelectedIndexChanged(2461dcc1)"
    '客户管理_SelectedIndexChanged

    Sub SelectedIndexChanged_2461dcc1(ByVal e As Foxtable.ControlEventArgs)
        ' The group list is reloaded only when Table1 had edits, so the 用户组 dropdown of Table2 can
        ' offer the group names after they are saved.
        With DataTables("用户管理_Table1")
            If .HasChanges Then
                .Save()
                Functions.Execute("Query", "Select Distinct 用户组 from User_组 where 1=1", "用户组")
                Tables("用户管理_Table2").Cols("用户组").ComboList = Vars("List")
            End If
        End With
        With DataTables("用户管理_Table2")
            If .HasChanges Then
                .Save()
            End If
        End With

    End Sub

#End Region

#Region "按钮17.Click(24d0a398)"
    '代码事件:按钮17_Click

    Sub Click_24d0a398(ByVal e As Foxtable.ControlEventArgs)
        ' Drops the unsaved edits to the row kept in Vars("r") before the form closes.
        Vars("r").DataRow.RejectChanges()
        e.Form.Close()
    End Sub

#End Region

#Region "TextBox1.ValueChanged(2583f4de)"
    '代码事件:TextBox1_ValueChanged
    Public Sub ValueChanged_2583f4de(ByVal e As Foxtable.ControlEventArgs)

        Dim d1 As String = e.Form.Controls("DateTimePicker1").Value
        Dim d2 As String = e.Form.Controls("DateTimePicker2").Value
        Dim d As String
        ' If either picker is empty, d stays unset and the text box is cleared. Only months are
        ' compared: 3/1 to 3/20 gives "3月", 3/1 to 5/2 gives "3-5月".
        If d1 <> "" And d2 <> "" Then
            If CDate(d1).Month = CDate(d2).Month Then
                d = CDate(d1).Month & "月"
            Else
                d = CDate(d1).Month & "-" & CDate(d2).Month & "月"
            End If
        End If
        e.Form.Controls("TextBox1").Value = d
    End Sub

#End Region

#Region "取消.Click(258c2e8f)"
    '代码事件:取消_Click
    Public Sub Click_258c2e8f(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

#End Region

#Region "全部展开.Click(25d161c1)"
    '代码事件:全部展开_Click
    Public Sub Click_25d161c1(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").ExpandAll()
    End Sub

#End Region

#Region "取消.Click(26f83cd1)"
    '代码事件:取消_Click
    Public Sub Click_26f83cd1(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

#End Region

#Region "按品牌重叠.CheckedChanged(26f91a85)"
    '代码事件:按品牌重叠_CheckedChanged
    Public Sub CheckedChanged_26f91a85(ByVal e As Foxtable.ControlEventArgs)
        ' Toggling the option reruns Button5's handler, so the result follows the new setting.
        e.Form.Controls("Button5").PerformClick()
    End Sub

#End Region

#Region "TextBox3.Enter(277af239)"
    '代码事件:TextBox3_Enter
    Public Sub Enter_277af239(ByVal e As Foxtable.ControlEventArgs)
        ' Concatenating with "" turns a null value into an empty string before the quotes are
        ' escaped. Advertisers are limited to the typed brand and the chosen industry.
        Functions.Execute("Query", "Select distinct 广告主 from YS_客户资料 where 品牌='" & Replace(e.Form.Controls("TextBox1").Value & "", "'", "''") & "' and 一级行业='" & Replace(e.Form.Controls("ComboBox1").Value & "", "'", "''") & "'", "广告主")
        e.Sender.ComboList = Vars("List")
        ' Fills only an empty box, using Vars("Value") when set and otherwise the brand text.
        If e.Sender.Value = "" Then e.Sender.Value = IIf(Vars("Value") = "", e.Form.Controls("TextBox1").Value, Vars("Value"))
    End Sub

#End Region

#Region "用户管理_AfterLoad(27e2a691)"
    '代码事件:用户管理_AfterLoad

    Sub AfterLoad_27e2a691(ByVal e As Foxtable.FormEventArgs)
        With Tables("用户管理_Table1")
            .DataTable.SysStyles("EmptyArea").BackColor = Color.White
            .SetColVisibleWidth("用户组|109|媒体权限|150|行业权限|150|部门权限|150|功能权限|150|右键权限|150")
            .Cols("媒体权限").ComboList = "..."
            .Cols("行业权限").ComboList = "..."
            .Cols("部门权限").ComboList = "..."
            .Cols("功能权限").ComboList = "..."
            .Cols("右键权限").ComboList = "..."
        End With
        ' Must run before Table2 is configured, because its 用户组 dropdown is read from
        ' Vars("List").
        Functions.Execute("Query", "Select Distinct 用户组 from User_组 where 1=1", "用户组")
        With Tables("用户管理_Table2")
            .DataTable.SysStyles("EmptyArea").BackColor = Color.White
            .SetColVisibleWidth("用户名|100|密码|60|用户组|69|媒体权限|126|行业权限|126|部门权限|126|功能权限|126|右键权限|126")
            .Cols("用户组").ComboList = Vars("List")
            .Cols("媒体权限").ComboList = "..."
            .Cols("行业权限").ComboList = "..."
            .Cols("部门权限").ComboList = "..."
            .Cols("功能权限").ComboList = "..."
            .Cols("右键权限").ComboList = "..."
        End With
    End Sub

#End Region

#Region "用户管理_BeforeClose(27e2a691)"
    '代码事件:用户管理_BeforeClose

    Sub BeforeClose_27e2a691(ByVal e As Foxtable.FormEventArgs)
        ' Rows without a group name are deleted before saving. Users missing a name or password
        ' are removed too, so neither table saves incomplete rows.
        DataTables("用户管理_Table1").DeleteFor("用户组='' or 用户组 Is Null")
        DataTables("用户管理_Table1").Save()
        DataTables("用户管理_Table2").DeleteFor("用户名='' or 用户名 Is Null or 密码='' or 密码 Is Null")
        DataTables("用户管理_Table2").Save()
    End Sub

#End Region

#Region "按钮12.Click(2860c723)"
    '代码事件:按钮12_Click
    Public Sub Click_2860c723(ByVal e As Foxtable.ControlEventArgs)
        ' Set before Open so the opened form can read which view it serves.
        Vars("YN1") = "【广告查询】视图管理"
        Forms("交流管理窗口").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub

#End Region

#Region "全部反选.Click(2910f3c4)"
    '代码事件:全部反选_Click
    Public Sub Click_2910f3c4(ByVal e As Foxtable.ControlEventArgs)
        Dim CheckListbox As Foxtable.WinForm.CheckedListBox = e.Form.Controls("CheckedListBox1")
        ' Clears the check on every item; an empty list does nothing.
        For i As Integer = 0 To CheckListbox.Items.Count - 1
            CheckListbox.SetItemChecked(i, False)
        Next
    End Sub
#End Region

#Region "取消.Click(29114207)"
    '代码事件:取消_Click
    Public Sub Click_29114207(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

#End Region

#Region "发稿区域.ValueChanged(29d447e7)"
    '代码事件:绑定发稿区域
    Public Sub ValueChanged_29d447e7(ByVal e As Foxtable.ControlEventArgs)
        ' The selected value is a column name, bracket-quoted with "]" doubled. Its distinct
        ' values become the choices of CheckedComboBox3.
        Functions.Execute("Query", "select distinct [" & Replace(e.Sender.Value & "", "]", "]]") & "] from ys_广告数据 where 1=1", e.Sender.Value)
        e.Form.Controls("CheckedComboBox3").ComboList = Vars("List")
    End Sub

#End Region

End Module
