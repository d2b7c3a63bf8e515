' Event handlers for several Foxtable forms, wired by the platform to loads, clicks, text changes
' and check changes. Forms share state through Vars: the row "r" edited by a pick form and its
' cancel buttons, "s1"/"s2" whose offsets move together, and the "YN2" string that tells an edit
' form whether it is adding or editing. Heavier work goes to named functions: TreeValue and
' Menu_MH build query filters, ToChart redraws the output chart, and report code loaded from a
' text file is compiled and run. Option Compare Text makes every string comparison here
' case-insensitive.
Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub AfterLoad_77cd2dd4(ByVal e As Foxtable.FormEventArgs)

        ' Both pickers start at today, so an untouched form covers a one-day range.
        e.Form.Controls("DateTimePicker1").Value = Date.Today
        e.Form.Controls("DateTimePicker2").Value = Date.Today
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_782aaa03(ByVal e As Foxtable.ControlEventArgs)

        ' RejectChanges discards every pending edit on the shared row in Vars "r", including the
        ' department values the pick handler copies into it, so cancelling leaves that row as it
        ' was when last accepted.
        Vars.Var("r").DataRow.RejectChanges()
        e.Form.Close()
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_78c0ba55(ByVal e As Foxtable.ControlEventArgs)

        ' GetCheckedRows returns the ticked rows. The prompt appears only when at least one is
        ' ticked, and one confirmation covers the whole batch.
        Dim dt As Table = Tables("价格体系管理_Table1")
        Dim rs As List(Of Row) = dt.GetCheckedRows
        If rs.Count > 0 AndAlso MessageBox.Show("确定要删除所有选定的记录吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            Dim r As Row
            For Each r In rs
                r.Delete()
            Next
            ' Focus goes back to the grid so the user stays in the list after the rows disappear.
            dt.Focus()
        End If
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_78cd3255(ByVal e As Foxtable.ControlEventArgs)

        ' Same cancel path as the handler above: pending changes on Vars "r" are undone before the
        ' form closes.
        Vars.Var("r").DataRow.RejectChanges()
        e.Form.Close()
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7907f95b(ByVal e As Foxtable.ControlEventArgs)

        ' Current is Nothing when no row is selected. AndAlso skips the prompt in that case, so
        ' nothing is asked or deleted.
        Dim r As Row = Tables("_录入").Current
        If Not r Is Nothing AndAlso MessageBox.Show("确定要删除当前记录吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            r.Delete()
        End If
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7932a6ab(ByVal e As Foxtable.ControlEventArgs)

        ' TreeValue turns the tree's selection into a string. An empty result means nothing usable
        ' is selected, and the result pane is hidden instead.
        Dim TV As WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim s As String = Functions.Execute("TreeValue", TV)
        If s <> "" Then
            ' A columns come from the customer table and B columns from the brand-department
            ' table. Distinct removes duplicates the join can produce when one brand matches
            ' several department rows.
            Dim sc As String = "distinct A.品牌,A.一级行业,A.二级行业,A.三级行业,A.广告主,B.来源地,B.一级部门,B.二级部门,B.三级部门,客户全称,详细地址,邮政编码,联系人,职务,联系电话,传真电话,网站地址,电子邮件"
            Dim sql As String
            ' Label1's caption picks the mode. Industry mode filters the customer side A.
            ' Department mode filters side B and then keeps only customers that found a match.
            If e.Form.Controls("Label1").Text = "按行业管理" Then
                ' The Menu_MH result is placed straight after "and" inside a WHERE clause, so it
                ' has to form a valid condition over the listed industry columns.
                s = Functions.Execute("Menu_MH", s, "一级行业,二级行业,三级行业")
                sql = "select " & sc & " from (select * from ys_客户资料 where 客户类型='非代理' and " & s & ") A left join (select * from YS_品牌部门) B on A.品牌=B.品牌 and A.一级行业=B.一级行业 and A.二级行业=B.二级行业"
            Else
                s = Functions.Execute("Menu_MH", s, "来源地,一级部门,二级部门,三级部门")
                ' "B.品牌 is not null" drops customers with no row in the filtered B, so this left
                ' join returns only matched customers.
                sql = "select " & sc & " from (select * from ys_客户资料 where 客户类型='非代理') A left join (select * from YS_品牌部门 where " & s & ") B on A.品牌=B.品牌 and A.一级行业=B.一级行业 and A.二级行业=B.二级行业 where B.品牌 is not null"
            End If

            ' The message is padded to 30 characters, and DoEvents lets the status bar repaint
            ' before Fill blocks the UI.
            RibbonMenu.StatusBar.Message2 = "正在加载数据, 请稍候...".PadLeft(30)
            Application.DoEvents()
            ' The query runs against the "监测数据库" data source and replaces the grid's contents.
            Tables("品牌管理_Table1").Fill(sql, "监测数据库", True)
            e.Form.Controls("Label2").Text = "【所有选中的项目列表】"
            e.Form.Controls("SplitContainer3").Visible = True
            ' The status bar is reset only after the fill and the pane changes have finished.
            RibbonMenu.StatusBar.Reset()
        Else
            e.Form.Controls("SplitContainer3").Visible = False
        End If
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub TextChanged_79eca0cb(ByVal e As Foxtable.ControlEventArgs)

        ' Only a number above zero is applied. s1 and s2 always get the same offset, so
        ' they stay in step.
        If IsNumeric(e.Sender.Text) AndAlso e.Sender.Text > 0 Then
            ' IsNumeric runs first, and AndAlso stops before the "> 0" comparison, so non-numeric
            ' text never reaches the numeric conversion.
            Vars.Var("s1").Offset = e.Sender.Text
            Vars.Var("s2").Offset = e.Sender.Text
        End If
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub CheckedChanged_7a988677(ByVal e As Foxtable.ControlEventArgs)

        ' The chart is redrawn only when the output table has rows, so ToChart never runs on an
        ' empty table.
        If Tables("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7ad5ac77(ByVal e As Foxtable.ControlEventArgs)

        ' The four department columns are copied into the shared row in Vars "r". These are
        ' ordinary pending edits on that row, so a later RejectChanges on it discards them.
        Dim r As Row = Tables("部门关联_Table1").Current
        If Not r Is Nothing Then
            Dim str() As String = {"来源地", "一级部门", "二级部门", "三级部门"}
            Dim ColName As String
            For Each ColName In str
                Vars.Var("r")(ColName) = r(ColName)
            Next
            e.Form.Close()
        Else
            ' With no selected row the form stays open and only a warning is shown.
            MessageBox.Show("请先选择有效的数据记录! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7ad5bf05(ByVal e As Foxtable.ControlEventArgs)

        ' Clicking here runs exactly what Button1 does, so the two share one code path.
        e.Form.Controls("Button1").PerformClick()
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub CheckedChanged_7c58588e(ByVal e As Foxtable.ControlEventArgs)

        ' TextBox2 can be edited only while this box is ticked.
        e.Form.Controls("TextBox2").Enabled = e.Sender.Checked
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7c5ad114(ByVal e As Foxtable.ControlEventArgs)

        ' Host, account and password are read as typed at click time and passed to OpenManager
        ' without any check.
        Dim FC As New FTPClient
        FC.Host = e.Form.Controls("TextBox1").Value
        FC.Account = e.Form.Controls("TextBox2").Value
        FC.Password = e.Form.Controls("TextBox3").Value
        FC.OpenManager()
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub TextChanged_7c6272ec(ByVal e As Foxtable.ControlEventArgs)

        ' The dependent fields are cleared first, so stale choices are gone even when the method
        ' returns early below.
        e.Form.Controls("CheckedComboBox2").Value = ""
        e.Form.Controls("TextBox1").Value = ""
        e.Form.Controls("TextBox2").Value = ""

        Dim s As String = e.Form.Controls("ComboBox1").Value
        Dim s2 As String = e.Sender.Value
        ' When either value is empty, the method stops here, after the clearing.
        If s = "" Or s2 = "" Then Return
        ' For "A,B,C", m has three parts, so the list becomes "A|B|C" and GroupBox3 is enabled.
        ' For "A" alone, the list is emptied and GroupBox3 is disabled.
        Dim m() As String = s2.Split(",")
        If m.Length > 1 Then
            e.Form.Controls("CheckedComboBox2").ComboList = s2.Replace(",", "|")
            e.Form.Controls("GroupBox3").Enabled = True
        Else
            e.Form.Controls("CheckedComboBox2").ComboList = ""
            e.Form.Controls("GroupBox3").Enabled = False
        End If
        ' After the choices change, an existing chart is redrawn to match them.
        If Tables("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7ceb62f7(ByVal e As Foxtable.ControlEventArgs)

        ' The current row is deleted without asking for confirmation. Nothing happens when no row
        ' is selected.
        Dim r As Row = Tables("Web用户管理_Table1").Current
        If Not r Is Nothing Then
            r.Delete()
        End If
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Enter_7da71fdf(ByVal e As Foxtable.ControlEventArgs)

        Dim dt1 As Date = e.Form.Controls("DateTimePicker1").Value
        Dim dt2 As Date = e.Form.Controls("DateTimePicker2").Value
        ' Each picker value is written as eight digits, year then month then day, and the two are
        ' joined by a hyphen, giving the form start-end.
        e.Sender.Value = Format(dt1, "yyyyMMdd") & "-" & Format(dt2, "yyyyMMdd")
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7dab4558(ByVal e As Foxtable.ControlEventArgs)

        ' The values are read as strings so that empty ones can be tested. They are converted back
        ' to Date just below.
        Dim StartDate As String = e.Form.Controls("DateTimePicker1").Value
        Dim EndDate As String = e.Form.Controls("DateTimePicker2").Value
        Dim TitleText As String = e.Form.Controls("TextBox1").Value
        Dim RangeText As String = e.Form.Controls("TextBox2").Value
        If StartDate = "" Or EndDate = "" Or TitleText = "" Or RangeText = "" Then
            MessageBox.Show("设置不完整, 系统无法进行输出! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Dim dt As Date = StartDate
        ' Output stops when the start and end dates fall in different calendar years.
        If dt.Year <> CDate(EndDate).Year Then
            MessageBox.Show("数据起止日期必须在同一年度! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        RibbonMenu.StatusBar.Message1 = "系统正在编译代码...".PadLeft(30)
        Application.DoEvents()
        ' ReportCode.txt in the project folder is split on "§". Index 3 is read, so the file needs
        ' at least four parts.
        Dim FilePath As String = ProjectPath & "ReportCode.txt"
        Dim str() As String = FileSys.ReadAllText(FilePath, Text.Encoding.Default).Split("§")
        Try
            ' Both functions are added before the single Complie call so they compile together,
            ' and Zdy runs only after compiling succeeds.
            Functions.Add("Yjbb", str(3))
            Functions.Add("Zdy", str(0))
            Functions.Complie()
            Functions.Execute("Zdy")
        Finally
            ' Removing both names afterwards, even when the code fails, frees them, so the next
            ' click can add them again from the file as it is then.
            Functions.Remove("Yjbb")
            Functions.Remove("Zdy")
            RibbonMenu.StatusBar.Reset()
        End Try

    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7db0b068(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Controls("TreeView1").CollapseAll()
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub AfterLoad_7dd53956(ByVal e As Foxtable.FormEventArgs)

        Dim i As Integer
        ' YN2 equal to "新增" means a new entry, so both boxes start empty.
        If Vars.Var("YN2") = "新增" Then
            e.Form.Controls("TextBox1").Value = ""
            e.Form.Controls("TextBox2").Value = ""
        Else
            ' Otherwise YN2 holds two values joined by "ㄉ" and is split at the first one:
            ' "abcㄉxyz" gives "abc" and "xyz". The value must contain the separator for this
            ' Substring to work.
            i = Vars.Var("YN2").IndexOf("ㄉ")
            e.Form.Controls("TextBox1").Value = Vars.Var("YN2").Substring(0, i)
            e.Form.Controls("TextBox2").Value = Vars.Var("YN2").Substring(i + 1)
        End If
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7eac511d(ByVal e As Foxtable.ControlEventArgs)

        Dim r As Row = Tables("Web用户管理_Table1").Current
        If Not r Is Nothing Then
            ' Current is read again after Clone, and the "(克隆)" suffix goes onto whichever row is
            ' current then.
            r.Clone()
            r = Tables("Web用户管理_Table1").Current
            r("username") = r("username") & "(克隆)"
        End If
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7ecdbfc6(ByVal e As Foxtable.ControlEventArgs)

        With Tables("数据合并_Table1")
            Dim i As Integer
            ' Each row is ticked by index, from 0 to Count - 1. An empty table loops zero times.
            For i = 0 To .Rows.Count - 1
                .Rows(i).Checked = True
            Next
        End With
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7eeaf084(ByVal e As Foxtable.ControlEventArgs)

        Dim F As New FontDialog
        ' The dialog opens with TextBox4's font. On OK the three boxes get the same font and stay
        ' matched; Cancel changes nothing.
        F.Font = e.Form.Controls("TextBox4").Font
        If F.ShowDialog = DialogResult.OK Then
            e.Form.Controls("TextBox4").Font = F.Font
            e.Form.Controls("TextBox5").Font = F.Font
            e.Form.Controls("TextBox6").Font = F.Font
        End If
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7f297af4(ByVal e As Foxtable.ControlEventArgs)

        ' An empty Filter shows every row again.
        Tables("编辑审核主窗口_Table1").Filter = ""
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub Click_7f4e4495(ByVal e As Foxtable.ControlEventArgs)

        Forms("占版调整").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    ' 警告!!! 不要修改或删除下面的代码行 ！******************
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.VisualBasic.CompilerServices.UsageRule", "CA1801:ReviewUnusedParameters", MessageId:="e")> Public Sub CheckedChanged_7fa64ca6(ByVal e As Foxtable.ControlEventArgs)

        ' Changing this box re-runs Button7's click handler, so its result stays in step with the
        ' setting.
        e.Form.Controls("Button7").PerformClick()
    End Sub


End Module
