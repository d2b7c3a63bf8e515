' Builds Chart1 and Chart2 on form 输出 from the rows of table 输出_Table1, and sets Chart2's size.
' ATOCHART reads the form's controls on every call and passes the picked names through CtoN, using
' each result as a column name. It then clears and refills both charts in the same way: either a
' pie from one value column, or series on a primary axis and an optional secondary axis.
' ATOCHARTWH only sets Chart2's width and height. Option Compare Text makes the =, <> and Select
' Case string tests below ignore case, but it does not affect String.Contains or EndsWith.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    Function ATOCHART(ByVal Args() As Object)
        Dim f As Foxtable.WinForm.Form = Forms("输出")
        Dim t As Foxtable.Table
        Dim i, j, n As Integer
        Dim s, c, w, fmt As String
        Dim ss() As String

        Dim cs As String = f.Controls("ComboBox1").Value
        Dim css As String = f.Controls("CheckedComboBox1").Value
        ' With either pick empty, the option groups are disabled and both charts keep what they
        ' last showed, because no series are cleared on this path.
        If cs = "" Or css = "" Then
            f.Controls("GroupBox1").Enabled = False
            f.Controls("GroupBox3").Enabled = False
            f.Controls("GroupBox4").Enabled = False
            f.Controls("GroupBox5").Enabled = False
            Return Nothing
        End If

        f.Controls("GroupBox1").Enabled = True
        f.Controls("GroupBox4").Enabled = True
        f.Controls("GroupBox5").Enabled = True


        t = Tables("输出_Table1")
        Const ColNameFunction As String = "CtoN"
        ' s is the category column used for legends and X labels. The value of c set here is
        ' overwritten in both branches before it is read.
        s = Functions.Execute(ColNameFunction, t, cs)
        c = Functions.Execute(ColNameFunction, t, css)

        ' Chart1 and Chart2 get the same settings and series; only ATOCHARTWH makes their sizes
        ' differ.
        For j = 1 To 2
            Dim ch As Foxtable.WinForm.Chart = f.Controls("Chart" & j)
            ch.HeaderText = f.Controls("TextBox4").Value '图表顶部文字
            ch.FooterText = f.Controls("TextBox5").Value '图表底部文字
            ' The three radio buttons are tested separately, so if none is checked the chart keeps
            ' its previous ChartType.
            If f.Controls("RadioButton1").Checked = True Then
                ch.ChartType = Foxtable.ChartTypeEnum.column '柱状图
            End If

            If f.Controls("RadioButton2").Checked = True Then
                ch.ChartType = Foxtable.ChartTypeEnum.line   '折线图
            End If
            If f.Controls("RadioButton3").Checked = True Then
                ch.ChartType = Foxtable.ChartTypeEnum.pie   '饼图
            End If

            '指标样式
            ch.AxisX.AnnoWithLabels = False
            If f.Controls("CheckBox1").Checked = True Then  '三维效果
                ch.VisualEffect = True
            Else
                ch.VisualEffect = False
            End If

            ' Stacking is switched on or off for the primary and secondary series lists together.
            If f.Controls("CheckBox2").Checked = True Then  '堆成柱状图
                ch.Stacked = True
                ch.Stacked2 = True
            Else
                ch.Stacked = False
                ch.Stacked2 = False
            End If

            If f.Controls("CheckBox3").Checked = True Then  '水平显示
                ch.InVerted = True
            Else
                ch.InVerted = False
            End If

            If f.Controls("CheckBox5").Checked = True Then  '显示图例
                ch.LegendVisible = True
                ' This match ignores case under Option Compare Text; any other value leaves
                ' LegendCompass as it was.
                Select Case f.Controls("ComboBox2").Value    '图例位置
                    Case "上边"
                        ch.LegendCompass = Foxtable.CompassEnum.north
                    Case "下边"
                        ch.LegendCompass = Foxtable.CompassEnum.south
                    Case "左边"
                        ch.LegendCompass = Foxtable.CompassEnum.west
                    Case "右边"
                        ch.LegendCompass = Foxtable.CompassEnum.East
                End Select
            Else
                ch.LegendVisible = False
            End If


            '删除 SeriesList 和 SeriesList2 中的所有 ChartSeries。
            ch.SeriesList.Clear()
            ch.SeriesList2.Clear()

            ' In a pie only the first picked value column is used, and each table row becomes its
            ' own one-point series, so the legend lists rows. The label shows each row's share of
            ' the column total: values 30 and 70 give a total of 100 and labels 30% and 70%.
            If f.Controls("RadioButton3").Checked = True Then  '饼图
                ss = css.Split(",") '将多选择的数据转换成组
                css = ss(0)
                c = Functions.Execute(ColNameFunction, t, css)
                Dim division As Double
                division = t.Compute("Sum(" & c & ")") '同期总和

                For Each r As Row In t.Rows
                    Dim cSeries As Foxtable.WinForm.ChartSeries = ch.SeriesList.Add   '增加系列

                    cSeries.Length = 1    '某一组
                    cSeries.Text = r(s)  '对应图例
                    cSeries.Y(0) = r(c) '数据区域
                    If f.Controls("CheckBox4").Checked = True Then
                        cSeries.DataLabelText = "  " & r(s) & " " & Format(r(c) / division, "Percent")

                        cSeries.DataLabelCompass = Foxtable.LabelCompassEnum.center
                    End If

                Next
            Else
                Dim css2 As String = f.Controls("CheckedComboBox2").Value  '次坐标序列
                ' Secondary series are built first so that the primary loop can skip their names
                ' through s3. ChartType2 is column when RadioButton4 is checked and line
                ' otherwise.
                If css2 <> "" Then ' 如果选择了次坐标序列
                    If f.Controls("RadioButton4").Checked = True Then
                        ch.ChartType2 = Foxtable.ChartTypeEnum.column
                    Else
                        ch.ChartType2 = Foxtable.ChartTypeEnum.line
                    End If
                    ss = css2.Split(",") '将多选择的数据转换成组
                    For Each r As String In ss
                        Dim cSeries2 As Foxtable.WinForm.ChartSeries = ch.SeriesList2.Add   '增加系列
                        cSeries2.Text = r '图例
                        cSeries2.Length = t.Rows.Count    '设置一组多少
                        c = Functions.Execute(ColNameFunction, t, r)

                        For n = 0 To t.Rows.Count - 1
                            cSeries2.X(n) = n   '不设置X轴的值则自动编号
                            ' Columns whose names contain one of these fragments, or end with one
                            ' of these suffixes, are treated as ratios. Their values are
                            ' multiplied by 100 and then rounded to two places, so 0.1234 becomes
                            ' 12.34 and is labelled with a percent sign. These tests are
                            ' case-sensitive despite Option Compare Text.
                            If c.Contains("stp") Or c.Contains("cle") Or c.Contains("gpr") Or c.Contains("gdr") Or c.Contains("hp") Or c.Contains("vp") Or c.Contains("jgbl") Or c.Contains("febl") Or c.Contains("jgbh") Or c.Contains("febh") Or c.Contains("zzl") Or c.Contains("广告占版率") Or c.EndsWith("贡献率") Or c.EndsWith("占比") Or c.EndsWith("增幅") Then
                                cSeries2.Y(n) = Math.Round(t.Rows(n)(c) * 100, 2) '数据区域
                                w = "{#YVAL}%"
                            Else
                                cSeries2.Y(n) = Math.Round(t.Rows(n)(c), 2) '数据区域
                                w = "{#YVAL}"
                            End If

                        Next n
                        ' w depends only on c, so the value from the last row suits the whole
                        ' series; with no rows, w keeps whatever it held before.
                        If f.Controls("CheckBox4").Checked = True Then '显示数据
                            cSeries2.DataLabelText = w
                            cSeries2.DataLabelCompass = Foxtable.LabelCompassEnum.north
                        End If
                    Next r
                    ch.AxisY2.Text = f.Controls("TextBox2").Value '副坐标名称
                End If
                ch.Enabled = True '主扇面在边后启用
                ss = css.Split(",") '将多选择的数据转换成组
                ' The commas around each name let a secondary name match only whole, as ",name,".
                ' Every value column also picked for the secondary axis is skipped here, so it is
                ' drawn once.
                Dim s3 As String = "," & css2 & ","  '主扇面序行前先寻找是否有排除的
                For Each r As String In ss
                    If Not s3.Contains("," & r & ",") Then
                        Dim cSeries As Foxtable.WinForm.ChartSeries = ch.SeriesList.Add   '增加系列
                        cSeries.Text = r '图例
                        cSeries.Length = t.Rows.Count    '设置一组多少
                        c = Functions.Execute(ColNameFunction, t, r)

                        For i = 0 To t.Rows.Count - 1
                            cSeries.X(i) = i   '不设置X轴的值则自动编号
                            ' This is the same ratio test and scaling as for the secondary series.
                            If c.Contains("stp") Or c.Contains("cle") Or c.Contains("gpr") Or c.Contains("gdr") Or c.Contains("hp") Or c.Contains("vp") Or c.Contains("jgbl") Or c.Contains("febl") Or c.Contains("jgbh") Or c.Contains("febh") Or c.Contains("zzl") Or c.Contains("广告占版率") Or c.EndsWith("贡献率") Or c.EndsWith("占比") Or c.EndsWith("增幅") Then
                                cSeries.Y(i) = Math.Round(t.Rows(i)(c) * 100, 2) '数据区域
                                w = "{#YVAL}%"
                            Else
                                cSeries.Y(i) = Math.Round(t.Rows(i)(c), 2) '数据区域
                                w = "{#YVAL}"
                            End If
                        Next i
                        If f.Controls("CheckBox4").Checked = True Then '显示数据
                            cSeries.DataLabelText = w
                            cSeries.DataLabelCompass = Foxtable.LabelCompassEnum.north
                        End If
                    End If
                Next r

                ' The primary axis title is shown only when a secondary axis exists; otherwise it
                ' is cleared.
                If css2 <> "" Then
                    ch.AxisY.Text = f.Controls("TextBox1").Value '主纵坐标名称
                Else
                    ch.AxisY.Text = "" '主纵坐标名称
                End If

                ' An empty rotation box leaves the chart's current angle unchanged.
                If f.Controls("NumericComboBox1").Value IsNot Nothing Then

                    ch.AxisX.AnnoRotation = CInt(f.Controls("NumericComboBox1").Value)
                End If


                If f.Controls("NumericComboBox2").Value IsNot Nothing Then

                    ch.AxisY.AnnoRotation = CInt(f.Controls("NumericComboBox2").Value)
                End If
                '如果想控制X轴上的标注内容，先要清除默认的值标签。
                ch.AxisX.ClearValueLabel()
                ' Point n of every series sits at X = n, so labelling value n with row n's
                ' category puts each category name under its points.
                For n = 0 To t.Rows.Count - 1
                    '为每个值设置值标签，如果不设置，则默认以值标签当作X轴的标注
                    ch.AxisX.SetValueLabel(n, t.Rows(n)(s))
                Next n
                ch.AxisX.AnnoWithLabels = True
                'X轴标注格式
                fmt = f.Controls("TextBox3").Value
                ' An empty format leaves the earlier AnnoFormatString and DateType in place.
                If fmt <> "" Then
                    If f.Controls("CheckBox6").Checked = True Then
                        ch.AxisX.DateType = True
                    Else
                        ch.AxisX.DateType = False
                    End If
                    ch.AxisX.AnnoFormatString = fmt
                End If
            End If

        Next
    End Function
    ''' <summary>
    ''' Sizes Chart2 from NumericComboBox3 and NumericComboBox4, using Chart1's width or height for
    ''' any box left empty. Chart1 itself is not resized.
    ''' </summary>
    Function ATOCHARTWH(ByVal Args() As Object)
        Dim ch As Foxtable.WinForm.Chart = Forms("输出").Controls("Chart2")
        Dim ww, wh As Integer
        ww = IIf(Forms("输出").Controls("NumericComboBox3").Value Is Nothing, Forms("输出").Controls("Chart1").Width, Forms("输出").Controls("NumericComboBox3").Value)
        wh = IIf(Forms("输出").Controls("NumericComboBox4").Value Is Nothing, Forms("输出").Controls("Chart1").height, Forms("输出").Controls("NumericComboBox4").Value)
        ch.Width = ww
        ch.Height = wh
    End Function
End Module
