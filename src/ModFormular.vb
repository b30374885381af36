Imports TELLEVAN.DataBase

Public Module ModFormular

    ''' <summary>
    ''' Module-wide record that setParameter overwrites field by field. Any field that a given path
    ''' does not assign keeps its value from the previous call, so read it only right after
    ''' setParameter has run for the same bhao, xuhao and chejian.
    ''' </summary>
    Public theParameter As basicInfo
    Private ban As New ClsBan
    Public Structure basicInfo
        Public chejian As String
        Public banchang As Single
        Public zhouchang As Single
        Public caoxishu As Single
        Public lilun As Single
        Public ganggun As Single
        Public duhou As Single
        Public yanmoyudu As Single
        Public duniehoudu As Single
        Public dugehoudu As Single
        Public lilunzhijing As Single
        Public dukongwaijing As Single
        Public qiananshixiaohao As Single
        Public dianliumidu As Single
        Public outDianya As Single
        Public inDianya As Single
        Public anshi As Single
        Public dianliushijian As Single
        Public caodianliu As Single
        Public dianliushijian_nie As Single
        Public caodianliu_nie As Single
        Public anshi_nie As Single
        Public duhou_nie As Single
        Public zhouchang_nie As Single
    End Structure
    ''' <summary>
    ''' Factor multiplied into getBanmianUsing and getDuanmianUsing. It is zero until setParameter
    ''' runs, and setParameter resets it to zero for any chejian other than "0121" or "0122", which
    ''' makes getTongUsing return 0.
    ''' </summary>
    Public Bizhong As Single
    ''' <summary>
    ''' Assigned only for chejian "0121"; a "0122" call leaves the earlier value in place.
    ''' </summary>
    Public Bizhong_nie As Single
    Const tongBizhong As Single = 8.9
    Const nieBizhong As Single = 8.88
    Const geBizhong As Single = 7.19
    Const Pi As Single = 3.1415925
    ''' <summary>
    ''' 获取镀层金属的使用量
    ''' </summary>
    ''' <param name="banchang">版长</param>
    ''' <param name="zhouchang">周长</param>
    ''' <param name="duhou">镀厚度</param>
    ''' <param name="lilunzhijing">理论直径</param>
    ''' <param name="dukongwaijing">堵空外身外径</param>
    Public Function getTongUsing(ByVal banchang As Single, _
                                  ByVal zhouchang As Single, _
                                  ByVal duhou As Single, _
                                  ByVal lilunzhijing As Single, _
                                  ByVal dukongwaijing As Single) As Single

        ' Adds the body and end amounts, each already divided by 1000, then divides once more by
        ' 1000. The result depends on Bizhong having been set by setParameter.
        Return (getBanmianUsing(banchang, zhouchang, duhou) + _
        getDuanmianUsing(lilunzhijing, dukongwaijing, duhou)) / 1000

    End Function
    ''' <summary>
    ''' 获取筒身用量
    ''' </summary>
    ''' <param name="banchang">版长</param>
    ''' <param name="zhouchang">周长</param>
    ''' <param name="duhou">镀厚度</param>
    Private Function getBanmianUsing(ByVal banchang As Single, _
                                   ByVal zhouchang As Single, _
                                   ByVal duhou As Single) As Single
        ' Example: banchang 1000, zhouchang 600, duhou 0.1 and Bizhong 8.9 give
        ' 1000*600*0.1*8.9/1000 = 534.
        Return banchang * zhouchang * duhou * Bizhong / 1000
    End Function
    ''' <summary>
    ''' 获取端头的镀铬液的用量
    ''' </summary>
    ''' <param name="lilunzhijing">理论直径</param>
    ''' <param name="dukongwaijing">堵空外径</param>
    ''' <param name="duhou">镀厚度</param>
    Private Function getDuanmianUsing(ByVal lilunzhijing As Single, _
                                    ByVal dukongwaijing As Single, _
                                    ByVal duhou As Single) As Single
        ' Ring area between radius lilunzhijing/2 and (dukongwaijing+20)/2, times Pi, duhou and
        ' Bizhong, doubled, scaled by 1.5 and divided by 1000. Example: 200 and 80 give
        ' (100^2-50^2)*Pi ≈ 23562; times 0.1 and 8.9 that is about 20970, and *3/1000 ≈ 62.9. The
        ' result is negative when the inner radius is larger than the outer one.
        getDuanmianUsing = ((lilunzhijing / 2) ^ 2 - _
           ((dukongwaijing + 20) / 2) ^ 2) * Pi * duhou * Bizhong * 2 * 1.5 / 1000
    End Function
    ''' <summary>
    ''' 获取添加剂的使用量
    ''' </summary>
    ''' <param name="anshi">按时</param>
    ''' <param name="qiananshixiaohao">每千安时消耗</param>
    Public Function getTjjUsing(ByVal anshi As Single, ByVal qiananshixiaohao As Single) As Single
        ' Both inputs are scaled down by 1000 before multiplying, so anshi 50000 with
        ' qiananshixiaohao 200 gives 50*0.2 = 10.
        getTjjUsing = anshi / 1000 * (qiananshixiaohao / 1000)


    End Function
    ''' <summary>
    ''' 获取电的使用量
    ''' </summary>
    ''' <param name="caodianliu">槽电流</param>
    ''' <param name="outDianya">槽输出电压</param>
    ''' <param name="inDianya">槽输入电压</param>
    ''' <param name="dianliushijian">电流时间</param>
    Public Function getElectricityUsing(ByVal caodianliu As Single, ByVal outDianya As Single, _
                                        ByVal inDianya As Single, ByVal dianliushijian As Single) As Single
        ' Multiplies caodianliu by outDianya/inDianya and then by time, so 300*12/380*2 ≈ 18.9.
        ' Single division by a zero inDianya yields Infinity or NaN rather than an exception.
        Return caodianliu * outDianya / inDianya * dianliushijian


    End Function
    ''' <summary>
    ''' 获取砂纸的用量
    ''' </summary>
    ''' <param name="banchang">版长</param>
    ''' <param name="zhouchang">周长</param>
    ''' <param name="cj">车间</param>
    Public Function getSandPaperUsing(ByVal banchang As Single, ByVal zhouchang As Single, ByVal cj As String) As Single
        ' Area banchang*zhouchang divided by 1,000,000, times the value ban.clxx returns for cj
        ' and the key "砂纸". For example, 1000 by 600 gives a factor of 0.6.
        Return banchang * zhouchang / 1000000 * ban.clxx(cj, "砂纸")
    End Function

    ''' <summary>
    ''' Fills theParameter from queries run in a fixed order: roll position, then machining or
    ''' grinding record, then product master, then 槽号设置, whose formulas need the diameters read
    ''' earlier. Each query goes through cmd when one is given, and otherwise through the overload
    ''' that takes no command.
    ''' </summary>
    Public Sub setParameter(ByVal bhao As String, ByVal xuhao As String, _
                            ByVal chejian As String, ByVal theCao As String, Optional ByVal midu As String = "", Optional ByVal cmd As SqlClient.SqlCommand = Nothing)
        Dim sql As String = ""
        Dim dt As DataTable
        Dim banInfo As struBan
        ' Sets theParameter.chejian and the Bizhong factors; for any other code,
        ' theParameter.chejian is left unchanged.
        Select Case chejian
            Case "0121"
                theParameter.chejian = "0"
                Bizhong_nie = nieBizhong
                Bizhong = tongBizhong

            Case "0122"
                theParameter.chejian = "2"
                Bizhong = geBizhong
            Case Else
                Bizhong = 0
        End Select

        If Not cmd Is Nothing Then
            banInfo = ban.queryBanBasicInfo(bhao, cmd)
            theParameter.banchang = banInfo.bchang
            Select Case chejian
                Case "0121", "0122"
                    ' Doubling single quotes keeps bhao and xuhao inside their SQL string
                    ' literals. Rows count when State is 0 or NULL.
                    sql = "select * from 生产_辊位置表 where " & _
                          "(dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and " & _
                          " 版号='" & Replace(bhao, "'", "''") & "' and 序号='" & Replace(xuhao, "'", "''") & "'"


            End Select
            dt = g_data.GetDataTable(cmd, sql)
        Else
            banInfo = ban.queryBanBasicInfo(bhao)
            theParameter.banchang = banInfo.bchang
            Select Case chejian
                Case "0121", "0122"
                    sql = "select * from 生产_辊位置表 where " & _
                          "(dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and " & _
                          " 版号='" & Replace(bhao, "'", "''") & "' and 序号='" & Replace(xuhao, "'", "''") & "'"

            End Select
            dt = g_data.GetDataTable(sql)
        End If

        ' Only the first row is read. 成活尺寸 feeds lilun, lilunzhijing and zhouchang (diameter times
        ' Pi, so 200 gives about 628.3). With no row, all of these become 0.
        If dt.Rows.Count > 0 Then
            Dim dgCXC As Single
            dgCXC = Tools.GetNum(dt.Rows(0)("成活尺寸"))
            theParameter.zhouchang = dgCXC * Pi
            theParameter.lilun = dgCXC
            theParameter.lilunzhijing = dgCXC
            theParameter.dugehoudu = Tools.GetNum(dt.Rows(0)("铬厚度"))
        Else
            theParameter.zhouchang = 0
            theParameter.lilun = 0
            theParameter.lilunzhijing = 0
            theParameter.dugehoudu = 0
        End If
        Select Case chejian
            Case "0121"
                ' For "0121" only the newest record by 日期 is taken, while "0122" takes whichever
                ' row comes first.
                sql = "select top 1 * from 电子档案_机加工 where  " & _
                      "(dbo.[电子档案_机加工].[State] =0 or dbo.[电子档案_机加工].[State] is null) and " & _
                      " 版号='" & Replace(bhao, "'", "''") & "' and 序号='" & Replace(xuhao, "'", "''") & "' order by 日期 desc"
            Case "0122"
                sql = "select * from 电子档案_研磨操作 where " & _
                      "(dbo.[电子档案_研磨操作].[State] =0 or dbo.[电子档案_研磨操作].[State] is null) and " & _
                      " 版号='" & Replace(bhao, "'", "''") & "' and 序号='" & Replace(xuhao, "'", "''") & "'"
        End Select
        If Not cmd Is Nothing Then
            dt = g_data.GetDataTable(cmd, sql)
        Else
            dt = g_data.GetDataTable(sql)
        End If
        If dt.Rows.Count > 0 Then
            Dim d() As String
            ' Only the text before the first comma is used. Split on an empty string still returns
            ' one element, so d(0) always exists.
            d = Split(Tools.GetTxt(dt.Rows(0)("加工后尺寸")), ",")
            theParameter.ganggun = Tools.GetNum(d(0))

        Else
            theParameter.ganggun = 0

        End If

        Select Case chejian
            Case "0121", "0122"
                ' charindex matches xuhao anywhere inside 序号, so a short xuhao can also match a
                ' longer value that contains it.
                sql = "select * from 生产_产品资料主表 where 版号='" & Replace(bhao, "'", "''") & "'  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) and charindex('" & Replace(xuhao, "'", "''") & "',序号)>0"
        End Select
        If Not cmd Is Nothing Then
            dt = g_data.GetDataTable(cmd, sql)
        Else
            dt = g_data.GetDataTable(sql)
        End If
        If dt.Rows.Count > 0 Then
            Dim d() As String
            d = Split(Tools.GetTxt(dt.Rows(0)("堵头")), ",")
            theParameter.dukongwaijing = Tools.GetNum(d(0))

        Else
            theParameter.dukongwaijing = 0
        End If

        ''''''槽号设置
        sql = "select * from 生产_槽号设置 where 车间='" & Replace(chejian, "'", "''") & "' and 设备号='" & Replace(theCao, "'", "''") & "'"
        If Not cmd Is Nothing Then
            dt = g_data.GetDataTable(cmd, sql)
        Else
            dt = g_data.GetDataTable(sql)
        End If
        ' With no matching 槽号设置 row nothing below runs, and every derived field keeps the value
        ' from the previous call.
        If dt.Rows.Count > 0 Then
            theParameter.caoxishu = Tools.GetNum(dt.Rows(0)("系数"))
            theParameter.yanmoyudu = Tools.GetNum(dt.Rows(0)("研磨余量"))
            theParameter.duniehoudu = Tools.GetNum(dt.Rows(0)("镀镍厚度"))
            ' A non-empty midu argument takes precedence over the stored 电流密度.
            If midu <> "" Then
                theParameter.dianliumidu = Tools.GetNum(midu)
            Else
                theParameter.dianliumidu = Tools.GetNum(dt.Rows(0)("电流密度"))
            End If


            Select Case chejian
                Case "0121"
                    theParameter.zhouchang = theParameter.lilun * Pi
                    ' Example: lilun 200, ganggun 199 and yanmoyudu 10 give duhou 0.5+0.1 = 0.6.
                    ' With banchang 1000 and caoxishu 50, anshi = 1000*628.3*0.6*100/50/1000 ≈
                    ' 754. A dianliumidu of 20 gives caodianliu 10*6.283*20 ≈ 1257, so
                    ' dianliushijian ≈ 0.6.
                    theParameter.duhou = (theParameter.lilun - theParameter.ganggun) / 2 + theParameter.yanmoyudu / 100
                    theParameter.anshi = theParameter.banchang * theParameter.zhouchang * theParameter.duhou * 100 / theParameter.caoxishu / 1000
                    theParameter.caodianliu = theParameter.banchang / 100 * theParameter.zhouchang / 100 * theParameter.dianliumidu
                    ' A zero caodianliu (for example, zhouchang 0 when no roll row was found)
                    ' makes this Single division return Infinity or NaN, not an error.
                    theParameter.dianliushijian = theParameter.anshi / theParameter.caodianliu
                    ' The *_nie set repeats the calculation on the ganggun diameter, with
                    ' duniehoudu as the thickness.
                    theParameter.zhouchang_nie = theParameter.ganggun * Pi
                    theParameter.duhou_nie = theParameter.duniehoudu / 100
                    theParameter.anshi_nie = theParameter.banchang * theParameter.zhouchang_nie * theParameter.duniehoudu * 100 / theParameter.caoxishu / 1000
                    theParameter.caodianliu_nie = theParameter.banchang / 100 * theParameter.zhouchang_nie / 100 * theParameter.dianliumidu
                    theParameter.dianliushijian_nie = theParameter.anshi_nie / theParameter.caodianliu_nie

                Case "0122"
                    theParameter.zhouchang = theParameter.lilun * Pi
                    theParameter.duhou = theParameter.dugehoudu / 100
                    theParameter.anshi = theParameter.banchang * theParameter.zhouchang * theParameter.dugehoudu * 100 / theParameter.caoxishu / 1000
                    theParameter.caodianliu = theParameter.banchang / 100 * theParameter.zhouchang / 100 * theParameter.dianliumidu
                    ' Here the time is read from the 镀铬时间 column instead of being derived from
                    ' anshi and caodianliu, and the *_nie fields are not touched.
                    theParameter.dianliushijian = Tools.GetNum(dt.Rows(0)("镀铬时间"))

            End Select
            ' These three are read for both codes, after the Select, from the same 槽号设置 row.
            theParameter.qiananshixiaohao = Tools.GetNum(dt.Rows(0)("添加剂消耗"))
            theParameter.outDianya = Tools.GetNum(dt.Rows(0)("槽输出电压"))
            theParameter.inDianya = Tools.GetNum(dt.Rows(0)("槽输入电压"))
        End If



    End Sub

End Module
