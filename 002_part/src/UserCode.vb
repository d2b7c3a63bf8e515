' Event handlers for the table shown in the 候选值2 picker form. New rows take default field values
' from the YN2 variable, and editing 高 or 宽 recomputes 尺寸 and 面积. Deletions are saved at once.
' Keys move focus out of the grid at its ends, Space toggles the check mark, and Enter or a
' double-click returns the chosen value to the 录入窗口 entry form.
Option Compare Text

Imports Foxtable

Public Module UserCode

    Public Sub DataRowAdded(ByVal e As Foxtable.DataRowEventArgs)

        Dim dr As Foxtable.DataRow = e.DataRow

        '各个字段变量
        Dim k() As String = GlobalProperties.Vars.Var("YN2").Split("|")
        Dim ff As String, vv As String

        For n As Integer = 0 To k.Length - 1
            ff = k(n).Substring(0, k(n).IndexOf(","))
            ' Splits only at the first comma, so a value may itself contain commas.
            vv = k(n).Substring(k(n).IndexOf(",") + 1)
            dr(ff) = vv
        Next

    End Sub


    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        Dim dr As Foxtable.DataRow = e.DataRow

        '列变更时的代码 请在下面添加 
        If "高,宽".Contains(e.DataCol.Name) Then

            ' Val reads the leading number, so 高=1.5 and 宽=2 give "1.5×2" and an area of 3.
            dr("尺寸") = Val(dr("高")) & "×" & Val(dr("宽"))
            dr("面积") = Math.Round(dr("高") * dr("宽"), 2)

        End If

    End Sub


    Public Sub DataRowDeleted(ByVal e As Foxtable.DataRowEventArgs)
        '行删除后代码 请在下面添加

        e.DataTable.Save()


    End Sub


    Public Sub KeyDown(ByVal e As Foxtable.KeyEventArgs)

        If e.Table.Current Is Nothing Then Return

        '上移时,第一行就将焦点定在写说明的单元格处
        If e.KeyCode = Keys.Up And e.Table.Current.Index = 0 Then
            GlobalProperties.Forms("候选值2").Controls("TextBox1").Select()

        End If

        '下移时,最后一行就将焦点定在关闭按钮处
        If e.KeyCode = Keys.Down And e.Table.Current.Index = e.Table.Rows.Count - 1 Then
            GlobalProperties.Forms("候选值2").Controls("Button1").Select()
        End If

        '按下空格时单选
        If e.KeyCode = Keys.Space Then
            e.Table.Current.Checked = Not e.Table.Current.Checked
        End If

        '弹出功能页后,按下回车就将数据写入录入窗口相应的单元格
        If e.KeyCode = Keys.Enter And GlobalProperties.Forms("录入窗口").Opened And "商品名称,关联信息".Contains(GlobalProperties.Vars.Var("YN1")) Then
            ' Cancels the grid's own Enter handling, then writes the YN1 column of the current row
            ' into _录入 and closes the picker.
            e.Cancel = True
            GlobalProperties.Tables("_录入").Value = e.Table.Current.Item(GlobalProperties.Vars.Var("YN1"))
            GlobalProperties.Forms("候选值2").Close()


        End If

    End Sub


    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)

        '如果你设置了处理双击列头或者处理双击数据区移动滚动条,请去掉下面一行中判断e.Row Is Nothing或者e.Col Is Nothing的代码,
        '并将所需的代码添加到下面
        If e.Row Is Nothing Then Return

        '不返回,则双击每一行便将数据自动返回到目标栏位
        GlobalProperties.Forms("候选值2").Controls("Button3").PerformClick()


    End Sub

End Module
