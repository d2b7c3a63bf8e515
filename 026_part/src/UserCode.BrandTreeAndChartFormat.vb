' Event handlers for Foxtable forms. They restore saved query criteria into a filter form, set
' data-label positions on two chart series, refill grids from SQL, build a numeric condition list,
' keep tree-node checks consistent and load brand and customer rows for a clicked tree path. State
' passes between handlers and forms through Vars entries (List, s1, s2, YN1, YN2) and through the
' first row of the "_查询" table, whose G1, N and K columns hold saved criteria, a target value for
' the appearance form and a select-all toggle. Option Compare Text makes the module's "=" string
' comparisons case-insensitive.
Option Compare Text

Imports System.Math
Imports System.Data.SqlClient
Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode

    Public Sub AfterLoad_d26dc807(ByVal e As Foxtable.FormEventArgs)
        ' Each combo's list is read from Vars "List" right after its Query call, so every Query
        ' call must stay directly before the assignment that uses its result.
        Functions.Execute("Query", "Select distinct 区域 from 采集_媒体列表 where " & Vars.Var("Mtqx"), "区域")
        e.Form.Controls("ComboBox1").ComboList = Vars.Var("List")

        Functions.Execute("Query", "Select distinct 广告类型 from 采集_广告类型 where 1=1", "广告类型")
        e.Form.Controls("CheckedComboBox1").ComboList = Vars.Var("List")

        Dim Temp() As String
        Dim Temp2() As String
        Dim Cnt As Integer
        ' G1 is restored only when it splits into exactly two parts on "§" and its first part into
        ' ten fields on "ㄉ". Field 0 is the region, field 1 the quoted ad types, fields 2-5 the
        ' dates and fields 6-9 the radio states; any other shape leaves the controls unchanged.
        Temp = Tables("_查询")(0, "G1", False).Split("§")
        If Temp.Length = 2 Then
            Temp2 = Temp(0).Split("ㄉ")
            If Temp2.Length = 10 Then
                e.Form.Controls("ComboBox1").Value = Temp2(0)
                ' Turns a quoted SQL list into the checked-combo format, e.g. "'报纸','电视'" becomes
                ' "'报纸,电视'" after Replace and "报纸,电视" after Trim.
                e.Form.Controls("CheckedComboBox1").Value = Temp2(1).Replace("','", ",").Trim("'"c)
                For Cnt = 2 To 5
                    ' Cnt 2..5 maps to DateTimePicker1..4, and in the next loop Cnt 6..9 maps to
                    ' RadioButton1..4, with the stored text converted to Boolean.
                    e.Form.Controls("DateTimePicker" & Cnt - 1).Value = Temp2(Cnt)
                Next
                For Cnt = 6 To 9
                    e.Form.Controls("RadioButton" & Cnt - 5).Checked = Temp2(Cnt)
                Next
            End If
        End If
    End Sub

    Public Sub Click_d2b29b3a(ByVal e As Foxtable.ControlEventArgs)
        ' Writes "图例" into column N of the shared query row before the 图表外观 form opens, so the
        ' value is already there when it loads.
        Tables("_查询")(0, "N", False) = "图例"
        Forms("图表外观").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub


    Public Sub Click_d3cb0bee(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TextBox1").Value = Nothing
    End Sub

    ''' <summary>
    ''' Maps the chosen position text to a compass code applied to both series s1 and s2. The codes
    ''' run clockwise from the top (上边 0, 右上角 1, 右边 2 … 左上角 7), 默认 maps to 10, and unmatched text
    ''' changes nothing.
    ''' </summary>
    Public Sub ValueChanged_d4e3973a(ByVal e As Foxtable.ControlEventArgs)
        Dim tVal
        tVal = e.Sender.Value

        If tVal = "上边" Then
            Vars.Var("s1").DataLabelCompass = 0
            Vars.Var("s2").DataLabelCompass = 0
        ElseIf tVal = "下边" Then
            Vars.Var("s1").DataLabelCompass = 4
            Vars.Var("s2").DataLabelCompass = 4
        ElseIf tVal = "左边" Then
            Vars.Var("s1").DataLabelCompass = 6
            Vars.Var("s2").DataLabelCompass = 6
        ElseIf tVal = "右边" Then
            Vars.Var("s1").DataLabelCompass = 2
            Vars.Var("s2").DataLabelCompass = 2
        ElseIf tVal = "左上角" Then
            Vars.Var("s1").DataLabelCompass = 7
            Vars.Var("s2").DataLabelCompass = 7
        ElseIf tVal = "左下角" Then
            Vars.Var("s1").DataLabelCompass = 5
            Vars.Var("s2").DataLabelCompass = 5
        ElseIf tVal = "右上角" Then
            Vars.Var("s1").DataLabelCompass = 1
            Vars.Var("s2").DataLabelCompass = 1
        ElseIf tVal = "右下角" Then
            Vars.Var("s1").DataLabelCompass = 3
            Vars.Var("s2").DataLabelCompass = 3
        ElseIf tVal = "默认" Then
            Vars.Var("s1").DataLabelCompass = 10
            Vars.Var("s2").DataLabelCompass = 10
        End If
    End Sub

    ''' <summary>
    ''' Returns "" for Nothing or DBNull and doubles single quotes so values can sit inside SQL
    ''' literals, e.g. O'Brien becomes O''Brien.
    ''' </summary>
    Private Function EscapeSqlText(ByVal Value As Object) As String
        Dim Text As String = ""
        If Value IsNot Nothing AndAlso Not IsDBNull(Value) Then Text = CStr(Value)
        Return Text.Replace("'", "''")
    End Function

    Public Sub CheckedChanged_d543e95f(ByVal e As Foxtable.ControlEventArgs)
        Dim tSql As String
        Dim CurRow As Row

        ' The "1=2" fallback makes the query return no rows when the dbcx setting is absent.
        tSql = ProjectConfig.GetConfigValue("dbcx", "1=2")

        If Not e.Sender.Checked Then
            tSql = "select * from ys_叠版数据 where " & tSql
            Tables("查询窗口_Table3").Fill(tSql, "监测数据库", True)
        Else
            ' When checked, Table3 is limited to rows matching the current Table2 row on six
            ' columns. With no current row Table3 keeps its old data, but Format still runs below.
            CurRow = Tables("查询窗口_Table2").Current
            If CurRow IsNot Nothing Then
                tSql = "select * from ys_叠版数据 where 区域='" & EscapeSqlText(CurRow("区域")) & "' and 媒体名称='" & EscapeSqlText(CurRow("媒体名称")) & "' and 日期='" & EscapeSqlText(CurRow("日期")) & "' and 版面叠次='" & EscapeSqlText(CurRow("版面叠次")) & "' and 叠次名称='" & EscapeSqlText(CurRow("叠次名称")) & "' and 报型='" & EscapeSqlText(CurRow("报型")) & "'"
                Tables("查询窗口_Table3").Fill(tSql, "监测数据库", True)
            End If
        End If
        Functions.Execute("Format", Tables("查询窗口_Table3"))
    End Sub

    Public Sub Click_d5bae97a(ByVal e As Foxtable.ControlEventArgs)
        Vars.Var("YN1") = "人员"
        ' YN2 is a "|"-separated list of four "column,value" pairs taken from the form's inputs.
        Vars.Var("YN2") = "来源地," & e.Form.Controls("ComboBox1").Value & "|" & "一级部门," & e.Form.Controls("TextBox1").Value & "|" & "二级部门," & e.Form.Controls("TextBox2").Value & "|" & "三级部门," & e.Form.Controls("TextBox3").Value
        Forms("候选值2").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    Public Sub Click_d5c205b8(ByVal e As Foxtable.ControlEventArgs)
        Dim Str As String
        Dim Str1 As String
        Dim Leng As Integer
        Dim Cnt As Integer

        Str = e.Form.Controls("TextBox1").Value
        If Str = "" Then
            MessageBox.Show("条件范围不能为空! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Rules checked here: the first character must be >, < or =. The second may be a digit,
        ' "." or "-", or form <>, <= or >= with the first. Every later character must be a digit,
        ' "." or "-".
        Leng = Str.Length
        For Cnt = 0 To Leng - 1
            Str1 = Str.Substring(Cnt, 1)
            If Cnt = 0 Then
                If Not Str1 = ">" And Not Str1 = "<" And Not Str1 = "=" Then
                    MessageBox.Show("条件范围设置不正确! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
            ElseIf Cnt = 1 Then
                If Not Char.IsNumber(Str1) And Not Str1 = "." And Not Str1 = "-" Then
                    ' For example "<>" passes, but "==", ">>" and "><" are rejected.
                    If Str.Substring(0, 1) = "=" Or (Str1 <> ">" And Str1 <> "=") Or Str1 = Str.Substring(0, 1) Then
                        MessageBox.Show("条件范围设置不正确! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                End If
            Else
                If Char.IsNumber(Str1) = False And Not Str1 = "." And Not Str1 = "-" Then
                    MessageBox.Show("条件范围设置不正确! 比较条件符后面只能为数字! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
            End If
        Next

        Dim Str2, Str3 As String
        Str2 = e.Form.Controls("TextBox2").Value
        ' Appends "[field][condition]0" with a ";" separator. With TextBox2 empty, ComboBox1 "金额"
        ' and condition ">=100", the result is "[金额][>=100]0" because Trim removes the leading
        ' ";".
        Str3 = Str2 & ";" & "[" & e.Form.Controls("ComboBox1").Value & "][" & Str & "]0"
        e.Form.Controls("TextBox2").Value = Str3.Trim(";")
    End Sub

    Public Sub Click_d652b5b8(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub Click_d7c67d90(ByVal e As Foxtable.ControlEventArgs)
        ' Hands the built condition list back to the open 图表数据系列 form before closing this one.
        Forms("图表数据系列").Controls("TextBox2").Value = e.Form.Controls("TextBox2").Value
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Checking a node also checks its parent. Unchecking a node clears only its direct children.
    ''' </summary>
    Public Sub AfterCheckNode_d832e939(ByVal e As Foxtable.TreeViewEventArgs)
        If e.Node.Checked = True Then
            If e.Node.Level > 0 Then
                If Not e.Node.ParentNode.Checked Then e.Node.ParentNode.Checked = True
            End If
        Else
            Dim FNode As Foxtable.WinForm.TreeNode
            For Each FNode In e.Node.Nodes
                FNode.Checked = False
            Next
        End If
    End Sub
    Public Sub NodeMouseClick_d832e939(ByVal e As Foxtable.TreeViewEventArgs)
        Dim FStr, KStr As String, KNo As Integer
        Dim m As String = e.Node.FullPath
        ' Each level of the clicked path maps by position to a column name. Industry mode has
        ' three levels and department mode four. E.g. "华东\部门A" gives " and 来源地='华东' and
        ' 一级部门='部门A'".
        Dim tt() As String = m.Split("\"c)

        Dim MyKstr() As String
        If e.Form.Controls("Label1").Text = "按行业管理" Then
            MyKstr = New String() {"一级行业", "二级行业", "三级行业"}
        Else
            MyKstr = New String() {"来源地", "一级部门", "二级部门", "三级部门"}
        End If
        KNo = 0
        For Each x As String In tt
            KStr = KStr & " and " & MyKstr(KNo) & "='" & x.Replace("'", "''") & "'"
            KNo = KNo + 1
        Next

        FStr = "distinct A.品牌,A.一级行业,A.二级行业,A.三级行业,A.广告主,B.来源地,B.一级部门,B.二级部门,B.三级部门,客户全称,详细地址,邮政编码,联系人,职务,联系电话,传真电话,网站地址,电子邮件"
        If e.Form.Controls("Label1").Text = "按行业管理" Then
            ' Industry mode applies the path filter to the non-agency customer rows themselves.
            KStr = "select " & FStr & " from (select * from ys_客户资料 where 客户类型='非代理'" & KStr & ") A left join (select * from YS_品牌部门) B on A.品牌=B.品牌 and A.一级行业=B.一级行业 and A.二级行业=B.二级行业"
        Else
            ' Remove(0, 5) strips the leading " and " so the filter can follow "where". Department
            ' mode filters YS_品牌部门 instead, and "B.品牌 is not null" keeps only brands that have a
            ' matching department row.
            KStr = "select " & FStr & " from (select * from ys_客户资料 where 客户类型='非代理') A left join (select * from YS_品牌部门 where " & KStr.Remove(0, 5) & ") B on A.品牌=B.品牌 and A.一级行业=B.一级行业 and A.二级行业=B.二级行业 where B.品牌 is not null"
        End If
        Tables("品牌管理_Table1").Fill(KStr, "监测数据库", True)
        ' Shows the clicked path with "\" replaced by " - ".
        e.Form.Controls("Label2").Text = "【" & e.Node.FullPath.Replace("\", " - ") & "】"
        e.Form.Controls("SplitContainer3").Visible = True
    End Sub

    Public Sub CheckedChanged_d83516ab(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TextBox4").Enabled = e.Sender.Checked
    End Sub

    Public Sub Click_d85dd185(ByVal e As Foxtable.ControlEventArgs)
        Dim T As Table = Tables("品牌管理_Table1")

        ' K works as a toggle. "T" checks every row, sets K to "F" and shows Reject.ico. Any other
        ' value clears the checks and resets K to "T" with Accept.ico.
        If Tables("_查询")(0, "K", False) = "T" Then
            For i As Integer = 0 To T.Rows.Count - 1
                T.Rows(i).Checked = True
            Next
            e.Sender.Image = Foxtable.GlobalProperties.GetImage("Reject.ico")
            Tables("_查询")(0, "K", False) = "F"
        Else
            T.ClearCheckedRows()
            e.Sender.Image = Foxtable.GlobalProperties.GetImage("Accept.ico")
            Tables("_查询")(0, "K", False) = "T"
        End If
    End Sub

End Module
