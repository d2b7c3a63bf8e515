' Handles the project's lifecycle events. Before opening, it reads the encrypted connection file
' in the project's Net folder, decrypts it, and test-opens an OLE DB connection. If that fails,
' the user can either re-enter a connection string, which is saved encrypted, or cancel opening.
' The outer data source "监测数据库" decrypts the same file with the same two keys, so both places must
' stay in step. Other event handlers register typed global variables, open the login form, and
' confirm exit before clearing saved queries and compacting the project.
Option Compare Text

Imports Foxtable
Imports System.Windows.Forms

Public Module UserCode

#Region "连接外部数据源前"

    Public Sub BeforeConnectOuterDataSource(ByVal e As Foxtable.BeforeConnectOuterDataSourceEventArgs)
        If e.Name = "监测数据库" Then       '连接到"监测数据库"数据库
            Dim path As String = e.ProjectPath & "Net\Connect.Ini"
            ' The path is joined without a separator, so e.ProjectPath must already end with one.
            ' The file is the one BeforeOpenProject writes.
            e.ConnectionString = EncryptFunction.DecryptText(GlobalProperties.FileSys.ReadAllText(path), "KEY1_PLACEHOLDER", "KEY2_PLACEHOLDER")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Registers the names and types of the shared global variables. Jgxs holds a Double, r holds a
    ''' Row, s1 and s2 hold chart series, Date holds a Date, and the rest are strings.
    ''' </summary>
    Public Sub Initialize()
        GlobalProperties.Vars.Add("YN1", GetType(String))       '优势
        GlobalProperties.Vars.Add("YN2", GetType(String))       '中性
        GlobalProperties.Vars.Add("YN3", GetType(String))       '中性偏劣
        GlobalProperties.Vars.Add("YN4", GetType(String))       '属劣
        GlobalProperties.Vars.Add("Date", GetType(Date))        '格式化预警信息主表的日期用以排序
        GlobalProperties.Vars.Add("Dwmc", GetType(String))      '定位修改查询的单位用
        GlobalProperties.Vars.Add("Media", GetType(String))     '媒体名称
        GlobalProperties.Vars.Add("Mdc", GetType(String))       '媒体的属性值
        GlobalProperties.Vars.Add("Dq", GetType(String))        '定价城市
        GlobalProperties.Vars.Add("Price", GetType(String))     '定价金额
        GlobalProperties.Vars.Add("Jgxs", GetType(Double))      '价格系数
        GlobalProperties.Vars.Add("List", GetType(String))      '列表视图查询字符串
        GlobalProperties.Vars.Add("Value", GetType(String))     '配置修改的值
        GlobalProperties.Vars.Add("Filter", GetType(String))
        GlobalProperties.Vars.Add("ColName", GetType(String))   '配置修改字段
        GlobalProperties.Vars.Add("r", GetType(Row))            '本地媒体的行
        GlobalProperties.Vars.Add("s1", GetType(WinForm.ChartSeries))
        GlobalProperties.Vars.Add("s2", GetType(WinForm.ChartSeries))
        GlobalProperties.Vars.Add("User", GetType(String))
        GlobalProperties.Vars.Add("Rqqx", GetType(String))
        GlobalProperties.Vars.Add("Mtqx", GetType(String))
        GlobalProperties.Vars.Add("Hyqx", GetType(String))
        GlobalProperties.Vars.Add("Bmqx", GetType(String))
        GlobalProperties.Vars.Add("Gnqx", GetType(String))
        GlobalProperties.Vars.Add("Yjqx", GetType(String))
    End Sub

#Region "打开项目后"

    Public Sub AfterOpenProject()
        GlobalProperties.Forms("登陆窗口").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

#End Region

#Region "打开项目前"

    Public Sub BeforeOpenProject(ByVal e As Foxtable.BeforeOpenProjectEventArgs)
        Dim folder As String = GlobalProperties.FileSys.GetParentPath(e.File) & "\Net"
        Dim connPath As String = folder & "\Connect.Ini"
        ' Starts empty so that a missing file gives an empty connection string. Opening with an
        ' empty string fails, which leads into the repair prompt below.
        Dim ConnectionStr As String = ""
        If GlobalProperties.FileSys.FileExists(connPath) Then
            ConnectionStr = GlobalProperties.FileSys.ReadAllText(connPath)
            ConnectionStr = Foxtable.EncryptFunction.DecryptText(ConnectionStr, "KEY1_PLACEHOLDER", "KEY2_PLACEHOLDER")
        End If

        Dim conn As New System.Data.OleDb.OleDbConnection(ConnectionStr)
        Try
            ' The connection is opened and closed at once only to test the string. Any exception,
            ' whatever its cause, leads to the same prompt.
            conn.Open()
            conn.Close()
        Catch ex As Exception  '失败, 提示用户
            ' The splash form is closed before the question dialog appears.
            GlobalProperties.CloseSplashForm()
            Dim rtn As DialogResult = MessageBox.Show("数据库连接错误, 是否需要修改? ", "系统提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If rtn = DialogResult.No Then
                e.Cancel = True
            Else
                ' The folder may be missing when the connection file was never written, and
                ' WriteAllText below needs it to exist.
                If GlobalProperties.FileSys.DirectoryExists(folder) = False Then
                    GlobalProperties.FileSys.CreateDirectory(folder)
                End If
                ConnectionStr = GlobalProperties.EditConnectionString("")
                ' An empty result from the connection editor counts as giving up and cancels
                ' opening.
                If ConnectionStr = "" Then
                    e.Cancel = True
                    MessageBox.Show("您刚才设置的连接无效, 无法进入系统! ", "系统警告", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    ConnectionStr = Foxtable.EncryptFunction.EncryptText(ConnectionStr, "KEY1_PLACEHOLDER", "KEY2_PLACEHOLDER")

                    ' Overwrites the file, because False means do not append. It uses the same
                    ' keys that decryption expects. Opening then goes on without testing the new
                    ' string.
                    GlobalProperties.FileSys.WriteAllText(connPath, ConnectionStr, False)
                End If
            End If
        End Try
    End Sub

#End Region

#Region "关闭项目前"
    ' 系统关闭项目前事件，可在此添加代码实现中断系统操作

    Public Sub BeforeCloseProject(ByVal e As Foxtable.BeforeCloseProjectEventArgs)
        Dim rtn As DialogResult = MessageBox.Show("确认退出系统吗? ", "系统提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If rtn = DialogResult.No Then
            e.Cancel = True
        Else
            '写入日志
            GlobalProperties.Functions.Execute("UserRZ", "退出系统")

            '清空查询
            For i As Integer = 1 To 9
                ' Clears columns I1 through I9 in the first row of the _查询 table.
                GlobalProperties.Tables("_查询")(0, "I" & i, False) = Nothing
            Next

            ' Configuration items are cleared first, then the project is compacted and saved.
            ProjectConfig.ClearConfigItem()
            Syscmd.Project.Compact(False)
            Syscmd.Project.Save()
        End If
    End Sub

#End Region

End Module
