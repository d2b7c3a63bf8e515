' After a cell changes, keeps 尺寸 and 面积 in step with 高, 宽 and 广告条数 and reprices the row. The price
' lookup finds the 价格体系 covering the row's 日期 for its 区域 and 媒体名称, then the matching 刊例价格 row,
' whose column named by 套色 gives the unit price. SqlValue escapes every value put into that SQL.
Option Compare Text
Imports System
Imports Foxtable
Partial Public Module UserCode

    '表的DataColChanged，单元格值更改后发生
    '通过e.DataRow和e.DataCol来获取要返回哪个行的哪个列的内容
    Public Sub DataColChanged(e As DataColEventArgs)
        Dim dr As DataRow =e.DataRow
        Select Case e.DataCol.Name
            ' Val makes e.g. 高 "2.50", 宽 "3" give 尺寸 "2.5×3".
            Case "高","宽" : dr("尺寸")=Val(dr("高"))&"×"&Val(dr("宽"))
            Case "广告类型","计价版位","规格","尺寸","计价周期","套色","广告条数","扣率","价格系数"
                If "规格,尺寸,广告条数".Contains(e.DataCol.Name)Then	'如果是当前更新的是“规格，尺寸，广告条数”这三个关联列
                    dr("面积")=Math.Round(dr("广告条数")*dr("高")*dr("宽"),2)
                End If
            
                Dim sql,where,priceSystem as String
                where="区域='"&SqlValue(dr("区域"))&"' and 媒体名称='"&SqlValue(dr("媒体名称"))&"'"	'定义条件
                sql="Select top 1 * from 采集_价格体系 where "& where & " and 起<='"&SqlValue(dr("日期"))&"' and 止>='"&SqlValue(dr("日期"))&"'"
                Dim dt as Datatable=Functions.Execute("Data",sql)		'返回符合条件的价格体系表
                ' With no matching price system the fees are left as they are.
                if dt.DataRows.Count =1 then			'如果有唯一的价格体系符合查询结果
                    priceSystem=dt.DataRows(0)("价格体系")				'当前的价格体系是唯一符合条件的结果
                    sql="Select top 1 * from 采集_刊例价格 where "& where & " and 价格体系='"&SqlValue(priceSystem)&"' and 广告类型='"&SqlValue(dr("广告类型"))&"' and 计价版位='"&SqlValue(dr("计价版位"))&"' and 规格='"&SqlValue(dr("规格"))&"' and 尺寸='"&SqlValue(dr("尺寸"))&"' and 适应周期 like '%"&SqlValue(dr("计价周期"))&"%'"  '将条件增加到下一步的条件中
                    dt=Functions.Execute("Data",sql)
                    if dt.DataRows.Count>0 then		'如果下一步结果有1条符合的记录
                        IF dr("套色")="黑白" OR dr("套色")="套红" OR dr("套色")="彩色" OR dr("套色")="豪华" Then
                            ' Only these four 套色 values name price columns; e.g. 2 ads at unit
                            ' price 300 give 600.
                            dr("刊例费用")=Math.Round(dr("广告条数")*dt.DataRows(0)(dr("套色")),2)
                        End if
                        dr("推算费用")=Math.Round(dr("刊例费用")*dr("扣率")*dr("价格系数"),2)
                    Else						'下一步的结果是空的时候，相关费用清零
                        dr("刊例费用")=0
                        dr("推算费用")=0
                    End if
                End if
        End Select
    End Sub

    '单引号加倍，作为SQL文本值使用
    Private Function SqlValue(ByVal v As Object) As String
        ' v & "" turns Nothing into ""; a'b becomes a''b.
        Return CStr(v & "").Replace("'", "''")
    End Function
End Module
