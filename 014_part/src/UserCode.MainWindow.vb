Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Closing this form ends the whole project, but only when User.Type is 2.
    ''' </summary>
    Public Sub AfterClose_743c9a66(ByVal e As Foxtable.FormEventArgs)
        If User.Type = 2 Then
            Foxtable.Syscmd.Project.Exit(True) '关闭工程
        End If

    End Sub

    ''' <summary>
    ''' Asks for a count and appends that many blank rows to 规格对照. Cancelled input or a count of 0
    ''' or less adds nothing.
    ''' </summary>
    Public Sub Click_6551d0f2(ByVal e As Foxtable.ControlEventArgs)
        Dim n As Integer
        Dim inputOK As Boolean = InputValue(n, "增加数据行", "请输入要增加的记录数: ")
        If inputOK AndAlso n > 0 Then Tables("规格对照").AddNew(n)
    End Sub

    Public Sub Click_3126c57f(ByVal e As Foxtable.ControlEventArgs)
        Forms("刊例价格").Open()
    End Sub

    Public Sub Click_e19b1955(ByVal e As Foxtable.ControlEventArgs)
        '规定尺寸
        DataTables("刊例价格").DataCols("高").RaiseDataColChanged()
        DataTables("刊例价格").DataCols("宽").RaiseDataColChanged()
    End Sub


    Public Sub Click_e55adc8f(ByVal e As Foxtable.ControlEventArgs)
        Forms("媒体列表").Open()

    End Sub


    ''' <summary>
    ''' Works like the 规格对照 add-rows button, but appends the rows to 刊例价格.
    ''' </summary>
    Public Sub Click_5f80208f(ByVal e As Foxtable.ControlEventArgs)
        Dim n As Integer
        Dim inputOK As Boolean = InputValue(n, "增加数据行", "请输入要增加的记录数: ")
        If inputOK AndAlso n > 0 Then Tables("刊例价格").AddNew(n)
    End Sub

    Public Sub Click_f2d41377(ByVal e As Foxtable.ControlEventArgs)
        Forms("电子报告").Open()
    End Sub

    Public Sub Click_31fd6f21(ByVal e As Foxtable.ControlEventArgs)
        Forms("导出广州数据").Open()
    End Sub

    Public Sub Click_5daf30e4(ByVal e As Foxtable.ControlEventArgs)
        ' 媒体列表 is opened from several buttons. They all do the same thing, and the filter it
        ' produces is sent back to whichever export form is open.
        Forms("媒体列表").Open()
    End Sub

    Public Sub Click_a2693097(ByVal e As Foxtable.ControlEventArgs)
        Forms("媒体列表").Open()
    End Sub

    Public Sub Click_b54abca7(ByVal e As Foxtable.ControlEventArgs)
        Forms("导出图库").Open()
    End Sub

    Public Sub Click_b59ea6e1(ByVal e As Foxtable.ControlEventArgs)
        Forms("媒体列表").Open()
    End Sub

    Public Sub Click_caacca5d(ByVal e As Foxtable.ControlEventArgs)
        Forms("广日数据").Open()
    End Sub

    Public Sub Click_ff419619(ByVal e As Foxtable.ControlEventArgs)
        Forms("注册管理").Open()
    End Sub

End Module
