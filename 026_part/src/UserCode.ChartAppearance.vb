' Event handlers for Foxtable forms. Two buttons write a starting node into row 0 of _查询 and open
' 查询条件, and two load and close hooks restyle and save a pair of tables. One loader fills a list
' from a file chosen by Vars("YN1"). The remaining pair share chart settings through text files
' under ProjectPath Net\Chart, each holding a comma-separated appearance section, the separator ㄉ,
' then a comma-separated series section. Click_a3a54d97 rewrites the first section and keeps the
' second, and AfterLoad_a4ecfaf2 reads only the second. Option Compare Text makes the = and Select
' Case string tests below case-insensitive.
Option Compare Text

Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub Click_a19876be(e As Foxtable.ControlEventArgs)


        e.Form.Close()

    End Sub

    ''' <summary>
    ''' Differs from Click_a3fde321 only in the node value written to column H of _查询 before 查询条件
    ''' opens.
    ''' </summary>
    Public Sub Click_a2913d30(e As Foxtable.ControlEventArgs)

        '将父级连接字段的值设置为初始节点
        Tables("_查询").Rows(0)("H") = "定制报表"
        '定位到指定节点并打开子窗口
        Forms("查询条件").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub

    ''' <summary>
    ''' Collects the appearance choices on the form, encodes them as one comma-separated line and
    ''' saves it to a per-table file, then closes the form.
    ''' </summary>
    Public Sub Click_a3a54d97(e As Foxtable.ControlEventArgs)

        Dim SS, CC, LS, serieDetails As String
        Dim FontType As String, FontStyle, FontSize As Integer
        Dim FontColor, LineColor, AreaColor As System.Drawing.Color
        Dim R, G, B, LineR, LineG, LineB, AreaR, AreaG, AreaB As Integer
        Dim isRotated, isLabel, isPointLabel, isLabelFixed, isMultipleAxle As Boolean
        Dim LineType, AreaFillType, AreaCloth As Integer
        Dim LineWidth As Integer

        FontType = e.Form.Controls("TextBox1").Font.Name
        ' The System.Drawing.FontStyle flags are stored as their integer sum: Bold 1, Italic 2,
        ' Underline 4, Strikeout 8, so bold italic is saved as 3.
        FontStyle = e.Form.Controls("TextBox1").Font.Style
        ' Font.Size is a Single, and the implicit conversion rounds to the nearest integer with
        ' halves going to even, so 10.5 is saved as 10.
        FontSize = e.Form.Controls("TextBox1").Font.Size

        FontColor = e.Form.Controls("TextBox1").ForeColor
        R = FontColor.R
        G = FontColor.G
        B = FontColor.B

        ' A value matching no case leaves LineType at its default 0, the same code as 无. The
        ' width, fill and texture selections below behave the same way and fall back to 0.
        Select Case e.Form.Controls("ComboBox1").Value
            Case "无"
                LineType = 0
            Case "实线"
                LineType = 1
            Case "不连续线"
                LineType = 2
            Case "单点连续线"
                LineType = 3
            Case "单点单线结合"
                LineType = 4
            Case "双点单线结合"
                LineType = 5
        End Select

        LineColor = e.Form.Controls("ColorLabel1").BackColor
        LineR = LineColor.R
        LineG = LineColor.G
        LineB = LineColor.B

        Select Case e.Form.Controls("ComboBox2").Value
            Case "最细"
                LineWidth = 1
            Case "细"
                LineWidth = 2
            Case "中等"
                LineWidth = 3
            Case "粗"
                LineWidth = 4
        End Select

        AreaColor = e.Form.Controls("ColorLabel2").BackColor
        AreaR = AreaColor.R
        AreaG = AreaColor.G
        AreaB = AreaColor.B

        ' Code 6 is never produced here; 中心辐射 maps to 7.
        Select Case e.Form.Controls("ComboBox3").Value
            Case "水平"
                AreaFillType = 1
            Case "垂直"
                AreaFillType = 2
            Case "斜上"
                AreaFillType = 3
            Case "斜下"
                AreaFillType = 4
            Case "角部辐射"
                AreaFillType = 5
            Case "中心辐射"
                AreaFillType = 7
        End Select

        Select Case e.Form.Controls("ComboBox4").Value
            Case "纸莎草纸"
                AreaCloth = 1
            Case "画布"
                AreaCloth = 2
            Case "斜纹布"
                AreaCloth = 3
            Case "编织物"
                AreaCloth = 4
            Case "水滴"
                AreaCloth = 5
            Case "纸袋"
                AreaCloth = 6
            Case "鱼类化石"
                AreaCloth = 7
            Case "沙滩"
                AreaCloth = 8
            Case "绿色大理石"
                AreaCloth = 9
            Case "白色大理石"
                AreaCloth = 10
            Case "褐色大理石"
                AreaCloth = 11
            Case "花岗岩"
                AreaCloth = 12
            Case "新闻纸"
                AreaCloth = 13
            Case "再生纸"
                AreaCloth = 14
            Case "羊皮纸"
                AreaCloth = 15
            Case "信纸"
                AreaCloth = 16
            Case "蓝色面巾纸"
                AreaCloth = 17
            Case "粉色面巾纸"
                AreaCloth = 18
            Case "紫色网格"
                AreaCloth = 19
            Case "花束"
                AreaCloth = 20
            Case "软木塞"
                AreaCloth = 21
            Case "胡桃"
                AreaCloth = 22
            Case "栎木"
                AreaCloth = 23
            Case "深色木质"
                AreaCloth = 24
        End Select

        ' These Booleans are written into the line as the text True or False.
        isLabel = e.Form.Controls("CheckBox1").Checked
        isPointLabel = e.Form.Controls("CheckBox2").Checked
        isRotated = e.Form.Controls("RadioButton1").Checked
        isLabelFixed = e.Form.Controls("RadioButton2").Checked
        isMultipleAxle = e.Form.Controls("RadioButton3").Checked

        LS = e.Form.Controls("TextBox2").Value
        SS = e.Form.Controls("TextBox3").Value
        CC = e.Form.Controls("ComboBox5").Value


        ' There are 24 fields in fixed order: font name, style, size, font RGB, line type, line
        ' RGB, width, area RGB, isLabel, isPointLabel, isRotated, fill type, isLabelFixed,
        ' texture, isMultipleAxle, LS, SS, CC. The text values go in unescaped, so each comma
        ' inside them adds a field.
        serieDetails = FontType & "," & FontStyle & "," & FontSize & "," & R & "," & G & "," & B & "," & LineType & "," & LineR & "," & LineG & "," & LineB & "," & LineWidth & "," & AreaR & "," & AreaG & "," & AreaB & "," & isLabel & "," & isPointLabel & "," & isRotated & "," & AreaFillType & "," & isLabelFixed & "," & AreaCloth & "," & _
            isMultipleAxle & "," & LS & "," & SS & "," & CC


        '保存txt
        Dim strT As String
        strT = ProjectPath + "Net\Chart"
        If Not FileSys.DirectoryExists(strT) Then FileSys.CreateDirectory(strT)
        ' The N value in row 0 of _查询 names the file and also decides whether a series section is
        ' kept.
        Dim TableName As String = Tables("_查询")(0, "N")
        strT = strT + "\" + TableName + ".txt"
        If TableName.Contains("数据系列") Then
            ' This drops the first character of the name from the path, so a name such as Z数据系列_销量
            ' is saved as 数据系列_销量.txt, the path AfterLoad_a4ecfaf2 reads.
            strT = strT.Replace(TableName, TableName.Substring(1))
            ' The separator is added even when no file exists yet. The file then ends in ㄉ, which
            ' the series loader treats as having no series data.
            serieDetails += "ㄉ"
            Dim values As String
            If FileSys.FileExists(strT) Then
                values = FileSys.ReadAllText(strT)
                Dim strSerials() As String
                strSerials = values.Split("ㄉ")
                ' An existing file is expected to contain ㄉ. Only the text between the first and
                ' second ㄉ is carried over, so the old appearance section is replaced.
                Dim lastXY As String = strSerials(1)
                serieDetails += lastXY
            End If
        End If

        ' This overwrites the whole file. Names without 数据系列 get a file holding only the
        ' appearance line.
        FileSys.WriteAllText(strT, serieDetails)


        e.Form.Close()
    End Sub

    Public Sub Click_a3fde321(e As Foxtable.ControlEventArgs)

        '将父级连接字段的值设置为初始节点
        Tables("_查询").Rows(0)("H") = "部门人员"
        '定位到指定节点并打开子窗口
        Forms("查询条件").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub

    Public Sub AfterLoad_a42a2b48(e As Foxtable.FormEventArgs)

        '修改叠版数据窗口中数据行中的空白区域背景色
        DataTables("叠版数据窗口_Table1").SysStyles("EmptyArea").BackColor = Color.White

        '修改叠版数据窗口中数据行中的空白区域背景色
        DataTables("叠版数据窗口_Table2").SysStyles("EmptyArea").BackColor = Color.White

        ' Clicking Button3 here runs its handler once on load, as if the user had pressed it.
        e.Form.Controls("Button3").PerformClick

    End Sub

    ''' <summary>
    ''' Both tables are saved before the window closes, so edits made in it persist.
    ''' </summary>
    Public Sub BeforeClose_a42a2b48(e As Foxtable.FormEventArgs)

        '保存数据
        DataTables("叠版数据窗口_Table1").Save()

        '保存数据
        DataTables("叠版数据窗口_Table2").Save()

    End Sub

    Public Sub AfterLoad_a49c4a8f(e As Foxtable.FormEventArgs)

        Forms("交流管理窗口").Text = Vars("YN1")

        Dim FileName As String
        ' No matching case leaves FileName as Nothing, and that is what MailList then receives.
        Select Case Vars("YN1")
            Case "收件人员目录"
                FileName = "ToMailList.Txt"
            Case "邮箱帐户管理"
                FileName = "MailList.Txt"
            Case "网址目录"
                FileName = "WebList.Txt"
            Case "远程文件管理"
                FileName = "FtpList.Txt"
            Case "分组统计设置管理"
                FileName = "FztjList.Txt"
            Case "交叉统计设置管理"
                FileName = "JctjList.Txt"
            Case "时间序列统计设置管理"
                FileName = "XltjList.Txt"
            Case "广告排期统计设置管理"
                FileName = "PqtjList.Txt"
            Case "【数据录入】视图管理"
                FileName = "SjlrList.Txt"
            Case "【编辑审核】视图管理"
                FileName = "BjxgList.Txt"
            Case "【广告查询】视图管理"
                FileName = "GgcxList.Txt"
            Case "【版面查询】视图管理"
                FileName = "BmcxList.Txt"
            Case "【客户查询】视图管理"
                FileName = "KhcxList.Txt"
            Case "【图表查询】视图管理"
                FileName = "TbcxList.Txt"
        End Select

        ' The text returned by MailList for the chosen file becomes the list's items.
        e.Form.Controls("ListBox1").Combolist = Functions.Execute("MailList", FileName)

    End Sub

    ''' <summary>
    ''' Fills the series-format form from the series section of the shared chart file, or defaults
    ''' it when that section is missing.
    ''' </summary>
    Public Sub AfterLoad_a4ecfaf2(e As Foxtable.FormEventArgs)
        Dim Name, Str1 As String
        Name = Tables("_查询")(0, "N")
        Str1 = Name.Substring(0, 1)
        ' Under Option Compare Text a leading z also matches. For these names the chart type and
        ' subtype are copied from 图表设置 and cannot be changed here.
        If Str1 = "Z" Then
            e.Form.Controls("ComboBox1").Value = Forms("图表设置").Controls("ComboBox1").Value
            e.Form.Controls("ComboBox2").Value = Forms("图表设置").Controls("ComboBox2").Value
            e.Form.Controls("GroupBox1").Enabled = False
            If Forms("图表设置").Controls("ComboBox1").Value = "饼图" Then
                e.Form.Controls("CheckBox3").Enabled = True
                ' Only a pie chart with a 复合 subtype also enables the number box and its label.
                If Forms("图表设置").Controls("ComboBox2").Value.Contains("复合") Then
                    e.Form.Controls("Label3").Enabled = True
                    e.Form.Controls("NumericComboBox1").Enabled = True
                End If
            End If
        End If

        ' IndexOf returns -1 when there is no underscore, so the whole name is kept. Z数据系列_销量
        ' becomes 销量.
        Name = Name.Substring(Name.IndexOf("_") + 1)
        e.Form.Text = "数据系列【" + Name + "】格式设置"


        Dim strT As String
        strT = ProjectPath + "Net\Chart\数据系列_" + Name + ".txt"
        Dim values As String
        ' A file whose section after ㄉ is still empty (the look was saved before the series)
        ' is taken as no file.
        If FileSys.FileExists(strT) AndAlso Not FileSys.ReadAllText(strT).EndsWith("ㄉ") Then
            values = FileSys.ReadAllText(strT)
            Dim strSerials() As String
            strSerials = values.Split("ㄉ")
            Dim lastXY As String = strSerials(1)
            ' Series fields: 0 name, 1 chart code, 2 to 4 check boxes, 5 TextBox2, 7 number box, 8
            ' CheckBox4. Field 6 is not read.
            strSerials = lastXY.Split(",")
            '取得数据后写入控件
            e.Form.Controls("TextBox1").Value = strSerials(0)
            If Str1 <> "Z" Then
                ' App_ChartNum turns the stored chart code into "type,subtype" text for the two
                ' combo boxes.
                Dim strS2() As String = Functions.Execute("App_ChartNum", strSerials(1)).Split(",")
                e.Form.Controls("ComboBox1").Value = strS2(0)
                e.Form.Controls("ComboBox2").Value = strS2(1)
            End If
            ' The stored True or False text converts implicitly to Boolean.
            e.Form.Controls("CheckBox1").Checked = strSerials(2)
            e.Form.Controls("CheckBox2").Checked = strSerials(3)
            e.Form.Controls("CheckBox3").Checked = strSerials(4)
            e.Form.Controls("TextBox2").Value = strSerials(5)
            e.Form.Controls("NumericComboBox1").Value = strSerials(7)
            e.Form.Controls("CheckBox4").Checked = strSerials(8)

        Else
            ' Without saved series data, the series name defaults to the name taken from N.
            e.Form.Controls("TextBox1").Value = Name
        End If
        ' A CheckBox3 value loaded from the file does not survive when the box stays disabled.
        If e.Form.Controls("CheckBox3").Enabled = False Then e.Form.Controls("CheckBox3").Checked = False

    End Sub

End Module
