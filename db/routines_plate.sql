-- Server routines of the plate-order jobs (J05-J10), loaded into dbZhiBan after the tables.
-- Written from what their callers in src/ pass and read.

-- Name of the database that holds a plate (ClsCommon.getHistoryDBName): every plate lives in dbZhiBan.
CREATE FUNCTION dbo.HD_fn_GetDataBase(@banhao nvarchar(100))
RETURNS nvarchar(50)
AS
BEGIN
    RETURN ('dbZhiBan')
END
GO

-- Saves a plate order server-side, as ClsBan.save does on the client: @p_lb '创建' inserts the product
-- rows (生产_产品资料表/主表), 版号表, 生产_生产进度表 and the roller rows; '修改' updates the product rows
-- (process columns left alone) and the roller sizes. Called by ClsBan.compStr; arguments are bound by
-- position, so the order below is the caller's order. Returns 1.
CREATE PROCEDURE dbo.TELLEVAN_sp_SaveBan
    @p_lb nvarchar(20) = NULL, @p_djbm nvarchar(100) = NULL, @p_zhehezhishu decimal(18,4) = NULL, @p_guilei nvarchar(50) = NULL,
    @p_libian nvarchar(50) = NULL, @p_diaokeshendu nvarchar(500) = NULL, @p_diaokekuandu nvarchar(100) = NULL, @p_llcc nvarchar(500) = NULL,
    @p_chcc nvarchar(500) = NULL, @p_ddgy nvarchar(500) = NULL, @p_thd nvarchar(100) = NULL, @p_ghd nvarchar(100) = NULL,
    @p_sysTime datetime = NULL, @p_bhscfs nvarchar(50) = NULL, @p_kybzhi bit = NULL, @p_scb nvarchar(100) = NULL,
    @p_bsc nvarchar(100) = NULL, @p_ywybh nvarchar(100) = NULL, @p_ywy nvarchar(100) = NULL, @p_hetongbh nvarchar(100) = NULL,
    @p_fenlei nvarchar(100) = NULL, @p_banlei nvarchar(100) = NULL, @p_banhao nvarchar(100) = NULL, @p_yuanbanhao nvarchar(100) = NULL,
    @p_khming nvarchar(100) = NULL, @p_lianxiren nvarchar(100) = NULL, @p_dianhua nvarchar(100) = NULL, @p_pming nvarchar(100) = NULL,
    @p_jgrqi nvarchar(50) = NULL, @p_jiaohuofs nvarchar(100) = NULL, @p_yfrqi nvarchar(50) = NULL, @p_zhshu decimal(18,4) = NULL,
    @p_xiliehuo nvarchar(100) = NULL, @p_yinshualb nvarchar(100) = NULL, @p_duopinzhong decimal(18,4) = NULL, @p_daixing nvarchar(100) = NULL,
    @p_xilieLb nvarchar(100) = NULL, @p_danyuancc nvarchar(100) = NULL, @p_toumingbian nvarchar(100) = NULL, @p_zhangli float = NULL,
    @p_chongzhi bit = NULL, @p_yanse nvarchar(500) = NULL, @p_xh nvarchar(500) = NULL, @p_qsys nvarchar(100) = NULL,
    @p_yinshufs nvarchar(100) = NULL, @p_chengyinwu nvarchar(100) = NULL, @p_youme nvarchar(100) = NULL, @p_zhibanziliao nvarchar(500) = NULL,
    @p_shejilx nvarchar(100) = NULL, @p_shejiren nvarchar(100) = NULL, @p_tiaomabh nvarchar(100) = NULL, @p_zhenghao nvarchar(100) = NULL,
    @p_jiancexianwz nvarchar(100) = NULL, @p_jiancexian nvarchar(100) = NULL, @p_jcxkuandu nvarchar(100) = NULL, @p_makexian nvarchar(100) = NULL,
    @p_makexianjl nvarchar(100) = NULL, @p_hengpai int = NULL, @p_shupai int = NULL, @p_paibancx nvarchar(50) = NULL,
    @p_paibancx1 nvarchar(100) = NULL, @p_chuxueyanse nvarchar(100) = NULL, @p_wufengsm nvarchar(500) = NULL, @p_paibanneicx nvarchar(50) = NULL,
    @p_guangdian nvarchar(100) = NULL, @p_guangdian1 nvarchar(100) = NULL, @p_shidiaokuai nvarchar(100) = NULL, @p_paibantu nvarchar(500) = NULL,
    @p_bchang decimal(18,4) = NULL, @p_zhchang decimal(18,4) = NULL, @p_dizeng decimal(18,4) = NULL, @p_bangunly nvarchar(100) = NULL,
    @p_zidailiaozs nvarchar(100) = NULL, @p_zidailiaoxh nvarchar(100) = NULL, @p_zidailiaowz nvarchar(100) = NULL, @p_dutou nvarchar(100) = NULL,
    @p_jiancao nvarchar(100) = NULL, @p_bihouyq nvarchar(500) = NULL, @p_dongpinghengyq nvarchar(500) = NULL, @p_zhjing decimal(18,4) = NULL,
    @p_banleibie nvarchar(100) = NULL, @p_tuzhihao nvarchar(500) = NULL, @p_shgr nvarchar(100) = NULL, @p_pb bit = NULL,
    @p_czb bit = NULL, @p_zuogaoyq nvarchar(500) = NULL, @p_diaokeyq nvarchar(500) = NULL, @p_jijiayq nvarchar(500) = NULL,
    @p_dutongyq nvarchar(500) = NULL, @p_dugeyq nvarchar(500) = NULL, @p_dayangyq nvarchar(500) = NULL, @p_fabanyq nvarchar(500) = NULL,
    @p_ztfs nvarchar(100) = NULL, @p_zgfs nvarchar(100) = NULL, @p_dgPbt image = NULL, @p_ptbtz bit = NULL,
    @p_dgCdm image = NULL, @p_dgHtm image = NULL, @p_dgPdf image = NULL, @p_CarveWidth nvarchar(100) = NULL,
    @p_EngraveRemark nvarchar(500) = NULL, @p_ColorInfo nvarchar(500) = NULL
AS
BEGIN
    DECLARE @banlei nvarchar(100), @xh nvarchar(500), @yanse nvarchar(500), @bllx int, @n int
    DECLARE @tong decimal(18,4), @ge decimal(18,4)
    DECLARE @groups nvarchar(500), @grp nvarchar(500), @pos nvarchar(100), @ys nvarchar(500), @color nvarchar(100)
    DECLARE @dd nvarchar(500), @ddg nvarchar(500), @dk nvarchar(500), @dkg nvarchar(500), @dks nvarchar(100)
    DECLARE @ll nvarchar(500), @cc nvarchar(500), @l1 nvarchar(50), @c1 nvarchar(50)
    SET @banlei = @p_banlei
    IF charindex('-', @banlei) > 0 SET @banlei = left(@banlei, charindex('-', @banlei) - 1)
    SET @xh = replace(replace(isnull(@p_xh, ''), '，', ','), '；', ';')
    SET @yanse = replace(replace(isnull(@p_yanse, ''), '，', ','), '；', ';')
    SET @bllx = 2
    IF left(@p_banhao, 1) IN ('1', ',', '2', '3') SET @bllx = 3
    IF left(@p_banhao, 1) IN ('4', '5', '8') SET @bllx = 1

    IF @p_lb = '创建'
    BEGIN
        INSERT INTO 生产_产品资料表 (
            版号, 系列活版号, 版类, 分类, 支数, 折合支数, 序号, 颜色, 起始颜色, 品名, 客户名称, 归类, 市场部, 办事处, 业务员编号, 业务员, 合同编号, 交货方式, 印版类别, 制袋类型,
            印刷方式, 承印物, 油墨, 设计类型, 设计人, 条码编号, 单元尺寸, 透明边尺寸, 马克线, 制版资料, 版长, 周长, 递增, 直径, 版辊来源, 自带料支数, 自带料序号, 自带料位置, 堵头, 键槽,
            壁厚要求, 动平衡要求, 版辊结构, 接稿人, 审稿人, 图纸号, 做稿要求, 雕刻要求, 机加要求, 镀铜要求, 镀铬要求, 打样要求, 发版要求, 横排, 竖排, 排版出血, 排版出血2, 出血颜色, 检测线,
            光点出血2, 检测线位置, 检测线宽度, 马克线距离, 光点, 试雕块, 四面无缝说明, 排版内出血, 配版, 菜种版, 重制, 多品种, 系列类别, 登记部门, 排版图, 联系人, 电话, 雕刻深度, 雕刻宽度,
            注册证号, 涨力, 离边, 版类顺序, 做稿方式, 是否东莞排版图, 接稿日期, 预付日期, 画稿工艺, 电雕工艺, 机加工艺, 镀铜工艺, 镀铬工艺, 凹样工艺, 总检工艺)
        VALUES (
            @p_banhao, @p_xiliehuo, @banlei, @p_fenlei, @p_zhshu, @p_zhehezhishu, @xh, @yanse, @p_qsys, @p_pming,
            @p_khming, @p_guilei, @p_scb, @p_bsc, @p_ywybh, @p_ywy, @p_hetongbh, @p_jiaohuofs, @p_yinshualb,
            @p_daixing, @p_yinshufs, @p_chengyinwu, @p_youme, @p_shejilx, @p_shejiren, @p_tiaomabh, @p_danyuancc,
            @p_toumingbian, @p_makexian, @p_zhibanziliao, @p_bchang, @p_zhchang, @p_dizeng, @p_zhjing, @p_bangunly,
            @p_zidailiaozs, @p_zidailiaoxh, @p_zidailiaowz, @p_dutou, @p_jiancao, @p_bihouyq, @p_dongpinghengyq,
            @p_banleibie, @p_shejiren, @p_shgr, @p_tuzhihao, @p_zuogaoyq, @p_diaokeyq, @p_jijiayq, @p_dutongyq,
            @p_dugeyq, @p_dayangyq, @p_fabanyq, @p_hengpai, @p_shupai, CAST(NULLIF(@p_paibancx, '') AS decimal(18,4)),
            @p_paibancx1, @p_chuxueyanse, @p_jiancexian, @p_guangdian1, @p_jiancexianwz, @p_jcxkuandu, @p_makexianjl,
            @p_guangdian, @p_shidiaokuai, @p_wufengsm, CAST(NULLIF(@p_paibanneicx, '') AS decimal(18,4)), @p_pb,
            @p_czb, @p_chongzhi, @p_duopinzhong, @p_xilieLb, @p_djbm, @p_paibantu, @p_lianxiren, @p_dianhua,
            isnull(@p_diaokeshendu, ''), @p_diaokekuandu, @p_zhenghao, @p_zhangli,
            CAST(NULLIF(@p_libian, '') AS decimal(18,4)), @bllx, @p_zgfs, @p_ptbtz,
            CAST(NULLIF(@p_jgrqi, '') AS datetime), CAST(NULLIF(@p_yfrqi, '') AS datetime), @p_zuogaoyq, @p_diaokeyq,
            @p_jijiayq, @p_dutongyq, @p_dugeyq, @p_dayangyq, @p_fabanyq)
        INSERT INTO 生产_产品资料主表 (
            版号, 系列活版号, 版类, 分类, 支数, 折合支数, 序号, 颜色, 起始颜色, 品名, 客户名称, 归类, 市场部, 办事处, 业务员编号, 业务员, 合同编号, 交货方式, 印版类别, 制袋类型,
            印刷方式, 承印物, 油墨, 设计类型, 设计人, 条码编号, 单元尺寸, 透明边尺寸, 马克线, 制版资料, 版长, 周长, 递增, 直径, 版辊来源, 自带料支数, 自带料序号, 自带料位置, 堵头, 键槽,
            壁厚要求, 动平衡要求, 版辊结构, 接稿人, 审稿人, 图纸号, 做稿要求, 雕刻要求, 机加要求, 镀铜要求, 镀铬要求, 打样要求, 发版要求, 横排, 竖排, 排版出血, 排版出血2, 出血颜色, 检测线,
            光点出血2, 检测线位置, 检测线宽度, 马克线距离, 光点, 试雕块, 四面无缝说明, 排版内出血, 配版, 菜种版, 重制, 多品种, 系列类别, 登记部门, 排版图, 联系人, 电话, 雕刻深度, 雕刻宽度,
            注册证号, 涨力, 离边, 版类顺序, 做稿方式, 是否东莞排版图, 接稿日期, 预付日期, 画稿工艺, 电雕工艺, 机加工艺, 镀铜工艺, 镀铬工艺, 凹样工艺, 总检工艺)
        VALUES (
            @p_banhao, @p_xiliehuo, @banlei, @p_fenlei, @p_zhshu, @p_zhehezhishu, @xh, @yanse, @p_qsys, @p_pming,
            @p_khming, @p_guilei, @p_scb, @p_bsc, @p_ywybh, @p_ywy, @p_hetongbh, @p_jiaohuofs, @p_yinshualb,
            @p_daixing, @p_yinshufs, @p_chengyinwu, @p_youme, @p_shejilx, @p_shejiren, @p_tiaomabh, @p_danyuancc,
            @p_toumingbian, @p_makexian, @p_zhibanziliao, @p_bchang, @p_zhchang, @p_dizeng, @p_zhjing, @p_bangunly,
            @p_zidailiaozs, @p_zidailiaoxh, @p_zidailiaowz, @p_dutou, @p_jiancao, @p_bihouyq, @p_dongpinghengyq,
            @p_banleibie, @p_shejiren, @p_shgr, @p_tuzhihao, @p_zuogaoyq, @p_diaokeyq, @p_jijiayq, @p_dutongyq,
            @p_dugeyq, @p_dayangyq, @p_fabanyq, @p_hengpai, @p_shupai, CAST(NULLIF(@p_paibancx, '') AS decimal(18,4)),
            @p_paibancx1, @p_chuxueyanse, @p_jiancexian, @p_guangdian1, @p_jiancexianwz, @p_jcxkuandu, @p_makexianjl,
            @p_guangdian, @p_shidiaokuai, @p_wufengsm, CAST(NULLIF(@p_paibanneicx, '') AS decimal(18,4)), @p_pb,
            @p_czb, @p_chongzhi, @p_duopinzhong, @p_xilieLb, @p_djbm, @p_paibantu, @p_lianxiren, @p_dianhua,
            isnull(@p_diaokeshendu, ''), @p_diaokekuandu, @p_zhenghao, @p_zhangli,
            CAST(NULLIF(@p_libian, '') AS decimal(18,4)), @bllx, @p_zgfs, @p_ptbtz,
            CAST(NULLIF(@p_jgrqi, '') AS datetime), CAST(NULLIF(@p_yfrqi, '') AS datetime), @p_zuogaoyq, @p_diaokeyq,
            @p_jijiayq, @p_dutongyq, @p_dugeyq, @p_dayangyq, @p_fabanyq)
        IF @p_bhscfs = '手机申请'
            UPDATE 版号表 SET 支数 = @p_zhshu, 版类 = @banlei, 办事处 = @p_bsc, 业务员 = @p_ywy, 客户名称 = @p_khming, 品名 = @p_pming,
                接稿时间 = @p_sysTime, 版长 = @p_bchang, 周长 = @p_zhchang
            WHERE 版号 = @p_banhao
        ELSE
            INSERT INTO 版号表 (版号, 支数, 版类, 办事处, 业务员, 客户名称, 品名, 接稿时间, 版长, 周长)
            VALUES (@p_banhao, @p_zhshu, @banlei, @p_bsc, @p_ywy, @p_khming, @p_pming, @p_sysTime, @p_bchang, @p_zhchang)
        INSERT INTO 生产_生产进度表 (版号, 画稿标志, 图像标志, 停制标志, 返工标志, 看样标志)
        VALUES (@p_banhao, 0, 0, 0, 0, isnull(@p_kybzhi, 0))

        -- One roller row per position of 序号 (ClsBanGunWei.creatGw): groups split on ',', positions on ';';
        -- colour, 电雕工艺 and 雕刻深度 go by group, 理论尺寸/成活尺寸 by position. Thickness from 设置_铜厚度 by
        -- 版类, else its '基本流程' row.
        SELECT @tong = 铜厚度, @ge = 铬厚度 FROM 设置_铜厚度 WHERE 版类 = @banlei
        IF @tong IS NULL SELECT @tong = 铜厚度, @ge = 铬厚度 FROM 设置_铜厚度 WHERE 版类 = '基本流程'
        SET @groups = @xh
        SET @ys = @yanse
        SET @dd = isnull(@p_ddgy, '')
        SET @dk = replace(isnull(@p_diaokeshendu, ''), '，', ',')
        SET @ll = isnull(@p_llcc, '')
        SET @cc = isnull(@p_chcc, '')
        SET @n = 0
        WHILE @groups <> ''
        BEGIN
            SET @grp = left(@groups, charindex(',', @groups + ',') - 1)
            SET @groups = substring(@groups, charindex(',', @groups + ',') + 1, 4000)
            SET @color = left(@ys, charindex(',', @ys + ',') - 1)
            SET @ys = substring(@ys, charindex(',', @ys + ',') + 1, 4000)
            SET @ddg = left(@dd, charindex(',', @dd + ',') - 1)
            SET @dd = substring(@dd, charindex(',', @dd + ',') + 1, 4000)
            SET @dkg = left(@dk, charindex(',', @dk + ',') - 1)
            SET @dk = substring(@dk, charindex(',', @dk + ',') + 1, 4000)
            WHILE @grp <> ''
            BEGIN
                SET @pos = left(@grp, charindex(';', @grp + ';') - 1)
                SET @grp = substring(@grp, charindex(';', @grp + ';') + 1, 4000)
                SET @dks = left(@dkg, charindex(';', @dkg + ';') - 1)
                SET @dkg = substring(@dkg, charindex(';', @dkg + ';') + 1, 4000)
                SET @l1 = left(@ll, charindex(',', @ll + ',') - 1)
                SET @ll = substring(@ll, charindex(',', @ll + ',') + 1, 4000)
                SET @c1 = left(@cc, charindex(',', @cc + ',') - 1)
                SET @cc = substring(@cc, charindex(',', @cc + ',') + 1, 4000)
                IF ltrim(rtrim(@pos)) <> ''
                BEGIN
                    INSERT INTO 生产_辊位置表 (版号, 序号, 颜色, 理论尺寸, 成活尺寸, 顺序, 电雕工艺, 辊位置, 雕刻深度, 创建时间, 优先级, 铜厚度, 铬厚度)
                    VALUES (@p_banhao, @pos, @color, CAST(isnull(NULLIF(@l1, ''), '0') AS decimal(18,4)), CAST(isnull(NULLIF(@c1, ''), '0') AS decimal(18,4)),
                        @n, @ddg, '', @dks, @p_sysTime, '0', isnull(@tong, 0), isnull(@ge, 0))
                    SET @n = @n + 1
                END
            END
        END
    END
    ELSE
    BEGIN
        UPDATE 生产_产品资料表 SET
            系列活版号 = @p_xiliehuo, 版类 = @banlei, 分类 = @p_fenlei, 支数 = @p_zhshu, 折合支数 = @p_zhehezhishu, 序号 = @xh,
            颜色 = @yanse, 起始颜色 = @p_qsys, 品名 = @p_pming, 客户名称 = @p_khming, 归类 = @p_guilei, 市场部 = @p_scb, 办事处 = @p_bsc,
            业务员编号 = @p_ywybh, 业务员 = @p_ywy, 合同编号 = @p_hetongbh, 交货方式 = @p_jiaohuofs, 印版类别 = @p_yinshualb,
            制袋类型 = @p_daixing, 印刷方式 = @p_yinshufs, 承印物 = @p_chengyinwu, 油墨 = @p_youme, 设计类型 = @p_shejilx,
            设计人 = @p_shejiren, 条码编号 = @p_tiaomabh, 单元尺寸 = @p_danyuancc, 透明边尺寸 = @p_toumingbian, 马克线 = @p_makexian,
            制版资料 = @p_zhibanziliao, 版长 = @p_bchang, 周长 = @p_zhchang, 递增 = @p_dizeng, 直径 = @p_zhjing,
            版辊来源 = @p_bangunly, 自带料支数 = @p_zidailiaozs, 自带料序号 = @p_zidailiaoxh, 自带料位置 = @p_zidailiaowz, 堵头 = @p_dutou,
            键槽 = @p_jiancao, 壁厚要求 = @p_bihouyq, 动平衡要求 = @p_dongpinghengyq, 版辊结构 = @p_banleibie, 接稿人 = @p_shejiren,
            审稿人 = @p_shgr, 图纸号 = @p_tuzhihao, 做稿要求 = @p_zuogaoyq, 雕刻要求 = @p_diaokeyq, 机加要求 = @p_jijiayq,
            镀铜要求 = @p_dutongyq, 镀铬要求 = @p_dugeyq, 打样要求 = @p_dayangyq, 发版要求 = @p_fabanyq, 横排 = @p_hengpai,
            竖排 = @p_shupai, 排版出血 = CAST(NULLIF(@p_paibancx, '') AS decimal(18,4)), 排版出血2 = @p_paibancx1,
            出血颜色 = @p_chuxueyanse, 检测线 = @p_jiancexian, 光点出血2 = @p_guangdian1, 检测线位置 = @p_jiancexianwz,
            检测线宽度 = @p_jcxkuandu, 马克线距离 = @p_makexianjl, 光点 = @p_guangdian, 试雕块 = @p_shidiaokuai, 四面无缝说明 = @p_wufengsm,
            排版内出血 = CAST(NULLIF(@p_paibanneicx, '') AS decimal(18,4)), 配版 = @p_pb, 菜种版 = @p_czb, 重制 = @p_chongzhi,
            多品种 = @p_duopinzhong, 系列类别 = @p_xilieLb, 登记部门 = @p_djbm, 排版图 = @p_paibantu, 联系人 = @p_lianxiren,
            电话 = @p_dianhua, 雕刻深度 = isnull(@p_diaokeshendu, ''), 雕刻宽度 = @p_diaokekuandu, 注册证号 = @p_zhenghao,
            涨力 = @p_zhangli, 离边 = CAST(NULLIF(@p_libian, '') AS decimal(18,4)), 版类顺序 = @bllx, 做稿方式 = @p_zgfs,
            是否东莞排版图 = @p_ptbtz, 接稿日期 = isnull(CAST(NULLIF(@p_jgrqi, '') AS datetime), 接稿日期),
            预付日期 = isnull(CAST(NULLIF(@p_yfrqi, '') AS datetime), 预付日期)
        WHERE 版号 = @p_banhao
        UPDATE 生产_产品资料主表 SET
            系列活版号 = @p_xiliehuo, 版类 = @banlei, 分类 = @p_fenlei, 支数 = @p_zhshu, 折合支数 = @p_zhehezhishu, 序号 = @xh,
            颜色 = @yanse, 起始颜色 = @p_qsys, 品名 = @p_pming, 客户名称 = @p_khming, 归类 = @p_guilei, 市场部 = @p_scb, 办事处 = @p_bsc,
            业务员编号 = @p_ywybh, 业务员 = @p_ywy, 合同编号 = @p_hetongbh, 交货方式 = @p_jiaohuofs, 印版类别 = @p_yinshualb,
            制袋类型 = @p_daixing, 印刷方式 = @p_yinshufs, 承印物 = @p_chengyinwu, 油墨 = @p_youme, 设计类型 = @p_shejilx,
            设计人 = @p_shejiren, 条码编号 = @p_tiaomabh, 单元尺寸 = @p_danyuancc, 透明边尺寸 = @p_toumingbian, 马克线 = @p_makexian,
            制版资料 = @p_zhibanziliao, 版长 = @p_bchang, 周长 = @p_zhchang, 递增 = @p_dizeng, 直径 = @p_zhjing,
            版辊来源 = @p_bangunly, 自带料支数 = @p_zidailiaozs, 自带料序号 = @p_zidailiaoxh, 自带料位置 = @p_zidailiaowz, 堵头 = @p_dutou,
            键槽 = @p_jiancao, 壁厚要求 = @p_bihouyq, 动平衡要求 = @p_dongpinghengyq, 版辊结构 = @p_banleibie, 接稿人 = @p_shejiren,
            审稿人 = @p_shgr, 图纸号 = @p_tuzhihao, 做稿要求 = @p_zuogaoyq, 雕刻要求 = @p_diaokeyq, 机加要求 = @p_jijiayq,
            镀铜要求 = @p_dutongyq, 镀铬要求 = @p_dugeyq, 打样要求 = @p_dayangyq, 发版要求 = @p_fabanyq, 横排 = @p_hengpai,
            竖排 = @p_shupai, 排版出血 = CAST(NULLIF(@p_paibancx, '') AS decimal(18,4)), 排版出血2 = @p_paibancx1,
            出血颜色 = @p_chuxueyanse, 检测线 = @p_jiancexian, 光点出血2 = @p_guangdian1, 检测线位置 = @p_jiancexianwz,
            检测线宽度 = @p_jcxkuandu, 马克线距离 = @p_makexianjl, 光点 = @p_guangdian, 试雕块 = @p_shidiaokuai, 四面无缝说明 = @p_wufengsm,
            排版内出血 = CAST(NULLIF(@p_paibanneicx, '') AS decimal(18,4)), 配版 = @p_pb, 菜种版 = @p_czb, 重制 = @p_chongzhi,
            多品种 = @p_duopinzhong, 系列类别 = @p_xilieLb, 登记部门 = @p_djbm, 排版图 = @p_paibantu, 联系人 = @p_lianxiren,
            电话 = @p_dianhua, 雕刻深度 = isnull(@p_diaokeshendu, ''), 雕刻宽度 = @p_diaokekuandu, 注册证号 = @p_zhenghao,
            涨力 = @p_zhangli, 离边 = CAST(NULLIF(@p_libian, '') AS decimal(18,4)), 版类顺序 = @bllx, 做稿方式 = @p_zgfs,
            是否东莞排版图 = @p_ptbtz, 接稿日期 = isnull(CAST(NULLIF(@p_jgrqi, '') AS datetime), 接稿日期),
            预付日期 = isnull(CAST(NULLIF(@p_yfrqi, '') AS datetime), 预付日期)
        WHERE 版号 = @p_banhao
        -- The i-th 理论尺寸/成活尺寸 go to the i-th position of 序号 (';' counted as ',').
        IF isnull(@p_llcc, '') <> '' AND isnull(@p_chcc, '') <> ''
        BEGIN
            SET @groups = replace(@xh, ';', ',')
            SET @ll = @p_llcc
            SET @cc = @p_chcc
            WHILE @ll <> ''
            BEGIN
                SET @pos = left(@groups, charindex(',', @groups + ',') - 1)
                SET @groups = substring(@groups, charindex(',', @groups + ',') + 1, 4000)
                SET @l1 = left(@ll, charindex(',', @ll + ',') - 1)
                SET @ll = substring(@ll, charindex(',', @ll + ',') + 1, 4000)
                SET @c1 = left(@cc, charindex(',', @cc + ',') - 1)
                SET @cc = substring(@cc, charindex(',', @cc + ',') + 1, 4000)
                UPDATE 生产_辊位置表 SET 理论尺寸 = CAST(isnull(NULLIF(@l1, ''), '0') AS decimal(18,4)),
                    成活尺寸 = CAST(isnull(NULLIF(@c1, ''), '0') AS decimal(18,4))
                WHERE 版号 = @p_banhao AND 序号 = @pos
            END
        END
    END
    DELETE FROM 版号临时表 WHERE 版号 = @p_banhao
    RETURN 1
END
GO

-- The web order form's save (TBan2_0.SaveToOrigTable / EditToOrigTable): the same positional fields as
-- TELLEVAN_sp_SaveBan plus one trailing text; runs inside the caller's transaction. Returns 1.
CREATE PROCEDURE dbo.HD_sp_SaveBan
    @p_lb nvarchar(20) = NULL, @p_djbm nvarchar(100) = NULL, @p_zhehezhishu decimal(18,4) = NULL, @p_guilei nvarchar(50) = NULL,
    @p_libian nvarchar(50) = NULL, @p_diaokeshendu nvarchar(500) = NULL, @p_diaokekuandu nvarchar(100) = NULL, @p_llcc nvarchar(500) = NULL,
    @p_chcc nvarchar(500) = NULL, @p_ddgy nvarchar(500) = NULL, @p_thd nvarchar(100) = NULL, @p_ghd nvarchar(100) = NULL,
    @p_sysTime datetime = NULL, @p_bhscfs nvarchar(50) = NULL, @p_kybzhi bit = NULL, @p_scb nvarchar(100) = NULL,
    @p_bsc nvarchar(100) = NULL, @p_ywybh nvarchar(100) = NULL, @p_ywy nvarchar(100) = NULL, @p_hetongbh nvarchar(100) = NULL,
    @p_fenlei nvarchar(100) = NULL, @p_banlei nvarchar(100) = NULL, @p_banhao nvarchar(100) = NULL, @p_yuanbanhao nvarchar(100) = NULL,
    @p_khming nvarchar(100) = NULL, @p_lianxiren nvarchar(100) = NULL, @p_dianhua nvarchar(100) = NULL, @p_pming nvarchar(100) = NULL,
    @p_jgrqi nvarchar(50) = NULL, @p_jiaohuofs nvarchar(100) = NULL, @p_yfrqi nvarchar(50) = NULL, @p_zhshu decimal(18,4) = NULL,
    @p_xiliehuo nvarchar(100) = NULL, @p_yinshualb nvarchar(100) = NULL, @p_duopinzhong decimal(18,4) = NULL, @p_daixing nvarchar(100) = NULL,
    @p_xilieLb nvarchar(100) = NULL, @p_danyuancc nvarchar(100) = NULL, @p_toumingbian nvarchar(100) = NULL, @p_zhangli float = NULL,
    @p_chongzhi bit = NULL, @p_yanse nvarchar(500) = NULL, @p_xh nvarchar(500) = NULL, @p_qsys nvarchar(100) = NULL,
    @p_yinshufs nvarchar(100) = NULL, @p_chengyinwu nvarchar(100) = NULL, @p_youme nvarchar(100) = NULL, @p_zhibanziliao nvarchar(500) = NULL,
    @p_shejilx nvarchar(100) = NULL, @p_shejiren nvarchar(100) = NULL, @p_tiaomabh nvarchar(100) = NULL, @p_zhenghao nvarchar(100) = NULL,
    @p_jiancexianwz nvarchar(100) = NULL, @p_jiancexian nvarchar(100) = NULL, @p_jcxkuandu nvarchar(100) = NULL, @p_makexian nvarchar(100) = NULL,
    @p_makexianjl nvarchar(100) = NULL, @p_hengpai int = NULL, @p_shupai int = NULL, @p_paibancx nvarchar(50) = NULL,
    @p_paibancx1 nvarchar(100) = NULL, @p_chuxueyanse nvarchar(100) = NULL, @p_wufengsm nvarchar(500) = NULL, @p_paibanneicx nvarchar(50) = NULL,
    @p_guangdian nvarchar(100) = NULL, @p_guangdian1 nvarchar(100) = NULL, @p_shidiaokuai nvarchar(100) = NULL, @p_paibantu nvarchar(500) = NULL,
    @p_bchang decimal(18,4) = NULL, @p_zhchang decimal(18,4) = NULL, @p_dizeng decimal(18,4) = NULL, @p_bangunly nvarchar(100) = NULL,
    @p_zidailiaozs nvarchar(100) = NULL, @p_zidailiaoxh nvarchar(100) = NULL, @p_zidailiaowz nvarchar(100) = NULL, @p_dutou nvarchar(100) = NULL,
    @p_jiancao nvarchar(100) = NULL, @p_bihouyq nvarchar(500) = NULL, @p_dongpinghengyq nvarchar(500) = NULL, @p_zhjing decimal(18,4) = NULL,
    @p_banleibie nvarchar(100) = NULL, @p_tuzhihao nvarchar(500) = NULL, @p_shgr nvarchar(100) = NULL, @p_pb bit = NULL,
    @p_czb bit = NULL, @p_zuogaoyq nvarchar(500) = NULL, @p_diaokeyq nvarchar(500) = NULL, @p_jijiayq nvarchar(500) = NULL,
    @p_dutongyq nvarchar(500) = NULL, @p_dugeyq nvarchar(500) = NULL, @p_dayangyq nvarchar(500) = NULL, @p_fabanyq nvarchar(500) = NULL,
    @p_ztfs nvarchar(100) = NULL, @p_zgfs nvarchar(100) = NULL, @p_dgPbt image = NULL, @p_ptbtz bit = NULL,
    @p_dgCdm image = NULL, @p_dgHtm image = NULL, @p_dgPdf image = NULL, @p_CarveWidth nvarchar(100) = NULL,
    @p_EngraveRemark nvarchar(500) = NULL, @p_ColorInfo nvarchar(500) = NULL,
    @p_extra nvarchar(500) = NULL
AS
BEGIN
    EXEC dbo.TELLEVAN_sp_SaveBan
        @p_lb, @p_djbm, @p_zhehezhishu, @p_guilei, @p_libian, @p_diaokeshendu, @p_diaokekuandu, @p_llcc, @p_chcc,
        @p_ddgy, @p_thd, @p_ghd, @p_sysTime, @p_bhscfs, @p_kybzhi, @p_scb, @p_bsc, @p_ywybh, @p_ywy, @p_hetongbh,
        @p_fenlei, @p_banlei, @p_banhao, @p_yuanbanhao, @p_khming, @p_lianxiren, @p_dianhua, @p_pming, @p_jgrqi,
        @p_jiaohuofs, @p_yfrqi, @p_zhshu, @p_xiliehuo, @p_yinshualb, @p_duopinzhong, @p_daixing, @p_xilieLb,
        @p_danyuancc, @p_toumingbian, @p_zhangli, @p_chongzhi, @p_yanse, @p_xh, @p_qsys, @p_yinshufs, @p_chengyinwu,
        @p_youme, @p_zhibanziliao, @p_shejilx, @p_shejiren, @p_tiaomabh, @p_zhenghao, @p_jiancexianwz, @p_jiancexian,
        @p_jcxkuandu, @p_makexian, @p_makexianjl, @p_hengpai, @p_shupai, @p_paibancx, @p_paibancx1, @p_chuxueyanse,
        @p_wufengsm, @p_paibanneicx, @p_guangdian, @p_guangdian1, @p_shidiaokuai, @p_paibantu, @p_bchang, @p_zhchang,
        @p_dizeng, @p_bangunly, @p_zidailiaozs, @p_zidailiaoxh, @p_zidailiaowz, @p_dutou, @p_jiancao, @p_bihouyq,
        @p_dongpinghengyq, @p_zhjing, @p_banleibie, @p_tuzhihao, @p_shgr, @p_pb, @p_czb, @p_zuogaoyq, @p_diaokeyq,
        @p_jijiayq, @p_dutongyq, @p_dugeyq, @p_dayangyq, @p_fabanyq, @p_ztfs, @p_zgfs, @p_dgPbt, @p_ptbtz, @p_dgCdm,
        @p_dgHtm, @p_dgPdf, @p_CarveWidth, @p_EngraveRemark, @p_ColorInfo
    RETURN 1
END
GO

-- A 2.0 plate order (PRDIF* tables) as the 26 result sets TBan2_0.GetBan reads by index.
CREATE PROCEDURE dbo.HD_sp_GetBan2_0
    @p_banhao nvarchar(100)
AS
BEGIN
    SELECT * FROM PRDIFA WHERE IFA02 = @p_banhao
    SELECT * FROM PRDIFB WHERE IFB02 = @p_banhao
    SELECT * FROM PRDIFC WHERE IFC02 = @p_banhao
    SELECT * FROM PRDIFD WHERE IFD02 = @p_banhao ORDER BY IFD04, IFD03
    SELECT IFD04, IFD05 FROM PRDIFD WHERE IFD02 = @p_banhao GROUP BY IFD04, IFD05 ORDER BY IFD04
    SELECT * FROM PRDIFE WHERE IFE02 = @p_banhao
    SELECT IFF04, IFF05 FROM PRDIFF WHERE IFF02 = @p_banhao AND IFF03 = 1
    SELECT IFF04, IFF05 FROM PRDIFF WHERE IFF02 = @p_banhao AND IFF03 = 2 ORDER BY IFF04
    SELECT IFF04, IFF05 FROM PRDIFF WHERE IFF02 = @p_banhao AND IFF03 = 3 ORDER BY IFF04
    SELECT IFF04, IFF05 FROM PRDIFF WHERE IFF02 = @p_banhao AND IFF03 = 4
    SELECT * FROM PRDIFG WHERE IFG02 = @p_banhao AND isnull(IFG03, '') <> '' ORDER BY IFG03
    SELECT * FROM PRDIFH WHERE IFH02 = @p_banhao AND IFH03 = 1
    SELECT * FROM PRDIFH WHERE IFH02 = @p_banhao AND IFH03 = 2 ORDER BY IFH04
    SELECT * FROM PRDIFH WHERE IFH02 = @p_banhao AND IFH03 = 3 ORDER BY IFH04
    SELECT * FROM PRDIFI WHERE IFI02 = @p_banhao AND IFI03 = 1 ORDER BY IFI04
    SELECT * FROM PRDIFI WHERE IFI02 = @p_banhao AND IFI03 = 2 ORDER BY IFI04
    SELECT * FROM PRDIFJ WHERE IFJ02 = @p_banhao
    SELECT * FROM PRDIFK WHERE IFK02 = @p_banhao
    SELECT * FROM PRDIFM WHERE IFM02 = @p_banhao AND IFM03 = 1 ORDER BY IFM04
    SELECT * FROM PRDIFR WHERE IFR02 = @p_banhao ORDER BY IFR03
    SELECT * FROM PRDIFM WHERE IFM02 = @p_banhao AND IFM03 = 3 ORDER BY IFM04
    SELECT * FROM PRDIFO WHERE IFO02 = @p_banhao
    SELECT * FROM PRDIFL WHERE IFL02 = @p_banhao AND isnull(IFL18, 0) = 0 ORDER BY IFL03
    SELECT IFD05 FROM PRDIFD WHERE IFD02 = @p_banhao GROUP BY IFD04, IFD05 ORDER BY IFD04
    SELECT * FROM PRDIFM WHERE IFM02 = @p_banhao AND IFM03 = 2 ORDER BY IFM04
    SELECT * FROM PRDIFL WHERE IFL02 = @p_banhao AND IFL18 = 1
END
GO

-- Production history of one plate (ClsBan.queryScjl): its 生产_生产记录表 rows, the departments named
-- from the sb_Department column @language (cDeptName, or a culture column falling back to cDeptName).
CREATE PROCEDURE dbo.TELLEVAN_sp_Search
    @language nvarchar(50) = 'cDeptName',
    @banhao nvarchar(100),
    @cText nvarchar(50) = 'cText'
AS
BEGIN
    DECLARE @sql nvarchar(4000)
    SET @sql = 'SELECT a.版号, a.序号, a.生产支数, isnull(b.[' + replace(@language, ']', ']]') + '], b.cDeptName) AS 出活部门, '
        + 'isnull(c.[' + replace(@language, ']', ']]') + '], c.cDeptName) AS 接活部门, a.日期, a.备注 '
        + 'FROM 生产_生产记录表 a LEFT JOIN sb_Department b ON b.cDeptCode = a.出活部门 '
        + 'LEFT JOIN sb_Department c ON c.cDeptCode = a.接活部门 '
        + 'WHERE a.版号 = ''' + replace(@banhao, '''', '''''') + ''' ORDER BY a.日期'
    EXEC(@sql)
END
GO

-- Layout (拼版) parameters of a plate for the plate-making platform (ClsBan.GetBanFile joins column 0 of
-- every row): @p_MakeFile = 2 gives the file's text as 'key=value;' fragments (plate, unit size and
-- repeat from PRDIFE, then one fragment per unit of PRDIFL); any other value gives the file name. A plate
-- with no PRDIFE row gives no rows.
CREATE PROCEDURE dbo.HD_sp_GetPBParameter
    @p_BanHao nvarchar(100),
    @p_MakeFile int = 2
AS
BEGIN
    IF @p_MakeFile = 2
        SELECT 内容 FROM (
            SELECT 0 AS 序, 'BanHao=' + @p_BanHao + ';Unit=' + cast(cast(isnull(IFE03, 0) AS float) AS varchar(20)) + '*'
                + cast(cast(isnull(IFE04, 0) AS float) AS varchar(20)) + ';Repeat=' + cast(isnull(IFE05, 0) AS varchar(20)) + '*'
                + cast(isnull(IFE06, 0) AS varchar(20)) + ';' AS 内容
            FROM PRDIFE WHERE IFE02 = @p_BanHao
            UNION ALL
            SELECT IFL03, 'Unit' + cast(IFL03 AS varchar(20)) + '=' + cast(cast(isnull(IFL04, 0) AS float) AS varchar(20)) + ','
                + cast(cast(isnull(IFL05, 0) AS float) AS varchar(20)) + ';'
            FROM PRDIFL WHERE IFL02 = @p_BanHao AND isnull(IFL18, 0) = 0
                AND EXISTS (SELECT 1 FROM PRDIFE WHERE IFE02 = @p_BanHao)
        ) t ORDER BY 序
    ELSE
        SELECT @p_BanHao + '.pb' AS 内容 FROM PRDIFE WHERE IFE02 = @p_BanHao
END
GO
