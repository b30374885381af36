Imports System.Data.SqlClient
Imports TELLEVAN.DataBase
Partial Public Class ClsBan

#Region "数据库操作"

    ''' <summary>
    ''' 生成更新填单的sql
    ''' </summary>
    ''' <param name="cmd">事务对象</param>
    ''' <param name="theBan">结构</param>
    ''' <param name="jiehuoren">接活人</param>
    Function getUpdateSql(ByVal cmd As SqlCommand, ByVal theBan As struBan, ByVal jiehuoren As String) As String
        ' str_array is shared by every slash-separated field. Each block re-splits it with
        ' String.Split on "/" and pads or truncates it with ReDim Preserve before reading any
        ' index.
        Dim str_array() As String
        Dim str As String
        ' Only fields that compare unequal to Nothing add a column='value', pair. An empty field
        ' therefore leaves its column untouched, whereas getInsertSql would write null for it. ywy
        ' and beizhu are the exceptions: both are always set, and beizhu comes last.
        str = "update WorkSystem set "
        If theBan.hetongbh <> Nothing Then
            str = str & "hetongbh='" & Replace(theBan.hetongbh, "'", "''") & "',"
        End If

        If theBan.yuanbanhao <> Nothing Then
            str = str & "yuanbanhao='" & Replace(theBan.yuanbanhao, "'", "''") & "',"
        End If

        If theBan.zhshu <> Nothing Then
            ' zhshu is quoted here, unlike in getInsertSql, and so are bchang, zhchang, dizeng,
            ' zhjing, hengpai, shupai, paibancx, paibanneicx, duopinzhong and jiezhou. The
            ' statement relies on SQL Server converting the quoted text to each column's type.
            str = str & "zhshu='" & theBan.zhshu & "',"
        End If

        If theBan.xh <> Nothing Then
            str = str & "xh='" & Replace(theBan.xh, "'", "''") & "',"
        End If

        If theBan.yanse <> Nothing Then
            str = str & "yanse='" & Replace(theBan.yanse, "'", "''") & "',"
        End If

        Dim dt As DataTable
        Dim sql As String
        ' This is the same progress-table lookup as on insert: 画稿系数 from the 生产_生产进度表 row with
        ' this banhao whose State is 0 or null supplies gongyi.
        sql = "select 画稿系数 from 生产_生产进度表 where " &
                                    "(dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and " &
                                    " 版号='" & Replace(theBan.banhao, "'", "''") & "'" '根据版号查找任务

        ' With a cmd, which the parameter notes describe as the transaction object, the query runs
        ' on that command; otherwise the one-argument overload of g_Data.GetDataTable is used.
        If cmd Is Nothing Then
            dt = g_Data.GetDataTable(sql)
        Else
            dt = g_Data.GetDataTable(cmd, sql)
        End If

        ' gongyi is changed only when a matching progress row exists. With none, the stored gongyi
        ' keeps its old value instead of becoming null as it would on insert.
        If dt.Rows.Count > 0 Then
            str = str & "gongyi='" & Replace(Tools.GetTxt(dt.Rows(0)("画稿系数")), "'", "''") & "',"
        End If

        If theBan.diaokegongyi <> Nothing Then
            str = str & "diaokegongyi='" & Replace(theBan.diaokegongyi, "'", "''") & "',"
        End If

        If theBan.pming <> Nothing Then
            str = str & "pming='" & Replace(theBan.pming, "'", "''") & "',"
        End If

        ' Coded fields are resolved with the same helpers and keys as in getInsertSql, so an
        ' updated row holds the same kind of text as a newly inserted one. cmd is forwarded when
        ' present and Nothing otherwise.
        If theBan.khming <> Nothing Then
            If cmd Is Nothing Then
                str = str & "khming='" & Replace(ClsEmployee.getKehuNameByNum(theBan.khming, Nothing), "'", "''") & "',"
            Else
                str = str & "khming='" & Replace(ClsEmployee.getKehuNameByNum(theBan.khming, cmd), "'", "''") & "',"
            End If
        End If

        If theBan.banlei <> Nothing Then
            If cmd Is Nothing Then
                str = str & "banlei='" & Replace(ClsEmployee.getBanGeWenNameByNum(theBan.banlei, "类别名称", Nothing), "'", "''") & "',"
            Else
                str = str & "banlei='" & Replace(ClsEmployee.getBanGeWenNameByNum(theBan.banlei, "类别名称", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.guilei <> Nothing Then
            If cmd Is Nothing Then
                str = str & "guilei='" & Replace(ClsEmployee.getOtherName(theBan.guilei, "zhibanMode", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "guilei='" & Replace(ClsEmployee.getOtherName(theBan.guilei, "zhibanMode", "cText", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.fenlei <> Nothing Then
            If cmd Is Nothing Then
                str = str & "fenlei='" & Replace(ClsEmployee.getYingBanNameByNum(theBan.fenlei, "类别名称", Nothing), "'", "''") & "',"
            Else
                str = str & "fenlei='" & Replace(ClsEmployee.getYingBanNameByNum(theBan.fenlei, "类别名称", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.scb <> Nothing Then
            If cmd Is Nothing Then
                str = str & "scb='" & Replace(ClsEmployee.getBumenNameByNum(theBan.scb, "cDeptName", Nothing), "'", "''") & "',"
            Else
                str = str & "scb='" & Replace(ClsEmployee.getBumenNameByNum(theBan.scb, "cDeptName", cmd), "'", "''") & "',"
            End If
        End If

        ' bsc, like scb, is a department code resolved through getBumenNameByNum with field
        ' cDeptName.
        If theBan.bsc <> Nothing Then
            If cmd Is Nothing Then
                str = str & "bsc='" & Replace(ClsEmployee.getBumenNameByNum(theBan.bsc, "cDeptName", Nothing), "'", "''") & "',"
            Else
                str = str & "bsc='" & Replace(ClsEmployee.getBumenNameByNum(theBan.bsc, "cDeptName", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.zhuangtai <> Nothing Then
            str = str & "zhuangtai='" & Replace(theBan.zhuangtai, "'", "''") & "',"
        End If

        ' Dates and status are copied as quoted text with quotes doubled; no date formatting is
        ' done here.
        If theBan.jgrqi <> Nothing Then
            str = str & "jgrqi='" & Replace(theBan.jgrqi, "'", "''") & "',"
        End If

        If theBan.yfrqi <> Nothing Then
            str = str & "yfrqi='" & Replace(theBan.yfrqi, "'", "''") & "',"
        End If

        If theBan.rukurqi <> Nothing Then
            str = str & "rukurqi='" & Replace(theBan.rukurqi, "'", "''") & "',"
        End If

        If theBan.fbrqi <> Nothing Then
            str = str & "fbrqi='" & Replace(theBan.fbrqi, "'", "''") & "',"
        End If

        If theBan.ywtjrqi <> Nothing Then
            str = str & "ywtjrqi='" & Replace(theBan.ywtjrqi, "'", "''") & "',"
        End If


        If theBan.jiaohuofs <> Nothing Then
            If cmd Is Nothing Then
                str = str & "jiaohuofs='" & Replace(ClsEmployee.getOtherName(theBan.jiaohuofs, "JiaoHuoType", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "jiaohuofs='" & Replace(ClsEmployee.getOtherName(theBan.jiaohuofs, "JiaoHuoType", "cText", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.yinshualb <> Nothing Then
            If cmd Is Nothing Then
                str = str & "yinshualb='" & Replace(ClsEmployee.getOtherName(theBan.yinshualb, "YinShuaType", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "yinshualb='" & Replace(ClsEmployee.getOtherName(theBan.yinshualb, "YinShuaType", "cText", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.ccxtzs <> Nothing Then
            str = str & "ccxtzs='" & Replace(theBan.ccxtzs, "'", "''") & "',"
        End If


        If theBan.daixing <> Nothing Then
            If cmd Is Nothing Then
                str = str & "daixing='" & Replace(ClsEmployee.getOtherName(theBan.daixing, "DaiType", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "daixing='" & Replace(ClsEmployee.getOtherName(theBan.daixing, "DaiType", "cText", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.yinshufs <> Nothing Then
            If cmd Is Nothing Then
                ' The struct field yinshufs maps to the column yinshuafs, matching the insert's
                ' column list.
                str = str & "yinshuafs='" & Replace(ClsEmployee.getOtherName(theBan.yinshufs, "YinShuaMode", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "yinshuafs='" & Replace(ClsEmployee.getOtherName(theBan.yinshufs, "YinShuaMode", "cText", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.chengyinwu <> Nothing Then
            ' chengyinwu is padded to two parts, and only the first is resolved, under ChengYinWu.
            ' Each part has its quotes doubled separately before joining, so "7" becomes the
            ' resolved name followed by "/".
            str_array = theBan.chengyinwu.Split("/"c)
            ReDim Preserve str_array(1)
            If cmd Is Nothing Then
                str = str & "chengyinwu='" & Replace(ClsEmployee.getOtherName(str_array(0), "ChengYinWu", "cText", Nothing), "'", "''") & "/" & Replace(str_array(1), "'", "''") & "',"
            Else
                str = str & "chengyinwu='" & Replace(ClsEmployee.getOtherName(str_array(0), "ChengYinWu", "cText", cmd), "'", "''") & "/" & Replace(str_array(1), "'", "''") & "',"
            End If
        End If

        If theBan.youme <> Nothing Then
            str = str & "youme='" & Replace(theBan.youme, "'", "''") & "',"
        End If


        If theBan.shejilx <> Nothing Then
            If cmd Is Nothing Then
                str = str & "shejilx='" & Replace(ClsEmployee.getOtherName(theBan.shejilx, "SheJiType", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "shejilx='" & Replace(ClsEmployee.getOtherName(theBan.shejilx, "SheJiType", "cText", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.shejiren <> Nothing Then
            If cmd Is Nothing Then
                str = str & "shejiren='" & Replace(ClsEmployee.getRenByNum(theBan.shejiren, Nothing), "'", "''") & "',"
            Else
                str = str & "shejiren='" & Replace(ClsEmployee.getRenByNum(theBan.shejiren, cmd), "'", "''") & "',"
            End If
        End If


        If theBan.tiaomabh <> Nothing Then
            str = str & "tiaomabh='" & Replace(theBan.tiaomabh, "'", "''") & "',"
        End If


        If theBan.zhenghao <> Nothing Then
            str = str & "zhenghao='" & Replace(theBan.zhenghao, "'", "''") & "',"
        End If

        If theBan.danyuancc <> Nothing Then
            str = str & "danyuancc='" & Replace(theBan.danyuancc, "'", "''") & "',"
        End If


        If theBan.toumingbian <> Nothing Then
            str = str & "toumingbian='" & Replace(theBan.toumingbian, "'", "''") & "',"
        End If

        ' Both parts of makexian are resolved: the first under Mkx and the second under MkxWz. A
        ' single-part value sends Nothing to the second lookup.
        If theBan.makexian <> Nothing Then
            str_array = theBan.makexian.Split("/"c)
            ReDim Preserve str_array(1)
            If cmd Is Nothing Then
                str = str & "makexian='" & Replace(ClsEmployee.getOtherName(str_array(0), "Mkx", "cText", Nothing), "'", "''") & "/" &
                    Replace(ClsEmployee.getOtherName(str_array(1), "MkxWz", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "makexian='" & Replace(ClsEmployee.getOtherName(str_array(0), "Mkx", "cText", cmd), "'", "''") & "/" &
                    Replace(ClsEmployee.getOtherName(str_array(1), "MkxWz", "cText", cmd), "'", "''") & "',"
            End If

        End If

        If theBan.zhibanziliao <> Nothing Then
            str = str & "zhibanziliao='" & Replace(theBan.zhibanziliao, "'", "''") & "',"
        End If

        If theBan.bchang <> Nothing Then
            str = str & "bchang='" & theBan.bchang & "',"
        End If

        If theBan.zhchang <> Nothing Then
            str = str & "zhchang='" & theBan.zhchang & "',"
        End If

        If theBan.dizeng <> Nothing Then
            str = str & "dizeng='" & theBan.dizeng & "',"
        End If

        If theBan.zhjing <> Nothing Then
            str = str & "zhjing='" & theBan.zhjing & "',"
        End If


        If theBan.bangunly <> Nothing Then
            If cmd Is Nothing Then
                str = str & "bangunly='" & Replace(ClsEmployee.getOtherName(theBan.bangunly, "BanGunSource", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "bangunly='" & Replace(ClsEmployee.getOtherName(theBan.bangunly, "BanGunSource", "cText", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.zidailiaozs <> Nothing Then
            str = str & "zidailiaozs='" & Replace(theBan.zidailiaozs, "'", "''") & "',"
        End If

        If theBan.zidailiaoxh <> Nothing Then
            str = str & "zidailiaoxh='" & Replace(theBan.zidailiaoxh, "'", "''") & "',"
        End If

        If theBan.zidailiaowz <> Nothing Then
            str = str & "zidailiaowz='" & Replace(theBan.zidailiaowz, "'", "''") & "',"
        End If

        If theBan.dutou <> Nothing Then
            str = str & "dutou='" & Replace(theBan.dutou, "'", "''") & "',"
        End If


        ' jiancao is padded or truncated to three parts. The first is kept as typed, and the other
        ' two are each resolved under JianCao.
        If theBan.jiancao <> Nothing Then
            str_array = theBan.jiancao.Split("/"c)
            ReDim Preserve str_array(2)
            If cmd Is Nothing Then
                str = str & "jiancao='" & Replace(str_array(0), "'", "''") & "/" & Replace(ClsEmployee.getOtherName(str_array(1), "JianCao", "cText", Nothing), "'", "''") & "/" &
                    Replace(ClsEmployee.getOtherName(str_array(2), "JianCao", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "jiancao='" & Replace(str_array(0), "'", "''") & "/" & Replace(ClsEmployee.getOtherName(str_array(1), "JianCao", "cText", cmd), "'", "''") & "/" &
                    Replace(ClsEmployee.getOtherName(str_array(2), "JianCao", "cText", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.bihouyq <> Nothing Then
            str = str & "bihouyq='" & Replace(theBan.bihouyq, "'", "''") & "',"
        End If


        If theBan.dongpinghengqy <> Nothing Then
            ' The column is spelled dongpinghegqy while the struct field is dongpinghengqy. The
            ' column name must stay identical to the one in getInsertSql's list.
            str = str & "dongpinghegqy='" & Replace(theBan.dongpinghengqy, "'", "''") & "',"
        End If

        If theBan.banleibie <> Nothing Then
            If cmd Is Nothing Then
                str = str & "banleibie='" & Replace(ClsEmployee.getOtherName(theBan.banleibie, "BanGunType", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "banleibie='" & Replace(ClsEmployee.getOtherName(theBan.banleibie, "BanGunType", "cText", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.tuzhihao <> Nothing Then
            str = str & "tuzhihao='" & Replace(theBan.tuzhihao, "'", "''") & "',"
        End If

        If theBan.zuogaoqy <> Nothing Then
            str = str & "zuogaoqy='" & Replace(theBan.zuogaoqy, "'", "''") & "',"
        End If

        If theBan.diaokeyq <> Nothing Then
            str = str & "diaokeyq='" & Replace(theBan.diaokeyq, "'", "''") & "',"
        End If


        If theBan.jijiayq <> Nothing Then
            str = str & "jijiayq='" & Replace(theBan.jijiayq, "'", "''") & "',"
        End If

        If theBan.dutongqy <> Nothing Then
            str = str & "dutongqy='" & Replace(theBan.dutongqy, "'", "''") & "',"
        End If

        If theBan.dugeyq <> Nothing Then
            str = str & "dugeyq='" & Replace(theBan.dugeyq, "'", "''") & "',"
        End If

        If theBan.dayangyq <> Nothing Then
            str = str & "dayangyq='" & Replace(theBan.dayangyq, "'", "''") & "',"
        End If

        If theBan.fabanyq <> Nothing Then
            str = str & "fabanyq='" & Replace(theBan.fabanyq, "'", "''") & "',"
        End If

        If theBan.hengpai <> Nothing Then
            str = str & "hengpai='" & theBan.hengpai & "',"
        End If

        If theBan.shupai <> Nothing Then
            str = str & "shupai='" & theBan.shupai & "',"
        End If


        If theBan.paibancx <> Nothing Then
            str = str & "paibancx='" & theBan.paibancx & "',"
        End If

        If theBan.chuxueyanse <> Nothing Then
            str = str & "chuxueyanse='" & Replace(theBan.chuxueyanse, "'", "''") & "',"
        End If

        If theBan.jiancexian <> Nothing Then
            str = str & "jiancexian='" & Replace(theBan.jiancexian, "'", "''") & "',"
        End If

        If theBan.jiancexianwz <> Nothing Then
            If cmd Is Nothing Then
                str = str & "jiancexianwz='" & Replace(ClsEmployee.getOtherName(theBan.jiancexianwz, "JcxWz", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "jiancexianwz='" & Replace(ClsEmployee.getOtherName(theBan.jiancexianwz, "JcxWz", "cText", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.makexianjl <> Nothing Then
            str = str & "makexianjl='" & Replace(theBan.makexianjl, "'", "''") & "',"
        End If

        ' guangdian is padded to six parts. The fourth part is resolved under TuoBai, and the flag
        ' is left out of the stored text, so "a/b/1/c/d/e" becomes "a/b/" followed by the TuoBai
        ' name of c and "/d/e". If the third part is anything other than "1", the column keeps its
        ' old value, whereas the insert writes null.
        If theBan.guangdian <> Nothing Then
            str_array = theBan.guangdian.Split("/"c)
            ReDim Preserve str_array(5)
            If str_array(2) = "1" Then '是否有光点
                If cmd Is Nothing Then
                    str = str & "guangdian='" & Replace(str_array(0), "'", "''") & "/" & Replace(str_array(1), "'", "''") & "/" & Replace(ClsEmployee.getOtherName(str_array(3), "TuoBai", "cText", Nothing), "'", "''") & "/" & Replace(str_array(4), "'", "''") & "/" & Replace(str_array(5), "'", "''") & "',"
                Else
                    str = str & "guangdian='" & Replace(str_array(0), "'", "''") & "/" & Replace(str_array(1), "'", "''") & "/" & Replace(ClsEmployee.getOtherName(str_array(3), "TuoBai", "cText", cmd), "'", "''") & "/" & Replace(str_array(4), "'", "''") & "/" & Replace(str_array(5), "'", "''") & "',"
                End If

            End If
        End If

        ' shidiaokuai keeps its first part as typed and resolves the second under XiuDiao.
        If theBan.shidiaokuai <> Nothing Then
            str_array = theBan.shidiaokuai.Split("/"c)
            ReDim Preserve str_array(1)
            If cmd Is Nothing Then
                str = str & "shidiaokuai='" & Replace(str_array(0), "'", "''") & "/" & Replace(ClsEmployee.getOtherName(str_array(1), "XiuDiao", "cText", Nothing), "'", "''") & "',"
            Else
                str = str & "shidiaokuai='" & Replace(str_array(0), "'", "''") & "/" & Replace(ClsEmployee.getOtherName(str_array(1), "XiuDiao", "cText", cmd), "'", "''") & "',"
            End If
        End If

        If theBan.wufengsm <> Nothing Then
            str = str & "wufengsm='" & Replace(theBan.wufengsm, "'", "''") & "',"
        End If


        If theBan.paibanneicx <> Nothing Then
            str = str & "paibanneicx='" & theBan.paibanneicx & "',"
        End If

        If theBan.yblb <> Nothing Then
            str = str & "yblb='" & Replace(theBan.yblb, "'", "''") & "',"
        End If

        ' pb, czb and chongzhi become '1' when their lower-cased text equals "true" and '0'
        ' otherwise. A value equal to Nothing leaves the column unchanged.
        If theBan.pb <> Nothing Then
            If theBan.pb.ToString.ToLower = "true" Then
                str = str & "pb='" & 1 & "',"
            Else
                str = str & "pb='" & 0 & "',"
            End If
        End If

        If theBan.czb <> Nothing Then
            If theBan.czb.ToString.ToLower = "true" Then
                str = str & "czb='" & 1 & "',"
            Else
                str = str & "czb='" & 0 & "',"
            End If
        End If

        If theBan.chongzhi <> Nothing Then
            If theBan.chongzhi.ToString.ToLower = "true" Then
                str = str & "chongzhi='" & 1 & "',"
            Else
                str = str & "chongzhi='" & 0 & "',"
            End If
        End If

        If theBan.duopinzhong <> Nothing Then
            str = str & "duopinzhong='" & theBan.duopinzhong & "',"
        End If

        If theBan.jiezhou <> Nothing Then
            str = str & "jiezhou='" & theBan.jiezhou & "',"
        End If

        If theBan.djbm <> Nothing Then
            str = str & "djbm='" & Replace(theBan.djbm, "'", "''") & "',"
        End If


        If theBan.fgyy <> Nothing Then
            str = str & "fgyy='" & Replace(theBan.fgyy, "'", "''") & "',"
        End If

        If theBan.tdyy <> Nothing Then
            str = str & "tdyy='" & Replace(theBan.tdyy, "'", "''") & "',"
        End If

        If theBan.paibantu <> Nothing Then
            str = str & "paibantu='" & Replace(theBan.paibantu, "'", "''") & "',"
        End If

        If theBan.lianxiren <> Nothing Then
            str = str & "lianxiren='" & Replace(theBan.lianxiren, "'", "''") & "',"
        End If

        If theBan.dianhua <> Nothing Then
            str = str & "dianhua='" & Replace(theBan.dianhua, "'", "''") & "',"
        End If

        ' ywy is always overwritten with jiehuoren, even when that is empty, so an update with a
        ' blank jiehuoren stores '' in ywy.
        str = str & "ywy='" & Replace(jiehuoren, "'", "''") & "',"

        If theBan.shgr <> Nothing Then
            If cmd Is Nothing Then
                str = str & "shgr='" & Replace(ClsEmployee.getRenByNum(theBan.shgr, Nothing), "'", "''") & "',"
            Else
                str = str & "shgr='" & Replace(ClsEmployee.getRenByNum(theBan.shgr, cmd), "'", "''") & "',"
            End If
        End If

        ' jshr is copied as given, while shgr above and shejiren earlier are resolved through
        ' getRenByNum.
        If theBan.jshr <> Nothing Then
            str = str & "jshr='" & Replace(theBan.jshr, "'", "''") & "',"
        End If


        If theBan.hg <> Nothing Then
            str = str & "hg='" & Replace(theBan.hg, "'", "''") & "',"
        End If

        If theBan.tx <> Nothing Then
            str = str & "tx='" & Replace(theBan.tx, "'", "''") & "',"
        End If

        ' The nested bangongyi members map to differently named columns: tx to Gytx, hg to gyhg
        ' and so on with the gy prefix, while wy and zj go to wygy and zjgy.
        If theBan.bangongyi.tx <> Nothing Then
            str = str & "Gytx='" & Replace(theBan.bangongyi.tx, "'", "''") & "',"
        End If

        If theBan.bangongyi.hg <> Nothing Then
            str = str & "gyhg='" & Replace(theBan.bangongyi.hg, "'", "''") & "',"
        End If


        If theBan.bangongyi.pb <> Nothing Then
            str = str & "gypb='" & Replace(theBan.bangongyi.pb, "'", "''") & "',"
        End If


        If theBan.bangongyi.jj <> Nothing Then
            str = str & "gyjj='" & Replace(theBan.bangongyi.jj, "'", "''") & "',"
        End If

        If theBan.bangongyi.dt <> Nothing Then
            str = str & "gydt='" & Replace(theBan.bangongyi.dt, "'", "''") & "',"
        End If

        If theBan.bangongyi.ym <> Nothing Then
            str = str & "gyym='" & Replace(theBan.bangongyi.ym, "'", "''") & "',"
        End If


        If theBan.bangongyi.tp <> Nothing Then
            str = str & "gytp='" & Replace(theBan.bangongyi.tp, "'", "''") & "',"
        End If


        If theBan.bangongyi.dd <> Nothing Then
            str = str & "gydd='" & Replace(theBan.bangongyi.dd, "'", "''") & "',"
        End If

        If theBan.bangongyi.dl <> Nothing Then
            str = str & "gydl='" & Replace(theBan.bangongyi.dl, "'", "''") & "',"
        End If


        If theBan.bangongyi.lp <> Nothing Then
            str = str & "gylp='" & Replace(theBan.bangongyi.lp, "'", "''") & "',"
        End If


        If theBan.bangongyi.wy <> Nothing Then
            str = str & "wygy='" & Replace(theBan.bangongyi.wy, "'", "''") & "',"
        End If

        If theBan.bangongyi.zj <> Nothing Then
            str = str & "zjgy='" & Replace(theBan.bangongyi.zj, "'", "''") & "',"
        End If

        If theBan.diaokeshendu <> Nothing Then
            str = str & "diaokeshendu='" & Replace(theBan.diaokeshendu, "'", "''") & "',"
        End If

        If theBan.llcc <> Nothing Then
            str = str & "llcc='" & Replace(theBan.llcc, "'", "''") & "',"
        End If

        If theBan.chcc <> Nothing Then
            str = str & "chcc='" & Replace(theBan.chcc, "'", "''") & "',"
        End If

        If theBan.zhangli <> Nothing Then
            str = str & "zhangli='" & theBan.zhangli & "',"
        End If


        If theBan.libian <> Nothing Then
            str = str & "libian='" & Replace(theBan.libian, "'", "''") & "',"
        End If

        If theBan.shidiaokuaiwz <> Nothing Then
            str = str & "shidiaokuaiwz='" & Replace(theBan.shidiaokuaiwz, "'", "''") & "',"
        End If

        ' Sfjh can only be raised to '1' here. A blank or Nothing jiehuoren adds nothing, leaving
        ' any existing Sfjh as it was.
        If jiehuoren <> "" Then
            str = str & "Sfjh='1',"
        End If

        ' beizhu must stay the last SET item. It is always present, stores '' when empty, and is
        ' the only pair without a trailing comma, which lets every earlier pair end in one. A
        ' field added after it needs a leading comma.
        If theBan.beizhu <> Nothing Then
            str = str & "beizhu='" & Replace(theBan.beizhu, "'", "''") & "'"
        Else
            str = str & "beizhu=''"
        End If

        ' The row is matched on banhao and on company, where company is the cDeptName for
        ' department code 001 obtained through getBumenNameByNum, using cmd when given.
        Dim companyName As String
        If cmd Is Nothing Then
            companyName = ClsEmployee.getBumenNameByNum("001", "cDeptName", Nothing)
        Else
            companyName = ClsEmployee.getBumenNameByNum("001", "cDeptName", cmd)
        End If

        ' banhao only selects the row and is never changed. Unlike the insert, this statement does
        ' not set sendpttime, company, tj, dengji, BanType, xinliaozs or zzbPlanTime. If no row
        ' matches both conditions, the statement simply affects nothing.
        str = str & " where banhao='" & Replace(theBan.banhao, "'", "''") & "' and company='" & Replace(companyName, "'", "''") & "'"
        ' Only the UPDATE text is returned; nothing is executed in this method.
        getUpdateSql = str
    End Function


#End Region




End Class
