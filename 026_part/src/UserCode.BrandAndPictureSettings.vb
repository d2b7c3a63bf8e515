' Event handlers for several Foxtable forms: they fill controls when a form loads, build or filter
' data on tree-node clicks, save pending edits on close, and redraw a chart when a radio-style
' option changes. The handlers share state through the global Vars collection. "YN2" carries
' either a new-record flag or a packed record, "ColName" titles a window, "YN1" keeps the last
' tree-derived filter, "r" supplies a row to copy into controls, and "List" supplies a combo list.
' Each handler reads what the caller put there before the form opens, so those values must be set
' first.
Option Compare Text
Imports Foxtable
Imports System.IO
Imports System.Security.AccessControl
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Public Module UserCode

    Public Sub AfterLoad_d88a8d27(ByVal e As Foxtable.FormEventArgs)
        Dim b() As String
        ' "新增" means a new record: the fields are cleared and TextBox5 gets a default of 5000.
        If Vars("YN2") = "新增" Then
            e.Form.Controls("TextBox1").Value = ""
            e.Form.Controls("TextBox2").Value = ""
            e.Form.Controls("TextBox3").Value = ""
            e.Form.Controls("TextBox4").Value = ""
            e.Form.Controls("TextBox5").Value = 5000
        Else
            ' Otherwise YN2 holds five fields joined by "ㄉ", e.g. "AㄉBㄉCㄉDㄉ100" fills TextBox1–4
            ' with A–D and TextBox5 with 100. Fewer than five parts raises an index error.
            b = Vars("YN2").Split("ㄉ")
            e.Form.Controls("TextBox1").Value = b(0)
            e.Form.Controls("TextBox2").Value = b(1)
            e.Form.Controls("TextBox3").Value = b(2)
            e.Form.Controls("TextBox4").Value = b(3)
            e.Form.Controls("TextBox5").Value = b(4)
        End If
    End Sub

    Public Sub AfterLoad_d8b9d10d(ByVal e As Foxtable.FormEventArgs)
        Dim dt As Foxtable.DataTable
        ' Painting the grid's empty area white keeps unused space from showing the default colour.
        DataTables("选择维护窗口_Table1").SysStyles("EmptyArea").BackColor = System.Drawing.Color.White
        e.Form.Text = "【" & Vars("ColName") & "】维护窗口"
        e.Form.Controls("Panel1").Visible = False
        ' Only pairs where both region and media name are non-empty and non-null are read, so the
        ' tree has no blank nodes.
        dt = Functions.Execute("Data", "select distinct 区域,媒体名称 from 采集_媒体列表 where 区域<>'' and 区域 is not null and 媒体名称<>'' and 媒体名称 is not null")
        ' The path "区域|媒体名称" gives two levels: region nodes with media-name children.
        e.Form.Controls("TreeView1").BuildTree(dt, "区域|媒体名称", "", "区域,媒体名称")
    End Sub

    Public Sub BeforeClose_d8b9d10d(ByVal e As Foxtable.FormEventArgs)
        Dim dt As Foxtable.DataTable
        dt = DataTables("选择维护窗口_Table1")
        ' Saving only when there are changes avoids a needless round trip when nothing was edited.
        If dt.HasChanges Then
            dt.Save()
        End If
    End Sub

    Public Sub Click_d8d4e454(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Foxtable.Row
        r = Tables("品牌管理_Table1").Current
        ' The detail form opens only when the brand grid has a current row.
        If Not r Is Nothing Then
            Forms("查看明细").Open()
        End If
    End Sub

    Public Sub NodeMouseClick_d8ea95fc(ByVal e As Foxtable.TreeViewEventArgs)
        Dim t As Foxtable.Table
        Dim name As String
        ' The checked radio button's caption is used directly as the column name in the filter.
        If e.Form.Controls("RadioButton1").Checked Then
            name = e.Form.Controls("RadioButton1").Text
        Else
            name = e.Form.Controls("RadioButton2").Text
        End If
        t = Tables("查询窗口_Table4")
        t.Cols("备注").Visible = False
        t.Cols("ID").Visible = False
        ' The configured base condition (default "1=1") is ANDed with the node match, and single
        ' quotes are doubled. For example, with column 品牌 and node O'K this gives "1=1 and
        ' 品牌='O''K'".
        t.DataTable.LoadFilter = ProjectConfig.GetConfigValue("khtj", "1=1") & " and " & name & "='" & Replace(e.Node.Name, "'", "''") & "'"
        t.DataTable.Load(True)
        Functions.Execute("Format", t)
        t.Focus()
    End Sub

    Public Sub NodeMouseDoubleClick_d8ea95fc(ByVal e As Foxtable.TreeViewEventArgs)
        Dim name As String
        Dim dt As Foxtable.DataTable
        If e.Form.Controls("RadioButton1").Checked Then
            name = e.Form.Controls("RadioButton1").Text
        Else
            name = e.Form.Controls("RadioButton2").Text
        End If
        ' The condition is kept in Vars("YN1") after this handler returns, and it is also reused
        ' for the existence check below.
        Vars("YN1") = name & "='" & Replace(e.Node.Name, "'", "''") & "'"
        ' "top 1" is enough because the result is only tested for having any row.
        dt = Functions.Execute("Data", "Select top 1 * from YS_客户资料 where " & Vars("YN1"))
        If dt.DataRows.Count = 0 Then
            MessageBox.Show("没有找到该客户资料! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            Forms("客户资料").Open()
        End If
    End Sub

    Public Sub AfterLoad_d916bf0a(ByVal e As Foxtable.FormEventArgs)
        Dim df As String = "Select distinct 一级行业 from 采集_行业列表 where 1=1"
        Functions.Execute("Query", df, "一级行业")
        ' ComboList is read from Vars("List") right after the Query call, so the two lines must
        ' stay in this order.
        e.Form.Controls("ComboBox1").ComboList = Vars("List")
        ' Vars("r") must hold a row with every field named below, or these lookups fail.
        e.Form.Controls("TextBox1").Value = Vars("r")("品牌")
        e.Form.Controls("ComboBox1").Value = Vars("r")("一级行业")
        e.Form.Controls("ComboBox2").Value = Vars("r")("二级行业")
        e.Form.Controls("ComboBox3").Value = Vars("r")("三级行业")
        e.Form.Controls("ComboBox4").Value = Vars("r")("广告主")
        e.Form.Controls("TextBox3").Value = Vars("r")("客户全称")
        e.Form.Controls("TextBox4").Value = Vars("r")("详细地址")
        e.Form.Controls("TextBox5").Value = Vars("r")("邮政编码")
        e.Form.Controls("TextBox6").Value = Vars("r")("联系人")
        e.Form.Controls("TextBox7").Value = Vars("r")("职务")
        e.Form.Controls("TextBox8").Value = Vars("r")("联系电话")
        e.Form.Controls("TextBox9").Value = Vars("r")("传真电话")
        e.Form.Controls("TextBox10").Value = Vars("r")("网站地址")
        e.Form.Controls("TextBox11").Value = Vars("r")("电子邮件")

        Dim tb As Table = CurrentTable
        Dim dt As Foxtable.DataTable = tb.DataTable
        ' Each input's MaxLength is copied from the matching column of the current table, so typed
        ' values fit the column width.
        e.Form.Controls("TextBox1").MaxLength = dt.DataCols("品牌").MaxLength
        e.Form.Controls("ComboBox1").MaxLength = dt.DataCols("一级行业").MaxLength
        e.Form.Controls("ComboBox2").MaxLength = dt.DataCols("二级行业").MaxLength
        e.Form.Controls("ComboBox3").MaxLength = dt.DataCols("三级行业").MaxLength
        e.Form.Controls("ComboBox4").MaxLength = dt.DataCols("广告主").MaxLength
        e.Form.Controls("TextBox3").MaxLength = dt.DataCols("客户全称").MaxLength
        e.Form.Controls("TextBox4").MaxLength = dt.DataCols("详细地址").MaxLength
        e.Form.Controls("TextBox5").MaxLength = dt.DataCols("邮政编码").MaxLength
        e.Form.Controls("TextBox6").MaxLength = dt.DataCols("联系人").MaxLength
        e.Form.Controls("TextBox7").MaxLength = dt.DataCols("职务").MaxLength
        e.Form.Controls("TextBox8").MaxLength = dt.DataCols("联系电话").MaxLength
        e.Form.Controls("TextBox9").MaxLength = dt.DataCols("传真电话").MaxLength
        e.Form.Controls("TextBox10").MaxLength = dt.DataCols("网站地址").MaxLength
        e.Form.Controls("TextBox11").MaxLength = dt.DataCols("电子邮件").MaxLength
    End Sub

    Public Sub AfterLoad_d95101ca(ByVal e As Foxtable.FormEventArgs)
        Dim path As String = ProjectPath & "Net\DefaultJpg.Ini"
        Dim result As String
        Dim ar() As String
        Dim b As Boolean
        If FileSys.FileExists(path) Then
            Try
                ' If decryption throws, the result becomes "False", which is treated the same as
                ' stored content of "False": the controls are left untouched.
                result = EncryptFunction.DecryptText(FileSys.ReadAllText(path), "<ENCRYPTION_KEY>", "<ENCRYPTION_SALT>")
            Catch ex As Exception
                result = "False"
            End Try

            If result <> "False" Then
                ar = result.Split("ㄉ")
                ' The first part converts implicitly to Boolean. When it is True, three values
                ' follow; otherwise only one value is read.
                b = ar(0)
                e.Form.Controls("CheckBox1").Checked = b
                If b = True Then
                    e.Form.Controls("TextBox1").Value = ar(1)
                    e.Form.Controls("TextBox2").Value = ar(2)
                    e.Form.Controls("TextBox3").Value = ar(3)
                Else
                    e.Form.Controls("TextBox1").Value = ar(1)
                End If
            End If
        End If
        ' Button5 is clicked whether or not the settings file existed or decrypted.
        e.Form.Controls("Button5").PerformClick()
    End Sub

    Public Sub CheckedChanged_d968cc79(ByVal e As Foxtable.ControlEventArgs)
        ' The chart is rebuilt only when the output table has rows, so an empty result does not
        ' trigger ToChart.
        If Tables("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If
    End Sub

End Module
