' Part 026: the login form and the main window.
Imports Mono.Data.Sqlite

Public Class LoginTests

    ''' <summary>
    ''' Logs in the way a user does: it fills the login form's user and password controls and then
    ''' clicks its button. The default arguments are the seeded account.
    ''' </summary>
    Public Shared Sub LogIn(Optional ByVal user As String = "管理员", Optional ByVal password As String = "admin")
        Dim f As WinForm.Form = GlobalProperties.Forms("登陆窗口")
        f.Controls("ComboBox1").Value = user
        f.Controls("TextBox1").Value = password
        f.Controls("Button_8b6c92c4").PerformClick()
    End Sub

    Public Shared Function LogCount(ByVal text As String) As Long
        ' Counts log entries straight from the 监测数据库 connection, with the text passed as a
        ' parameter.
        Using cmd As New SqliteCommand("select count(*) from user_日志 where 操作内容=@t", GlobalProperties.Connections("监测数据库").Open())
            cmd.Parameters.AddWithValue("@t", text)
            Return CLng(cmd.ExecuteScalar())
        End Using
    End Function

    <Fact>
    Public Sub SeededUserLogsInAndGetsRightsAndTheDateRange()
        TestProject.Open()
        Dim f As WinForm.Form = GlobalProperties.Forms("登陆窗口")
        Assert.True(f.Opened)
        ' The user list of the login form is filled from the seeded users.
        Assert.Contains("管理员", CStr(f.Controls("ComboBox1").ComboList))
        LogIn()
        Assert.False(f.Opened)
        Assert.Equal("管理员", GlobalProperties.Vars("User"))
        ' The user's date rights become a condition on 日期 with both bounds inclusive, and it is
        ' kept in Vars("Rqqx") for other queries.
        Assert.Equal("(日期>='2010-1-1' And 日期<='2011-2-28')", GlobalProperties.Vars("Rqqx"))
        ' A successful login writes exactly one 进入系统 entry.
        Assert.Equal(1L, LogCount("进入系统"))
        Assert.True(GlobalProperties.Forms("主窗口").Opened)
    End Sub

    <Fact>
    Public Sub AWrongPasswordKeepsTheFormOpenAndLogsNothing()
        TestProject.Open()
        Dialogs.Reset("OK")
        LogIn("管理员", "wrong")
        Assert.Equal("信息提示|用户名或密码不正确,请重新输入! ", Dialogs.Seen.Single())
        Assert.True(GlobalProperties.Forms("登陆窗口").Opened)
        ' A refused login writes no log entry and leaves the login form open for another try.
        Assert.Equal(0L, LogCount("进入系统"))
    End Sub

    <Fact>
    Public Sub TheMainWindowListsRegionsAndMediaPricedOnTheDate()
        TestProject.Open()
        ' Only the first price system covers the date chosen below, so only its region is listed.
        TestProject.Sql("insert into 采集_价格体系 (区域, 媒体名称, 价格体系, 起, 止) values (@p0, @p1, @p2, @p3, @p4), (@p5, @p6, @p7, @p8, @p9)",
                        "广州", "羊城晚报", "2010版", #1/1/2010#, #12/31/2010#, "深圳", "深圳特区报", "2011版", #1/1/2011#, #12/31/2011#)
        LoginTests.LogIn()
        Dim main As WinForm.Form = GlobalProperties.Forms("主窗口")
        main.Controls("DateTimePicker1").Value = #3/2/2010#
        ' TextBox1 shows the weekday of the chosen date.
        Assert.Equal("星期二", main.Controls("TextBox1").Value)
        Assert.Equal("广州", main.Controls("ComboBox1").ComboList)
        ' DateTimePicker2 follows DateTimePicker1.
        Assert.Equal(#3/2/2010#, main.Controls("DateTimePicker2").Value)
        ' Choosing a region stores it in Vars("Dq") and lists only the media priced in that
        ' region.
        main.Controls("ComboBox1").Value = "广州"
        Assert.Equal("广州", GlobalProperties.Vars("Dq"))
        Assert.Equal("羊城晚报", main.Controls("ComboBox2").ComboList)
    End Sub

    <Fact>
    Public Sub APickFromTheRegionListIsTakenAsTypingIs()
        TestProject.Open()
        ' Both rows reuse @p2 to @p4, so both regions share one price system and period and both
        ' are listed on either date.
        TestProject.Sql("insert into 采集_价格体系 (区域, 媒体名称, 价格体系, 起, 止) values (@p0, @p1, @p2, @p3, @p4), (@p5, @p6, @p2, @p3, @p4)",
                        "宁波", "宁波日报", "2010版", #1/1/2010#, #12/31/2010#, "杭州", "杭州日报")
        LogIn()
        Dim main As WinForm.Form = GlobalProperties.Forms("主窗口")
        Dim region As WinForm.ComboBox = main.Controls("ComboBox1")
        main.Controls("DateTimePicker1").Value = #3/2/2010#
        ' The pick is made through SelectedIndex, as the drop-down does, rather than by setting
        ' Value.
        region.SelectedIndex = region.Items.IndexOf("杭州")
        ' Another date lists the regions anew; the user clears the box and picks 杭州 again.
        main.Controls("DateTimePicker1").Value = #3/3/2010#
        region.Value = ""
        region.SelectedIndex = region.Items.IndexOf("杭州")
        Assert.Equal("杭州", GlobalProperties.Vars("Dq"))
        Assert.Equal("杭州日报", main.Controls("ComboBox2").ComboList)
        ' A region typed that is not in the list, then 杭州 picked again.
        region.Value = "温州"
        region.SelectedIndex = region.Items.IndexOf("杭州")
        ' Even after a value that is not in the list, a pick from the list still refreshes the
        ' media.
        Assert.Equal("杭州日报", main.Controls("ComboBox2").ComboList)
    End Sub

    <Fact>
    Public Sub AnEmptiedDateMeetsTheMainWindowsOwnCheck()
        TestProject.Open()
        LogIn()
        Dim main As WinForm.Form = GlobalProperties.Forms("主窗口")
        main.Controls("DateTimePicker1").Value = #3/2/2010#
        main.Controls("DateTimePicker1").Select()
        Dialogs.Reset("OK")
        ' Emptying the date clears DateTimePicker2 at once. The warning is shown only when focus
        ' leaves, which happens when TextBox1 is selected.
        main.Controls("DateTimePicker1").Value = Nothing
        Assert.Null(main.Controls("DateTimePicker2").Value)
        main.Controls("TextBox1").Select()
        Assert.Equal("警告|日期不能为空,请重新设置! ", Dialogs.Seen.Single())
    End Sub

End Class
