' Event handlers for Foxtable tables that work with a candidate-value picker form named 候选值 and
' share state through Vars: ColName names the field being picked, and Dq, Media and Price supply
' defaults for new rows. PrepareEdit fills the industry drop-downs from 采集_行业列表, DataColChanged
' keeps 尺寸 and 面积 in step with 高 and 宽, and DataRowAdded seeds new rows. KeyDown and DoubleClick
' drive the picker, and Enter writes the chosen row back into either the 价格体系管理 grid or the _录入
' grid and then closes the picker. Option Compare Text makes string comparisons with = ignore
' case.
Option Compare Text

Imports Foxtable

Public Module UserCode

    Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)

        ' Runs only while picking a 品牌 and the focused cell is one of the two industry columns.
        ' Contains is a substring test on the comma-joined names.
        If e.IsFocusCell And Vars.Var("ColName") = "品牌" AndAlso "二级行业,三级行业".Contains(e.Col.Name) = True Then

            Dim Sql As String

            Select Case e.Col.Name

                Case "二级行业"

                    ' Single quotes in parent values are doubled so the SQL literal stays intact.
                    ' The third level is narrowed by both parent levels.
                    Sql = "Select distinct 二级行业 from 采集_行业列表 where 一级行业='" & Replace("" & e.Row("一级行业"), "'", "''") & "'"

                Case "三级行业"

                    Sql = "Select distinct 三级行业 from 采集_行业列表 where 一级行业='" & Replace("" & e.Row("一级行业"), "'", "''") & "' and 二级行业='" & Replace("" & e.Row("二级行业"), "'", "''") & "'"

            End Select

            ' The combo list and default value are read from Vars List and Value right after the
            ' Query function runs with this SQL and column name.
            Functions.Execute("Query", Sql, e.Col.Name)
            e.Col.ComboList = Vars.Var("List")

            ' Only an empty cell gets the default, so an existing choice is never overwritten.
            If e.Row(e.Col.Name) = "" Then

                e.Row(e.Col.Name) = Vars.Var("Value")

            End If

        End If

    End Sub

    Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)

        Dim dtr As Foxtable.DataRow = e.DataRow

        If "高,宽".Contains(e.DataCol.Name) Then

            ' Val turns blanks into 0. For example, 高 2.5 and 宽 4.3 give 尺寸 "2.5×4.3" and 面积
            ' 10.75.
            dtr("尺寸") = Val(dtr("高")) & "×" & Val(dtr("宽"))
            dtr("面积") = Math.Round(dtr("高") * dtr("宽"), 2)

        End If

    End Sub


    Sub DataRowAdded(ByVal e As Foxtable.DataRowEventArgs)

        Dim dtr As Foxtable.DataRow = e.DataRow

        ' Defaults depend on which field the picker is serving. Any other ColName leaves the new
        ' row untouched.
        Select Case Vars.Var("ColName")

            Case "版面叠次", "版面名称", "规格"

                dtr("区域") = Vars.Var("Dq")
                dtr("媒体名称") = Vars.Var("Media")

            Case "计价版位"

                dtr("区域") = Vars.Var("Dq")
                dtr("媒体名称") = Vars.Var("Media")
                dtr("价格体系") = Vars.Var("Price")

            Case "品牌"

                dtr("客户类型") = "非代理"
                dtr("Date") = Now

            Case "代理"

                dtr("客户类型") = "代理"

        End Select

    End Sub

    Sub DataRowDeleted(ByVal e As Foxtable.DataRowEventArgs)

        ' The table is saved immediately, so a deletion is stored without a separate save step.
        e.DataTable.Save()

    End Sub

    Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)

        If Not e.Row Is Nothing Then

            ' Double-clicking a data row does whatever the picker's Button3 does.
            Forms("候选值").Controls("Button3").PerformClick()

        End If

    End Sub

    Sub KeyDown(ByVal e As Foxtable.KeyEventArgs)

        If Not e.Table.Current Is Nothing Then

            ' Arrowing past the first or last row moves focus out of the grid, to the picker's
            ' text box or to its button.
            If e.KeyCode = Keys.Up And e.Table.Current.Index = 0 Then

                Forms("候选值").Controls("TextBox1").Select()

            End If

            If e.KeyCode = Keys.Down And e.Table.Current.Index = e.Table.Rows.Count - 1 Then

                Forms("候选值").Controls("Button1").Select()

            End If

            If e.KeyCode = Keys.Space Then

                ' Space toggles the check mark on the current row.
                e.Table.Current.Checked = Not e.Table.Current.Checked

            End If

            ' ColName must appear as a substring of this list for Enter to copy the choice back.
            If e.KeyCode = Keys.Enter And "版面叠次,版面名称,广告类型,计价版位,规格,品牌".Contains(Vars.Var("ColName")) = True Then

                ' When the price form is open, the choice goes to its Table2. Otherwise it goes to
                ' _录入, but only if SplitContainer2 is visible. Either path cancels the key and
                ' closes the picker.
                If Forms("价格体系管理").Opened Then

                    Dim Table2 As Table = Tables("价格体系管理_Table2")

                    If Vars.Var("ColName") = "计价版位" Then

                        Table2.Current("计价版位") = e.Table.Current("计价版位")
                        Table2.Select(Table2.Current.Index, Table2.Cols("规格").Index)

                    End If

                    If Vars.Var("ColName") = "规格" Then

                        Table2.Current("规格") = e.Table.Current("规格")
                        Table2.Current("尺寸") = e.Table.Current("尺寸")
                        Table2.Select(Table2.Current.Index, Table2.Cols("黑白").Index)

                    End If

                    Table2 = Nothing

                    e.Cancel = True
                    Forms("候选值").Close()

                ElseIf Forms("主窗口").Controls("SplitContainer2").Visible Then

                    Dim LRTable As Table = Tables("_录入")

                    ' Writes the picked column's value into the focused cell of _录入.
                    LRTable.Value = e.Table.Current.Item(Vars.Var("ColName"))

                    Select Case Vars.Var("ColName")

                        Case "版面叠次"

                            LRTable.Current("叠次名称") = e.Table.Current("叠次名称")
                            LRTable.Current("报型") = e.Table.Current("报型")
                            ' Each case copies related fields and then moves the cursor to the
                            ' next field to fill.
                            LRTable.Select(LRTable.Current.Index, LRTable.Cols("版面名称").Index)

                        Case "版面名称"

                            LRTable.Current("版面通称") = e.Table.Current("版面通称")
                            LRTable.Select(LRTable.Current.Index, LRTable.Cols("是否地区版").Index)

                        Case "广告类型", "计价版位"

                            LRTable.Current("广告类型") = e.Table.Current("广告类型")
                            LRTable.Current("计价版位") = e.Table.Current("计价版位")

                        Case "规格"

                            LRTable.Current("高") = e.Table.Current("高")
                            LRTable.Current("宽") = e.Table.Current("宽")
                            LRTable.Current("尺寸") = e.Table.Current("尺寸")
                            LRTable.Current("面积") = e.Table.Current("面积")
                            ' Re-raises the change event for 广告条数 so its change handling runs
                            ' again with the newly copied size fields.
                            LRTable.DataTable.DataCols("广告条数").RaiseDataColChanged(LRTable.Current.DataRow)

                            ' Specs containing 异型 send the cursor to 高. Others jump to 扣率.
                            If e.Table.Current.Item(Vars.Var("ColName")).Contains("异型") Then

                                LRTable.Select(LRTable.Current.Index, LRTable.Cols("高").Index)

                            Else

                                LRTable.Select(LRTable.Current.Index, LRTable.Cols("扣率").Index)

                            End If

                        Case "品牌"

                            LRTable.Current("一级行业") = e.Table.Current("一级行业")
                            LRTable.Current("二级行业") = e.Table.Current("二级行业")
                            LRTable.Current("三级行业") = e.Table.Current("三级行业")
                            LRTable.Current("广告主") = e.Table.Current("广告主")
                            LRTable.Select(LRTable.Current.Index, LRTable.Cols("商品名称").Index)

                    End Select

                    LRTable = Nothing
                    e.Cancel = True
                    Forms("候选值").Close()

                End If

            End If

        End If

    End Sub

End Module
