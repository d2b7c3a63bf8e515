' Event handlers for several Foxtable forms: they fill text boxes from a "ㄉ"-delimited Var("YN2"),
' sync a local industry table with 采集_行业列表, write edits back to the current candidate row, build a
' mail list from a decrypted file, and restore saved statistics-period settings. Handlers share
' state through Var. Var("Mtqx") supplies a raw SQL condition, and Functions.Execute("Query") is
' called before Var("List") is read into combo lists. Option Compare Text makes every string "="
' and "<>" here case-insensitive.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    Public Sub Leave_e403124d(ByVal e As ControlEventArgs)

        ' Moves focus on only when the checkbox is checked, so an unchecked box lets normal tab
        ' order apply.
        If e.Sender.Checked Then e.Form.Controls("TextBox1").Select()

    End Sub

    Public Sub KeyDown_e403124d(ByVal e As ControlKeyEventArgs)

        If e.KeyCode = Keys.Up Then
            e.Form.Controls("CheckBox3").Select()
        End If

    End Sub

    Public Sub AfterLoad_e60f1cfd(ByVal e As FormEventArgs)
        ' Var("YN2") holds either "新增" or six "ㄉ"-separated values. In the "新增" case every box is
        ' blanked except TextBox3, which defaults to 25.
        If Var("YN2") = "新增" Then
            e.Form.Controls("TextBox1").Value = ""
            e.Form.Controls("TextBox2").Value = ""
            e.Form.Controls("TextBox3").Value = 25
            e.Form.Controls("TextBox4").Value = ""
            e.Form.Controls("TextBox5").Value = ""
            e.Form.Controls("TextBox6").Value = ""
        Else
            ' Needs at least six parts or B(5) throws. "a ㄉ b" gives only two parts.
            Dim B As String() = Var("YN2").Split("ㄉ")
            e.Form.Controls("TextBox1").Value = B(0)
            e.Form.Controls("TextBox2").Value = B(1)
            e.Form.Controls("TextBox3").Value = B(2)
            e.Form.Controls("TextBox4").Value = B(3)
            e.Form.Controls("TextBox5").Value = B(4)
            e.Form.Controls("TextBox6").Value = B(5)
        End If

    End Sub

    Public Sub AfterLoad_e64f8740(ByVal e As FormEventArgs)

        e.Form.Controls("TextBox1").Value = Var("User")

    End Sub

    Public Sub Click_e65b45b1(ByVal e As ControlEventArgs)

        ' Makes two passes over 价格体系管理_Table3: the first adds combinations present in 采集_行业列表 but
        ' missing locally, and the second deletes local rows no longer in the source. Redraw is
        ' suspended until both passes finish.
        If MessageBox.Show("只有在基本行业设置发生改变的情况下,才需要刷新. 确认要继续吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            RibbonMenu.StatusBar.Message2 = "正在刷新行业列表, 请稍候...".PadLeft(30)
            ' Lets the status bar repaint before the long loop blocks the UI thread.
            Application.DoEvents()

            Dim BS As String

            Tables("价格体系管理_Table3").StopRedraw()
            Dim DT2 As DataTable = Functions.Execute("Data", "Select * from 采集_行业列表")

            If DT2.DataRows.Count > 0 Then
                For K As Integer = 0 To DT2.DataRows.Count - 1
                    BS = ""
                    Dim DR2 As DataRow = DT2.DataRows(K)
                    Dim ZBZ As String() = {"一级行业", "二级行业", "三级行业"}
                    For Each XM As String In ZBZ
                        ' Empty values must match both '' and NULL, and quotes are doubled in
                        ' literals. For example, 一级行业="A'B" with 二级行业 and 三级行业 empty gives " and
                        ' 一级行业='A''B' and (二级行业='' or 二级行业 is null) and (三级行业='' or 三级行业 is
                        ' null)".
                        If DR2(XM) = "" Then
                            BS &= " and (" & XM & "='' or " & XM & " is null)"
                        Else
                            BS &= " and " & XM & "='" & Replace(DR2(XM), "'", "''") & "'"
                        End If
                    Next
                    ' Each clause starts with " and ", so removing the first five characters drops
                    ' the leading connector.
                    BS = BS.Remove(0, 5)
                    Dim DR5 As DataRow = DataTables("价格体系管理_Table3").Find(BS, "", 0)
                    ' Only missing combinations get a new row, so running this again adds no
                    ' duplicates.
                    If DR5 Is Nothing Then
                        DR5 = DataTables("价格体系管理_Table3").AddNew(1)
                        DR5("一级行业") = DR2("一级行业")
                        DR5("二级行业") = DR2("二级行业")
                        DR5("三级行业") = DR2("三级行业")
                    End If
                Next
                DataTables("价格体系管理_Table3").Save()
            End If
            With DataTables("价格体系管理_Table3")
                If .DataRows.Count > 0 Then
                    For I As Integer = 0 To .DataRows.Count - 1
                        BS = ""
                        Dim DR2 As DataRow = .DataRows(I)
                        Dim ZBZ As String() = {"一级行业", "二级行业", "三级行业"}
                        For Each XM As String In ZBZ
                            If DR2(XM) = "" Then
                                BS &= " and (" & XM & "='' or " & XM & " is null)"
                            Else
                                BS &= " and " & XM & "='" & Replace(DR2(XM), "'", "''") & "'"
                            End If
                        Next
                        ' Same filter as above, sent to the database to check whether the local
                        ' row still exists at the source.
                        BS = "Select * from 采集_行业列表 where " & BS.Remove(0, 5)
                        Dim DT3 As DataTable = Functions.Execute("Data", BS)
                        If DT3.DataRows.Count = 0 Then
                            ' Rows are only marked inside the loop and deleted afterwards by
                            ' DeleteFor, so the index-based loop never runs over a shrinking
                            ' collection.
                            .DataRows(I)("一级行业") = "删除"
                        End If
                    Next
                    .DeleteFor("一级行业='删除'")
                    .Save()
                End If
            End With
            Tables("价格体系管理_Table3").ResumeRedraw()
            RibbonMenu.StatusBar.Reset()
        End If
        ' Runs whether or not the user confirmed.
        Tables("价格体系管理_Table3").Focus()

    End Sub

    Public Sub Click_e861c866(ByVal e As ControlEventArgs)
        Tables("编辑审核主窗口_Table1").Filter = "[_Locked] = 0 or [_Locked] is null"
    End Sub

    Public Sub Click_e8ff4a24(ByVal e As ControlEventArgs)

        e.Form.Close()

    End Sub

    Public Sub Click_e9f75a1d(ByVal e As ControlEventArgs)

        ' Copies the edit form's values into the current row of 候选值_Table1, then closes the form.
        Var("r") = Tables("候选值_Table1").Current
        Var("r")("区域") = e.Form.Controls("ComboBox1").Value
        Var("r")("媒体名称") = e.Form.Controls("TextBox1").Value
        Var("r")("媒体代码") = e.Form.Controls("TextBox2").Value
        Var("r")("异型加收") = e.Form.Controls("NumericComboBox1").Value
        Var("r")("报型") = e.Form.Controls("ComboBox2").Value
        Var("r")("整版面积") = e.Form.Controls("NumericComboBox2").Value
        e.Form.Close()

    End Sub

    Public Sub Click_eae3bd9f(ByVal e As ControlEventArgs)

        Dim DRS As List(Of Row) = Tables("编辑审核主窗口_Table1").GetCheckedRows()
        ' With nothing checked the user is warned and nothing changes. Otherwise each checked
        ' row's ID is set to 0 and the count is reported.
        If DRS.Count = 0 Then
            MessageBox.Show("请先勾选需要取消标记的数据记录! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        Else
            For Each DR As Row In DRS
                DR("ID") = 0
            Next
        End If
        MessageBox.Show("已经对" & DRS.Count & "条数据记录取消标记! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)

    End Sub

    Public Sub Click_eb128bca(ByVal e As ControlEventArgs)

        e.Form.Close()

    End Sub

    Public Sub Click_ebdeabad(ByVal e As ControlEventArgs)

        Var("YN1") = "关联信息"
        ' Builds "name,value" pairs joined by "|" and stores them before Open, so they are already
        ' set when 候选值2 opens.
        Var("YN2") = "品牌," & e.Form.Controls("TextBox1").Value & "|一级行业," & e.Form.Controls("ComboBox1").Value & "|二级行业," & e.Form.Controls("ComboBox2").Value
        Forms("候选值2").Open()

    End Sub

    Public Sub ValueChanged_ebfb0a96(ByVal e As ControlEventArgs)

        Dim RQ As Date = e.Form.Controls("DateTimePicker2").Value
        Dim QY As String = e.Sender.Value
        ' Lists distinct media names in the chosen region whose 起..止 range contains the selected
        ' date. Var("Mtqx") is inserted unescaped as the first condition, while the region has its
        ' quotes doubled.
        Dim BS As Object = "Select distinct 媒体名称 from 采集_价格体系 where " & Var("Mtqx") _
                        & " and 起<='" & RQ & "' and 止>='" & RQ & "' and 区域='" & Replace(QY, "'", "''") & "'"
        ' This call leaves its result in Var("List"), which the next line reads.
        Functions.Execute("Query", BS, "媒体名称")
        e.Form.Controls("ComboBox4").ComboList = Var("List")

    End Sub

    Public Sub Leave_ecb14171(ByVal e As ControlEventArgs)

        Dim commaPos As Integer, addresses As String = Nothing
        ' Keeps only the text after the first comma of each ";"-separated entry, so "X,Y;Z"
        ' becomes "Y;Z". Split always yields at least one element, so an empty text ends up as
        ' Value "".
        Dim DZ As String() = e.Form.Controls("CheckedComboBox1").Text.Split(";")
        If DZ.Length > 0 Then
            For I As Integer = 0 To DZ.Length - 1
                commaPos = DZ(I).IndexOf(",")
                If commaPos = -1 Then
                    addresses &= ";" & DZ(I)
                Else
                    addresses &= ";" & DZ(I).Substring(commaPos + 1)
                End If
            Next
        End If
        If addresses IsNot Nothing Then
            ' Substring(1) drops the ";" that was prepended to the first entry.
            e.Form.Controls("CheckedComboBox1").Value = addresses.Substring(1)
        End If

    End Sub

    Public Sub AfterLoad_eced1619(ByVal e As FormEventArgs)

        Dim F2 As String = ""
        If FileSys.FileExists(ProjectPath & "Net\ToMailList.Txt") Then
            F2 = FileSys.ReadAllText(ProjectPath & "Net\ToMailList.Txt")
            F2 = EncryptFunction.DecryptText(F2, "YOUR_KEY_1", "YOUR_KEY_2")
            ' Each line of the decrypted file becomes a "|"-separated combo item, with "ㄉ" turned
            ' into a comma. The Leave handler above later strips everything up to that comma.
            F2 = F2.Replace(vbCr, "|").Replace("ㄉ", ",")
        End If
        ' If the file is missing, the list is set to empty.
        e.Form.Controls("CheckedComboBox1").ComboList = F2

    End Sub

    Public Sub ValueChanged_ed2024b6(ByVal e As ControlEventArgs)

        '统计表格存在数据,同时所选报型不是空值时,重新调用统计
        If Tables("输出_Table1").Rows.Count > 0 And e.Sender.Value <> "" Then
            ' Both conditions are always evaluated, because VB's And does not short-circuit.
            Functions.Execute("ToChart")
        End If

    End Sub

    Public Sub Click_ed473c7c(ByVal e As ControlEventArgs)

        e.Form.Controls("TextBox2").Value = Nothing

    End Sub

    Public Sub Click_ede846bc(ByVal e As ControlEventArgs)

        With Tables("选择维护窗口_Table1")
            .ClearCheckedRows()
            .Focus()
        End With

    End Sub

    Public Sub AfterLoad_ee0baba4(ByVal e As FormEventArgs)

        Functions.Execute("Query", "Select distinct 区域 from 采集_媒体列表 where " & Var("Mtqx"), "区域")
        ' "全部地区" is prepended as an extra choice in front of the queried regions.
        e.Form.Controls("ComboBox1").ComboList = "全部地区|" & Var("List")

        '获取统计表格的数据
        Dim TbG As Table = Tables("统计区间设置_Table1")
        TbG.DataTable.SysStyles("EmptyArea").BackColor = Color.White
        TbG.SetColVisibleWidth("A|60|B|163")
        TbG.Cols("A").Caption = "地区"
        TbG.Cols("B").Caption = "统计媒体"
        ' Column A accepts only values from the region list and cannot be typed into freely.
        TbG.Cols("A").AllowDirectType = False
        TbG.Cols("A").ComboList = Var("List")
        TbG.BuildHeader()
        TbG.AutoAddNew = True
        ' Saved settings sit after "§" in row 0's G1 field, with 14 "ㄉ"-separated fields. Any
        ' other shape leaves the form at its defaults.
        Dim g1Parts() As String = Tables("_查询").Item(0, "G1").Split("§")
        If g1Parts.Length = 2 Then
            Dim fields() As String = g1Parts(1).Split("ㄉ")
            If fields.Length = 14 Then
                '上次汇报设置起止日期
                For I As Integer = 0 To 1
                    e.Form.Controls("DateTimePicker" & I + 1).Value = fields(I)
                Next
                e.Form.Controls("ComboBox1").Value = fields(2)
                If fields(3) <> "" Then
                    ' Saved table rows have the form "A;B|A;B". Each entry needs a ";" or cells(1)
                    ' throws.
                    Dim tableRows() As String = fields(3).Split("|")
                    For Each rowText As String In tableRows
                        Dim cells() As String = rowText.Split(";")
                        Dim DR As Row = Tables("统计区间设置_Table1").AddNew
                        DR("A") = cells(0)
                        DR("B") = cells(1)
                    Next
                End If
                e.Form.Controls("TextBox1").Value = fields(4)
                ' The string fields are turned into Boolean by VB conversion, so they must read
                ' like "True" or "False".
                e.Form.Controls("RadioButton1").Checked = fields(5)
                e.Form.Controls("RadioButton2").Checked = fields(6)
                e.Form.Controls("RadioButton3").Checked = fields(7)
                e.Form.Controls("RadioButton4").Checked = fields(8)
                e.Form.Controls("NumericComboBox1").Value = fields(9)
                e.Form.Controls("CheckBox1").Checked = fields(10)
                e.Form.Controls("CheckBox2").Checked = fields(11)
                e.Form.Controls("RadioButton5").Checked = fields(12)
                e.Form.Controls("RadioButton6").Checked = fields(13)
            End If
        End If

    End Sub

End Module
