Imports System.Data.SqlClient
Imports TELLEVAN.CommonClass.clsEmployee
Imports TELLEVAN.DataBase
Partial Public Class ClsBan

    ''' <summary>
    ''' 获取插入版单的sql
    ''' </summary>
    ''' <param name="cmd">cmd不为null时，用该命令执行查询</param>
    ''' <param name="theBan">包含版单信息的版单结构体</param>
    ''' <param name="jiehuoren">解货人 
    ''' 业务员字段内容为解货人；解货人不为""时，设置解货状态为“已解货”，否则该字段为null
    ''' </param>
    ''' <history>
    ''' 156版单表添加Sfjh字段 20160112
    ''' </history>
    Public Function getInsertSql(ByVal cmd As SqlCommand, ByVal theBan As struBan, ByVal jiehuoren As String) As String

        ' s accumulates the whole INSERT text, and strs is shared by every slash-separated field
        ' below. Each of those blocks re-splits strs and resizes it before reading, so no block
        ' depends on what an earlier one left in it.
        Dim s As String = ""
        Dim strs() As String
        Dim zhengyinwu As String

        Dim SheJiren As String
        Dim dt As DataTable
        Dim sql As String


        ' The column list fixes the order of the values appended afterwards. Each block from
        ' banhao down to Sfjh adds exactly one value followed by a comma; the last one is followed
        ' by the closing parenthesis instead. Adding, removing or moving a column therefore needs
        ' the same change at the matching place in the values part, or every later value lands in
        ' the wrong column.
        s = "insert into WorkSystem("
        s += "banhao,"
        s += "hetongbh,"
        s += "yuanbanhao,"
        s += "zhshu,"
        s += "xh,"
        s += "yanse,"
        s += "gongyi,"
        s += "diaokegongyi,"
        s += "pming,"
        s += "khming,"
        s += "banlei,"
        s += "guilei,"
        s += "fenlei,"
        s += "scb,"
        s += "bsc,"
        s += "zhuangtai,"
        s += "sendpttime,"
        s += "jgrqi,"
        s += "yfrqi,"
        s += "rukurqi,"
        s += "fbrqi,"
        s += "ywtjrqi,"
        s += "jiaohuofs,"
        s += "yinshualb,"
        s += "ccxtzs,"
        s += "daixing,"
        s += "yinshuafs,"
        s += "chengyinwu,"
        s += "youme,"
        s += "shejilx,"
        s += "shejiren,"
        s += "tiaomabh,"
        s += "zhenghao,"
        s += "danyuancc,"
        s += "toumingbian,"
        s += "makexian,"
        s += "zhibanziliao,"
        s += "bchang,"
        s += "zhchang,"
        s += "dizeng,"
        s += "zhjing,"
        s += "bangunly,"
        s += "zidailiaozs,"
        s += "zidailiaoxh,"
        s += "zidailiaowz,"
        s += "dutou,"
        s += "jiancao,"
        s += "bihouyq,"
        s += "dongpinghegqy,"
        s += "banleibie,"
        s += "tuzhihao,"
        s += "zuogaoqy,"
        s += "diaokeyq,"
        s += "jijiayq,"
        s += "dutongqy,"
        s += "dugeyq,"
        s += "dayangyq,"
        s += "fabanyq,"
        s += "hengpai,"
        s += "shupai,"
        s += "paibancx,"
        s += "chuxueyanse,"
        s += "jiancexian,"
        s += "jiancexianwz,"
        s += "makexianjl,"
        s += "guangdian,"
        s += "shidiaokuai,"
        s += "wufengsm,"
        s += "paibanneicx,"
        s += "yblb,"
        s += "pb,"
        s += "czb,"
        s += "chongzhi,"
        s += "duopinzhong,"
        s += "jiezhou,"
        s += "djbm,"
        s += "fgyy,"
        s += "tdyy,"
        s += "paibantu,"
        s += "lianxiren,"
        s += "dianhua,"
        s += "ywy,"
        s += "shgr,"
        s += "jshr,"
        s += "hg,"
        s += "tx,"
        s += "Gytx,"
        s += "gyhg,"
        s += "gypb,"
        s += "gyjj,"
        s += "gydt,"
        s += "gyym,"
        s += "gytp,"
        s += "gydd,"
        s += "gydl,"
        s += "gylp,"
        s += "wygy,"
        s += "zjgy,"
        s += "diaokeshendu,"
        s += "company,"
        s += "llcc,"
        s += "chcc,"
        s += "zhangli,"
        s += "libian,"
        s += "shidiaokuaiwz,"
        s += "beizhu,"
        s += "tj,"
        s += "dengji,"
        s += "BanType,"
        s += "xinliaozs,"
        s += "zzbPlanTime,"
        s += "Sfjh)"
        ' From here each field follows one pattern. If it compares unequal to Nothing, its text is
        ' wrapped in single quotes with embedded quotes doubled, so a'b is written as 'a''b'.
        ' Otherwise the literal null is written. VB treats a String equal to Nothing and "" alike,
        ' so an empty text field also becomes null.
        s += " values ("
        '设置默认值
        If theBan.banhao <> Nothing Then
            ' banhao is written as null when empty. The progress-table query below still runs with
            ' it, and it is the key getUpdateSql later uses in its WHERE clause.
            s += "'" + Replace(theBan.banhao, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.hetongbh <> Nothing Then
            s += "'" + Replace(theBan.hetongbh, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.yuanbanhao <> Nothing Then
            s += "'" + Replace(theBan.yuanbanhao, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.zhshu <> Nothing Then
            ' zhshu is appended without quotes, so its text form goes straight into the statement
            ' and must read as a SQL number. The same holds for bchang, zhchang, dizeng, zhjing,
            ' hengpai, shupai, paibancx, paibanneicx, duopinzhong and jiezhou.
            s += "" & theBan.zhshu & ","
        Else
            s += "null,"
        End If
        If theBan.xh <> Nothing Then
            s += "'" + Replace(theBan.xh, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.yanse <> Nothing Then
            s += "'" + Replace(theBan.yanse, "'", "''") + "',"
        Else
            s += "null,"
        End If
        ''读取进度库中，对应版号的画稿系数
        sql = "select 画稿系数 from 生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  版号='" & Replace(theBan.banhao, "'", "''") & "'"
        ' The gongyi column is not taken from theBan. It comes from 画稿系数 of the 生产_生产进度表 row with
        ' this banhao whose State is 0 or null. With a cmd, the query goes through
        ' g_Data.GetDataTable(cmd, sql) and runs on the caller's command; without one, the
        ' one-argument overload is used.
        If cmd Is Nothing Then
            dt = g_Data.GetDataTable(sql)
        Else
            dt = g_Data.GetDataTable(cmd, sql)
        End If
        ' Only the first matching row is read, and when nothing matches gongyi becomes null.
        ' Tools.GetTxt turns the cell into text before the quotes are doubled.
        If dt.Rows.Count > 0 Then
            s += "'" + Replace(TELLEVAN.DataBase.Tools.GetTxt(dt.Rows(0).Item("画稿系数")), "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.diaokegongyi <> Nothing Then
            s += "'" + Replace(theBan.diaokegongyi, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.pming <> Nothing Then
            s += "'" + Replace(theBan.pming, "'", "''") + "',"
        Else
            s += "null,"
        End If
        ' khming holds a code, and the name returned by getKehuNameByNum is stored in its place.
        ' Every lookup below forwards cmd when one was given and Nothing otherwise. Each lookup
        ' result is quoted without a null branch, so an empty result still gives '' rather than
        ' null; only an input code equal to Nothing yields null.
        If theBan.khming <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getKehuNameByNum(theBan.khming, Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getKehuNameByNum(theBan.khming, cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        ' banlei and fenlei go through different helpers, getBanGeWenNameByNum and
        ' getYingBanNameByNum, both with the field argument 类别名称. The stored text is whatever
        ' those helpers return for the code.
        If theBan.banlei <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getBanGeWenNameByNum(theBan.banlei, "类别名称", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getBanGeWenNameByNum(theBan.banlei, "类别名称", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        ' guilei is resolved by getOtherName with the key "zhibanMode" and field "cText". The same
        ' helper, with other keys, resolves jiaohuofs, yinshualb, daixing, yinshufs, shejilx,
        ' bangunly, banleibie and jiancexianwz, as well as parts of several slash-separated
        ' fields.
        If theBan.guilei <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.guilei, "zhibanMode", "cText", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.guilei, "zhibanMode", "cText", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        If theBan.fenlei <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getYingBanNameByNum(theBan.fenlei, "类别名称", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getYingBanNameByNum(theBan.fenlei, "类别名称", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        ' scb and bsc are both department codes resolved through getBumenNameByNum with field
        ' cDeptName.
        If theBan.scb <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getBumenNameByNum(theBan.scb, "cDeptName", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getBumenNameByNum(theBan.scb, "cDeptName", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        If theBan.bsc <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getBumenNameByNum(theBan.bsc, "cDeptName", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getBumenNameByNum(theBan.bsc, "cDeptName", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        If theBan.zhuangtai <> Nothing Then
            s += "'" + Replace(theBan.zhuangtai, "'", "''") + "',"
        Else
            s += "null,"
        End If
        ' sendpttime has no source field. It is always the result of toolsfrm.GetServerTime,
        ' quoted, so every inserted row receives a value here.
        s += "'" & toolsfrm.GetServerTime & "',"
        ' The date fields jgrqi, yfrqi, rukurqi, fbrqi and ywtjrqi are copied as quoted text
        ' exactly as they arrive; no date formatting is applied in this method.
        If theBan.jgrqi <> Nothing Then
            s += "'" + Replace(theBan.jgrqi, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.yfrqi <> Nothing Then
            s += "'" + Replace(theBan.yfrqi, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.rukurqi <> Nothing Then
            s += "'" + Replace(theBan.rukurqi, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.fbrqi <> Nothing Then
            s += "'" + Replace(theBan.fbrqi, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.ywtjrqi <> Nothing Then
            s += "'" + Replace(theBan.ywtjrqi, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.jiaohuofs <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.jiaohuofs, "JiaoHuoType", "cText", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.jiaohuofs, "JiaoHuoType", "cText", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        If theBan.yinshualb <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.yinshualb, "YinShuaType", "cText", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.yinshualb, "YinShuaType", "cText", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        If theBan.ccxtzs <> Nothing Then
            s += "'" + Replace(theBan.ccxtzs, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.daixing <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.daixing, "DaiType", "cText", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.daixing, "DaiType", "cText", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        ' The struct field yinshufs feeds the column yinshuafs. The two spellings differ, and the
        ' column name matches the one getUpdateSql writes.
        If theBan.yinshufs <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.yinshufs, "YinShuaMode", "cText", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.yinshufs, "YinShuaMode", "cText", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        ' chengyinwu holds a code and a text separated by "/". After the split, ReDim Preserve
        ' strs(1) forces exactly two slots: a missing second part becomes Nothing and any third
        ' part is dropped. Only the first part is resolved, under ChengYinWu. For example, "7"
        ' gives the resolved name of 7 followed by "/", and "7/x/y" keeps only "7" and "x".
        If theBan.chengyinwu <> Nothing Then
            strs = Split(theBan.chengyinwu, "/")
            ReDim Preserve strs(1)
            If cmd Is Nothing Then
                zhengyinwu = "" & _
                       ClsEmployee.getOtherName(strs(0), "ChengYinWu", "cText", Nothing) & "/" & _
                       strs(1) & ""
            Else
                zhengyinwu = "" & _
                       ClsEmployee.getOtherName(strs(0), "ChengYinWu", "cText", cmd) & "/" & _
                       strs(1) & ""
            End If
            ' The quotes are doubled once on the joined text, which covers both the lookup result
            ' and the raw second part.
            s += "'" & Replace(zhengyinwu, "'", "''") & "',"
        Else
            s += "null,"
        End If
        If theBan.youme <> Nothing Then
            s += "'" + Replace(theBan.youme, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.shejilx <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.shejilx, "SheJiType", "cText", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.shejilx, "SheJiType", "cText", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        ' shejiren is resolved to a name through getRenByNum, and shgr is resolved the same way
        ' further down. jshr, by contrast, is stored exactly as given.
        If theBan.shejiren <> Nothing Then
            If cmd Is Nothing Then
                SheJiren = ClsEmployee.getRenByNum(theBan.shejiren, Nothing)
            Else
                SheJiren = ClsEmployee.getRenByNum(theBan.shejiren, cmd)
            End If
            s += "'" & Replace(SheJiren, "'", "''") & "',"
        Else
            s += "null,"
        End If
        If theBan.tiaomabh <> Nothing Then
            s += "'" + Replace(theBan.tiaomabh, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.zhenghao <> Nothing Then
            s += "'" + Replace(theBan.zhenghao, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.danyuancc <> Nothing Then
            s += "'" + Replace(theBan.danyuancc, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.toumingbian <> Nothing Then
            s += "'" + Replace(theBan.toumingbian, "'", "''") + "',"
        Else
            s += "null,"
        End If
        Dim Makexian As String
        ' makexian has two coded parts, each resolved under its own key: the first under Mkx, the
        ' second under MkxWz. A value without "/" still yields the first name plus "/", and the
        ' second lookup then receives Nothing.
        If theBan.makexian <> Nothing Then
            strs = Split(theBan.makexian, "/")
            ReDim Preserve strs(1)
            If cmd Is Nothing Then
                Makexian = "" & _
                       ClsEmployee.getOtherName(strs(0), "Mkx", "cText", Nothing) & "/" & _
                       ClsEmployee.getOtherName(strs(1), "MkxWz", "cText", Nothing) & ""
            Else
                Makexian = "" & _
                       ClsEmployee.getOtherName(strs(0), "Mkx", "cText", cmd) & "/" & _
                       ClsEmployee.getOtherName(strs(1), "MkxWz", "cText", cmd) & ""
            End If
            s += "'" & Replace(Makexian, "'", "''") & "',"
        Else
            s += "null,"
        End If
        If theBan.zhibanziliao <> Nothing Then
            s += "'" + Replace(theBan.zhibanziliao, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bchang <> Nothing Then
            s += "" & theBan.bchang & ","
        Else
            s += "null,"
        End If
        If theBan.zhchang <> Nothing Then
            s += "" & theBan.zhchang & ","
        Else
            s += "null,"
        End If
        If theBan.dizeng <> Nothing Then
            s += "" & theBan.dizeng & ","
        Else
            s += "null,"
        End If
        If theBan.zhjing <> Nothing Then
            s += "" & theBan.zhjing & ","
        Else
            s += "null,"
        End If
        If theBan.bangunly <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.bangunly, "BanGunSource", "cText", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.bangunly, "BanGunSource", "cText", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        ' zidailiaozs is written here as text, and an empty value is stored as null. The later
        ' reset of an empty value to "0" only feeds the xinliaozs calculation; it does not change
        ' this column.
        If theBan.zidailiaozs <> Nothing Then
            s += "'" + Replace(theBan.zidailiaozs, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.zidailiaoxh <> Nothing Then
            s += "'" + Replace(theBan.zidailiaoxh, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.zidailiaowz <> Nothing Then
            s += "'" + Replace(theBan.zidailiaowz, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.dutou <> Nothing Then
            s += "'" + Replace(theBan.dutou, "'", "''") + "',"
        Else
            s += "null,"
        End If
        Dim jiancao As String
        ' jiancao has three slash-separated parts. The first is kept as typed, and the second and
        ' third are each resolved under the key JianCao. ReDim Preserve strs(2) pads short input
        ' with Nothing and drops anything past the third part.
        If theBan.jiancao <> Nothing Then
            strs = Split(theBan.jiancao, "/")
            ReDim Preserve strs(2)
            If cmd Is Nothing Then
                jiancao = "" & _
                       "" & strs(0) & "/" & _
                       ClsEmployee.getOtherName(strs(1), "JianCao", "cText", Nothing) & "/" & _
                       ClsEmployee.getOtherName(strs(2), "JianCao", "cText", Nothing) & ""
            Else
                jiancao = "" & _
                       "" & strs(0) & "/" & _
                       ClsEmployee.getOtherName(strs(1), "JianCao", "cText", cmd) & "/" & _
                       ClsEmployee.getOtherName(strs(2), "JianCao", "cText", cmd) & ""
            End If
            s += "'" & Replace(jiancao, "'", "''") & "',"
        Else
            s += "null,"
        End If
        If theBan.bihouyq <> Nothing Then
            s += "'" + Replace(theBan.bihouyq, "'", "''") + "',"
        Else
            s += "null,"
        End If
        ' The struct field dongpinghengqy goes into the column dongpinghegqy. The spellings
        ' differ, and getUpdateSql writes the same column name.
        If theBan.dongpinghengqy <> Nothing Then
            s += "'" + Replace(theBan.dongpinghengqy, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.banleibie <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.banleibie, "BanGunType", "cText", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.banleibie, "BanGunType", "cText", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        If theBan.tuzhihao <> Nothing Then
            s += "'" + Replace(theBan.tuzhihao, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.zuogaoqy <> Nothing Then
            s += "'" + Replace(theBan.zuogaoqy, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.diaokeyq <> Nothing Then
            s += "'" + Replace(theBan.diaokeyq, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.jijiayq <> Nothing Then
            s += "'" + Replace(theBan.jijiayq, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.dutongqy <> Nothing Then
            s += "'" + Replace(theBan.dutongqy, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.dugeyq <> Nothing Then
            s += "'" + Replace(theBan.dugeyq, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.dayangyq <> Nothing Then
            s += "'" + Replace(theBan.dayangyq, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.fabanyq <> Nothing Then
            s += "'" + Replace(theBan.fabanyq, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.hengpai <> Nothing Then
            s += "" & theBan.hengpai & ","
        Else
            s += "null,"
        End If
        If theBan.shupai <> Nothing Then
            s += "" & theBan.shupai & ","
        Else
            s += "null,"
        End If
        If theBan.paibancx <> Nothing Then
            s += "" & theBan.paibancx & ","
        Else
            s += "null,"
        End If
        If theBan.chuxueyanse <> Nothing Then
            s += "'" + Replace(theBan.chuxueyanse, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.jiancexian <> Nothing Then
            s += "'" + Replace(theBan.jiancexian, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.jiancexianwz <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.jiancexianwz, "JcxWz", "cText", Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getOtherName(theBan.jiancexianwz, "JcxWz", "cText", cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        If theBan.makexianjl <> Nothing Then
            s += "'" + Replace(theBan.makexianjl, "'", "''") + "',"
        Else
            s += "null,"
        End If
        ' guangdian has six slash-separated parts, and the third is a flag. A value is written
        ' only when the flag is exactly "1", and the flag itself is left out of the stored text.
        ' For example, "a/b/1/c/d/e" becomes "a/b/" followed by the TuoBai name of c and "/d/e".
        ' Any other flag, including a missing one after padding, stores null.
        If theBan.guangdian <> Nothing Then
            strs = Split(theBan.guangdian, "/")
            ReDim Preserve strs(5)
            If strs(2) = "1" Then
                If cmd Is Nothing Then
                    s += "'" & _
                           "" & Replace(strs(0), "'", "''") & "/" & _
                           "" & Replace(strs(1), "'", "''") & "/" & _
                           Replace(ClsEmployee.getOtherName(strs(3), "TuoBai", "cText", Nothing), "'", "''") & "/" & _
                           "" & Replace(strs(4), "'", "''") & "/" & _
                           "" & Replace(strs(5), "'", "''") & "',"
                Else
                    s += "'" & _
                           "" & Replace(strs(0), "'", "''") & "/" & _
                           "" & Replace(strs(1), "'", "''") & "/" & _
                           Replace(ClsEmployee.getOtherName(strs(3), "TuoBai", "cText", cmd), "'", "''") & "/" & _
                           "" & Replace(strs(4), "'", "''") & "/" & _
                           "" & Replace(strs(5), "'", "''") & "',"
                End If
            Else
                s += "null,"
            End If
        Else
            s += "null,"
        End If
        If theBan.shidiaokuai <> Nothing Then
            ' shidiaokuai keeps its first part as typed and resolves the second under XiuDiao.
            ' Here each part has its quotes doubled separately before the closing quote is added.
            strs = Split(theBan.shidiaokuai, "/")
            ReDim Preserve strs(1)
            If cmd Is Nothing Then
                s += "'" & _
                           "" & Replace(strs(0), "'", "''") & "/" & _
                           Replace(ClsEmployee.getOtherName(strs(1), "XiuDiao", "cText", Nothing), "'", "''") & "',"
            Else
                s += "'" & _
                           "" & Replace(strs(0), "'", "''") & "/" & _
                           Replace(ClsEmployee.getOtherName(strs(1), "XiuDiao", "cText", cmd), "'", "''") & "',"
            End If

        Else
            s += "null,"
        End If
        If theBan.wufengsm <> Nothing Then
            s += "'" + Replace(theBan.wufengsm, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.paibanneicx <> Nothing Then
            s += "" & theBan.paibanneicx & ","
        Else
            s += "null,"
        End If
        If theBan.yblb <> Nothing Then
            s += "'" + Replace(theBan.yblb, "'", "''") + "',"
        Else
            s += "null,"
        End If
        ' pb, czb and chongzhi become bit literals. The value's text is lower-cased and compared
        ' with "true", so "True" or "TRUE" gives 1 and any other text gives 0. A value equal to
        ' Nothing gives null.
        If theBan.pb <> Nothing Then
            If theBan.pb.ToString.ToLower() = "true" Then
                s += "" & 1 & ","
            Else
                s += "" & 0 & ","
            End If
        Else
            s += "null,"
        End If
        If theBan.czb <> Nothing Then
            If theBan.czb.ToString.ToLower() = "true" Then
                s += "" & 1 & ","
            Else
                s += "" & 0 & ","
            End If
        Else
            s += "null,"
        End If
        If theBan.chongzhi <> Nothing Then
            If theBan.chongzhi.ToString.ToLower() = "true" Then
                s += "" & 1 & ","
            Else
                s += "" & 0 & ","
            End If
        Else
            s += "null,"
        End If
        If theBan.duopinzhong <> Nothing Then
            s += "" & theBan.duopinzhong & ","
        Else
            s += "null,"
        End If
        If theBan.jiezhou <> Nothing Then
            s += "" & theBan.jiezhou & ","
        Else
            s += "null,"
        End If
        If theBan.djbm <> Nothing Then
            s += "'" + Replace(theBan.djbm, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.fgyy <> Nothing Then
            s += "'" + Replace(theBan.fgyy, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.tdyy <> Nothing Then
            s += "'" + Replace(theBan.tdyy, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.paibantu <> Nothing Then
            s += "'" + Replace(theBan.paibantu, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.lianxiren <> Nothing Then
            s += "'" + Replace(theBan.lianxiren, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.dianhua <> Nothing Then
            s += "'" + Replace(theBan.dianhua, "'", "''") + "',"
        Else
            ' The ywy value that follows has no null branch. An empty jiehuoren therefore stores
            ' '' in ywy, while Sfjh at the end receives null for the same input.
            s += "null,"
        End If
        '业务员为解货人
        s += "'" & Replace(jiehuoren, "'", "''") & "',"
        If theBan.shgr <> Nothing Then
            If cmd Is Nothing Then
                s += "'" & Replace(ClsEmployee.getRenByNum(theBan.shgr, Nothing), "'", "''") & "',"
            Else
                s += "'" & Replace(ClsEmployee.getRenByNum(theBan.shgr, cmd), "'", "''") & "',"
            End If
        Else
            s += "null,"
        End If
        If theBan.jshr <> Nothing Then
            s += "'" + Replace(theBan.jshr, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.hg <> Nothing Then
            s += "'" + Replace(theBan.hg, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.tx <> Nothing Then
            s += "'" + Replace(theBan.tx, "'", "''") + "',"
        Else
            s += "null,"
        End If
        ' The process fields come from the nested theBan.bangongyi and map to columns named
        ' differently from the members. tx goes to Gytx, wy to wygy and zj to zjgy; the others go
        ' to gy plus the member name.
        If theBan.bangongyi.tx <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.tx, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bangongyi.hg <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.hg, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bangongyi.pb <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.pb, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bangongyi.jj <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.jj, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bangongyi.dt <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.dt, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bangongyi.ym <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.ym, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bangongyi.tp <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.tp, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bangongyi.dd <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.dd, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bangongyi.dl <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.dl, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bangongyi.lp <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.lp, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bangongyi.wy <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.wy, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.bangongyi.zj <> Nothing Then
            s += "'" + Replace(theBan.bangongyi.zj, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.diaokeshendu <> Nothing Then
            s += "'" + Replace(theBan.diaokeshendu, "'", "''") + "',"
        Else
            s += "null,"
        End If

        ' company is not taken from theBan. It is the cDeptName of department code 001, read
        ' through g_Data.GetOneResult, and this query does not use cmd. getUpdateSql matches rows
        ' on company using getBumenNameByNum for the same code, so both must yield the same text
        ' for a row inserted here to be found there.
        Dim company1 As String
        Dim sql2 As String
        sql2 = "select cDeptName from sb_Department where cDeptCode = '001'"

        company1 = g_Data.GetOneResult(sql2)
        s += "'" & Replace(company1, "'", "''") & "',"
        If theBan.llcc <> Nothing Then
            s += "'" + Replace(theBan.llcc, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.chcc <> Nothing Then
            s += "'" + Replace(theBan.chcc, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.zhangli <> Nothing Then
            s += "'" & theBan.zhangli & "',"
        Else
            s += "null,"
        End If
        If theBan.libian <> Nothing Then
            s += "'" + Replace(theBan.libian, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.shidiaokuaiwz <> Nothing Then
            s += "'" + Replace(theBan.shidiaokuaiwz, "'", "''") + "',"
        Else
            s += "null,"
        End If
        If theBan.beizhu <> Nothing Then
            s += "'" + Replace(theBan.beizhu, "'", "''") + "',"
        Else
            s += "null,"
        End If
        ' tj and dengji always receive null on insert.
        s += "null,null,"

        ' BanType is appended unquoted and without a null branch, so whatever its text form is
        ' always becomes the value.
        s += "" & theBan.BanType & ","

        '版单表添加字段“新料张数”，新料张数=(张数-字袋料张数)，当字袋料张数为空时新料张数=张数
        If theBan.zidailiaozs = "" Then
            ' An empty zidailiaozs counts as zero, so xinliaozs falls back to zhshu. theBan is
            ' received ByVal and the column was already emitted above, so this assignment only
            ' affects the subtraction below.
            theBan.zidailiaozs = "0"
        End If
        ' xinliaozs is zhshu minus zidailiaozs, written unquoted. For example, zhshu 100 and
        ' zidailiaozs "30" give 70, and an empty zidailiaozs gives 100. Both operands must convert
        ' to numbers for the subtraction to succeed.
        s += "" & theBan.zhshu - theBan.zidailiaozs & ","
        ' zzbPlanTime comes from theBan.jh.zzbjh and is always quoted, so an empty value is stored
        ' as '' rather than null.
        s += "'" & Replace(theBan.jh.zzbjh, "'", "''") & "',"

        '解货人不为""时,设置解货状态为“已解货”
        If jiehuoren <> "" Then
            ' Sfjh is the last value and closes the list. VB compares Nothing and "" alike, so a
            ' jiehuoren that is Nothing or empty gives null, and any other name gives 1.
            s += "1" & ")"
        Else
            s += "null" & ")"
        End If

        ' The finished INSERT text is only returned; nothing is executed in this method.
        getInsertSql = s
    End Function

End Class
