Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Paints the empty grid areas white, hides Panel1, and builds a four-level tree of region,
    ''' media, price system and ad type.
    ''' </summary>
    Public Sub AfterLoad_5ea51490(ByVal e As Foxtable.FormEventArgs)
        DataTables("价格体系管理_Table1").SysStyles("EmptyArea").BackColor = Color.White
        DataTables("价格体系管理_Table2").SysStyles("EmptyArea").BackColor = Color.White
        DataTables("价格体系管理_Table3").SysStyles("EmptyArea").BackColor = Color.White
        e.Form.Controls("Panel1").Visible = False
        ' The WHERE clause rejects empty or NULL values from both joined tables. That turns the
        ' left joins into matches, so only media that have both a price system and an ad type
        ' appear in the tree.
        Dim dt As Foxtable.DataTable = Functions.Execute("Data", "SELECT DISTINCT A.区域,A.媒体名称,B.价格体系,C.广告类型 from 采集_媒体列表 A left join 采集_价格体系 B on A.区域=B.区域 and A.媒体名称=B.媒体名称 left join 采集_广告类型 C on A.区域=C.区域 and A.媒体名称=C.媒体名称 where A.区域<>'' and A.区域 is not null and A.媒体名称<>'' and A.媒体名称 is not null and B.价格体系<>'' and B.价格体系 is not null and C.广告类型<>'' and C.广告类型 is not null")
        '调用生成树的函数
        e.Form.Controls("TreeView1").BuildTree(dt, "区域|媒体名称|价格体系|广告类型", "", "区域,媒体名称,价格体系,广告类型")
    End Sub

    ''' <summary>
    ''' Saves each of the three grids only if it holds unsaved changes, so closing the form never
    ''' discards edits.
    ''' </summary>
    Public Sub BeforeClose_5ea51490(ByVal e As Foxtable.FormEventArgs)
        Dim dt As Foxtable.DataTable = DataTables("价格体系管理_Table1")
        If dt.HasChanges Then
            dt.Save()
        End If
        dt = DataTables("价格体系管理_Table2")
        If dt.HasChanges Then
            dt.Save()
        End If
        dt = DataTables("价格体系管理_Table3")
        If dt.HasChanges Then
            dt.Save()
        End If
    End Sub

    Public Sub AfterLoad_5ea94a7d(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("DateTimePicker1").Value = Date.Today
    End Sub

    ''' <summary>
    ''' Opens the editor for the current candidate value. If the edit changed the row and CheckBox1
    ''' is ticked, it pushes the old-to-new change into every related table, then saves the
    ''' candidate table.
    ''' </summary>
    Public Sub Click_5f5f3f85(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row = Tables("候选值_Table1").Current
        If r IsNot Nothing Then
            ' Region and media come from Vars Dq and Media with single quotes doubled. This clause
            ' limits updates to the current medium.
            Dim MediaWhere As String = "区域='" & Replace(CStr(Vars("Dq")), "'", "''") & "' and 媒体名称='" & Replace(CStr(Vars("Media")), "'", "''") & "'"
            Dim RowWhere As String = Functions.Execute("RowFilter", Tables("候选值_Table1"))
            ' The row is shared through Vars("r") so the editor form works on this same row.
            Vars("r") = r
            ' This is a substring test on the comma list. Names found there use the shared 单值
            ' form, and every other column opens the form named after the column itself.
            If "区域,报型,来源地,叠次种类,版块种类,发布形式".Contains(Vars("ColName")) Then
                Forms("单值").Open()
            Else
                Forms(Vars("ColName")).Open()
            End If
            ' Checked after the editor has been opened. Only a row left in the Modified state
            ' triggers the cascade and the save.
            If r.DataRow.RowState = Foxtable.DataRowState.Modified Then
                If e.Form.Controls("CheckBox1").Checked = True Then
                    RibbonMenu.StatusBar.Message2 = "正在同步更新关联数据, 请稍候...".PadLeft(30)
                    Application.DoEvents()
                    Dim SetWhere As String = Functions.Execute("RowUpdate", Tables("候选值_Table1"), r.DataRow)
                    Dim StartDate, EndDate, DateWhere As String
                    StartDate = e.Form.Controls("DateTimePicker1").Value
                    EndDate = e.Form.Controls("DateTimePicker2").Value
                    ' Each date bound is optional. The clause is built with a leading " and ",
                    ' which Remove(0,5) strips before wrapping it in parentheses. With only a
                    ' start date, the result is (日期>='start'). With neither bound it becomes 1=1,
                    ' matching every date.
                    If StartDate <> "" Then
                        DateWhere = " and 日期>='" & StartDate & "'"
                    End If
                    If EndDate <> "" Then
                        DateWhere = DateWhere & " and 日期<='" & EndDate & "'"
                    End If
                    If DateWhere = "" Then
                        DateWhere = "1=1"
                    Else
                        DateWhere = "(" & DateWhere.Remove(0, 5) & ")"
                    End If
                    Select Case Vars("ColName")
                        Case "版面叠次"
                            Dim WhereString As String = " set " & SetWhere & " where " & MediaWhere & " and " & RowWhere & " and " & DateWhere
                            Functions.Execute("Command", "update ys_叠版数据" & WhereString)
                            Functions.Execute("Command", "update ys_版面数据" & WhereString)
                            Functions.Execute("Command", "update ys_广告数据" & WhereString)
                        Case "版面名称"
                            Dim WhereString As String = " set " & SetWhere & " where " & MediaWhere & " and " & RowWhere & " and " & DateWhere
                            Functions.Execute("Command", "update ys_叠版数据" & WhereString)
                            Functions.Execute("Command", "update ys_广告数据" & WhereString)
                        Case "规格"
                            ' Array1 splits the SET list on commas. Array2 turns the row filter's
                            ' " and " into commas and splits it, so index k of each is the k-th
                            ' field. This needs RowUpdate and RowFilter to list the fields in the
                            ' same order, with no commas inside values. Here the price table uses
                            ' fields 0 and 3, and ad data uses 0–3.
                            Dim Array1() As String = SetWhere.Split(",")
                            Dim Array2() As String = RowWhere.Replace(" and ", ",").Split(",")
                            Dim WhereString As String = "update 采集_刊例价格 set " & Array1(0) & "," & Array1(3) & " where " & Array2(0) & " and " & Array2(3) & " and " & MediaWhere
                            Functions.Execute("Command", WhereString)
                            ' Formatted with the invariant culture so the decimal point is always
                            ' '.' in the SQL text. Area becomes count × unit area rounded to 2
                            ' places; for example, 2 ads at 1.5 give 3.00.
                            Dim AreaText As String = CDbl(r("面积")).ToString(System.Globalization.CultureInfo.InvariantCulture)
                            WhereString = "update ys_广告数据 set " & Array1(0) & "," & Array1(1) & "," & Array1(2) & "," & Array1(3) & ",面积=round(广告条数*" & AreaText & ",2) where " & MediaWhere & " and " & DateWhere & " and " & Array2(0) & " and " & Array2(1) & " and " & Array2(2) & " and " & Array2(3)
                            Functions.Execute("Command", WhereString)
                        Case "计价版位"
                            Dim WhereString As String = "update 采集_刊例价格 set " & SetWhere & " where " & MediaWhere & " and " & RowWhere
                            Functions.Execute("Command", WhereString)
                            WhereString = "update ys_广告数据 set " & SetWhere & " where " & MediaWhere & " and " & RowWhere & " and " & DateWhere
                            Functions.Execute("Command", WhereString)
                        Case "品牌"
                            ' Ad data takes the full change. 商品名称 takes the first two fields,
                            ' while 关联信息 and 品牌部门 take the first three.
                            Dim WhereString As String = "update ys_广告数据 set " & SetWhere & " where " & RowWhere & " and " & DateWhere
                            Functions.Execute("Command", WhereString)
                            Dim Array1() As String = SetWhere.Split(",")
                            Dim Array2() As String = RowWhere.Replace(" and ", ",").Split(",")
                            WhereString = "update ys_商品名称 set " & Array1(0) & "," & Array1(1) & " where " & Array2(0) & " and " & Array2(1)
                            Functions.Execute("Command", WhereString)
                            WhereString = "update ys_关联信息 set " & Array1(0) & "," & Array1(1) & "," & Array1(2) & " where " & Array2(0) & " and " & Array2(1) & " and " & Array2(2)
                            Functions.Execute("Command", WhereString)
                            WhereString = "update ys_品牌部门 set " & Array1(0) & "," & Array1(1) & "," & Array1(2) & " where " & Array2(0) & " and " & Array2(1) & " and " & Array2(2)
                            Functions.Execute("Command", WhereString)
                        Case "代理"
                            ' The candidate table names the field 客户全称, but ad data stores the
                            ' agency in 代理机构. Both the SET and WHERE parts are renamed before the
                            ' update.
                            Dim WhereString As String = "update ys_广告数据 set " & SetWhere.Replace("客户全称=", "代理机构=") & " where " & RowWhere.Replace("客户全称=", "代理机构=") & " and " & DateWhere
                            Functions.Execute("Command", WhereString)
                        Case "区域"
                            ' 地区或类别 is renamed to 区域 for every listed table. Only the three YS
                            ' fact tables are limited by the date range, and the reference tables
                            ' are updated over all dates.
                            Dim Name() As String = {"YS_叠版数据", "YS_版面数据", "YS_广告数据", "采集_报型", "采集_媒体列表", "采集_叠类", "采集_版类", "采集_广告类型", "采集_计价版位", "采集_规格列表", "采集_行业设置", "采集_价格体系", "采集_刊例价格"}
                            For Each TableName As String In Name
                                Dim WhereString As String = " set " & SetWhere.Replace("地区或类别=", "区域=") & " where " & RowWhere.Replace("地区或类别=", "区域=")
                                If TableName = "YS_叠版数据" Or TableName = "YS_版面数据" Or TableName = "YS_广告数据" Then
                                    WhereString = WhereString & " and " & DateWhere
                                End If
                                Functions.Execute("Command", "update " & TableName & WhereString)
                            Next
                        Case "报型"
                            Dim Name() As String = {"YS_叠版数据", "YS_版面数据", "YS_广告数据", "采集_报型", "采集_媒体列表", "采集_叠类"}
                            For Each TableName As String In Name
                                Dim WhereString As String = " set " & SetWhere & " where " & RowWhere
                                If TableName = "YS_叠版数据" Or TableName = "YS_版面数据" Or TableName = "YS_广告数据" Then
                                    WhereString = WhereString & " and " & DateWhere
                                End If
                                Functions.Execute("Command", "update " & TableName & WhereString)
                            Next
                        Case "媒体名称"
                            ' Only the first two fields, region and media name, are applied to
                            ' each table.
                            Dim Array1() As String = SetWhere.Split(",")
                            Dim Array2() As String = RowWhere.Replace(" and ", ",").Split(",")
                            Dim Name() As String = {"YS_叠版数据", "YS_版面数据", "YS_广告数据", "采集_报型", "采集_叠类", "采集_版类", "采集_广告类型", "采集_价格体系", "采集_计价版位", "采集_刊例价格", "采集_行业设置", "采集_规格列表"}
                            For Each TableName As String In Name
                                Dim WhereString As String = " set " & Array1(0) & "," & Array1(1) & " where " & Array2(0) & " and " & Array2(1)
                                If TableName = "YS_叠版数据" Or TableName = "YS_版面数据" Or TableName = "YS_广告数据" Then
                                    WhereString = WhereString & " and " & DateWhere
                                End If
                                Functions.Execute("Command", "update " & TableName & WhereString)
                            Next
                        Case "叠次种类"
                            Dim Name() As String = {"YS_叠版数据", "YS_版面数据", "YS_广告数据", "采集_叠类"}
                            For Each TableName As String In Name
                                ' The candidate field 叠次种类 is stored as 叠次名称 in these tables.
                                Dim WhereString As String = " set " & SetWhere.Replace("叠次种类=", "叠次名称=") & " where " & RowWhere.Replace("叠次种类=", "叠次名称=")
                                If TableName = "YS_叠版数据" Or TableName = "YS_版面数据" Or TableName = "YS_广告数据" Then
                                    WhereString = WhereString & " and " & DateWhere
                                End If
                                Functions.Execute("Command", "update " & TableName & WhereString)
                            Next
                        Case "版块种类"
                            Dim Name() As String = {"YS_叠版数据", "YS_广告数据", "采集_版类"}
                            For Each TableName As String In Name
                                ' The candidate field 版块种类 is stored as 版面通称. Only two of the
                                ' listed tables are date-limited here, since 版面数据 is not among
                                ' them.
                                Dim WhereString As String = " set " & SetWhere.Replace("版块种类=", "版面通称=") & " where " & RowWhere.Replace("版块种类=", "版面通称=")
                                If TableName = "YS_叠版数据" Or TableName = "YS_广告数据" Then
                                    WhereString = WhereString & " and " & DateWhere
                                End If
                                Functions.Execute("Command", "update " & TableName & WhereString)
                            Next
                        Case "发布形式"
                            Dim WhereString As String = "update ys_广告数据 set " & SetWhere & " where " & RowWhere & " and " & DateWhere
                            Functions.Execute("Command", WhereString)
                        Case "来源地"
                            Dim WhereString As String = " set " & SetWhere & " where " & RowWhere
                            Functions.Execute("Command", "update ys_广告数据" & WhereString & " and " & DateWhere)
                            Functions.Execute("Command", "update 采集_部门" & WhereString)
                            Functions.Execute("Command", "update 采集_部门人员" & WhereString)
                        Case "部门人员"
                            Dim WhereString As String = " set " & SetWhere & " where " & RowWhere
                            Functions.Execute("Command", "update ys_广告数据" & WhereString & " and " & DateWhere)
                            Functions.Execute("Command", "update 采集_部门人员" & WhereString)
                            Functions.Execute("Command", "update YS_品牌部门" & WhereString)
                        Case "行业类别"
                            ' Ad data, customers and industry setup take all three industry
                            ' levels. 商品名称 takes only the first level, while 关联信息 and 品牌部门 take
                            ' the first two.
                            Dim Array1() As String = SetWhere.Split(",")
                            Dim Array2() As String = RowWhere.Replace(" and ", ",").Split(",")
                            Dim WhereString As String = " set " & Array1(0) & "," & Array1(1) & "," & Array1(2) & " where " & Array2(0) & " and " & Array2(1) & " and " & Array2(2)
                            Functions.Execute("Command", "update ys_广告数据" & WhereString & " and " & DateWhere)
                            Functions.Execute("Command", "update ys_客户资料" & WhereString)
                            Functions.Execute("Command", "update 采集_行业设置" & WhereString)
                            WhereString = "update ys_商品名称 set " & Array1(0) & " where " & Array2(0)
                            Functions.Execute("Command", WhereString)
                            WhereString = "update ys_关联信息 set " & Array1(0) & "," & Array1(1) & " where " & Array2(0) & " and " & Array2(1)
                            Functions.Execute("Command", WhereString)
                            WhereString = "update ys_品牌部门 set " & Array1(0) & "," & Array1(1) & " where " & Array2(0) & " and " & Array2(1)
                            Functions.Execute("Command", WhereString)
                    End Select
                    RibbonMenu.StatusBar.Reset()
                    MessageBox.Show("与当前行相关联的全部数据已经同步更新完毕! 如果您正在录入数据, 请保存后重新进入! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' The candidate table is saved whenever the row was modified, whether or not the
                ' cascade ran.
                DataTables("候选值_Table1").Save()
            End If
            e.Form.Controls("Table1").Select()
        End If
    End Sub

    Public Sub Validating_61205e32(ByVal e As Foxtable.ControlEventArgs)
        ' An empty date cancels leaving the control, so the user cannot move on without a date.
        If e.Sender.Value Is Nothing Then
            e.Cancel = True
            MessageBox.Show("请输入有效的日期! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

End Module
