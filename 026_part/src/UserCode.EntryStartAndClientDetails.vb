' Event handlers for a Foxtable application. The first checks the entry settings and looks up the
' media record and the price system for the chosen date. It then loads the entry tables and adds a
' blank row, sharing the region filter, media code, surcharge and price system through Vars. The
' others fill a client-details form from the current brand row, open a batch-adjust form for
' checked rows, rebuild a media list from comma-separated regions, and rewrite fixed lines of a
' page-setup text file.
Option Compare Text
Imports System.Data.OleDb
Imports Foxtable


Partial Public Module UserCode

    Public Sub Click_c1555b9f(ByVal e As Foxtable.ControlEventArgs)
        ' All three settings are required; an empty one stops the handler before any query runs.
        If e.Form.Controls("TextBox1").Value = "" or e.Form.Controls("ComboBox1").Value = "" or e.Form.Controls("ComboBox2").Value = "" Then
            MessageBox.Show("设置不完整,系统无法进入数据录入维护状态! ",  "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Work continues only when the "Date" function returns "Yes" for the picked date;
        ' otherwise the handler ends with no message.
        If Functions.Execute("Date",e.Form.Controls("DateTimePicker1").Value)="Yes" Then
            Dim d as Date
            d=e.Form.Controls("DateTimePicker1").Value
            Vars.Var("Media")=e.Form.Controls("ComboBox2").Value
            e.Form.Controls("Label3").Text="【"&d &"("&e.Form.Controls("TextBox1").Value &"), "&Vars.Var("Dq")& "-"&Vars.Var("Media")&"】"
            ' Single quotes are doubled so that a name such as O'Hare becomes 'O''Hare' inside the
            ' literal, and & "" turns a Nothing value into an empty string. This filter is reused
            ' by every query and load filter below.
            Vars.Var("Filter")="区域='"& (Vars.Var("Dq") & "").Replace("'", "''") &"' and 媒体名称='"& (Vars.Var("Media") & "").Replace("'", "''") &"'"
            Dim Str as String ="Select top 1 * from 采集_媒体列表 where " & Vars.Var("Filter")
            Dim dt As DataTable = Functions.Execute("Data", Str)
            If dt.DataRows.Count=0 Then
                MessageBox.Show("在系统设置中没有找到指定区域的对应媒体名称! ",  "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return            
            Else
                ' Media code and surcharge are kept in Vars for later entry logic.
                Vars.Var("Mdc")=dt.DataRows(0)("媒体代码")
                Vars.Var("Jgxs")=dt.DataRows(0)("异型加收")
                ' Picks the price system whose 起 to 止 range contains d, inclusive at both ends,
                ' with the date concatenated as text.
                Str ="Select top 1 * from 采集_价格体系 where " & Vars.Var("Filter") & " and 起<='"& d &"' and 止>='"& d &"'"
                dt = Functions.Execute("Data", Str)
                If dt.DataRows.Count=0 Then
                    MessageBox.Show("系统没有找到指定日期所对应的广告价格体系! ",  "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return            
                Else
                    Vars.Var("Price")=dt.DataRows(0)("价格体系")
                    Str="Select distinct 广告类型 from 采集_广告类型 where " & Vars.Var("Filter")
                    ' Vars("List") is read afterwards as the ComboList of the 广告类型 column.
                    Functions.Execute("Query",Str,"广告类型")
                    e.Form.Controls("SplitContainer2").Visible =True
                    RibbonMenu.StatusBar.Message2 = "正在加载数据, 请稍候...".PadLeft(30)
                    ' Lets the status bar message paint before the loads below block the UI.
                    Application.DoEvents()        
                    DataTables("主窗口_Table2").LoadFilter ="日期='"& d & "' and "& Vars.Var("Filter")
                    DataTables("主窗口_Table2").Load(True)

                    with Tables("_录入")
                        .OpenView("录入")
                        .Cols("广告类型").ComboList=Vars.Var("List")    
                        ' The three permission clauses in Mtqx, Hyqx and Bmqx are joined with
                        ' "and", so each must hold a complete condition or the filter becomes
                        ' invalid.
                        .DataTable.LoadFilter ="日期='"& d & "' and "& Vars.Var("Filter") & " and "& Vars.Var("Mtqx") &" and "& Vars.Var("Hyqx") &" and "& Vars.Var("Bmqx")
                        .DataTable.Load(True)
                        ' Clears the view filter so the row added next is visible, then places the
                        ' cursor on its 版面叠次 cell.
                        .Filter =""
                        .AddNew
                        .Select(.Current.Index,.Cols("版面叠次").Index)
                        .Focus()
                    End With
                    RibbonMenu.StatusBar.Reset()
                    ' The first navigation page is disabled only after every lookup succeeds; each
                    ' early return leaves it enabled.
                    e.Form.Controls("NavBar1").NavPages(0).Enabled = False
                End If
                
            End If
        End If
    End Sub

    Public Sub AfterLoad_c3143e11(ByVal e As Foxtable.FormEventArgs)
        e.Form.Text = "图系【"& Vars.Var("s1").Text & "】设置窗口"
    End Sub

    Public Sub AfterLoad_c3d5d408(ByVal e As Foxtable.FormEventArgs)
        ' Needs a current row in 品牌管理_Table1; every field below is read from it.
        Dim dr as Row =Tables("品牌管理_Table1").Current
        e.Form.Controls("TextBox1").Value  = dr("客户全称")
        e.Form.Controls("TextBox2").Value  = dr("详细地址")
        e.Form.Controls("TextBox3").Value  = dr("邮政编码")
        e.Form.Controls("TextBox4").Value  = dr("联系人")
        e.Form.Controls("TextBox5").Value  = dr("职务")
        e.Form.Controls("TextBox6").Value  = dr("联系电话")
        e.Form.Controls("TextBox7").Value  = dr("传真电话")
        e.Form.Controls("TextBox8").Value  = dr("网站地址")
        e.Form.Controls("TextBox9").Value  = dr("电子邮件")

        Dim dt As DataTable=DataTables("品牌管理_Table1")
        ' Copying each column's MaxLength keeps typed text within what the column accepts.
        e.Form.Controls("TextBox1").MaxLength  = dt.DataCols("客户全称").MaxLength
        e.Form.Controls("TextBox2").MaxLength  = dt.DataCols("详细地址").MaxLength
        e.Form.Controls("TextBox3").MaxLength  = dt.DataCols("邮政编码").MaxLength
        e.Form.Controls("TextBox4").MaxLength  = dt.DataCols("联系人").MaxLength
        e.Form.Controls("TextBox5").MaxLength  = dt.DataCols("职务").MaxLength
        e.Form.Controls("TextBox6").MaxLength  = dt.DataCols("联系电话").MaxLength
        e.Form.Controls("TextBox7").MaxLength  = dt.DataCols("传真电话").MaxLength
        e.Form.Controls("TextBox8").MaxLength  = dt.DataCols("网站地址").MaxLength
        e.Form.Controls("TextBox9").MaxLength  = dt.DataCols("电子邮件").MaxLength

        ' str starts as Nothing, which VB concatenation treats as an empty string.
        dim str as String 
        Dim NsCols() As String = {"品牌","一级行业","二级行业","三级行业","广告主"}
        For Each col As String In NsCols   
            ' An empty value matches either '' or NULL, for example " and (品牌='' or 品牌 is null)";
            ' otherwise an exact quoted match is appended.
            If  dr(col)="" Then
                str = str + " and ("& col & "='' or "& col & " is null)"
            Else
                str = str + " and "&col & "='" & (dr(col) & "").Replace("'", "''") & "'"
            End If    
        Next
        ' str begins with " and", so it appends straight after the fixed 非代理 condition; the query
        ' runs on the 监测数据库 connection.
        Tables("修改资料_Table1").Fill("select top 1 * from ys_客户资料 where 客户类型='非代理'"& str , "监测数据库", False)   
    End Sub

    Public Sub Click_c3fda4cf(ByVal e As Foxtable.ControlEventArgs)
        Dim drs As List(Of Row) = Tables("品牌管理_Table1").GetCheckedRows()
        If drs.Count >0 Then    
            If MessageBox.Show("确定要对选中的所有记录进行批量调整吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.OK Then 
                ' Vars("YN1") carries the adjustment mode into the 批量调整 form.
                Vars("YN1")="调整部门"
                Forms("批量调整").Open(Integer.MaxValue,Integer.MaxValue)
            End If
        Else
            MessageBox.Show("请先勾选需要调整的数据记录! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If           
    End Sub

    Public Sub TextChanged_c4145c1a(ByVal e As Foxtable.ControlEventArgs)
        Dim sn As String
        Dim Strs() As String
        Dim str As String
        ' For input "A,B" the loop builds " or 区域='A' or 区域='B'". Remove(0,4) then drops the
        ' leading " or ". An empty value still yields one element and so the condition 区域=''.
        Strs = e.Sender.Value.Split(",")
        For Each str In Strs
            sn=sn & " or 区域='" & str.Replace("'", "''") &"'"
        Next
        sn=sn.Remove(0,4)
        ' Media names are further limited by the Mtqx permission clause.
        Functions.Execute("Query","Select Distinct 媒体名称 from 采集_媒体列表 where ("& sn & ") and " & Vars.Var("Mtqx"),"媒体名称")
        e.Form.Controls("CheckedComboBox6").ComboList = Vars.Var("List")

    End Sub

    Public Sub Click_c4e182f4(ByVal e As Foxtable.ControlEventArgs)
        Dim FileName as String=ProjectPath & "Net\PageSetup.Txt"
        Dim str as String = FileSys.ReadAllText(FileName)
        ' The text is treated as split on the carriage return alone. Every replacement therefore
        ' starts with vbLf, and the join uses vbCr, restoring the CR LF pairs.
        Dim Strs() As String = str.Split(ControlChars.CrLf)
        ' Elements 8 to 18 are fixed positions, so the file needs at least 19 lines or these
        ' assignments go out of range.
        Strs(8)=vbLf & "主标题=" &  e.Form.Controls("TextBox1").Value 
        ' Font is saved as name, size and style separated by commas.
        Strs(9)=vbLf & "主标题字体=" & e.Form.Controls("TextBox1").Font.Name & "," & e.Form.Controls("TextBox1").Font.Size & ","& e.Form.Controls("TextBox1").Font.Style 
        Strs(10)=vbLf & "副标题左=" & e.Form.Controls("TextBox2").Value 
        Strs(11)=vbLf & "副标题中=" & e.Form.Controls("TextBox3").Value 
        Strs(12)=vbLf & "副标题右=" & e.Form.Controls("TextBox4").Value 
        Strs(13)=vbLf & "副标题字体=" & e.Form.Controls("TextBox2").Font.Name & "," & e.Form.Controls("TextBox2").Font.Size & ","& e.Form.Controls("TextBox2").Font.Style 
        Strs(14)= vbLf &  "主标题后间距="& CDbl(e.Form.Controls("NumericComboBox1").Value)
        Strs(15)=vbLf &  "副标题后间距="& CDbl(e.Form.Controls("NumericComboBox2").Value)
        Strs(16)=vbLf &  "打印标题="& e.Form.Controls("CheckBox1").Checked     
        Strs(17)=vbLf &  "仅首页打印标题="& e.Form.Controls("CheckBox2").Checked     
        Strs(18)=vbLf &  "仅首页打印列标题="& e.Form.Controls("CheckBox3").Checked     
        ' False overwrites the file instead of appending.
        FileSys.WriteAllText(FileName,String.Join(vbCr,Strs), False)    
        e.Form.Close()     
    End Sub

End Module
