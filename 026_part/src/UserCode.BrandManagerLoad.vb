' On form load, the brand table's empty area is whitened, column K of the first _查询 row is set to
' "T", and TreeView1 gets focus.
Imports Foxtable


Partial Public Module UserCode

    Public Sub AfterLoad_fc41a17c(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.DataTables("品牌管理_Table1").SysStyles("EmptyArea").BackColor = Color.White '原数据表设置空白区背景颜色为白色
        GlobalProperties.Tables("_查询")(0, "K", False) = "T"
        e.Form.Controls("TreeView1").Select()

    End Sub

End Module
