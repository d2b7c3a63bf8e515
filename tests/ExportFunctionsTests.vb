' Part 024: the second set of global functions (Media, Dcsj).
Imports System.IO

Public Class ExportFunctionsTests

    ''' <summary>
    ''' Runs a project global function by its name through GlobalProperties.Functions and passes the
    ''' arguments as one array, as the program's other parts call these functions.
    ''' </summary>
    Private Shared Function Execute(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GlobalProperties.Functions.Execute(name, args)
    End Function

    <Fact>
    Public Sub AMediaListBecomesTheConditionItsCallersAppend()
        TestProject.Open()
        ' An empty list gives the condition "1=1", which is true for every row, so a caller can
        ' append the result with "and" without first checking for an empty list.
        Assert.Equal("1=1", Execute("Media", ""))
        ' In this list, "|" separates groups. Within a group, the comma-separated regions before
        ' ";" are or-ed together, and the media after ";" are or-ed and and-ed with them. A group
        ' with no ";", such as the second one, tests only its regions.
        Assert.Equal("(((区域='广州' or 区域='佛山') and (媒体名称='羊城晚报')) or ((区域='深圳')))", Execute("Media", "广州,佛山;羊城晚报|深圳"))
    End Sub

    <Fact>
    Public Sub GuangzhouDataIsExportedWithItsIndustriesMapped()
        Dim folder As String = TestProject.Open()
        ' Two ads are seeded with dates a year apart, so only the first one falls inside the
        ' exported range and the sheet should hold exactly one row.
        SqlLayer.Execute("gz", "insert into ys_广告数据 (区域, 媒体名称, 日期, 一级行业, 二级行业, 三级行业, 品牌, 面积) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 2), (@p7, @p8, @p9, @p10, @p11, @p12, @p13, 1)",
                         "广州", "羊城晚报", #3/2/2010#, "房地产", "住宅", "楼盘", "碧桂园", "广州", "羊城晚报", #3/5/2011#, "汽车", "轿车", "国产", "吉利")
        SqlLayer.Execute("gz", "insert into YS_叠版数据 (区域, 媒体名称, 日期, 版面叠次, 面积) values (@p0, @p1, @p2, @p3, 8)", "广州", "羊城晚报", #3/2/2010#, "A叠")
        SqlLayer.Execute("gz", "insert into YS_版面数据 (区域, 媒体名称, 日期, 版面叠次, 版数, 面积) values (@p0, @p1, @p2, @p3, 4, 8)", "广州", "羊城晚报", #3/2/2010#, "A叠")
        ' The export is given this table's Table view as an argument. It is first added to
        ' GlobalProperties.DataTables under its caption, the way the program's own tables are
        ' registered.
        Dim dt As New Foxtable.DataTable("导出广州数据_Table1")
        GlobalProperties.DataTables.Add(dt)
        Execute("Dcsj", "广州", "2010-1-1", "2010-12-31", "广州数据", dt.Table, "广州_新快")
        ' The workbook is written under the project's Out folder and is named by the fourth
        ' argument. Sheet names come back from Workbook.ReadSheets with a trailing "$".
        Dim sheets = Workbook.ReadSheets(Path.Combine(folder, "Out", "广州数据.xls"))
        Dim ads As System.Data.DataTable = sheets.Single(Function(s) s.TableName = "YS_广告数据$")
        Assert.Equal(1, ads.Rows.Count)
        ' The exported second-level industry is the second- and third-level values joined, so 住宅
        ' followed by 楼盘 becomes 住宅楼盘.
        Assert.Equal("住宅楼盘", ads.Rows(0)("二级行业"))
        Assert.Equal(8.0, sheets.Single(Function(x) x.TableName = "YS_叠版数据$").Rows(0)("面积"))
        ' The export opens a connection named lssj, and it must be removed again once the workbook
        ' is written.
        Assert.False(GlobalProperties.Connections.Contains("lssj"))
    End Sub

    <Fact>
    Public Sub AnIncompleteExportIsRefused()
        TestProject.Open()
        Dialogs.Reset("OK")
        ' An empty region makes the settings incomplete. The queued "OK" answers the one message
        ' box this shows.
        Execute("Dcsj", "", "2010-1-1", "2010-12-31", "广州数据", Nothing, "广州_新快")
        ' Each box the code shows is recorded in Dialogs.Seen as "title|text".
        Assert.Equal("信息提示|数据导出设置不完整! ", Dialogs.Seen.Single())
    End Sub

    <Fact>
    Public Sub ACaptionOfNoColumnGivesNoName()
        ' The tools program takes CtoN from this part.
        Dialogs.Reset()
        ' CtoN is checked in a copy of the Tools project, which is opened in place of the usual
        ' test project.
        Assert.True(Host.OpenProject(TestProject.Copy("Tools")))
        Dim t As Table = GlobalProperties.Tables("规格对照")
        Assert.Equal("规格", Execute("CtoN", t, "规格"))
        ' A caption that matches no column gives an empty string, not an error.
        Assert.Equal("", Execute("CtoN", t, "尺寸"))
    End Sub

End Class
