Option Compare Text

Imports Foxtable

Partial Public Module UserCode
    '工程代码请写在本区域内******************************************************

    Public Sub AfterLoad_1ba0e30f(ByVal e As Foxtable.FormEventArgs)
        Dim sql As String, DataTable2 As Foxtable.DataTable
        sql = "Select distinct 广告类型 from 采集_广告类型 where 区域='" & Replace(Vars("r")("区域") & "", "'", "''") & "' and 媒体名称='" & Replace(Vars("r")("媒体名称") & "", "'", "''") & "'"
        Functions.Execute("Query", sql, "广告类型")
        e.Form.Controls("ComboBox1").ComboList = Vars("List")
        e.Form.Controls("ComboBox1").Value = Vars("r")("广告类型")
        e.Form.Controls("TextBox1").Value = Vars("r")("计价版位")

        DataTable2 = CurrentTable.DataTable
        e.Form.Controls("ComboBox1").MaxLength = DataTable2.DataCols("广告类型").MaxLength
        e.Form.Controls("TextBox1").MaxLength = DataTable2.DataCols("计价版位").MaxLength
    End Sub


    Public Sub Click_1c21ec45(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Close()
    End Sub

    Public Sub ValueChanged_1c53d309(ByVal e As Foxtable.ControlEventArgs)

        Vars("s1").MarkColor = e.Sender.Color
        Vars("s2").MarkColor = e.Sender.Color

    End Sub


    Public Sub AfterLoad_1c9271df(ByVal e As Foxtable.FormEventArgs)
        Dim i1 As Integer, t1 As Foxtable.Table, ZdList As String, TjSource As String
        ZdList = ProjectConfig.GetConfigValue("tjxm", "")
        TjSource = ProjectConfig.GetConfigValue("tjly", "")
        For n1 As Integer = 1 To 2
            t1 = Tables("交叉统计_Table" & n1)
            t1.DataTable.SysStyles("EmptyArea").BackColor = Color.White
            t1.SetColVisibleWidth("A|138|B|138|C|138")
            t1.Cols("A").Caption = "字段名称"
            t1.Cols("B").Caption = "显示名称"
            t1.Cols("C").Caption = "日期分组"
            t1.Cols("A").AllowDirectType = False
            t1.Cols("A").ComboList = ZdList
            t1.Cols("C").AllowDirectType = False
            t1.Cols("C").ComboList = "年|季|月|周|日"
            t1.BuildHeader()
            t1.AutoAddNew = True
        Next
        t1 = Tables("交叉统计_Table3")
        t1.DataTable.SysStyles("EmptyArea").BackColor = Color.White
        t1.SetColVisibleWidth("A|138|B|138|C|138")
        t1.Cols("A").Caption = "字段名称"
        t1.Cols("B").Caption = "显示名称"
        t1.Cols("C").Caption = "统计类型"
        t1.BuildHeader()
        t1.Cols("A").AllowDirectType = False
        t1.Cols("A").ComboList = ZdList
        t1.AutoAddNew = True
        Tables("_查询")(0, "I2") = Nothing
        If TjSource = "明细" Then
            t1 = Tables("查询窗口_Table1")
            Dim filter As String
            filter = " and " & Vars("Rqqx") & " and " & Vars("Mtqx") & " and " & Vars("Hyqx") & " and " & Vars("Bmqx")
            filter = t1.DataTable.LoadFilter.Replace(filter, "")
            e.Form.Controls("TextBox1").Value = IIf(t1.Filter = "", filter, filter & " and (" & t1.Filter & ")")
            e.Form.Controls("TextBox3").Enabled = False
            e.Form.Controls("Button4").Enabled = False

        ElseIf TjSource = "新增" Then
            Exit Sub
        Else
            Dim str1() As String
            Dim Item1() As String, itm1 As String, r1 As Foxtable.Row, item2() As String
            str1 = TjSource.Split("§"c)
            If str1.Length = 2 Then
                Tables("_查询")(0, "I2") = str1(1)
            End If
            str1 = str1(0).Split("ㄉ"c)
            If str1.Length = 14 Then
                str1(7) = str1(7) & "ㄉ结构比"
                str1(8) = str1(8) & "ㄉ份额比"
                str1 = String.Join("ㄉ", str1).Split("ㄉ"c)
            End If
            e.Form.Controls("TextBox3").Value = str1(0)
            For i1 = 1 To str1.Length - 1
                Select Case i1
                    Case 1 To 3
                        t1 = Tables("交叉统计_Table" & i1)
                        Item1 = str1(i1).Split("|"c)
                        For Each itm1 In Item1
                            r1 = t1.AddNew()
                            item2 = itm1.Split(";"c)
                            r1("A") = item2(0)
                            r1("B") = item2(1)
                            r1("C") = item2(2)
                        Next
                    Case 4
                        e.Form.Controls("TextBox1").Value = str1(4)
                    Case 5
                        e.Form.Controls("CheckBox1").Checked = str1(5)
                    Case 6
                        e.Form.Controls("CheckBox2").Checked = str1(6)
                    Case 7
                        e.Form.Controls("CheckBox3").Checked = str1(7)
                    Case 8
                        e.Form.Controls("TextBox4").Value = str1(8)
                    Case 9
                        e.Form.Controls("CheckBox4").Checked = str1(9)
                    Case 10
                        e.Form.Controls("TextBox5").Value = str1(10)
                    Case 11
                        e.Form.Controls("CheckBox5").Checked = str1(11)
                    Case 12
                        e.Form.Controls("CheckBox6").Checked = str1(12)
                    Case 13
                        e.Form.Controls("CheckBox7").Checked = str1(13)
                    Case 14
                        e.Form.Controls("NumericComboBox1").Value = str1(14)
                    Case 15
                        e.Form.Controls("TextBox2").Value = str1(15)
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
        For Each node As Foxtable.WinForm.TreeNode In tree.Nodes
            node.Checked = False
        Next
    End Sub


    '工程代码请写在本区域内******************************************************
End Module
