' These are event handlers for Foxtable forms. They open an edit form for a chosen list entry,
' keep two chart-series list boxes in step with two checked combo boxes, and split a stored record
' string into two text boxes. They also fill a dependent combo box from a query and open query or
' permission forms. Handlers pass state through the global Vars collection: Vars("YN1") names the
' current list category, and Vars("YN2") carries either "新增" or a record string into the form
' opened next. Option Compare Text makes the =, <> and > string tests below case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode

    ''' <summary>
    ''' The category in Vars("YN1") picks which text file MailStr reads at the selected row index.
    ''' The result is stored in Vars("YN2") before the matching form opens, so that form can read it
    ''' while loading. An unmatched category does nothing.
    ''' </summary>
    Public Sub Click_08c5dc6c(e As ControlEventArgs)
        Dim RowIndex As Integer, s As String
        ' An empty Value means no row is selected, so no form opens.
        If e.Form.Controls("ListBox1").Value <> "" Then
            RowIndex = e.Form.Controls("ListBox1").SelectedIndex
            s = Vars("YN1")
            If s = "收件人员目录" Then
                Vars("YN2") = Functions.Execute("MailStr", RowIndex, "ToMailList.Txt")
                Forms("编辑收件人").Open()
            ElseIf s = "邮箱帐户管理" Then
                Vars("YN2") = Functions.Execute("MailStr", RowIndex, "MailList.Txt")
                Forms("编辑邮箱帐户").Open()
            ElseIf s = "网址目录" Then
                Vars("YN2") = Functions.Execute("MailStr", RowIndex, "WebList.Txt")
                Forms("编辑网址").Open()
            ElseIf s = "远程文件管理" Then
                Vars("YN2") = Functions.Execute("MailStr", RowIndex, "FtpList.Txt")
                Forms("编辑Ftp站点").Open()
            ElseIf s = "【数据录入】视图管理" Then
                Vars("YN2") = Functions.Execute("MailStr", RowIndex, "SjlrList.Txt")
                Forms("视图").Open()
            ElseIf s = "【编辑审核】视图管理" Then
                Vars("YN2") = Functions.Execute("MailStr", RowIndex, "BjxgList.Txt")
                Forms("视图").Open()
            ElseIf s = "【广告查询】视图管理" Then
                Vars("YN2") = Functions.Execute("MailStr", RowIndex, "GgcxList.Txt")
                Forms("视图").Open()
            ElseIf s = "【版面查询】视图管理" Then
                Vars("YN2") = Functions.Execute("MailStr", RowIndex, "BmcxList.Txt")
                Forms("视图").Open()
            ElseIf s = "【客户查询】视图管理" Then
                Vars("YN2") = Functions.Execute("MailStr", RowIndex, "KhcxList.Txt")
                Forms("视图").Open()
            ElseIf s = "【图表查询】视图管理" Then
                Vars("YN2") = Functions.Execute("MailStr", RowIndex, "TbcxList.Txt")
                Forms("视图").Open()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the chart-series lists. ListBox1 gets the columns checked in CheckedComboBox1 that
    ''' are not also checked in CheckedComboBox3, and ListBox2 gets the columns checked in both.
    ''' </summary>
    Public Sub Click_0a3c20eb(e As ControlEventArgs)
        Dim s As String, test() As String, test2() As String, Str2 As String
        Dim mylist As List(Of String), values As List(Of String), listallValue As String
        Dim collens As CheckedComboBox, i As Integer, x As String, y As String
        collens = e.Form.Controls("CheckedComboBox3")
        s = e.Form.Controls("ComboBox2").Value
        ' Chart types whose names contain these words (3D, pie, cylinder, cone, pyramid) cannot
        ' use the second selection, so it is disabled and cleared.
        If s.Contains("三维") Or s.Contains("饼图") Or s.Contains("圆柱") Or s.Contains("圆锥") Or s.Contains("棱锥") Then
            collens.Enabled = False
            collens.Value = ""
        Else
            collens.Enabled = True
        End If
        s = e.Form.Controls("CheckedComboBox1").Value
        If s > "" Then
            test = s.Split(",")
            ' The second selection is offered only when two or more columns are checked; a single
            ' column clears it.
            If test.Length > 1 Then
                collens.ComboList = s.Replace(",", "|")
            Else
                collens.Value = ""
            End If
        Else
            e.Form.Controls("ListBox1").ComboList = ""
            collens.Value = ""
        End If
        Str2 = collens.Value
        If Str2 > "" Then
            e.Form.Controls("CheckBox9").Enabled = True
            test = s.Split(",")
            mylist = New List(Of String)
            mylist.AddRange(test)
            test2 = Str2.Split(",")
            values = New List(Of String)
            values.AddRange(test2)
            ' Looping backwards keeps the remaining indexes valid while values shrinks. For s =
            ' "A,B,C" and Str2 = "B,D", D is dropped from values and B is removed from mylist, so
            ' ListBox1 gets "A|C" and ListBox2 gets "B".
            For i = values.Count - 1 To 0 Step -1
                x = values(i)
                If mylist.Contains(x) Then
                    mylist.Remove(x)
                Else
                    values.Remove(x)
                End If
            Next
            If mylist.Count > 0 Then
                For Each y In mylist
                    listallValue = listallValue + "|" + y
                Next
                ' Each item was added with a leading "|", so trimming removes the extra separator
                ' at the start.
                listallValue = listallValue.Trim("|")
            End If
            e.Form.Controls("ListBox1").ComboList = listallValue
            listallValue = ""
            If values.Count > 0 Then
                For Each y In values
                    listallValue = listallValue + "|" + y
                Next
                listallValue = listallValue.Trim("|")
            End If
            e.Form.Controls("ListBox2").ComboList = listallValue
        Else
            ' With no second selection, every checked column goes to ListBox1 and CheckBox9 is
            ' disabled.
            If s > "" Then e.Form.Controls("ListBox1").ComboList = s.Replace(",", "|")
            e.Form.Controls("ListBox2").ComboList = ""
            e.Form.Controls("CheckBox9").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' "新增" starts a blank entry. Any other Vars("YN2") must contain "ㄉ", and is split at the first
    ''' one: "abcㄉdef" gives "abc" and "def".
    ''' </summary>
    Public Sub AfterLoad_0a7a7ebf(e As FormEventArgs)
        Dim i As Integer
        If Vars("YN2") = "新增" Then
            e.Form.Controls("TextBox1").Value = ""
            e.Form.Controls("TextBox2").Value = ""
        Else
            i = Vars("YN2").IndexOf("ㄉ")
            e.Form.Controls("TextBox1").Value = Vars("YN2").Substring(0, i)
            e.Form.Controls("TextBox2").Value = Vars("YN2").Substring(i + 1)
        End If
    End Sub

    Public Sub Enter_0aaa4798(e As ControlEventArgs)
        Dim s As String
        ' Apostrophes are doubled so the first-level value stays inside the SQL literal, and & ""
        ' turns a null Value into an empty string.
        s = "Select distinct 二级行业 from 采集_行业列表 where 一级行业='" & CStr(e.Form.Controls("ComboBox1").Value & "").Replace("'", "''") & "'"
        Functions.Execute("Query", s, "二级行业")
        ' The list and default come from Vars("List") and Vars("Value") after the Query call. The
        ' default is applied only when the box is still empty.
        e.Sender.ComboList = Vars("List")
        If e.Sender.Value = "" Then e.Sender.Value = Vars("Value")
    End Sub

    ''' <summary>
    ''' Adds a row, passes the table and TextBox1 text to KeyToDb, and publishes the new current row
    ''' in Vars("r") for the form opened next.
    ''' </summary>
    Public Sub Click_0c3a8e69(e As ControlEventArgs)
        Tables("候选值_Table1").AddNew()
        Functions.Execute("KeyToDb", Tables("候选值_Table1"), e.Form.Controls("TextBox1").Text)
        Vars("r") = Tables("候选值_Table1").Current
        ' String.Contains on the joined list is a substring test, so any ColName found anywhere in
        ' it, even part of a name, opens 单值.
        If "区域,报型,来源地,叠次种类,版块种类,发布形式".Contains(Vars("ColName")) Then
            Forms("单值").Open
        Else
            Forms(Vars("ColName")).Open()
        End If
        e.Form.Controls("Table1").Select()
    End Sub

    Public Sub Click_0c4e8075(e As ControlEventArgs)
        ' Writes the mode into the first _查询 row before opening 查询条件, so that table needs at least
        ' one row.
        Tables("_查询").Rows(0)("H") = "编辑审核"
        Forms("查询条件").Open()
    End Sub

    Public Sub CheckedChanged_0c845ea3(e As ControlEventArgs)
        ' The chart is redrawn only when the output table has rows.
        If Tables("输出_Table1").Rows.Count > 0 Then Functions.Execute("ToChart")
    End Sub

    Public Sub Click_0d036ae2(e As ControlEventArgs)
        Tables("_查询")(0, "J") = "行业权限"
        Forms("权限列表").Open()
    End Sub

    Public Sub Click_0d2c3233(e As ControlEventArgs)
        Dim a As Object
        ' Setting "新增" makes the load handler above clear its fields. All six view-management
        ' categories share the 视图 form.
        Vars("YN2") = "新增"
        a = Vars("YN1")
        If a = "收件人员目录" Then
            Forms("编辑收件人").Open()
        ElseIf a = "邮箱帐户管理" Then
            Forms("编辑邮箱帐户").Open()
        ElseIf a = "网址目录" Then
            Forms("编辑网址").Open()
        ElseIf a = "远程文件管理" Then
            Forms("编辑Ftp站点").Open()
        ElseIf a = "【数据录入】视图管理" OrElse a = "【编辑审核】视图管理" OrElse a = "【广告查询】视图管理" _
            OrElse a = "【版面查询】视图管理" OrElse a = "【客户查询】视图管理" OrElse a = "【图表查询】视图管理" Then
            Forms("视图").Open()
        End If
    End Sub

End Module
