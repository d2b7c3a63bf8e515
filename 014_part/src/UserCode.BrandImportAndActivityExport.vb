Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Lets the user pick an .xls workbook and copies columns 品牌, 一级行业, 二级行业 and 广告主 from its
    ''' Sheet1 into a new table lssj through OPENROWSET. Any lssj listed on connection zsj is
    ''' dropped first, because SELECT ... INTO stops with an error when its target table already
    ''' exists.
    ''' </summary>
    Public Sub Click_fad5bee9(ByVal e As Foxtable.ControlEventArgs)
        Dim ofd As New OpenFileDialog
        ofd.Filter = "Excel文件|*.xls"
        Dim strsql As String
        If ofd.ShowDialog = DialogResult.OK Then
            '删除连接的数据
            For Each s As String In Foxtable.GlobalProperties.GetTableNamesFromConnection("zsj")
                If s = "lssj" Then
                    Functions.Execute("Command", "Drop Table lssj")
                End If
            Next
            strsql = "select 品牌,一级行业,二级行业,广告主 into lssj from OPENROWSET('MICROSOFT.JET.OLEDB.4.0','Excel 5.0;HDR=YES;IMEX=2;DATABASE="
            ' Single quotes in the chosen path are doubled so the path stays inside the quoted
            ' OPENROWSET provider string.
            strsql = strsql & ofd.FileName.Replace("'", "''") & "',[Sheet1$])"
            Functions.Execute("Command", strsql)
            e.Form.Controls("Button2").PerformClick()
            ' The import button hides itself, and the form relabels and enables Button2 and
            ' Button3 for the next step.
            e.Sender.Visible = False
            e.Form.Controls("Label1").Text = "以下为报社提供的新品牌或名称不一致的品牌:"
            e.Form.Controls("Label1").Left = 25
            e.Form.Controls("Button2").Enabled = True
            e.Form.Controls("Button3").Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Reads the two picker dates as an inclusive 刊发日期 range and builds each 图片 as the TextBox1
    ''' folder plus 图片文件 plus .JPG. For example, folder pics and file a12 give pics\a12.JPG. The
    ''' rows fill 媒体图片_Table1 in id order, and the template workbook is then built from that data
    ''' and saved as 活动.xls under the project's Out folder.
    ''' </summary>
    Public Sub Click_002fd540(ByVal e As Foxtable.ControlEventArgs)
        Dim book As XLS.Book
        Dim startDate As DateTime
        Dim endDate As DateTime
        Dim strsavepath As String
        Dim strsql As String
        Dim Tableb As Table = Tables("媒体图片_Table1")
        startDate = e.Form.Controls("DateTimePicker1").Value
        endDate = e.Form.Controls("DateTimePicker2").Value
        strsavepath = e.Form.Controls("TextBox1").Value
        strsql = "select 刊发日期 as 日期,报社名称 as 媒体名称,区域,'" & strsavepath.Replace("'", "''") & "\'+图片文件+'.JPG' as 图片 from 活动 where 刊发日期>='" & startDate & "' And 刊发日期<='" & endDate & "' order by id"
        Tableb.Fill(strsql, "cnb", True)
        book = New XLS.Book(ProjectPath & "图库输出模板.xls")
        book.Build(0) '生成数据
        book.Save(ProjectPath & "\Out\活动.xls")
    End Sub

End Module
