Option Compare Text
Imports System
Imports System.Windows.Forms
Imports System.Math
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode


    ''' <summary>
    ''' 广告造册-客单分析查询用
    ''' </summary>
    ''' <param name="Args(0)">报告数据行,变量RptRow</param>
    ''' <remarks></remarks>

    Function AKHFX_GL(ByVal ParamArray Args() As Object)
        ' Fills the partner table of the clicked 客户明细 row (1→2, 3→4, 5→6, 7→8). It does so only
        ' when that section's label shows its customer type, and returns Nothing for a missing
        ' row.
        Dim row As Row
        row = Args(0)
        If row Is Nothing Then Return Nothing

        Dim G2() As String
        Dim 高额数据, 区域, 媒体, 行业 As String
        Dim str As String
        ' The first row's G2 is split on §. Part 1 names the customer column and is placed into
        ' the SQL unquoted, while parts 2 and 3 are ready-made extra conditions.
        G2 = Tables("_查询")(0,"G2",false).Split("§")
        高额数据=G2(1)

        区域=Tables("输出_Table1").Current("区域")
        媒体=Tables("输出_Table1").Current("媒体名称")
        行业 = row("行业类别")

        区域 = Replace(区域, "'", "''")
        媒体 = Replace(媒体, "'", "''")
        行业 = Replace(行业, "'", "''")
        ' 客户 is read with & "" so that a null value becomes text before the quotes are doubled.
        Dim 客户 As String = Replace(row("客户") & "", "'", "''")

        If row.Table.Name="客户明细_Table1" Then
            If Forms("客户明细").Controls("Label1").Text.Contains("稳定客户") Then
                str ="区域='" & 区域 & "' and 一级行业='" & 行业 & "' and " & 高额数据 & "='" & 客户 & "' and " & G2(3)

                Forms("客户明细").Controls("Label2").Text="【" & row("客户") & "】上期投放量: "
                ' This is a single total row for the current media only, with its name put in as a
                ' literal 投放媒体 value. Amounts are shown in units of 10,000 to two places.
                str="select '" & 媒体 & "' as 投放媒体,sum(广告条数) as 广告条数,sum(面积) as 面积,Round(Sum(刊例费用)/10000,2) as 刊例额,Round(sum(推算费用)/10000,2) as 推算额 from YS_广告数据 where 媒体名称='" & 媒体 & "' and " & str
                With Tables("客户明细_Table2")
                    .Fill(str,"监测数据库",True) 
                    Functions.Execute("Format",Tables("客户明细_Table2"))
                    ' The text lists column|width pairs, in order.
                    .SetColVisibleWidth("投放媒体|128|广告条数|60|面积|70|刊例额|70|推算额|70")
                End With
            End If
        End If

        If row.Table.Name="客户明细_Table3" Then
            If Forms("客户明细").Controls("Label3").Text.Contains("缺少客户") Then
                str ="区域='" & 区域 & "' and 一级行业='" & 行业 & "' and " & 高额数据 & "='" & 客户 & "' and " & G2(2)

                Forms("客户明细").Controls("Label4").Text="【" & row("客户") & "】在外媒的投放量: "
                ' This gives one row per media, highest 推算额 first.
                str="select 媒体名称 as 投放媒体,sum(广告条数) as 广告条数,sum(面积) as 面积,Round(Sum(刊例费用)/10000,2) as 刊例额,Round(sum(推算费用)/10000,2) as 推算额 from YS_广告数据 where " & str & " group by 媒体名称 order by 推算额 desc"
                With Tables("客户明细_Table4")
                    .Fill(str,"监测数据库",True) 
                    Functions.Execute("Format",Tables("客户明细_Table4"))
                    .SetColVisibleWidth("投放媒体|111|广告条数|60|面积|70|刊例额|70|推算额|70")
                End With
            End If
        End If

        If row.Table.Name="客户明细_Table5" Then
            If Forms("客户明细").Controls("Label5").Text.Contains("重叠客户") Then
                str ="区域='" & 区域 & "' and 一级行业='" & 行业 & "' and " & 高额数据 & "='" & 客户 & "' and " & G2(2)

                Forms("客户明细").Controls("Label6").Text="【" & row("客户") & "】在其它媒体的投放量: "
                ' This is the same as above, but the current media is excluded.
                str="select 媒体名称 as 投放媒体,sum(广告条数) as 广告条数,sum(面积) as 面积,Round(Sum(刊例费用)/10000,2) as 刊例额,Round(sum(推算费用)/10000,2) as 推算额 from YS_广告数据 where 媒体名称<>'" & 媒体 & "' and " & str & " group by 媒体名称 order by 推算额 desc"
                With Tables("客户明细_Table6")
                    .Fill(str,"监测数据库",True) 
                    Functions.Execute("Format",Tables("客户明细_Table6"))
                    .SetColVisibleWidth("投放媒体|111|广告条数|60|面积|70|刊例额|70|推算额|70")
                End With
            End If
        End If


        If row.Table.Name="客户明细_Table7" Then
            If Forms("客户明细").Controls("Label7").Text.Contains("转投客户") Then
                str ="区域='" & 区域 & "' and 一级行业='" & 行业 & "' and " & 高额数据 & "='" & 客户 & "' and " & G2(3)

                Forms("客户明细").Controls("Label8").Text="【" & row("客户") & "】上期投放量: "
                str="select '" & 媒体 & "' As 投放媒体,sum(广告条数) As 广告条数,sum(面积) As 面积,Round(Sum(刊例费用)/10000,2) As 刊例额,Round(sum(推算费用)/10000,2) As 推算额 from YS_广告数据 where 媒体名称='" & 媒体 & "' and " & str
                With Tables("客户明细_Table8")
                    .Fill(str,"监测数据库",True) 
                    Functions.Execute("Format",Tables("客户明细_Table8"))
                    .SetColVisibleWidth("投放媒体|128|广告条数|60|面积|70|刊例额|70|推算额|70")
                End With
            End If
        End If

    End Function


    ''' <summary>
    ''' 参数1,通讯录名称
    ''' 参数2,增加或者修改的通讯录内容
    ''' 参数3,第三方页面节点名称
    ''' </summary>
    ''' <param name="Args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AMAILEDIT(ByVal ParamArray Args() As Object)
        ' The Net\Args(0) file holds vbCr-separated records, encrypted as a whole. It is first
        ' rewritten decrypted, or created empty, so that add mode can append plain text before
        ' everything is encrypted again.
        Dim list As String = ""
        If FileSys.FileExists(ProjectPath & "Net\" & Args(0)) Then
            list = FileSys.ReadAllText(ProjectPath & "Net\" & Args(0))
            list = EncryptFunction.DecryptText(list, "YOUR_KEY_1", "YOUR_KEY_2")
        End If
        FileSys.WriteAllText(ProjectPath & "Net\" & Args(0), list, False)

        Dim str As String
        Dim strq, addlist As String
        str = Args(1)

        If Forms("交流管理窗口").Opened Then
            ' With the exchange window open, the mode comes from variable YN2, otherwise from the
            ' tjly setting. "新增" means add, and any other value is the old record to replace.
            strq = Vars.Var("YN2")
        Else
            strq = ProjectConfig.GetConfigValue("tjly", "")
        End If

        If strq = "新增" Then
            ' Each added record is preceded by vbCr, so the stored text starts with vbCr, and the
            ' first split element is empty.
            FileSys.WriteAllText(ProjectPath & "Net\" & Args(0), vbCr & str, True)
            addlist = FileSys.ReadAllText(ProjectPath & "Net\" & Args(0))
        Else
            ' Padding with vbCr matches only a whole line equal to strq. For example, "\ra\rb\r"
            ' with strq "b" becomes "\ra\r<new>". If no line matches, the text is unchanged, and
            ' TrimEnd drops the added trailing vbCr.
            addlist = (list & vbCr).Replace(vbCr & strq & vbCr, vbCr & str & vbCr).TrimEnd(vbCr)
        End If
        addlist = EncryptFunction.EncryptText(addlist, "YOUR_KEY_1", "YOUR_KEY_2")
        FileSys.WriteAllText(ProjectPath & "Net\" & Args(0), addlist, False)

        Dim mynode As WinForm.TreeNode
        If Forms("交流管理窗口").Opened Then
            Forms("交流管理窗口").Controls("ListBox1").Combolist = Functions.Execute("MailList", Args(0))
        Else
            ' Outside the window, the tree reflects the change. A new child key is the parent name
            ' plus the child count plus 1, for example "N1" with two children gives "N13".
            ' Otherwise the selected node is renamed.
            mynode = Forms("输出").Controls("TreeView1").SelectedNode
            If strq = "新增" Then
                mynode = mynode.Nodes.Add(mynode.Name & (mynode.Nodes.Count + 1), Args(2), "DataType.ico")
                Forms("输出").Controls("TreeView1").SelectedNode = mynode
            Else
                mynode.Text = Args(2)
            End If
        End If
    End Function

    ''' <summary>
    ''' 获取通讯录名单,参数1为通讯录名称
    ''' </summary>
    ''' <param name="Args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AMAILLIST(ByVal ParamArray Args() As Object)
        ' Returns the names of the Args(0) book: the text before the first ㄉ of each line, each
        ' preceded by vbCr. It returns "" when the file is missing.
        Dim list As String = ""
        Dim lista() As String
        If FileSys.FileExists(ProjectPath & "Net\" & Args(0)) Then
            list = FileSys.ReadAllText(ProjectPath & "Net\" & Args(0))
            list = EncryptFunction.DecryptText(list, "YOUR_KEY_1", "YOUR_KEY_2")
            lista = list.Split(vbCr)
            For i As Integer = 0 To lista.Length -1
                ' Lines without ㄉ, or that start with it, have no name and are skipped.
                If lista(i).IndexOf("ㄉ") > 0 Then
                    list=lista(i).Substring(0, lista(i).IndexOf("ㄉ"))
                    ' Names are collected by appending to the temporary linshi.txt, which is
                    ' deleted after being read.
                    FileSys.WriteAllText(ProjectPath & "Net\" & "linshi.txt", vbCr & list, True)
                End If
            Next
            If FileSys.FileExists(ProjectPath & "Net\" & "linshi.txt") Then
                list = FileSys.ReadAllText(ProjectPath & "Net\" & "linshi.txt")
                FileSys.DeleteFile(ProjectPath & "Net\" & "linshi.txt", Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            Else
                ' When no line yields a name, the book file itself is deleted, and "" is returned.
                FileSys.DeleteFile(ProjectPath & "Net\" & Args(0), Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                list = ""
            End If
        End If
        Return list
    End Function

    ''' <summary>
    ''' 获取邮件内容第ListBox1.SelectedItem行内容,参数1为ListBox1.SelectedItem,参数2为txt文件名称
    ''' </summary>
    ''' <param name="Args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AMAILSTR(ByVal ParamArray Args() As Object)
        Dim list As String = FileSys.ReadAllText(ProjectPath & "Net\" & Args(1))
        list = EncryptFunction.DecryptText(list, "YOUR_KEY_1", "YOUR_KEY_2")
        Dim lista() As String = list.Split(vbCr)
        ' Adding 1 skips the empty element that comes before the leading vbCr of added records.
        Dim z As Integer = Args(0) + 1
        Return lista(z)
    End Function

    ''' <summary>
    ''' 菜单-查询选项卡
    ''' </summary>
    ''' <param name="Args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AMENU_CX(ByVal ParamArray Args() As Object)
        ' Sort, filter, aggregate, subtotal and merge are disabled first, and they come back, with
        ' Menu_QX run, only while either window's TabControl1 is visible. The Mode group itself
        ' stays enabled.
        RibbonTabs("Cxtj")("SortAndFilter").Enabled = False
        RibbonTabs("Cxtj")("Aggregate").Enabled = False

        RibbonTabs("Cxtj")("Mode").Enabled = True
        RibbonTabs("Cxtj")("Mode")("SubtotalMode").Enabled = False
        RibbonTabs("Cxtj")("Mode")("MergeMode").Enabled = False


        If Forms("查询窗口").Controls("TabControl1").Visible Or Forms("输出").Controls("TabControl1").Visible Then
            RibbonTabs("Cxtj")("SortAndFilter").Enabled = True
            RibbonTabs("Cxtj")("Aggregate").Enabled = True

            RibbonTabs("Cxtj")("Mode")("SubtotalMode").Enabled = True
            RibbonTabs("Cxtj")("Mode")("MergeMode").Enabled = True

            Functions.Execute("Menu_QX")
        End If
    End Function


    ''' <summary>
    ''' 菜单-列头
    ''' </summary>
    ''' <param name="Args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AMENU_MH(ByVal ParamArray Args() As Object)

        ' Builds a WHERE condition. Args(0) rows are split on "|" and their values on ";", which
        ' line up by position with the column names in the comma list of Args(1). Values within a
        ' row are joined with and, and rows with or.
        Dim Dlist As String()=Args(1).Split(",")
        Dim str As String
        Dim strtj As String
        Dim listj() As String
        Dim listj1() As String
        
        If Args(0) <> "" Then
            listj = Args(0).Split("|")
            For n As Integer=0 To listj.Length-1
                strtj = ""
                listj1 = listj(n).Split(";")
                For i As Integer = 0 To listj1.Length - 1
                    ' An empty value matches either empty text or null.
                    If listj1(i)="" Then
                        strtj = strtj & " and (" & dlist(i) & "='' or " & dlist(i) & " is null)"        
                    Else
                        strtj = strtj & " and " & dlist(i) & "='" & listj1(i).Replace("'", "''") & "'"
                    End If
                Next
                ' Remove(0,5) strips the leading " and ", and Remove(0,4) further down strips " or
                ' ". For example, columns "区域,媒体名称" with "A;B|C;" give "((区域='A' and 媒体名称='B') or
                ' (区域='C' and (媒体名称='' or 媒体名称 is null)))".
                str=str & " or (" & strtj.Remove(0,5) & ")"
            Next
            str="(" & str.Remove(0,4) & ")"
        Else
            ' Empty input gives a condition that always holds.
            str="1=1"
        End If
        Return str

    End Function


    ''' <summary>
    ''' 菜单-排版窗口
    ''' </summary>
    ''' <param name="Args"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AMENU_PT(ByVal ParamArray Args() As Object)
        ' The Setup, Table and Excel print groups are enabled, and Menu_QX is run, only while a
        ' TabControl1 on 查询窗口 or 输出 is visible.
        RibbonTabs("Print")("Setup").Enabled = False
        RibbonTabs("Print")("Table").Enabled = False
        RibbonTabs("Print")("Excel").Enabled = False

        If Forms("查询窗口").Controls("TabControl1").Visible Or Forms("输出").Controls("TabControl1").Visible Then
            RibbonTabs("Print")("Setup").Enabled = True
            RibbonTabs("Print")("Table").Enabled = True
            RibbonTabs("Print")("Excel").Enabled = True

            Functions.Execute("Menu_QX")
       
        End If
    End Function
End Module
