' Sets which ribbon tabs, groups and items, context-menu commands and form controls are enabled,
' based on permission strings held in Vars. It also builds a case expression that divides 面积 by a
' matched value, and restores print-option check states from a text file. Permission strings are
' entries separated by "|", and each entry holds fields separated by ";". AMENU_QX and AMENU_YJ
' first disable everything they govern and then re-enable only what the entries name; when their
' variable is empty they change nothing. Option Compare Text makes every = and <> string test
' here, Select Case included, ignore case.
Option Compare Text
Imports Foxtable
Imports Microsoft.Office.Interop

Partial Public Module UserCode

    '该模块用于存放用户函数

    '用户可以在这里是使用“Ctrl+M, Ctrl+H”来折叠代码，使用“Ctrl+M, Ctrl+X”来展开代码。

    '您在这里定义的函数可以在窗体代码、表格事件、打印设置里的计算代码和自定义按钮事件等用户代码里被呼叫。

    '该模块中不能使用Global.MainForm或Global.CurrentForm来访问窗体。

    '请尽可能的给函数加上注释，并为函数参数起一个有意义的名称，这将有助于您的用户代码更易于阅读、理解和维护。

    Function AMENU_QX(ByVal Args() As Object)
        'Gnqx 为菜单路径串，每一项代表一个菜单路径
        If Vars.Var("Gnqx") <> "" Then
            '所有菜单设不可用
            For Each tab As Foxtable.RibbonMenu.Tab In RibbonTabs
                ' Every tab, group and item starts disabled, so anything not named in Gnqx stays
                ' off, even inside a tab that is enabled below.
                tab.Enabled = False
                For Each group As Foxtable.RibbonMenu.Group In tab.Groups
                    group.Enabled = False
                    For Each item In group.Items
                        item.Enabled = False
                    Next
                Next
            Next
            '分解菜单标志串
            Dim strArr() As String = Vars.Var("Gnqx").Split("|")
            ' Field 0 is matched against tab Text, field 1 against group Text in that tab, and
            ' fields 2 onward against item Text in that group. For "T;G;I1;I2" the tab shown as T,
            ' its group G, and items I1 and I2 are enabled. Matching uses the displayed Text,
            ' while the lookups below use the Name that was found.
            For i As Integer = 0 To strArr.Length - 1
                Dim strArr2() As String
                ' These reset for each entry, so when field 0 matches no tab, or field 1 no group,
                ' the remaining fields of that entry enable nothing.
                Dim strLeveLone As String = ""
                Dim strLeveLtwo As String = ""
                strArr2 = strArr(i).Split(";")
                For j As Integer = 0 To strArr2.Length - 1
                    If j = 0 Then
                        For Each tab As Foxtable.RibbonMenu.Tab In RibbonTabs
                            If tab.Text = strArr2(j) Then
                                tab.Enabled = True
                                strLeveLone = tab.Name
                                Exit For
                            End If
                        Next
                    ElseIf j = 1 And strLeveLone <> "" Then
                        For Each group As Foxtable.RibbonMenu.Group In RibbonTabs(strLeveLone).Groups
                            If group.Text = strArr2(j) Then
                                group.Enabled = True
                                strLeveLtwo = group.Name
                                Exit For
                            End If
                        Next
                    ElseIf strLeveLtwo <> "" Then
                        ' Tabs and groups stop at their first match, but there is no Exit For
                        ' here, so every item in the group whose Text equals the field is enabled.
                        For Each item In RibbonTabs(strLeveLone)(strLeveLtwo).Items
                            If item.Text = strArr2(j) Then
                                item.Enabled = True
                            End If
                        Next
                    End If
                Next
            Next
            '主窗口按钮的可用性与对应菜单一致
            With Forms("主窗口")
                ' This runs after the menu states are final, so each button copies the Enabled
                ' value of the item it mirrors. Button7 and Button8 both follow Jgtx, and Button13
                ' and Button16 both follow Dbsj.
                .Controls.Item("Button1").Enabled = RibbonTabs("Sjlr")("Sjlr")("Gglr").Enabled
                .Controls.Item("Button2").Enabled = RibbonTabs("Sjlr")("Lrsz")("Dcsz").Enabled
                .Controls.Item("Button3").Enabled = RibbonTabs("Sjlr")("Lrsz")("Bmsz").Enabled
                .Controls.Item("Button4").Enabled = RibbonTabs("Sjlr")("Lrsz")("Gggg").Enabled
                .Controls.Item("Button7").Enabled = RibbonTabs("Sjlr")("Lrsz")("Jgtx").Enabled
                .Controls.Item("Button8").Enabled = RibbonTabs("Sjlr")("Lrsz")("Jgtx").Enabled
                .Controls.Item("Button5").Enabled = RibbonTabs("Sjlr")("Khzl")("Khzl").Enabled
                .Controls.Item("Button6").Enabled = RibbonTabs("Sjlr")("Khzl")("Dlzl").Enabled
                .Controls.Item("Button13").Enabled = RibbonTabs("Sjlr")("Sjlr")("Dbsj").Enabled
                .Controls.Item("Button16").Enabled = RibbonTabs("Sjlr")("Sjlr")("Dbsj").Enabled
            End With
            '查询窗口导航页的可用性与对应查询菜单一致
            With Forms("查询窗口")
                ' Pages are addressed by position, so reordering the NavBar pages changes which
                ' query item each page follows.
                .Controls.Item("NavBar1").NavPages(0).Enabled = RibbonTabs("Cxtj")("Cx")("Ggcx").Enabled
                .Controls.Item("NavBar1").NavPages(1).Enabled = RibbonTabs("Cxtj")("Cx")("Dbcx").Enabled
                .Controls.Item("NavBar1").NavPages(2).Enabled = RibbonTabs("Cxtj")("Cx")("Khcx").Enabled
            End With
        End If
    End Function

    ''' <summary>
    ''' The StateFilter and Recyle items and the Edit and ClipBoard groups of the Edit tab are
    ''' enabled only while 编辑审核主窗口_Table1 has rows; with no rows all four stay disabled.
    ''' </summary>
    Function AMENU_SH(ByVal Args() As Object)
        '先设为不可用
        RibbonTabs.Item("Edit").Item("Bjsh").Item("StateFilter").Enabled = False
        RibbonTabs.Item("Edit").Item("Bjsh").Item("Recyle").Enabled = False
        RibbonTabs.Item("Edit").Item("Edit").Enabled = False
        RibbonTabs.Item("Edit").Item("ClipBoard").Enabled = False
        If Tables.Item("编辑审核主窗口_Table1").Rows.Count > 0 Then
            RibbonTabs.Item("Edit").Item("Bjsh").Item("StateFilter").Enabled = True
            RibbonTabs.Item("Edit").Item("Bjsh").Item("Recyle").Enabled = True
            RibbonTabs.Item("Edit").Item("Edit").Enabled = True
            RibbonTabs.Item("Edit").Item("ClipBoard").Enabled = True
            ' Menu_QX runs only after the four are switched on, so whatever it sets on them
            ' afterwards is what remains.
            Functions.Execute("Menu_QX")
        End If
    End Function

    ''' <summary>
    ''' Entries in Yjqx take the form "category;command text". For example, "行;X" enables the
    ''' command with text X in the Row context menu.
    ''' </summary>
    Function AMENU_YJ(ByVal Args() As Object)
        Dim sName As String
        If Vars.Var("Yjqx") <> "" Then
            '遍历所有的上下文菜单按钮，遍历的作用是把这些按钮隐藏
            For Each command As Foxtable.RibbonMenu.ContextMenu In ContextMenus
                ' String.Contains is an ordinal, case-sensitive substring test on the literal list
                ' that ignores Option Compare Text, so a menu is reset when its Name appears
                ' anywhere in that text.
                If "Column,Row,Cell,Range".Contains(command.Name) Then
                    For Each mItem As Object In command.Items
                        Functions.Execute("Menu_YM", mItem, False)
                    Next
                End If
            Next
            '分解菜单标志串
            Dim strArr() As String = Vars.Var("Yjqx").Split("|")
            For i As Integer = 0 To strArr.Length - 1
                Dim contextmenu As Foxtable.RibbonMenu.ContextMenu
                Dim strItemArray() As String = strArr(i).Split(";")
                If strItemArray.Length > 1 Then
                    ' The categories 列, 行, 单元格 and 选中区域 select the Column, Row, Cell and Range
                    ' context menus.
                    Select Case strItemArray(0)
                        Case "列"
                            sName = "Column"
                        Case "行"
                            sName = "Row"
                        Case "单元格"
                            sName = "Cell"
                        Case "选中区域"
                            sName = "Range"
                    End Select
                    contextmenu = ContextMenus.Items(sName)
                    For Each mItem As Object In contextmenu.Items
                        ' An item is enabled when its whole text is the second field. Fields
                        ' after the second are ignored.
                        If strItemArray(1) = mItem.Text Then
                            ' Only top-level items of the chosen menu are compared here; nested
                            ' items are reached only through the call made for a matching parent.
                            Functions.Execute("Menu_YM", mItem, True)
                        End If
                    Next
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Args(0) is the menu object and Args(1) its new state. When the runtime type is named
    ''' ContextCommandMenu, each child is passed to Menu_YM with the same state, so a submenu's
    ''' children are given the same value.
    ''' </summary>
    Function AMENU_YM(ByVal Args() As Object)
        Dim Item As Object = Args(0)  '按钮
        Dim isEnabled As Boolean = Args(1)  '是否可用
        ' True enables the item and False disables it.
        Item.Enabled = isEnabled
        If Item.GetType.Name = "ContextCommandMenu" Then
            For Each item2 As Object In Item.Items
                Functions.Execute("Menu_YM", item2, isEnabled)
            Next
        End If
    End Function

    ''' <summary>
    ''' Args(0) holds entries "区域;媒体名称;x;value" joined by "|". Field 2 is unused and field 3 is
    ''' inserted unquoted, so each entry needs at least four fields or the index fails.
    ''' </summary>
    Function AMJBDS(ByVal Args() As Object)
        Dim areaSpecs = Args(0)
        Dim strCase As String
        Dim strArr() As String = areaSpecs.Split("|")
        For Each item As String In strArr
            Dim strA() As String = item.Split(";")
            ' Quotes in the two text fields are doubled so they stay inside the SQL literals.
            ' strCase starts as Nothing, which concatenates as an empty string.
            strCase = strCase & " when 区域='" & strA(0).Replace("'", "''") & "' and 媒体名称='" & strA(1).Replace("'", "''") & "' then " & strA(3)
        Next
        strCase = "case" & strCase & " else 0 end"
        ' The inner case yields the matched value or 0, and 面积 is divided by it only when it is
        ' above 0, so unmatched rows give 0 rather than a division by zero. "A;B;x;5" gives Case
        ' when case when 区域='A' and 媒体名称='B' then 5 else 0 end>0 then [面积]/case when 区域='A' and
        ' 媒体名称='B' then 5 else 0 end Else 0 End.
        strCase = "Case when " & strCase & ">0 then [面积]/" & strCase & " Else 0 End "
        Return strCase
    End Function

    Function APRINT_SETUP(ByVal Args As Object())

    '用于修复打印设置丢失问题
    
        Dim CodeFilePath As String = ProjectPath & "Net\PageSetup.Txt"

        ' An existing file is left as it is, so edited settings survive; only a missing file
        ' receives the defaults.
        If FileSys.FileExists(CodeFilePath) = False Then

            ' Each setting is a key=value line (Chr(61) is "=", Chr(44) a comma). Values are later
            ' read by position, so positions 33 to 41 in this list must stay the nine flags read
            ' below.
            Dim str As String = "纸张" & Chr(61) & "9" & vbNewLine & _
                    "宽度" & Chr(61) & "210" & vbNewLine & _
                    "高度" & Chr(61) & "297" & vbNewLine & _
                    "横向打印" & Chr(61) & "False" & vbNewLine & _
                    "左边距" & Chr(61) & "25.4" & vbNewLine & _
                    "右边距" & Chr(61) & "25.4" & vbNewLine & _
                    "上边距" & Chr(61) & "25.4" & vbNewLine & _
                    "下边距" & Chr(61) & "25.4" & vbNewLine & _
                    "主标题" & Chr(61) & "[TableName]" & vbNewLine & _
                    "主标题字体" & Chr(61) & "宋体" & Chr(44) & "9" & Chr(44) & "0" & vbNewLine & _
                    "副标题左" & Chr(61) & vbNewLine & _
                    "副标题中" & Chr(61) & vbNewLine & _
                    "副标题右" & Chr(61) & vbNewLine & _
                    "副标题字体" & Chr(61) & "宋体" & Chr(44) & "9" & Chr(44) & "0" & vbNewLine & _
                    "主标题后间距" & Chr(61) & "3" & vbNewLine & _
                    "副标题后间距" & Chr(61) & "3" & vbNewLine & _
                    "打印标题" & Chr(61) & "True" & vbNewLine & _
                    "仅首页打印标题" & Chr(61) & "True" & vbNewLine & _
                    "仅首页打印列标题" & Chr(61) & "True" & vbNewLine & _
                    "页眉标题左" & Chr(61) & vbNewLine & _
                    "页眉标题中" & Chr(61) & vbNewLine & _
            "页眉标题右" & Chr(61) & vbNewLine & _
                    "页眉字体" & Chr(61) & "宋体" & Chr(44) & "9" & Chr(44) & "0" & vbNewLine & _
                    "页眉后间距" & Chr(61) & "3" & vbNewLine & _
                    "页眉分割线" & Chr(61) & "True" & vbNewLine & _
                    "页脚标题左" & Chr(61) & vbNewLine & _
                    "页脚标题中" & Chr(61) & vbNewLine & _
                    "页脚标题右" & Chr(61) & "第[PageNo]页" & Chr(44) & "共[PageCount]页" & vbNewLine & _
                    "页脚字体" & Chr(61) & "宋体" & Chr(44) & "9" & Chr(44) & "0" & vbNewLine & _
                    "页脚前间距" & Chr(61) & "3" & vbNewLine & _
                    "页脚分割线" & Chr(61) & "False" & vbNewLine & _
                    "打印页眉" & Chr(61) & "True" & vbNewLine & _
                    "打印页脚" & Chr(61) & "True" & vbNewLine & _
                    "仅选定行" & Chr(61) & "False" & vbNewLine & _
                    "重新编号" & Chr(61) & "False" & vbNewLine & _
                    "含行号列" & Chr(61) & "False" & vbNewLine & _
                    "适应页宽" & Chr(61) & "False" & vbNewLine & _
                    "自动扩展" & Chr(61) & "False" & vbNewLine & _
                    "调整字体" & Chr(61) & "False" & vbNewLine & _
                    "缩印为单页面" & Chr(61) & "False" & vbNewLine & _
                    "页面垂直居中" & Chr(61) & "False" & vbNewLine & _
                    "页面水平居中" & Chr(61) & "False"
            FileSys.WriteAllText(CodeFilePath, str, False)

        End If
        ' The file must keep this order and have at least 42 lines, because a shorter file makes
        ' the array index fail.
        Dim CodeFileData As String = FileSys.ReadAllText(CodeFilePath)
        Dim CodeDataRowsArr() As String = CodeFileData.Split(vbNewLine)

        '33-41行分别为仅选定行、重新编号、含行号列、适应页宽、自动扩展、调整字体、缩印为单页面、页面垂直居中、页面水平居中

        RibbonTabs.Item("Print").Item("Table").Item("OnlySelected").Checked = CodeDataRowsArr(33).Substring(CodeDataRowsArr(33).IndexOf("=") + 1)
        ' As with OnlySelected, the text after the first "=" is converted to Boolean on
        ' assignment, so it must read True or False.
        RibbonTabs.Item("Print").Item("Table").Item("Renumber").Checked = CodeDataRowsArr(34).Substring(CodeDataRowsArr(34).IndexOf("=") + 1)
        RibbonTabs.Item("Print").Item("Table").Item("PrintFixedCols").Checked = CodeDataRowsArr(35).Substring(CodeDataRowsArr(35).IndexOf("=") + 1)
        RibbonTabs.Item("Print").Item("Table").Item("FitIntoPage").Checked = CodeDataRowsArr(36).Substring(CodeDataRowsArr(36).IndexOf("=") + 1)
        RibbonTabs.Item("Print").Item("Table").Item("ExtendLastCol").Checked = CodeDataRowsArr(37).Substring(CodeDataRowsArr(37).IndexOf("=") + 1)
        RibbonTabs.Item("Print").Item("Table").Item("AdjustFontSize").Checked = CodeDataRowsArr(38).Substring(CodeDataRowsArr(38).IndexOf("=") + 1)
        ' The last three positions set items in the Excel group rather than the Table group.
        RibbonTabs.Item("Print").Item("Excel").Item("Syyy").Checked = CodeDataRowsArr(39).Substring(CodeDataRowsArr(39).IndexOf("=") + 1)
        RibbonTabs.Item("Print").Item("Excel").Item("Ymczjz").Checked = CodeDataRowsArr(40).Substring(CodeDataRowsArr(40).IndexOf("=") + 1)
        RibbonTabs.Item("Print").Item("Excel").Item("Ymspjz").Checked = CodeDataRowsArr(41).Substring(CodeDataRowsArr(41).IndexOf("=") + 1)
   
    End Function

End Module
