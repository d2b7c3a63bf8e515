Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Writes one Excel file per media per day. Media rows come from sheet 广日媒体 of 行业对照.xls in the
    ''' project folder, read through a temporary connection lssj and filtered by the "Media"
    ''' function applied to TextBox1. For each media row and each day in the picker range, Table1 is
    ''' refilled and exported to the three sheets listed in sheetNames.
    ''' </summary>
    Public Sub Click_8160a75a(ByVal e As Foxtable.ControlEventArgs)
        Dim cmd As SQLCommand
        Dim colNames, filter, dtpicker1, dtpicker2 As String
        Dim strcon As String = e.Form.Controls("TextBox1").Value
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        Dim dt As DataTable
        Dim strsql As String
        Dim t As Table = Tables("广日数据_Table1")
        Dim sheetNames As String()
        Dim savePath As String
        Dim repType As String
        Dim prevRow As Row
        If strcon = "" Then
            MessageBox.Show("数据导出设置不完整! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' Any existing lssj connection is removed first, so Add can register it again with the
            ' current workbook path.
            If Connections.Contains("lssj") Then
                Connections.Delete("lssj")
            End If
            ' HDR=YES makes the first sheet row the column names. IMEX=1 makes Jet read mixed-type
            ' columns as text.
            Connections.Add("lssj", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ProjectPath & "行业对照.xls;Extended Properties=""EXCEL 8.0;HDR=YES;IMEX=1""")
            sheetNames = {"媒体信息", "叠版信息", "广告信息"}
            cmd = New SQLCommand
            cmd.ConnectionName = "lssj"
            cmd.CommandText = "select * from [广日媒体$] where " & Functions.Execute("Media", strcon)
            dt = cmd.ExecuteReader
            For Each dr As DataRow In dt.DataRows
                ' The day range is inclusive. For a start on the 3rd and an end on the 5th, Days
                ' is 2 and n runs 0, 1, 2. An end date earlier than the start gives a negative
                ' bound, so no days are processed.
                For n As Integer = 0 To (CDate(dtpicker2) - CDate(dtpicker1)).Days
                    ' This is a substring test on the comma list. The six papers named there go to
                    ' Out\Gz and all other media go to Out\Qt. The file name is
                    ' [保存名][yyyyMMdd].XLS.
                    If "广州日报,南方都市报,南方日报,羊城晚报,新快报,信息时报".Contains(dr("媒体名称")) Then
                        savePath = ProjectPath & "Out\Gz\[" & dr("保存名") & "][" & Format(CDate(dtpicker1).AddDays(n), "yyyyMMdd") & "].XLS"
                    Else
                        savePath = ProjectPath & "Out\Qt\[" & dr("保存名") & "][" & Format(CDate(dtpicker1).AddDays(n), "yyyyMMdd") & "].XLS"
                    End If
                    ' All three queries for this media and day share this date, region and media
                    ' filter.
                    filter = "日期='" & CDate(dtpicker1).AddDays(n) & "' and 区域='" & dr("区域") & "' and 媒体名称='" & dr("媒体名称") & "'"
                    ' Builds the summary row for 媒体信息: the count of layout rows becomes 叠数 and the
                    ' summed 版数 becomes 版数. When ID is "T", the media name is put in front of the
                    ' main paper type.
                    strsql = "select Convert(datetime,'" & CDate(dtpicker1).AddDays(n) & "') as 发行时间,'" & dr("保存名") & "' as 发行媒体,'" & IIf(dr("ID") = "T", dr("媒体名称") & dr("主报报型"), dr("主报报型")) & "' as 报型,count(*) as 叠数,Convert(int,sum(版数)) as 版数,'' as 录入员 from YS_版面数据 where " & filter
                    t.Fill(strsql, "zsj", True)
                    ' An aggregate with no GROUP BY always returns exactly one row. A count of 0
                    ' means that day has no layout data, so no file is written for it.
                    If t.Rows(0)("叠数") > 0 Then
                        ' 媒体信息 has no Case branch, so it exports the summary row already loaded in
                        ' Table1.
                        For Each sheetName As String In sheetNames
                            Select Case sheetName
                                Case "叠版信息"
                                    If dr("ID") = "T" Then
                                        ' For "T" media whose main type is 大报 or 窄报, a 小报 section
                                        ' keeps the plain label 小报. Every other section gets the
                                        ' media name prefixed to its type.
                                        If dr("主报报型") = "大报" Or dr("主报报型") = "窄报" Then
                                            repType = "Case When B.报型='小报' Then '小报' Else B.媒体名称+B.报型 End"
                                        Else
                                            repType = "B.媒体名称+B.报型"
                                        End If
                                    Else
                                        repType = "B.报型"
                                    End If
                                    ' The left join keeps every layout row. The B columns are null
                                    ' where no 叠版 row matches on stack number, stack name and
                                    ' type.
                                    strsql = "select B.版面叠次 as 叠号,B.叠次名称 as 叠名," & repType & " as 报型,Convert(int,A.版数) as 版数,A.叠头版,A.叠尾版 as 叠底版,B.是否地区版,B.版别 as 实际版位,B.版面通称 as 版块,B.版面名称 as 版名,B.纸质,Convert(int,B.广告条数) as 广告数 from "
                                    strsql = strsql & "(select * from YS_版面数据 where " & filter & ") A left join "
                                    strsql = strsql & "(select * from YS_叠版数据 where " & filter & ") B on A.版面叠次=B.版面叠次 and A.叠次名称=B.叠次名称 and A.报型=B.报型"
                                    t.Fill(strsql, "zsj", True)
                                    ' Stack fields that repeat are blanked. A row equal to the
                                    ' last kept row in all six stack columns is cleared, so stack
                                    ' 1 spread over three rows shows its stack data only on the
                                    ' first. prevRow moves forward only when a row differs.
                                    prevRow = t.Rows(0)
                                    For Each r As Row In t.Rows
                                        If r.Index > 0 Then
                                            If r("叠号") = prevRow("叠号") And r("叠名") = prevRow("叠名") And r("报型") = prevRow("报型") And r("版数") = prevRow("版数") And r("叠头版") = prevRow("叠头版") And r("叠底版") = prevRow("叠底版") Then
                                                r("叠号") = Nothing
                                                r("叠名") = Nothing
                                                r("报型") = Nothing
                                                r("版数") = Nothing
                                                r("叠头版") = Nothing
                                                r("叠底版") = Nothing
                                            Else
                                                prevRow = r
                                            End If
                                        End If
                                    Next
                                Case "广告信息"
                                    strsql = "select 版面叠次 as 叠号,叠次名称 as 叠名,版别 as 实际版位,一级行业+'-'+二级行业 as [行业-产品类别],"
                                    strsql &= "广告类型 as 广告类别,'产品' as 广告形式,品牌,'' as 型号,广告主,'' as 广告代理,规格 as 规格名称,计价版位,"
                                    ' Only ads with a count above 0 are included, ordered by stack
                                    ' and then by page.
                                    strsql = strsql & "高 as 长,宽,套色 as 颜色,广告条数 as 次数,Convert(int,价格系数) as 调整,0 as [加收(%)],'否' as 特殊规格 from YS_广告数据 where " & filter & " and 广告条数>0 order by 版面叠次,版别"
                                    t.Fill(strsql, "zsj", True)
                            End Select
                            ' The column list is built from whatever query was loaded last, so
                            ' each sheet exports all of its own columns. The leading comma is
                            ' trimmed off.
                            colNames = ""
                            For Each c As Col In t.Cols
                                colNames = colNames & "," & c.Caption
                            Next
                            colNames = colNames.Trim(",")
                            ' Every sheetName is passed with the same savePath for this media and
                            ' day.
                            Functions.Execute("ToExcel", t, colNames, sheetName, savePath, True)
                        Next
                    End If
                Next
            Next
            ' The temporary connection is removed once all media and days are done.
            Connections.Delete("lssj")
        End If
    End Sub

    Public Sub Validating_0c7e492e(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.Value Is Nothing Then
            e.Cancel = True
        End If
    End Sub

    Public Sub Click_29d86975(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub AfterLoad_48b4a6b5(ByVal e As Foxtable.FormEventArgs)
        ' Both pickers default to today, which makes the default export a single day.
        e.Form.Controls("DateTimePicker1").Value = Today
        e.Form.Controls("DateTimePicker2").Value = Today
    End Sub

End Module
