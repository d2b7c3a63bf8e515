' The login form loads user names from 监测数据库 into ComboBox1 and hides the window's control box.
' One button closes the form, and another deletes the selected row in 用户管理_Table1.
Imports Foxtable


Partial Public Module UserCode

    Public Sub AfterLoad_fc131697(ByVal e As Foxtable.FormEventArgs)
        e.Form.BaseForm.ControlBox = False
        e.Form.Text = ""

        Dim Sql As New SQLCommand
        Sql.ConnectionName = "监测数据库"
        Sql.CommandText = "select * from user_管理 where 用户名 is not null and 用户名<>''"
        Dim dt As DataTable = Sql.ExecuteReader()

        ' Names are listed in [_Identify] order, and the query has already excluded null or empty
        ' user names.
        e.Form.Controls("ComboBox1").ComboList = dt.GetComboListString("用户名", "", "[_Identify]")


    End Sub

    Public Sub Click_f9d1fe6a(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()

    End Sub

    Public Sub Click_fa4c80df(ByVal e As Foxtable.ControlEventArgs)
        Dim Row As Row = GlobalProperties.Tables("用户管理_Table1").Current
        ' With no current row, the click does nothing.
        If Row Is Nothing Then Return
        Row.Delete()

    End Sub

End Module
