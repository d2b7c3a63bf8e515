Option Compare Text

Imports Foxtable

Public Module UserCode

    'Foxtable事件共享(Shared event of Foxtable)
    ' 在此过程中写入的代码将应用到软件中所有与原窗体相同的窗体上
    ' The code written here will be applied To all forms that are same with original form.

    '在此模块中按[Alt]+[S]打开SharedScript面板（为方便编写，面板不会自动隐藏）
    '按[Esc]隐藏SharedScript面板
    '在代码中的任意地方按[Ctrl]+空格可自动完成代码
    '更多帮助请访问 http://help.foxtable.com

    ' Press[Alt] + [S] to open the SharedScript panel, which doesn't hide automatically.
    ' Press[Esc] to hide the SharedScript panel
    'Press[Ctrl] + [Space] anywhere In your code to auto-complete the code
    'For more help visit http://help.foxtable.com

    '单元格点击
    Sub CellButtonClick(ByVal e As RowColEventArgs)

        ' This is a substring test on the joined text, so only these columns open the picker.
        If "计价版位,规格".Contains(e.Col.Name) Then
            Vars.Var("ColName") = e.Col.Name  '将当前列编号插入到全局变量中
            e.Cancel = True  '取消默认业务
            Forms("候选值").Open()  '将候选值窗体打开
        End If

    End Sub

    '列值变更 后
    Sub DataColChanged(ByVal e As DataColEventArgs)

        '应用变更并保存
        e.DataTable.Save()

    End Sub

    '行添加前
    Sub DataRowAdding(ByVal e As DataRowEventArgs)

        ' An empty table leaves the new row blank. Otherwise four fields are copied from the last
        ' stored row.
        If e.DataTable.DataRows.Count > 0 Then
            Dim dr As DataRow = e.DataTable.DataRows(e.DataTable.DataRows.Count - 1)
            Dim strColNames() As String = New String() {"计价版位", "规格", "尺寸", "适应周期"}
            For Each str As String In strColNames
                e.DataRow(str) = dr(str)
            Next
        End If

    End Sub

    '行添加 后
    Sub DataRowAdded(ByVal e As DataRowEventArgs)

        ' Label2 must read like "【A - B - C - D】". The brackets are stripped, the text is split on
        ' "-", and the parts are trimmed into region, media, price system and ad type. Fewer than
        ' four parts throws.
        Dim strParts() As String = Forms("价格体系管理").Controls("Label2").Text.TrimStart("【").TrimEnd("】").Split("-")
        With e.DataRow
            .Item("区域") = Trim(strParts(0))
            .Item("媒体名称") = Trim(strParts(1))
            .Item("价格体系") = Trim(strParts(2))
            .Item("广告类型") = Trim(strParts(3))
        End With

    End Sub

    '行删除后
    Sub DataRowDeleted(ByVal e As DataRowEventArgs)

        '应用变更并保存
        e.DataTable.Save()

    End Sub

    '按键
    Sub KeyDown(ByVal e As KeyEventArgs)

        If Not e.Table.Current Is Nothing Then
            ' Up on the first row or Down on the last moves focus out of the grid.
            If e.KeyCode = Keys.Up And e.Table.Current.Index = 0 Then Forms("价格体系管理").Controls("TextBox2").Select()
            If e.KeyCode = Keys.Down And e.Table.Current.Index = e.Table.Rows.Count - 1 Then Forms("价格体系管理").Controls("Button7").Select()
            '增加按空格键切换多选框状态
            If e.KeyCode = Keys.Space Then e.Table.Current.Checked = Not e.Table.Current.Checked
        End If

    End Sub

End Module
