Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub Click_b28696d1(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Fills 媒体图片_Table1 from "cx" with pages in the date range whose 版面叠次 is '特'. It then replaces
    ''' the contents of 图库 with six columns from those rows and saves.
    ''' </summary>
    Public Sub Click_97a3f37b(ByVal e As Foxtable.ControlEventArgs)
        Dim dtpicker1, dtpicker2 As DateTime
        Dim SavePath, sql As String
        Dim tableTh As Table = Tables("媒体图片_Table1") '特刊数据
        Dim TableTKK As Table = Tables("图库") '获取图库
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        SavePath = e.Form.Controls("TextBox1").Value
        ' The same condition is reused in all three subqueries, so pages, section names and ad
        ' totals cover the same dates and section.
        sql = "日期>='" & dtpicker1 & "' and 日期<='" & dtpicker2 & "' and 版面叠次='特'"
        ' C gives income in units of 10000, rounded to 2 places; 125000 becomes 12.5. The LEFT
        ' JOINs keep pages that have no match, leaving nulls. A page repeats once for each
        ' distinct 版面名称 in its section.
        sql = "Select A.区域,A.媒体名称,A.日期,A.版数,C.gg As 推算收入,B.版面名称 As 主题词 FROM (select * from YS_版面数据 where " & sql & ") A LEFT JOIN (Select distinct 区域,媒体名称,日期,版面叠次,叠次名称,版面名称 FROM YS_叠版数据 where " & sql & ") B ON A.区域=B.区域 And A.媒体名称=B.媒体名称 And A.日期=B.日期 And A.版面叠次=B.版面叠次 And A.叠次名称=B.叠次名称 LEFT JOIN (Select 区域,媒体名称,日期,版面叠次,叠次名称,Round(SUM(推算费用)/10000,2) As gg FROM ys_广告数据 where " & sql & " GROUP BY 区域,媒体名称,日期,版面叠次,叠次名称) C ON A.区域=C.区域 And A.媒体名称=C.媒体名称 And A.日期=C.日期 And A.版面叠次=C.版面叠次 And A.叠次名称=C.叠次名称 order by A.日期,A.区域,A.媒体名称,B.版面名称"
        tableTh.Fill(sql, "cx", True) '填充
        ' 图库 is emptied first, so each run replaces its rows instead of adding to them.
        TableTKK.DataTable.DataRows.Clear(True)
        Dim strCols As String() = {"区域", "媒体名称", "日期", "版数", "推算收入", "主题词"} '准备同步的列

        For Each Ra1 As Row In tableTh.Rows '将建档数据同步进来
            Dim tarRow As Row = TableTKK.AddNew
            For Each CaptionStr As String In strCols
                tarRow(CaptionStr) = Ra1(CaptionStr)
            Next
        Next
        TableTKK.DataTable.Save()
        MessageBox.Show("特刊数据已经生成, 请进入主表进行编辑! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    Public Sub Click_a088c6cb(ByVal e As Foxtable.ControlEventArgs)
        Dim book As XLS.Book
        Dim startDate As DateTime
        Dim endDate As DateTime
        Dim strsql As String
        Dim strsavepath As String
        Dim Tableb As Table = Tables("媒体图片_Table1")
        startDate = e.Form.Controls("DateTimePicker1").Value
        endDate = e.Form.Controls("DateTimePicker2").Value
        ' Appending "" turns a Nothing value into an empty string. Doubling quotes keeps the path
        ' a valid literal, so folder D:\a and picture x.jpg give D:\a\x.jpg.
        strsavepath = e.Form.Controls("TextBox1").Value & ""
        strsql = "select 日期,区域,媒体名称,版数,推算收入,'" & strsavepath.Replace("'", "''") & "\'+图片 as 图片 from {图库} where 日期>=#" & startDate & "# And 日期<=#" & endDate & "#"
        Tableb.Fill(strsql, True)
        book = New XLS.Book(ProjectPath & "图库输出模板.xls")
        book.Build(1) '生成数据
        ' The output file name is fixed, so each run overwrites the previous 特刊.xls.
        book.Save(ProjectPath & "\Out\特刊.xls")
    End Sub

    ''' <summary>
    ''' Copies 13 columns of ad rows that have an original picture from "zsj" into data.mdb.
    ''' data.mdb is a fresh copy of datajpg.mdb made for each run.
    ''' </summary>
    Public Sub Click_42529913(ByVal e As Foxtable.ControlEventArgs)
        Dim dtpicker1, dtpicker2 As String
        Dim strcon As String = e.Form.Controls("TextBox1").Value
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        Dim strCols As String()
        Dim srcFile, dstFile As String
        Dim pb As WinForm.ProgressBar
        Dim strwhere As String
        Dim t1, t2 As Table
        Dim newRow As Row
        If strcon = "" Then
            MessageBox.Show("数据导出设置不完整! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' Rows with a null or empty 原稿图片 are excluded. The result of "Media" for TextBox1
            ' leads the condition.
            strwhere = Functions.Execute("Media", strcon) & " and 日期>='" & dtpicker1 & "' and 日期<='" & dtpicker2 & "' and 原稿图片<>'' and 原稿图片 is not null"
            t1 = Tables("导出图库_Table1")
            t1.Fill("select * from ys_广告数据 where " & strwhere, "zsj", True)
            srcFile = ProjectPath & "datajpg.mdb"
            dstFile = ProjectPath & "data.mdb"
            ' Overwriting resets data.mdb to the template each run. Removing any existing "lssj"
            ' first lets it be registered again against this copy.
            FileSys.CopyFile(srcFile, dstFile, True)
            If Connections.Contains("lssj") Then
                Connections.Delete("lssj")
            End If
            Connections.Add("lssj", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dstFile & ";Persist Security Info=False")
            t2 = Tables("导出图库_Table2")
            t2.Fill("select * from 广告数据", "lssj", False)
            pb = e.Form.Controls("ProgressBar1")
            pb.Visible = True
            pb.Minimum = 0
            ' Value is set from the 0-based row index before each copy, so it runs from 0 to
            ' Count-1.
            pb.Maximum = t1.Rows.Count
            strCols = {"日期", "星期", "区域", "媒体名称", "版别", "品牌", "一级行业", "二级行业", "广告主", "商品名称", "规格", "面积", "原稿图片"}
            For Each r As Row In t1.Rows
                pb.Value = r.Index
                newRow = t2.AddNew()
                For Each colName As String In strCols
                    newRow(colName) = r(colName)
                Next
            Next
            t2.DataTable.Save()
            ' t2 is refilled from another source before "lssj" is deleted, so the grid stops
            ' reading through the connection being removed.
            t2.Fill("select * from {刊例价格}", "", True)
            Connections.Delete("lssj")
            pb.Visible = False
        End If
    End Sub

End Module
