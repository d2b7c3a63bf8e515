Option Compare Text

Imports Foxtable

Partial Public Module UserCode
    '工程代码请写在本区域内******************************************************

    Public Sub AfterLoad_1ba0e30f(ByVal e As Foxtable.FormEventArgs)
        Dim sql As String, DataTable2 As Foxtable.DataTable
        ' Region and media come from Vars("r") with quotes doubled. After Query runs, Vars("List")
        ' is read as the ad-type list.
        sql = "Select distinct 广告类型 from 采集_广告类型 where 区域='" & Replace(Vars("r")("区域") & "", "'", "''") & "' and 媒体名称='" & Replace(Vars("r")("媒体名称") & "", "'", "''") & "'"
        Functions.Execute("Query", sql, "广告类型")
        e.Form.Controls("ComboBox1").ComboList = Vars("List")
        e.Form.Controls("ComboBox1").Value = Vars("r")("广告类型")
        e.Form.Controls("TextBox1").Value = Vars("r")("计价版位")

        DataTable2 = CurrentTable.DataTable
        ' Input limits follow the matching column lengths of CurrentTable.
        e.Form.Controls("ComboBox1").MaxLength = DataTable2.DataCols("广告类型").MaxLength
        e.Form.Controls("TextBox1").MaxLength = DataTable2.DataCols("计价版位").MaxLength
    End Sub


    Public Sub Click_1c21ec45(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Close()
    End Sub

    Public Sub ValueChanged_1c53d309(ByVal e As Foxtable.ControlEventArgs)

        ' Both series in Vars("s1") and Vars("s2") take the picked color.
        Vars("s1").MarkColor = e.Sender.Color
        Vars("s2").MarkColor = e.Sender.Color

    End Sub


    Public Sub AfterLoad_1c9271df(ByVal e As Foxtable.FormEventArgs)
        Dim PartNo As Integer, FormTable As Foxtable.Table, ZdList As String, TjSource As String
        ' The field list from tjxm feeds column A of all three tables. The tjly setting decides
        ' how the form is filled: 明细, 新增, or a saved string to parse.
        ZdList = ProjectConfig.GetConfigValue("tjxm", "")
        TjSource = ProjectConfig.GetConfigValue("tjly", "")
        For n1 As Integer = 1 To 2
            FormTable = Tables("交叉统计_Table" & n1)
            FormTable.DataTable.SysStyles("EmptyArea").BackColor = Color.White
            FormTable.SetColVisibleWidth("A|138|B|138|C|138")
            FormTable.Cols("A").Caption = "字段名称"
            FormTable.Cols("B").Caption = "显示名称"
            FormTable.Cols("C").Caption = "日期分组"
            FormTable.Cols("A").AllowDirectType = False
            FormTable.Cols("A").ComboList = ZdList
            FormTable.Cols("C").AllowDirectType = False
            ' Only tables 1 and 2 offer date grouping in C. Table3 uses C for the statistic type
            ' with free input.
            FormTable.Cols("C").ComboList = "年|季|月|周|日"
            FormTable.BuildHeader()
            FormTable.AutoAddNew = True
        Next
        FormTable = Tables("交叉统计_Table3")
        FormTable.DataTable.SysStyles("EmptyArea").BackColor = Color.White
        FormTable.SetColVisibleWidth("A|138|B|138|C|138")
        FormTable.Cols("A").Caption = "字段名称"
        FormTable.Cols("B").Caption = "显示名称"
        FormTable.Cols("C").Caption = "统计类型"
        FormTable.BuildHeader()
        FormTable.Cols("A").AllowDirectType = False
        FormTable.Cols("A").ComboList = ZdList
        FormTable.AutoAddNew = True
        ' I2 is cleared, so it holds a value only when the saved string has a § part.
        Tables("_查询")(0, "I2") = Nothing
        If TjSource = "明细" Then
            FormTable = Tables("查询窗口_Table1")
            Dim filter As String
            filter = " and " & Vars("Rqqx") & " and " & Vars("Mtqx") & " and " & Vars("Hyqx") & " and " & Vars("Bmqx")
            ' The permission clauses are removed only if they appear in LoadFilter as one exact "
            ' and …" run in this order. For example, "X and R and M and H and B" leaves "X".
            filter = FormTable.DataTable.LoadFilter.Replace(filter, "")
            e.Form.Controls("TextBox1").Value = IIf(FormTable.Filter = "", filter, filter & " and (" & FormTable.Filter & ")")
            ' A statistic started from detail data cannot be named or saved.
            e.Form.Controls("TextBox3").Enabled = False
            e.Form.Controls("Button4").Enabled = False

        ElseIf TjSource = "新增" Then
            Exit Sub
        Else
            Dim TjParts() As String
            Dim Item1() As String, RowText As String, NewRow As Foxtable.Row, item2() As String
            TjParts = TjSource.Split("§"c)
            If TjParts.Length = 2 Then
                Tables("_查询")(0, "I2") = TjParts(1)
            End If
            TjParts = TjParts(0).Split("ㄉ"c)
            ' Strings of 14 fields have two text fields added. Parts 7 and 8 gain "ㄉ结构比" and
            ' "ㄉ份额比", and rejoining then splitting gives 16 parts. Old part 8 moves to 9, 结构比 goes
            ' to TextBox4 and 份额比 goes to TextBox5.
            If TjParts.Length = 14 Then
                TjParts(7) = TjParts(7) & "ㄉ结构比"
                TjParts(8) = TjParts(8) & "ㄉ份额比"
                TjParts = String.Join("ㄉ", TjParts).Split("ㄉ"c)
            End If
            e.Form.Controls("TextBox3").Value = TjParts(0)
            For PartNo = 1 To TjParts.Length - 1
                Select Case PartNo
                    Case 1 To 3
                        FormTable = Tables("交叉统计_Table" & PartNo)
                        Item1 = TjParts(PartNo).Split("|"c)
                        ' Every row text must have three ;-separated parts, or item2 indexing
                        ' throws.
                        For Each RowText In Item1
                            NewRow = FormTable.AddNew()
                            item2 = RowText.Split(";"c)
                            NewRow("A") = item2(0)
                            NewRow("B") = item2(1)
                            NewRow("C") = item2(2)
                        Next
                    Case 4
                        e.Form.Controls("TextBox1").Value = TjParts(4)
                    Case 5
                        ' Stored "True" or "False" text converts back to a checkbox state.
                        e.Form.Controls("CheckBox1").Checked = TjParts(5)
                    Case 6
                        e.Form.Controls("CheckBox2").Checked = TjParts(6)
                    Case 7
                        e.Form.Controls("CheckBox3").Checked = TjParts(7)
                    Case 8
                        e.Form.Controls("TextBox4").Value = TjParts(8)
                    Case 9
                        e.Form.Controls("CheckBox4").Checked = TjParts(9)
                    Case 10
                        e.Form.Controls("TextBox5").Value = TjParts(10)
                    Case 11
                        e.Form.Controls("CheckBox5").Checked = TjParts(11)
                    Case 12
                        e.Form.Controls("CheckBox6").Checked = TjParts(12)
                    Case 13
                        e.Form.Controls("CheckBox7").Checked = TjParts(13)
                    Case 14
                        e.Form.Controls("NumericComboBox1").Value = TjParts(14)
                    Case 15
                        e.Form.Controls("TextBox2").Value = TjParts(15)
                    ' Parts beyond 15 are ignored.
                    Case Else
                        Continue For
                End Select
            Next
        End If
    End Sub


    Public Sub CheckedChanged_1cbdf5bb(ByVal e As Foxtable.ControlEventArgs)

        If Tables("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If
    End Sub

    Public Sub Click_1d7d9bfa(ByVal e As Foxtable.ControlEventArgs)

        Forms("图表外观").Open(Int32.MaxValue, Int32.MaxValue)


    End Sub

    Public Sub CheckedChanged_1db0fa1d(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Controls("GroupBox2").Enabled = e.Sender.Checked
    End Sub

    Public Sub ValueChanged_1e417dc9(ByVal e As Foxtable.ControlEventArgs)

        If Tables("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If


    End Sub


    Public Sub Click_1fd03e12(ByVal e As Foxtable.ControlEventArgs)
        Dim DataTable1 As Foxtable.DataTable

        ' The old password is checked against the current user in Vars("User"). The update again
        ' matches both the user and the old password.
        DataTable1 = Functions.Execute("Data", "Select * from User_管理 where 用户名='" & Replace(Vars("User") & "", "'", "''") & "' and 密码='" & Replace(e.Form.Controls("TextBox2").Value & "", "'", "''") & "'")
        If DataTable1.DataRows.Count = 0 Then
            MessageBox.Show("旧密码不正确, 请重新输入! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ElseIf e.Form.Controls("TextBox3").Value = "" Then
            MessageBox.Show("新密码不能为空, 请重新输入! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            Functions.Execute("Command", "Update User_管理 set 密码='" & Replace(e.Form.Controls("TextBox3").Value & "", "'", "''") & "' where 用户名='" & Replace(Vars("User") & "", "'", "''") & "' and 密码='" & Replace(e.Form.Controls("TextBox2").Value & "", "'", "''") & "'")
            MessageBox.Show("密码已经修改成功, 请妥善保管! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            e.Form.Close()
        End If
    End Sub


    Public Sub AfterLoad_201d9b9c(ByVal e As Foxtable.FormEventArgs)
        Dim ValueCols As String, CategoryCols As String, ColNo As Integer

        ' Only visible columns are counted, so numbers follow visible order. With visible 日期, 媒体名称
        ' and 金额, the value list gets "(3)金额" and the category list gets "(1)日期|(2)媒体名称".
        ' Click_61cbdfe4 parses these (n) prefixes.
        For Each col1 As Foxtable.Col In CurrentTable.Cols
            If col1.Visible Then
                ColNo = ColNo + 1
                If col1.DataCol.IsNumeric Then
                    ValueCols = ValueCols & "|" & "(" & ColNo & ")" & col1.Caption
                Else
                    CategoryCols = CategoryCols & "|" & "(" & ColNo & ")" & col1.Caption
                End If
            End If
        Next

        ' An empty list leaves the ComboList unchanged.
        If ValueCols > "" Then
            e.Form.Controls("CheckedComboBox1").ComboList = ValueCols.Trim("|"c)
        End If
        If CategoryCols > "" Then
            e.Form.Controls("CheckedComboBox2").ComboList = CategoryCols.Trim("|"c)
        End If
    End Sub


    Public Sub Click_20921291(ByVal e As Foxtable.ControlEventArgs)
        Tables("编辑审核主窗口_Table1").Filter = "[ID] = 1"
    End Sub

    Public Sub Click_20e7a965(ByVal e As Foxtable.ControlEventArgs)
        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        ' Only top-level nodes are unchecked.
        For Each node As Foxtable.WinForm.TreeNode In tree.Nodes
            node.Checked = False
        Next
    End Sub


    '工程代码请写在本区域内******************************************************
End Module
