' Event handlers for several forms. A field-list editor builds its rows either from the columns of
' a chosen source table or from a delimited string held in Vars("YN2"). Search boxes pass their
' text to a shared Filter function and let Down or Enter move focus to the grid. A price-system
' tree offers to save pending edits in three tables, then reloads those grids from the selected
' node's path. Other handlers cover an Excel export, spec and edition dialogs filled from the row
' in Vars("r"), and a bulk discount-rate setter. Option Compare Text makes = comparisons between
' strings ignore case, but String.Contains still compares ordinally.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub AfterLoad_4f8f91fd(ByVal e As FormEventArgs)
Dim T As Foxtable.Table
Dim Cols(),rcols() As String
Dim Col As Foxtable.Col
Dim r As Foxtable.Row
Dim SkipCols As String
Dim i As Integer

  '将 "EmptyArea" 设置为白色背景
DataTables("视图_Table1").SysStyles("EmptyArea").BackColor = Color.White

If Vars("YN2")="新增" Then'当操作新增时才添加所有默认行，编辑时只读取原有数据行，不新增字段
    SkipCols="" '无视字段
    Select Case Vars("YN1")
        Case "【数据录入】视图管理"
            T = Tables("_录入")
            ' Each Case picks the grid whose columns become the field list, plus that grid's
            ' comma-separated names to leave out; the two Cases with no SkipCols assignment keep
            ' the empty string, so every column is listed.
            SkipCols="区域,媒体名称,日期,星期,备注,ID" '无视字段
        Case "【编辑审核】视图管理"
            T = Tables("编辑审核主窗口_Table1")
            SkipCols="备注,ID" '无视字段
        Case "【广告查询】视图管理"
            T = Tables("查询窗口_Table1")
            SkipCols="备注,ID" '无视字段
        Case "【版面查询】视图管理"
            T = Tables("查询窗口_Table2")
        Case "【客户查询】视图管理"
            T = Tables("查询窗口_Table4")
            SkipCols="备注,ID" '无视字段
        Case "【图表查询】视图管理"
            T = Tables("输出_Table1")
    End Select

    For Each Col In T.Cols
        ' A column is skipped when its whole name is one of the names listed in SkipCols.
        If Not ("," & SkipCols & ",").Contains("," & col.name & ",")Then
            Tables("视图_Table1").AddNew
            Tables("视图_Table1").Current("字段名称") = Col.Name
            Tables("视图_Table1").Current("显示名称") = Col.Name 
            If Col.Visible = True Then
                Tables("视图_Table1").Current("显示宽度") = Col.PrintWidth
            Else
                ' A hidden source column gets the fixed width 19 rather than its print width.
                Tables("视图_Table1").Current("显示宽度") = 19
            End If
            ' After AddNew the current row is the new one, so on an empty table the rows are
            ' numbered 1, 2, 3 and so on in column order.
            Tables("视图_Table1").Current("序号") = Tables("视图_Table1").Current.Index + 1
        End If
    Next
Else
    ' In edit mode the string is split on its separator character. Piece 0 is the view name, and
    ' each later piece holds one field as "序号|字段名称|显示名称|显示宽度|显示". For example, a name followed by
    ' "1|A|A|60|True" fills TextBox1 and adds one row.
    rcols = vars("YN2").Split("ㄉ")
    e.Form.Controls("TextBox1").Value = rcols(0)
    For i = 1 To rcols.Length-1
        Cols = rcols(i).Split("|")
        Tables("视图_Table1").AddNew
        r = Tables("视图_Table1").Current
        r("序号") = Cols(0)
        r("字段名称") = Cols(1)
        r("显示名称") = Cols(2)
        r("显示宽度") = Cols(3)
        r("显示") = Cols(4)
    Next
End If

' The argument is a list of column name and width pairs.
Tables("视图_Table1").SetColVisibleWidth("序号|38|字段名称|158|显示名称|158|显示宽度|60|显示|38")

' Order and field name stay read-only, so the user can only change the display name, width and
' visibility.
Tables("视图_Table1").Cols("序号").AllowEdit = False
Tables("视图_Table1").Cols("字段名称").AllowEdit = False
Tables("视图_Table1").Position = 0
    End Sub

    Public Sub TextChanged_5005745a(ByVal e As Foxtable.ControlEventArgs)
Functions.Execute("Filter",Tables("候选值2_Table1"),e.Form.Controls("TextBox1").Text)
    End Sub

    Public Sub KeyDown_5005745a(ByVal e As ControlKeyEventArgs)
' The grid is only given focus when the filter has left at least one row.
If (e.KeyCode= Keys.Down or e.KeyCode = Keys.Enter) and Tables("候选值2_Table1").Rows.Count >0 Then
    e.Form.Controls("Table1").Select
End If
    End Sub

    Public Sub TextChanged_510611d0(ByVal e As Foxtable.ControlEventArgs)
Functions.Execute("Filter", Tables("价格体系管理_Table1"), e.Form.Controls("TextBox1").Text)
    End Sub

    Public Sub KeyDown_510611d0(ByVal e As ControlKeyEventArgs)
If (e.KeyCode = Keys.Down or e.KeyCode = Keys.Enter) and Tables("价格体系管理_Table1").Rows.Count > 0 Then
    e.Form.Controls("Table1").Select
End If
    End Sub

    Public Sub Click_51454388(ByVal e As Foxtable.ControlEventArgs)
  '清除已勾选的行
 Tables("编辑审核主窗口_Table1").ClearCheckedRows()
    End Sub

    Public Sub NodeMouseClick_519f4e1c(ByVal e As Foxtable.TreeViewEventArgs)
       Dim dt As Foxtable.DataTable
       Dim where As String
       Dim s() As String
       Dim tc As Foxtable.WinForm.TabControl
       Dim tpCode, tpOther, tpIndustry As Foxtable.WinForm.TabPage
       
       '判断是否已修改数据
       dt = DataTables("价格体系管理_Table1")
       ' Each of the three grids is checked in turn, and its save prompt appears only if it has
       ' changes. Answering No skips that table's Save call before the grids are refilled below.
       if dt.HasChanges then'是否有修改
           If MessageBox.Show("系统发现【计价版位】数据已经被修改,是否保存? ", "信息提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
               dt.Save
           End If
       end if
       dt = DataTables("价格体系管理_Table2")
       if dt.HasChanges then'是否有修改
           If MessageBox.Show("系统发现【刊例价格】数据已经被修改,是否保存? ", "信息提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
               dt.Save
           End If
       end if
       dt = DataTables("价格体系管理_Table3")
       if dt.HasChanges then'是否有修改
           If MessageBox.Show("系统发现【行业折扣】数据已经被修改,是否保存? ", "信息提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
               dt.Save
           End If
       end if
      ' Nodes at levels 0 and 1 (region and media) select nothing to edit, so the editing panel is
      ' hidden.
      If e.Node.Level<2 Then
          e.Form.Controls("Label1").Text = "价格体系设置区"
          e.Form.Controls("Panel1").Visible = False
      Else
          e.Form.Controls("Label1").Text = "数据加载中...."
           ' Lets the window repaint the "loading" label before the slow fills below.
           System.Windows.Forms.Application.DoEvents
          ' The node path gives the filter values: s(0) is region, s(1) media, s(2) price system
          ' and, below level 2, s(3) ad type.
          s = e.Node.FullPath.Split("\")

          ' Single quotes are doubled so a name such as O'Brien becomes 'O''Brien' inside the SQL
          ' literal.
          where = "区域 = '" & s(0).Replace("'", "''") & "' And 媒体名称 = '" & s(1).Replace("'", "''") & "' And 价格体系 = '" & s(2).Replace("'", "''") &"'"
          tc = e.Form.Controls("TabControl1")
          tpCode = tc.TabPages(0)
          tpOther = tc.TabPages(1)
          tpIndustry = tc.TabPages(2)

          If e.Node.Level = 2 Then'行业折扣
              '更新标题
              e.Form.Controls("Label2").Text = "【" & s(0) & " - " & s(1) & " - " & s(2) & "】"
              With Tables("价格体系管理_Table3")
                       ' 加载行业列表
               dt = Functions.Execute("Data", "Select * from 采集_行业设置 where " & where)
                    ' When a price system has no industry rows yet, the whole industry list is
                    ' copied in for it with rate 0 and picture 0. This way the Fill that follows
                    ' always has rows to edit.
                    If dt.DataRows.Count = 0 Then
                        Functions.Execute("Command", "insert into 采集_行业设置(区域,媒体名称,价格体系,一级行业,二级行业,三级行业,扣率,图片) select '" & s(0).Replace("'", "''") & "' as 区域,'" & s(1).Replace("'", "''") & "' as 媒体名称,'" & s(2).Replace("'", "''") & "' as 价格体系,一级行业,二级行业,三级行业,0 as 扣率,0 as 图片 from 采集_行业列表")

             End if

                  .Fill("Select * from 采集_行业设置 where " & where, "监测数据库", False)
                  .SetColVisibleWidth("一级行业|140|二级行业|140|三级行业|140|扣率|100|图片|94")
               .AllowEdit=True

                  ' The industry names come from the copied list and are locked, so only 扣率 and 图片
                  ' can be edited.
                  .Cols("一级行业").AllowEdit = false
                  .Cols("二级行业").AllowEdit = false
                  .Cols("三级行业").AllowEdit = false
                  
                  .Focus()
              End With
              
              tpCode.Visible = False
              tpOther.Visible = False
              tpIndustry.Visible = true

          Else'计价版位或刊例报价
              ' Level 3 nodes add the ad type, so both the position grid and the price grid are
              ' limited to one ad type.
              where = where & " And 广告类型 = '"  & s(3).Replace("'", "''") & "'"

              '更新标题
              e.Form.Controls("Label2").Text = "【" & s(0) & " - " & s(1) & " - " & s(2) & " - " & s(3) & "】"
              '在这儿完成筛选
              '计价版位
             With Tables("价格体系管理_Table1") 
                .Fill("Select * from 采集_计价版位 where " & where, "监测数据库", False)
                .SetColVisibleWidth("计价版位|614")
                .Sort = "计价版位"
                
                .AllowEdit = True
                .AutoAddNew = True

                .Focus()
              End With
              '刊例价格
              With Tables("价格体系管理_Table2") 
                .Fill("Select * from 采集_刊例价格 where " & where, "监测数据库", False)
                .SetColVisibleWidth("计价版位|84|规格|80|尺寸|70|黑白|70|套红|70|彩色|70|豪华|70|适应周期|100")

                .Cols("计价版位").ComboList = "..."
                .Cols("规格").ComboList = "..."
                ' 适应周期 is edited as a checked list of weekdays, so one price row can apply to
                ' several days.
                .DataTable.DataCols("适应周期").ExtendType = Foxtable.ExtendTypeEnum.CheckedListBox
                .Cols("适应周期").ComboList = "星期一|星期二|星期三|星期四|星期五|星期六|星期日"

                .AllowEdit = True
                .AutoAddNew = True

                .Focus()
              End With

              ' Tabs 0 and 1 (positions and prices) replace tab 2, which only the level-2 industry
              ' view uses.
              tpCode.Visible = True
              tpOther.Visible = True
              tpIndustry.Visible = False
          End If

          e.Form.Controls("Panel1").Visible = True
      End If
    End Sub

    Public Sub AfterLoad_51fbb8c4(ByVal e As FormEventArgs)
Dim t As Foxtable.DataTable
 ' The dialog is filled from the row stored in Vars("r") before it opened.
 e.Form.Controls("TextBox1").Value =Vars("r")("规格")
 e.Form.Controls("NumericComboBox1").Value =Vars("r")("高")
 e.Form.Controls("NumericComboBox2").Value =Vars("r")("宽")
  t= CurrentTable.DataTable  '建立主表的引用
  ' Each text box is limited to the matching column's MaxLength in the current table, so input
  ' cannot be longer than the field allows.
  e.Form.Controls("TextBox1").MaxLength=t.DataCols("规格").MaxLength '设定控件的MaxLength，使实际文本长度与数据库中的字段相一直
    End Sub

    Public Sub Click_520b8ae8(ByVal e As Foxtable.ControlEventArgs)
Dim SheetName,CheckedCols As String 
SheetName= e.Form.Controls("TextBox1").Value
CheckedCols = e.Form.Controls("CheckedListBox1").Value
' Both the sheet name and at least one checked column are required.
If SheetName= "" or CheckedCols = "" Then
    MessageBox.Show("数据导出设置不完整! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    Exit Sub
End If
Dim ColList As String
' The outer loop runs over Items, so ColList keeps list order, not check order. For example, items A,B,C
' with "C,A" checked give "A,C".
For Each n As String in e.Form.Controls("CheckedListBox1").Items
    For Each c As String in CheckedCols.Split(",")
        ' Under Option Compare Text this match ignores case.
        If c=n Then ColList= ColList & "," & c
    Next
Next
' ColList starts as Nothing, so each item adds a leading comma; the trim removes it.
ColList = ColList.Trim(",")

Dim T As Foxtable.Table = CurrentTable
Dim Overwrite As Boolean =e.Form.Controls("RadioButton1").Checked

Dim sfd As New System.Windows.Forms.SaveFileDialog
sfd.Filter = "Excel文件|*.xls"
' No overwrite prompt is shown here. Whether an existing file is replaced depends on the
' RadioButton1 flag passed to ToExcel.
sfd.OverwritePrompt = False

If sfd.ShowDialog() = DialogResult.OK Then
Functions.Execute("ToExcel",  T, ColList, SheetName, sfd.FileName,Overwrite)
End If
    End Sub

    Public Sub AfterLoad_5263df8f(ByVal e As FormEventArgs)
  '将 "EmptyArea" 设置为白色背景
DataTables("数据合并_Table1").SysStyles("EmptyArea").BackColor = Color.White
    End Sub

    Public Sub BeforeClose_5263df8f(ByVal e As FormEventArgs)
 ' Clears column H in the first row of the _查询 table when this form closes, so that table needs at
 ' least one row.
 Tables("_查询").Rows(0)("H") = Nothing
    End Sub

    Public Sub CheckedChanged_527098b5(ByVal e As Foxtable.ControlEventArgs)
' ComboBox4 can only be used while this check box is checked.
e.Form.Controls("ComboBox4").Enabled = e.Sender.Checked
    End Sub

    Public Sub AfterLoad_52d8a464(ByVal e As FormEventArgs)
Dim s As String
'叠次 分类
s = "Select distinct 叠次名称 from 采集_叠次种类 where 1=1"
Functions.Execute("Query",s,"叠次名称")
' Each ComboList is taken from Vars("List") right after its own Query call, before the next query
' runs, so the two lists stay separate.
e.Form.Controls("ComboBox1").ComboList=Vars("List")

'报型设置 分类
s = "Select distinct 报型 from 采集_报型 where 区域='" & CStr(Vars("r")("区域") & "").Replace("'", "''") & "' and 媒体名称='" & CStr(Vars("r")("媒体名称") & "").Replace("'", "''") & "'"
Functions.Execute("Query",s,"报型")
e.Form.Controls("ComboBox2").ComboList=Vars("List")

e.Form.Controls("TextBox1").Value =Vars("r")("版面叠次")
e.Form.Controls("ComboBox1").Value =Vars("r")("叠次名称")
e.Form.Controls("ComboBox2").Value =Vars("r")("报型") 

Dim t As Foxtable.DataTable
t = CurrentTable.DataTable '建立主表的引用

e.Form.Controls("TextBox1").MaxLength = t.DataCols("版面叠次").MaxLength '设定控件的MaxLength，使实际文本长度与数据库中的字段相一直
e.Form.Controls("ComboBox1").MaxLength = t.DataCols("叠次名称").MaxLength
e.Form.Controls("ComboBox2").MaxLength = t.DataCols("报型").MaxLength
    End Sub


    Public Sub Click_52dbee22(ByVal e As Foxtable.ControlEventArgs)
e.Form.Close
    End Sub

    Public Sub Click_52ee0b0f(ByVal e As Foxtable.ControlEventArgs)
Dim r As Foxtable.Row
Dim lstRow As System.Collections.Generic.List(Of Foxtable.Row)
lstRow = Tables("价格体系管理_Table3").GetCheckedRows()
If lstRow.Count = 0 Then
    MessageBox.Show("请先勾选需要修改的行业! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
ElseIf e.Form.Controls("NumericComboBox1").Value  is nothing  Or e.Form.Controls("NumericComboBox1").Value > 1 Or e.Form.Controls("NumericComboBox1").Value < 0 Then
    MessageBox.Show("请输入有效的广告扣率, 其范围在 0 -- 1 之间! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
Else
Dim d As DialogResult
d = MessageBox.Show("确认将所有选择的行业广告扣率都设置为 " & e.Form.Controls("NumericComboBox1").Value & " 吗? " , "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
If d = DialogResult.OK Then     
' Only the checked rows get the new rate, and no Save call follows here.
For Each r In lstRow
r("扣率")=e.Form.Controls("NumericComboBox1").Value 
Next
End If
End If
' Focus goes back to the industry grid in every case, whether the action was warned about,
' cancelled or applied.
Tables("价格体系管理_Table3").Focus()
    End Sub

End Module
