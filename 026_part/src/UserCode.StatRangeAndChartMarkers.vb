' Event handlers for several Foxtable forms, linked mainly through shared state: the Vars entries
' "r", "s1" and "s2", and the first row of the "_查询" table. One handler writes form inputs back
' into a table row, and another discards that row's uncommitted edits. One validates a date range
' and builds a delimited settings string, which it saves into "_查询" and as an encrypted file. The
' rest mark checked rows, filter a table, pick a font, or restyle two chart series. Option Compare
' Text makes every string comparison here case-insensitive.
Option Compare Text
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports Foxtable

Partial Public Module UserCode

#Region "窗体_04_候选值"


    ''' <summary>
    ''' Writes the combo box and three text box values into the current row of 候选值_Table1, then
    ''' closes the form. The row is kept in Vars("r"), so any other code reading that variable works
    ''' on the same row.
    ''' </summary>
    Public Sub Click_34e1956e(ByVal e As Foxtable.ControlEventArgs)

        Vars("r") = Tables("候选值_Table1").Current
        Vars("r")("来源地") = e.Form.Controls("ComboBox1").Value
        Vars("r")("一级部门") = e.Form.Controls("TextBox1").Value
        Vars("r")("二级部门") = e.Form.Controls("TextBox2").Value
        Vars("r")("三级部门") = e.Form.Controls("TextBox3").Value
        e.Form.Close()
    End Sub

    Public Sub ValueChanged_35ebcf1f(ByVal e As Foxtable.ControlEventArgs)

        ' Rebuilds the chart through the global "ToChart" function, but only when the output table
        ' has rows and the new value is non-empty.
        If Tables("输出_Table1").Rows.Count > 0 And e.Sender.Value <> "" Then
            [Functions].Execute("ToChart")
        End If
    End Sub

    Public Sub Click_36ef34b1(ByVal e As Foxtable.ControlEventArgs)

        ' Runs whatever Button5's click handler does, so the two buttons behave the same.
        e.Form.Controls("Button5").PerformClick()

    End Sub
#End Region

#Region "窗体_31_数据分析SQL"

    Public Sub Click_3834e5b1(ByVal e As Foxtable.ControlEventArgs)

        ' Both dates must be set and must fall in the same year, or the handler warns and returns
        ' without saving anything.
        If e.Form.Controls("DateTimePicker1").Value = Nothing Or e.Form.Controls("DateTimePicker2").Value = Nothing Then
            System.Windows.Forms.MessageBox.Show("数据统计区间为必须设置项目! ", "信息提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Return
        End If

        If e.Form.Controls("DateTimePicker1").Value.Year <> e.Form.Controls("DateTimePicker2").Value.Year Then
            System.Windows.Forms.MessageBox.Show("数据统计的起止日期必须在同一年度! ", "信息提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Return
        End If

        Dim IniPath, RangeList, PeriodText, OldG1, Settings As String
        Dim arr() As String

        '准备查询条件
        For I As Integer = 0 To 1
            ' With start date d1, end date d2 and combo value c, PeriodText becomes "d1ㄉd2ㄉc",
            ' with ㄉ acting as the field separator.
            PeriodText = PeriodText & e.Form.Controls("DateTimePicker" & (I + 1)).Value & "ㄉ"
        Next
        PeriodText &= e.Form.Controls("ComboBox1").Value

        ' Each row with both A and B set adds "|A;B". For rows (1,10) and (11,20) the text is
        ' "|1;10|11;20", and Trim then leaves "1;10|11;20". It stays empty when no row qualifies.
        For Each r As Row In Tables("统计区间设置_Table1").Rows
            If r("A") IsNot Nothing And r("B") IsNot Nothing Then
                RangeList = RangeList & "|" & r("A") & ";" & r("B")
            End If
        Next
        If RangeList <> "" Then RangeList = RangeList.Trim("|")


        ' Fields follow a fixed order after the leading "§", so any reader must split on ㄉ in this
        ' same order. Checked states are written as True or False.
        Settings = "§" & PeriodText & "ㄉ" & RangeList & "ㄉ" & e.Form.Controls("TextBox1").Value & "ㄉ" _
            & e.Form.Controls("RadioButton1").Checked & "ㄉ" _
            & e.Form.Controls("RadioButton2").Checked & "ㄉ" _
            & e.Form.Controls("RadioButton3").Checked & "ㄉ" _
            & e.Form.Controls("RadioButton4").Checked & "ㄉ" _
            & e.Form.Controls("NumericComboBox1").Value & "ㄉ" _
            & e.Form.Controls("CheckBox1").Checked & "ㄉ" _
            & e.Form.Controls("CheckBox2").Checked & "ㄉ" _
            & e.Form.Controls("RadioButton5").Checked & "ㄉ" _
            & e.Form.Controls("RadioButton6").Checked

        ' Keeps the text before the first "§" in the old G1 value and puts it in front of the new
        ' settings, so only the part after the marker is replaced. For example, "X§old" becomes
        ' "X§new". An old value with no marker is kept whole as the prefix.
        OldG1 = Tables("_查询")(0, "G1")
        If OldG1 > "" Then
            arr = OldG1.Split("§")
            Settings = arr(0) + Settings
        End If
        Tables("_查询")(0, "G1") = Settings

        ' The settings are also written, encrypted, to an ini file under the project path. Passing
        ' False overwrites the file instead of appending.
        IniPath = ProjectPath + "Net\Httjsz.Ini"
        Settings = EncryptText(Settings, "YOUR_PASSWORD", "YOUR_KEY")
        FileSys.WriteAllText(IniPath, Settings, False)

        e.Form.Close()
    End Sub

#End Region

#Region "窗体_32_媒体价格体系扫描"

    Public Sub Click_38e67fd5(ByVal e As Foxtable.ControlEventArgs)


        ' Only checked rows are affected. With none checked the user is warned; after confirmation
        ' each row gets 图片 = 1. Focus returns to the table either way.
        Dim rows As List(Of Row) = Tables("价格体系管理_Table3").GetCheckedRows
        If rows.Count = 0 Then
            System.Windows.Forms.MessageBox.Show("请先勾选需要修改的行业! ", "信息提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
        Else
            If MessageBox.Show("确认所有选择的行业都要进行广告扫描吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                For Each r As Row In rows
                    r("图片") = 1
                Next
            End If
        End If
        Tables("价格体系管理_Table3").Focus()

    End Sub

#End Region

#Region "窗体_33_产品名称体系"

    Public Sub TextChanged_3a831836(ByVal e As Foxtable.ControlEventArgs)

        ' Passes the typed text and the target table to the global "Filter" function on every
        ' keystroke.
        [Functions].Execute("Filter", Tables("品牌管理_Table1"), e.Sender.Text)

    End Sub

    Public Sub Click_3acdba50(ByVal e As Foxtable.ControlEventArgs)

        ' Rolls back unsaved edits on the current candidate row before closing, undoing what the
        ' user typed into that row.
        Tables("候选值_Table1").Current.DataRow.RejectChanges()
        e.Form.Close()

    End Sub

#End Region

#Region "窗体_35_数据分析工具"

    Public Sub Click_3af96021(ByVal e As Foxtable.ControlEventArgs)

        ' Sets column H of the first query row to "明细查询" before opening the 查询条件 form.
        Tables("_查询").Rows(0)("H") = "明细查询"
        Forms("查询条件").Open(Int32.MaxValue, Int32.MaxValue)

    End Sub

#End Region

#Region "窗体_36_产品名称体系维护"

    Public Sub Validating_3cf3564c(ByVal e As Foxtable.ControlEventArgs)

        ' Setting Cancel keeps focus in the control until a value is entered.
        If e.Sender.Value Is Nothing Then e.Cancel = True

    End Sub

#End Region

#Region "窗体_37_价格体系的阶段价格设置操作"

    Public Sub Click_3daceeab(ByVal e As Foxtable.ControlEventArgs)

        ' The dialog opens with the text box's current font, and the chosen font is applied only
        ' when the user confirms.
        Dim dlg As New System.Windows.Forms.FontDialog
        dlg.Font = e.Form.Controls("TextBox1").Font
        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            e.Form.Controls("TextBox1").Font = dlg.Font
        End If


    End Sub

    Public Sub ValueChanged_3e67fe3d(ByVal e As Foxtable.ControlEventArgs)

        ' Maps each label to one marker shape and applies it to both series s1 and s2 at once. A
        ' value matching no label leaves both shapes unchanged.
        If e.Sender.Value = "方形" Then
            Vars("s1").MarkShape = MarkShapeEnum.Rect
            Vars("s2").MarkShape = MarkShapeEnum.Rect
        ElseIf e.Sender.Value = "圆型" Then
            Vars("s1").MarkShape = MarkShapeEnum.Circle
            Vars("s2").MarkShape = MarkShapeEnum.Circle
        ElseIf e.Sender.Value = "十字形" Then
            Vars("s1").MarkShape = MarkShapeEnum.Cross
            Vars("s2").MarkShape = MarkShapeEnum.Cross
        ElseIf e.Sender.Value = "斜十字" Then
            Vars("s1").MarkShape = MarkShapeEnum.XCross
            Vars("s2").MarkShape = MarkShapeEnum.XCross
        ElseIf e.Sender.Value = "菱形" Then
            Vars("s1").MarkShape = MarkShapeEnum.Diamond
            Vars("s2").MarkShape = MarkShapeEnum.Diamond
        ElseIf e.Sender.Value = "原点型" Then
            Vars("s1").MarkShape = MarkShapeEnum.dot
            Vars("s2").MarkShape = MarkShapeEnum.dot
        ElseIf e.Sender.Value = "水平线" Then
            Vars("s1").MarkShape = MarkShapeEnum.HLine
            Vars("s2").MarkShape = MarkShapeEnum.HLine
        ElseIf e.Sender.Value = "倒三角" Then
            Vars("s1").MarkShape = MarkShapeEnum.InvertedTr
            Vars("s2").MarkShape = MarkShapeEnum.InvertedTr
        ElseIf e.Sender.Value = "空心菱形" Then
            Vars("s1").MarkShape = MarkShapeEnum.HollowDiamond
            Vars("s2").MarkShape = MarkShapeEnum.HollowDiamond
        ElseIf e.Sender.Value = "空心倒三角" Then
            Vars("s1").MarkShape = MarkShapeEnum.HollowInvertedTr
            Vars("s2").MarkShape = MarkShapeEnum.HollowInvertedTr
        ElseIf e.Sender.Value = "空心三角形" Then
            Vars("s1").MarkShape = MarkShapeEnum.HollowTriangle
            Vars("s2").MarkShape = MarkShapeEnum.HollowTriangle
        ElseIf e.Sender.Value = "方框" Then
            Vars("s1").MarkShape = MarkShapeEnum.HollowRect
            Vars("s2").MarkShape = MarkShapeEnum.HollowRect
        ElseIf e.Sender.Value = "星型" Then
            Vars("s1").MarkShape = MarkShapeEnum.Star
            Vars("s2").MarkShape = MarkShapeEnum.Star
        ElseIf e.Sender.Value = "三角形" Then
            Vars("s1").MarkShape = MarkShapeEnum.Triangle
            Vars("s2").MarkShape = MarkShapeEnum.Triangle
        ElseIf e.Sender.Value = "垂直线" Then
            Vars("s1").MarkShape = MarkShapeEnum.VLine
            Vars("s2").MarkShape = MarkShapeEnum.VLine
        ElseIf e.Sender.Value = "不显示数据点标记" Then
            Vars("s1").MarkShape = MarkShapeEnum.None
            Vars("s2").MarkShape = MarkShapeEnum.None
        End If

    End Sub
#End Region

End Module
