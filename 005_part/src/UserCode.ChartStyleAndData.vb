Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

  ''' <summary>
  ''' Styles one chart element (Args(2)) from a comma-separated text file under Net\Chart named
  ''' after Args(0). Colours go through the workbook palette of Args(1): font colour into slot
  ''' Args(3), border into Args(4), fill into Args(5). If the file is missing, it returns Nothing
  ''' and nothing changes.
  ''' </summary>
  Function AAPP_WGSZ(ByVal Args() As Object)

    Dim WJADD As String = Args(0)
    Dim S As Object
    Dim KJ As Object
    ' For a data-series key, the first character is a flag and the rest is the file name. For
    ' example, "N数据系列1" reads 数据系列1.txt, and the N is checked further down.
    If args(0).Contains("数据系列") Then WJADD = Args(0).SubString(1)
    WJADD = ProjectPath & "Net\Chart\" & WJADD & ".txt"
    If FileSys.FileExists(WJADD) = False Then Return Nothing

    Dim WB As Microsoft.Office.Interop.Excel.Workbook = Args(1)
    S = Args(2)
    ' Data-series keys match none of these cases, so for them KJ is set further down instead.
    Select Case Args(0)
      Case "图表区"
        KJ = S.ChartArea
      Case "绘图区"
        KJ = S.PlotArea
      Case "图例"
        KJ = S.Legend
      Case "标题"
        KJ = S.ChartTitle
    End Select

    Dim YSZ As String = FileSys.ReadAllText(WJADD)
    ' Fields by position: 0 font name, 1 style code, 2 size, 3–5 font RGB, 6 line style, 7–9
    ' border RGB, 10 weight, 11–13 fill RGB, 14 no-fill flag, 15 fill-effects flag, 16–21
    ' gradient, texture and picture settings, 22 title text, 23 legend position.
    Dim SS() As String = YSZ.Split(",")
    Dim XS As String = "Y"
    If Args(0).Contains("数据系列") Then
      If Args(0).SubString(0, 1) = "N" Then
        XS = "N"
      Else
        ' A series file has two ㄉ-separated parts. The part before ㄉ holds the same comma fields
        ' as above, and the part after it is read further down.
        SS = FileSys.ReadAllText(WJADD).Split("ㄉ")
        SS = SS(0).Split(",")
        KJ = S.DataLabels
      End If
    End If

    ' The plot area and "N"-flagged series skip the font step.
    If Args(0) <> "绘图区" And XS = "Y" Then
      With KJ.Font
        .Name = SS(0)
        ' Style code 1 is bold, 2 is italic and 3 is both. Any other code leaves the font style as
        ' it is.
        If SS(1) = 1 Then
          .Bold = True
        ElseIf SS(1) = 2 Then
          .Italic = True
        ElseIf SS(1) = 3 Then
          .Bold = True
          .Italic = True
        End If
        .Size = SS(2)
        ' The RGB value is stored in palette slot Args(3), and the font then points to that slot's
        ' index.
        WB.Colors(Args(3)) = RGB(SS(3), SS(4), SS(5))
        .ColorIndex = Args(3)
      End With
    End If


    ' Border and fill apply to the series itself, not to its data labels.
    If Args(0).Contains("数据系列") Then KJ = S


    ' A line style above zero draws a border using the colour in slot Args(4). Otherwise the
    ' border line is switched off.
    If SS(6) > 0 Then
      With KJ.Border
        .LineStyle = SS(6)
        WB.Colors(Args(4)) = RGB(SS(7), SS(8), SS(9))
        .ColorIndex = Args(4)
        .Weight = SS(10)
      End With
    Else
      KJ.Border.LineStyle = -4142
    End If
    XS = "Y"
    ' The fill colour is stored in slot Args(5) before branching, so both the series-border path
    ' and the interior path can use that slot.
    WB.Colors(Args(5)) = RGB(SS(11), SS(12), SS(13))
    If Args(0).Contains("数据系列") Then
      Dim SL() As String = FileSys.ReadAllText(WJADD).Split("ㄉ")
      SL = SL(1).Split(",")
      ' When the second part's second field is one of these codes, the series border takes slot
      ' Args(5) and the fill steps are skipped. The length check avoids an index error when that
      ' part has only one field.
      If SL.Length > 1 AndAlso (SL(1) = 4 Or SL(1) = 63 Or SL(1) = 64 Or SL(1) = 65 Or SL(1) = 66 Or SL(1) = 67) Then
        KJ.Border.ColorIndex = Args(5)
        XS = "N"
      End If
    End If

    ' If field 15 is true, gradient, texture and picture are applied in turn, and the fill is made
    ' visible. Otherwise field 14 chooses between no interior and palette slot Args(5).
    If XS = "Y" Then
      If SS(15) = True Then
        If SS(16) = True Then
          KJ.Fill.OneColorGradient(SS(17), 1, 1)
          KJ.Fill.ForeColor.SchemeColor = Args(5)
        End If

        If SS(18) = True Then
          KJ.Fill.PresetTextured(SS(19))
        End If

        If SS(20) = True And SS(20) <> "" Then
          ' A picture is applied only when the path in field 21 exists.
          If FileSys.FileExists(SS(21)) Then
            KJ.Fill.UserPicture(SS(21))
          End If
        End If
        KJ.Fill.Visible = True
      Else
        If SS(14) = True Then
          KJ.Interior.ColorIndex = -4142
        Else
          KJ.Interior.ColorIndex = Args(5)
        End If
      End If
    End If

    If Args(0) = "标题" Then
      KJ.Text = SS(22)
    End If

    If Args(0) = "图例" Then
      ' Names not listed here leave the legend position unchanged.
      Select Case SS(23)
        Case "底部"
          KJ.Position = Microsoft.Office.Interop.Excel.XlLegendPosition.xlLegendPositionBottom
        Case "右上角"
          KJ.Position = Microsoft.Office.Interop.Excel.XlLegendPosition.xlLegendPositionCorner
        Case "靠上"
          KJ.Position = Microsoft.Office.Interop.Excel.XlLegendPosition.xlLegendPositionTop
        Case "靠右"
          KJ.Position = Microsoft.Office.Interop.Excel.XlLegendPosition.xlLegendPositionRight
        Case "靠左"
          KJ.Position = Microsoft.Office.Interop.Excel.XlLegendPosition.xlLegendPositionLeft
      End Select
    End If

  End Function

  ''' <summary>
  ''' Runs the SQL text in Args(0) as a non-query on 监测数据库 and returns no value.
  ''' </summary>
  Function ACOMMAND(ByVal Args() As Object)
    Dim SQLCommand As New SQLCommand
    SQLCommand.ConnectionName = "监测数据库"
    SQLCommand.CommandText = Args(0)
    SQLCommand.ExecuteNonQuery()
  End Function

  ''' <summary>
  ''' Turns publication info into column names of table Args(0). Text with ")" holds a column index.
  ''' Otherwise it is a comma list of captions, and each caption is matched against every column.
  ''' </summary>
  Function ACTON(ByVal Args() As Object)
    ' ** ACTON 格式转化 "编号.版别" ==> 字段名 **
    Dim Tb As Foxtable.Table = args(0)
    Dim CONS As String = Args(1)   '出版信息
    Dim BIAN As String = ""         '初始化字符串
    If CONS.Contains(")") Then
      ' Takes the digits between the first character and ")". For example, "(3)" gives index 3,
      ' and that column's name is the result.
      Dim BH As Integer = CONS.Substring(1, CONS.IndexOf(")") - 1)
      BIAN = Tb.Cols(BH).Name
    Else
      Dim CONA() As String = CONS.Split(",")   '分解出版信息
      For Each ELE As String In CONA
        For Each CEE As Foxtable.Col In Tb.Cols
          If ELE = CEE.Caption Then
            BIAN = BIAN & "," & CEE.Name
          End If
        Next
      Next
      ' Captions with no matching column are dropped. Trim removes the leading comma that the loop
      ' adds.
      BIAN = BIAN.Trim(",")
    End If
    ACTON = BIAN
  End Function

  ''' <summary>
  ''' Runs the query in Args(0) on 监测数据库 and returns the ExecuteReader result.
  ''' </summary>
  Function ADATA(ByVal Args() As Object)
    Dim SQLCommand As New SQLCommand
    SQLCommand.ConnectionName = "监测数据库"
    SQLCommand.CommandText = Args(0)
    ADATA = SQLCommand.ExecuteReader
  End Function

  ''' <summary>
  ''' Returns "Yes", or shows a message and returns "No" when the date in Args(0) is after the fixed
  ''' cutoff.
  ''' </summary>
  Function ADATE(ByVal Args() As Object)
    Dim DD As Date = args(0)
    ADATE = "Yes"
    If DD > CType("2011-2-28", Date) Then
      MessageBox.Show("设置的日期已经超出试用日期[2011-2-28]! 如要继续处理该日期数据, 请和软件开发商联系! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      ADATE = "No"
    End If
  End Function


  ''' <summary>
  ''' Rebuilds the overlap and page data for one date, region and media, in an order the later steps
  ''' rely on: copy each 报型 area, recount ads, then delete and reinsert the 版面数据 rows, then set the
  ''' first and last 版别.
  ''' </summary>
  Function ADIEBAN(ByVal Args() As Object)

    ' ** 叠版数据查询 **
    ' [ 刊例费用>0 ]
    ' 增加日期筛选 ✔
    ' 设置平铺面积 ✔
    ' 增加叠头尾版面 ✔
    ' 增加广告条数 ✔
    Dim 日期 As Date = Args(0)
    Dim 区域 As String = Args(1)
    Dim 媒体 As String = Args(2)
    区域 = Replace(区域, "'", "''")
    媒体 = Replace(媒体, "'", "''")
    Dim GSDD As String      ' 更新叠版数据 SQL
    Dim Sqladd As String               ' SQL相关过滤
    Sqladd = "日期='" & 日期 & "' and 区域='" & 区域 & "' and 媒体名称='" & 媒体 & "'"

    '更新叠版面积
    GSDD = "update YS_叠版数据 set 面积=B.面积 from YS_叠版数据 A,采集_报型 B where A.日期='" & 日期 & "' and A.区域='" & 区域 & "' and A.媒体名称='" & 媒体 & "' and A.区域=B.区域 and A.媒体名称=B.媒体名称 and A.报型=B.报型"
    Functions.Execute("Command", GSDD)

    '更新广告条数为0
    GSDD = "update YS_叠版数据 set 广告条数=0 where " & Sqladd
    ' The counts are reset to zero first, so pages with no matching ads end up at 0 and not with
    ' an old count.
    Functions.Execute("Command", GSDD)

    '更新广告条数
    GSDD = "select 版面叠次,叠次名称,版面名称,版别,sum(广告条数) as A from YS_广告数据 where 刊例费用>0 and " & Sqladd & " group by 版面叠次,叠次名称,版面名称,版别"
    GSDD = "update YS_叠版数据 set 广告条数=A from YS_叠版数据 A,(" & GSDD & ") B where A.日期='" & 日期 & "' and A.区域='" & 区域 & "' and A.媒体名称='" & 媒体 & "' and A.版面叠次=B.版面叠次 and A.叠次名称=B.叠次名称 and A.版面名称=B.版面名称 and A.版别=B.版别"
    Functions.Execute("Command", GSDD)

    '删除版面数据
    GSDD = "delete from ys_版面数据 where " & Sqladd
    Functions.Execute("Command", GSDD)

    '更新版面数据 [ 日期限制 ]
    Dim BBL As String = "select 媒体名称,区域,日期,版面叠次,叠次名称,报型,count(版别) as 版数 from YS_叠版数据 where " & Sqladd & " and 版别<>'中缝' group by 媒体名称,区域,日期,版面叠次,叠次名称,报型"
    Dim BX As Foxtable.DataTable
    Dim ESS As Foxtable.DataTable
    Dim BXB As String
    GSDD = "select distinct 区域,媒体名称,报型,面积 from 采集_报型 where 区域='" & 区域 & "' and 媒体名称='" & 媒体 & "'"
    ' Each row counts its 版别 values, excluding 中缝, and its area is the 报型 area times that count,
    ' rounded to two places. For example, 8 pages at 0.5 gives 4.
    GSDD = "insert into ys_版面数据(媒体名称,区域,日期,版面叠次,叠次名称,报型,版数,面积) select A.媒体名称,A.区域,A.日期,A.版面叠次,A.叠次名称,A.报型,A.版数,round(B.面积*A.版数,2) as 面积 from (" & BBL & ") A,(" & GSDD & ") B where A.区域=B.区域 and A.媒体名称=B.媒体名称 and A.报型=B.报型"
    Functions.Execute("Command", GSDD)
    ESS = Functions.Execute("Data", "select * from YS_版面数据 where " & Sqladd)
    If ESS.DataRows.Count > 0 Then
      ' 叠头版 and 叠尾版 are the smallest and largest 版别 texts of each group, again excluding 中缝.
      For I As Integer = 0 To ESS.DataRows.Count - 1 Step 1
        BXB = "版面叠次='" & Replace(ESS.DataRows(I).Item("版面叠次") & "", "'", "''") & "' and 叠次名称='" & Replace(ESS.DataRows(I).Item("叠次名称") & "", "'", "''") & "' and 报型='" & Replace(ESS.DataRows(I).Item("报型") & "", "'", "''") & "' and " & Sqladd
        BX = Functions.Execute("Data", "select min(版别) as A,max(版别) as B from YS_叠版数据 where " & BXB & " and 版别<>'中缝'")
        Functions.Execute("Command", "update ys_版面数据 set 叠头版='" & Replace(BX.DataRows(0).Item("A") & "", "'", "''") & "' where " & BXB)
        Functions.Execute("Command", "update ys_版面数据 set 叠尾版='" & Replace(BX.DataRows(0).Item("B") & "", "'", "''") & "' where " & BXB)
      Next
    End If
  End Function
End Module
