-- dbZhiBan: the main database of the plate plant system (tables the library names).
-- T-SQL for SQL Server; plain tables, no data. Per-year history tables exist once, here.

CREATE TABLE [BFQS_BanInfo] (
    [BFQS02] nvarchar(100) NULL
)
GO

CREATE TABLE [BKODD] (
    [BDD07] nvarchar(100) NULL
)
GO

CREATE TABLE [FINSQA] (
    [SQA01] nvarchar(100) NULL,
    [SQA03] int NULL,
    [SQA16] int NULL
)
GO

CREATE TABLE [FINSQB] (
    [SQB04] nvarchar(100) NULL,
    [SQB11] decimal(18,4) NULL,
    [SQB02] nvarchar(100) NULL
)
GO

CREATE TABLE [MES_DC_Adgust] (
    [cbanhao] nvarchar(100) NULL,
    [cxuhao] nvarchar(100) NULL,
    [gwcode] nvarchar(100) NULL
)
GO

CREATE TABLE [MES_DC_EQUIPMENT] (
    [cbanhao] nvarchar(100) NULL,
    [cxuhao] nvarchar(100) NULL,
    [equipment_code] nvarchar(100) NULL,
    [process_code] nvarchar(100) NULL,
    [iJGStatus] int NULL,
    [dDateTime] datetime NULL
)
GO

CREATE TABLE [MES_DC_XFLog] (
    [unitid] int NULL,
    [gwcode] nvarchar(100) NULL,
    [eqcode] nvarchar(100) NULL,
    [cbanhao] nvarchar(100) NULL,
    [cxuhao] nvarchar(100) NULL,
    [ddatetime] datetime NULL,
    [itype] int NULL,
    [iperson] nvarchar(100) NULL
)
GO

CREATE TABLE [PRDHPD] (
    [HPD02] int NULL,
    [HPD03] nvarchar(100) NULL,
    [HPD04] nvarchar(100) NULL,
    [HPD05] nvarchar(100) NULL,
    [HPD06] int NULL,
    [HPD07] nvarchar(50) NULL,
    [HPD08] nvarchar(100) NULL,
    [HPD09] nvarchar(100) NULL,
    [HPD10] decimal(18,2) NULL
)
GO

CREATE TABLE [PRDIFA] (
    [IFA02] nvarchar(100) NULL,
    [IFA36] int NULL,
    [IFA19] int NULL,
    [IFA13] nvarchar(100) NULL,
    [IFA27] int NULL,
    [IFA28] int NULL,
    [IFA30] int NULL,
    [IFA34] nvarchar(100) NULL,
    [IFA35] nvarchar(100) NULL,
    [IFA06] int NULL,
    [IFA11] nvarchar(100) NULL,
    [IFA14] int NULL,
    [IFA17] nvarchar(100) NULL,
    [IFA18] int NULL,
    [IFA32] nvarchar(100) NULL,
    [IFA33] nvarchar(100) NULL,
    [IFA07] nvarchar(100) NULL,
    [IFA09] nvarchar(100) NULL,
    [IFA24] nvarchar(100) NULL,
    [IFA03] nvarchar(100) NULL,
    [IFA04] nvarchar(100) NULL,
    [IFA05] nvarchar(100) NULL,
    [IFA08] nvarchar(100) NULL,
    [IFA10] nvarchar(100) NULL,
    [IFA12] int NULL,
    [IFA15] int NULL,
    [IFA16] int NULL,
    [IFA20] nvarchar(100) NULL,
    [IFA21] int NULL,
    [IFA22] nvarchar(100) NULL,
    [IFA23] int NULL,
    [IFA25] nvarchar(100) NULL,
    [IFA26] int NULL,
    [IFA29] int NULL,
    [IFA31] int NULL,
    [IFA37] int NULL,
    [IFA38] nvarchar(100) NULL
)
GO

CREATE TABLE [PRDIFB] (
    [IFB02] nvarchar(100) NULL,
    [IFB03] int NULL,
    [IFB06] nvarchar(100) NULL,
    [IFB07] nvarchar(100) NULL,
    [IFB09] nvarchar(100) NULL,
    [IFB04] nvarchar(100) NULL,
    [IFB05] nvarchar(100) NULL,
    [IFB08] nvarchar(100) NULL,
    [IFB10] nvarchar(100) NULL,
    [IFB28] nvarchar(100) NULL
)
GO

CREATE TABLE [PRDIFC] (
    [IFC02] nvarchar(100) NULL,
    [IFC03] int NULL,
    [IFC05] nvarchar(100) NULL,
    [IFC06] int NULL,
    [IFC04] nvarchar(100) NULL
)
GO

CREATE TABLE [PRDIFD] (
    [IFD05] nvarchar(100) NULL,
    [IFD02] nvarchar(100) NULL,
    [IFD03] nvarchar(100) NULL,
    [IFD04] nvarchar(100) NULL,
    [IFD13] int NULL,
    [IFD06] int NULL,
    [IFD10] int NULL,
    [IFD07] int NULL,
    [IFD08] int NULL,
    [IFD09] nvarchar(100) NULL,
    [IFD11] int NULL,
    [IFD12] int NULL,
    [IFD15] int NULL,
    [IFD14] nvarchar(100) NULL,
    [IFD16] nvarchar(100) NULL
)
GO

CREATE TABLE [PRDIFE] (
    [IFE02] nvarchar(100) NULL,
    [IFE13] int NULL,
    [IFE38] int NULL,
    [IFE15] int NULL,
    [IFE27] int NULL,
    [IFE03] decimal(18,4) NULL,
    [IFE04] decimal(18,4) NULL,
    [IFE19] int NULL,
    [IFE20] int NULL,
    [IFE21] int NULL,
    [IFE22] int NULL,
    [IFE23] int NULL,
    [IFE24] int NULL,
    [IFE14] int NULL,
    [IFE16] int NULL,
    [IFE17] int NULL,
    [IFE18] int NULL,
    [IFE31] int NULL,
    [IFEA0] nvarchar(100) NULL,
    [IFE05] int NULL,
    [IFE06] int NULL,
    [IFE07] int NULL,
    [IFE08] int NULL,
    [IFE09] int NULL,
    [IFE10] int NULL,
    [IFE11] int NULL,
    [IFE12] int NULL,
    [IFE35] int NULL,
    [IFE25] int NULL,
    [IFE26] int NULL,
    [IFE37] int NULL,
    [IFE30] nvarchar(100) NULL,
    [IFE32] int NULL,
    [IFE39] nvarchar(100) NULL,
    [IFE33] int NULL,
    [IFE34] int NULL,
    [IFE36] int NULL
)
GO

CREATE TABLE [PRDIFF] (
    [IFF05] nvarchar(100) NULL,
    [IFF02] nvarchar(100) NULL,
    [IFF03] int NULL,
    [IFF04] int NULL
)
GO

CREATE TABLE [PRDIFG] (
    [IFG02] nvarchar(100) NULL,
    [IFG05] int NULL,
    [IFG06] int NULL,
    [IFG03] nvarchar(100) NULL,
    [IFG04] nvarchar(100) NULL,
    [IFG07] int NULL
)
GO

CREATE TABLE [PRDIFH] (
    [IFH08] int NULL,
    [IFH02] nvarchar(100) NULL,
    [IFH03] int NULL,
    [IFH05] int NULL,
    [IFH07] int NULL,
    [IFH04] int NULL,
    [IFH06] int NULL
)
GO

CREATE TABLE [PRDIFI] (
    [IFI02] nvarchar(100) NULL,
    [IFI03] int NULL,
    [IFI04] int NULL,
    [IFI05] int NULL
)
GO

CREATE TABLE [PRDIFJ] (
    [IFJ02] nvarchar(100) NULL,
    [IFJ05] decimal(18,4) NULL,
    [IFJ04] decimal(18,4) NULL,
    [IFJ25] int NULL,
    [IFJ03] decimal(18,4) NULL,
    [IFJ17] decimal(18,4) NULL,
    [IFJ20] decimal(18,4) NULL,
    [IFJ23] decimal(18,4) NULL,
    [IFJ10] int NULL,
    [IFJ06] int NULL,
    [IFJ07] int NULL,
    [IFJ08] int NULL,
    [IFJ09] int NULL,
    [IFJ11] int NULL,
    [IFJ12] nvarchar(100) NULL,
    [IFJ13] nvarchar(100) NULL,
    [IFJ14] int NULL,
    [IFJ15] nvarchar(100) NULL,
    [IFJ16] nvarchar(100) NULL,
    [IFJ18] int NULL,
    [IFJ19] int NULL,
    [IFJ21] int NULL,
    [IFJ22] int NULL,
    [IFJ24] int NULL,
    [IFJ26] nvarchar(100) NULL,
    [IFJ27] int NULL,
    [IFJ28] nvarchar(100) NULL
)
GO

CREATE TABLE [PRDIFK] (
    [IFK02] nvarchar(100) NULL,
    [IFK03] nvarchar(100) NULL,
    [IFK04] nvarchar(100) NULL,
    [IFK05] nvarchar(100) NULL,
    [IFK06] nvarchar(100) NULL,
    [IFK07] nvarchar(100) NULL,
    [IFK08] nvarchar(100) NULL,
    [IFK09] nvarchar(100) NULL
)
GO

CREATE TABLE [PRDIFL] (
    [IFL02] nvarchar(100) NULL,
    [IFL18] int NULL,
    [IFL07] int NULL,
    [IFL09] nvarchar(100) NULL,
    [IFL13] decimal(18,4) NULL,
    [IFL14] decimal(18,4) NULL,
    [IFL04] int NULL,
    [IFL05] int NULL,
    [IFL03] int NULL,
    [IFL06] int NULL,
    [IFL08] int NULL,
    [IFL10] int NULL,
    [IFL11] int NULL,
    [IFL12] int NULL,
    [IFL15] nvarchar(100) NULL,
    [IFL16] int NULL,
    [IFL17] int NULL
)
GO

CREATE TABLE [PRDIFM] (
    [IFM12] int NULL,
    [IFM11] int NULL,
    [IFM02] nvarchar(100) NULL,
    [IFM08] decimal(18,4) NULL,
    [IFM03] int NULL,
    [IFM04] int NULL,
    [IFM18] int NULL,
    [IFM05] nvarchar(100) NULL,
    [IFM06] decimal(18,4) NULL,
    [IFM07] decimal(18,4) NULL,
    [IFM09] decimal(18,4) NULL,
    [IFM10] int NULL,
    [IFM13] nvarchar(100) NULL,
    [IFM14] int NULL,
    [IFM15] int NULL,
    [IFM16] nvarchar(100) NULL,
    [IFM17] int NULL,
    [IFM19] int NULL,
    [IFM20] int NULL,
    [IFM21] int NULL,
    [IFM22] int NULL,
    [IFM23] int NULL,
    [IFM24] int NULL,
    [IFM25] nvarchar(100) NULL,
    [IFM26] nvarchar(100) NULL,
    [IFM27] nvarchar(100) NULL,
    [IFM28] nvarchar(100) NULL,
    [IFM29] int NULL,
    [IFM30] int NULL,
    [IFM31] int NULL,
    [IFM32] int NULL,
    [IFM33] int NULL,
    [IFM34] int NULL,
    [IFM35] nvarchar(100) NULL,
    [IFM36] int NULL,
    [IFM37] int NULL,
    [IFM38] int NULL
)
GO

CREATE TABLE [PRDIFO] (
    [IFO02] nvarchar(100) NULL,
    [IFO13] nvarchar(100) NULL,
    [IFO09] datetime NULL,
    [IFO12] int NULL,
    [IFO14] int NULL,
    [IFO04] datetime NULL,
    [IFO03] datetime NULL,
    [IFO08] datetime NULL,
    [IFO15] datetime NULL,
    [IFO17] int NULL,
    [IFO18] int NULL,
    [IFO19] int NULL,
    [IFO21] nvarchar(100) NULL,
    [IFO50] nvarchar(100) NULL,
    [IFO51] nvarchar(100) NULL,
    [IFO20] nvarchar(100) NULL,
    [IFO05] nvarchar(100) NULL,
    [IFO06] nvarchar(100) NULL,
    [IFO07] datetime NULL,
    [IFO44] nvarchar(100) NULL,
    [IFO45] nvarchar(100) NULL,
    [IFO46] nvarchar(100) NULL,
    [IFO47] nvarchar(100) NULL,
    [IFO48] nvarchar(100) NULL,
    [IFO49] nvarchar(100) NULL
)
GO

CREATE TABLE [PRDIFR] (
    [IFR11] nvarchar(100) NULL,
    [IFR02] nvarchar(100) NULL,
    [IFR06] decimal(18,4) NULL,
    [IFR27] int NULL,
    [IFR04] nvarchar(100) NULL,
    [IFR05] decimal(18,4) NULL,
    [IFR10] int NULL,
    [IFR09] int NULL,
    [IFR07] decimal(18,4) NULL,
    [IFR24] int NULL,
    [IFR03] int NULL,
    [IFR08] int NULL,
    [IFR12] int NULL,
    [IFR13] int NULL,
    [IFR14] int NULL,
    [IFR15] int NULL,
    [IFR16] int NULL,
    [IFR17] int NULL,
    [IFR18] int NULL,
    [IFR19] int NULL,
    [IFR20] int NULL,
    [IFR21] int NULL,
    [IFR22] int NULL,
    [IFR23] int NULL,
    [IFR26] nvarchar(100) NULL,
    [IFR25] int NULL
)
GO

CREATE TABLE [PRD_SheJi] (
    [SheJi004] nvarchar(100) NULL,
    [SheJi001] nvarchar(100) NULL,
    [SheJi002] nvarchar(100) NULL,
    [SheJi014] int NULL,
    [SheJi007] nvarchar(100) NULL,
    [SheJi011] nvarchar(100) NULL
)
GO

CREATE TABLE [PRD_SheJi3] (
    [SheJi3002] nvarchar(100) NULL,
    [SheJi3001] nvarchar(100) NULL,
    [SheJi3003] datetime NULL
)
GO

CREATE TABLE [PRD_shut_improve_Record] (
    [bClosed] bit NULL,
    [iType] int NULL,
    [dDate] datetime NULL,
    [dBeginDate] datetime NULL,
    [iArea] decimal(18,4) NULL,
    [iPC] decimal(18,4) NULL,
    [cAreaMax] decimal(18,4) NULL,
    [cPCMax] nvarchar(100) NULL,
    [cPerson] nvarchar(100) NULL,
    [cReason] nvarchar(100) NULL,
    [dMinDate_Recovery] datetime NULL,
    [dOperateDate] datetime NULL,
    [cPersonHF] nvarchar(100) NULL
)
GO

CREATE TABLE [WorkSystem] (
    [Sfjh] int NULL,
    [hetongbh] nvarchar(100) NULL,
    [yuanbanhao] nvarchar(100) NULL,
    [zhshu] int NULL,
    [xh] nvarchar(100) NULL,
    [yanse] nvarchar(100) NULL,
    [gongyi] nvarchar(500) NULL,
    [diaokegongyi] nvarchar(500) NULL,
    [pming] nvarchar(100) NULL,
    [khming] nvarchar(100) NULL,
    [banlei] nvarchar(100) NULL,
    [guilei] nvarchar(100) NULL,
    [fenlei] nvarchar(100) NULL,
    [scb] nvarchar(100) NULL,
    [bsc] nvarchar(100) NULL,
    [jgrqi] datetime NULL,
    [yfrqi] datetime NULL,
    [jiaohuofs] nvarchar(100) NULL,
    [yinshualb] nvarchar(100) NULL,
    [daixing] nvarchar(100) NULL,
    [yinshuafs] nvarchar(100) NULL,
    [chengyinwu] nvarchar(100) NULL,
    [youme] nvarchar(100) NULL,
    [shejilx] nvarchar(100) NULL,
    [shejiren] nvarchar(100) NULL,
    [tiaomabh] nvarchar(100) NULL,
    [zhenghao] nvarchar(100) NULL,
    [danyuancc] nvarchar(100) NULL,
    [makexian] nvarchar(100) NULL,
    [zhibanziliao] nvarchar(500) NULL,
    [bchang] decimal(18,4) NULL,
    [zhchang] decimal(18,4) NULL,
    [dizeng] decimal(18,4) NULL,
    [zhjing] decimal(18,4) NULL,
    [bangunly] nvarchar(100) NULL,
    [zidailiaozs] nvarchar(100) NULL,
    [zidailiaoxh] nvarchar(100) NULL,
    [zidailiaowz] nvarchar(100) NULL,
    [dutou] nvarchar(100) NULL,
    [jiancao] nvarchar(100) NULL,
    [bihouyq] nvarchar(500) NULL,
    [dongpinghegqy] nvarchar(500) NULL,
    [banleibie] nvarchar(100) NULL,
    [tuzhihao] nvarchar(100) NULL,
    [zuogaoqy] nvarchar(500) NULL,
    [diaokeyq] nvarchar(500) NULL,
    [jijiayq] nvarchar(500) NULL,
    [dutongqy] nvarchar(500) NULL,
    [dugeyq] nvarchar(500) NULL,
    [dayangyq] nvarchar(500) NULL,
    [fabanyq] nvarchar(500) NULL,
    [hengpai] int NULL,
    [shupai] int NULL,
    [jiancexian] nvarchar(100) NULL,
    [jiancexianwz] nvarchar(100) NULL,
    [guangdian] nvarchar(100) NULL,
    [duopinzhong] int NULL,
    [paibantu] nvarchar(500) NULL,
    [lianxiren] nvarchar(100) NULL,
    [dianhua] nvarchar(100) NULL,
    [ywy] nvarchar(100) NULL,
    [diaokeshendu] nvarchar(100) NULL,
    [llcc] nvarchar(100) NULL,
    [chcc] nvarchar(100) NULL,
    [zhangli] nvarchar(100) NULL,
    [libian] nvarchar(100) NULL,
    [zhuangtai] nvarchar(100) NULL,
    [rukurqi] datetime NULL,
    [fbrqi] datetime NULL,
    [ywtjrqi] datetime NULL,
    [ccxtzs] nvarchar(100) NULL,
    [toumingbian] nvarchar(100) NULL,
    [paibancx] int NULL,
    [chuxueyanse] nvarchar(100) NULL,
    [makexianjl] nvarchar(100) NULL,
    [shidiaokuai] nvarchar(100) NULL,
    [wufengsm] nvarchar(500) NULL,
    [paibanneicx] int NULL,
    [yblb] nvarchar(100) NULL,
    [pb] int NULL,
    [czb] int NULL,
    [chongzhi] int NULL,
    [jiezhou] int NULL,
    [djbm] nvarchar(100) NULL,
    [fgyy] nvarchar(500) NULL,
    [tdyy] nvarchar(500) NULL,
    [shgr] nvarchar(100) NULL,
    [jshr] nvarchar(100) NULL,
    [hg] nvarchar(100) NULL,
    [tx] nvarchar(100) NULL,
    [Gytx] nvarchar(500) NULL,
    [gyhg] nvarchar(500) NULL,
    [gypb] nvarchar(500) NULL,
    [gyjj] nvarchar(500) NULL,
    [gydt] nvarchar(500) NULL,
    [gyym] nvarchar(500) NULL,
    [gytp] nvarchar(500) NULL,
    [gydd] nvarchar(500) NULL,
    [gydl] nvarchar(500) NULL,
    [gylp] nvarchar(500) NULL,
    [wygy] nvarchar(500) NULL,
    [zjgy] nvarchar(500) NULL,
    [shidiaokuaiwz] nvarchar(100) NULL,
    [beizhu] nvarchar(500) NULL,
    [banhao] nvarchar(100) NULL,
    [company] nvarchar(100) NULL,
    [xinliaozs] int NULL,
    [sendpttime] datetime NULL,
    [tj] nvarchar(100) NULL,
    [dengji] nvarchar(100) NULL,
    [BanType] int NULL,
    [zzbPlanTime] datetime NULL,
    [ywName] nvarchar(100) NULL,
    [ywTel] nvarchar(100) NULL,
    [isImage] bit NULL,
    [IsKanYang] int NULL,
    [TxGongyi] int NULL,
    [ZuoTuFangShi] nvarchar(100) NULL,
    [ZuoGaoFanShi] nvarchar(100) NULL,
    [xiliehuoMain] nvarchar(100) NULL,
    [gybh] nvarchar(100) NULL,
    [guangdianys] nvarchar(100) NULL,
    [guangdiantb] nvarchar(100) NULL,
    [infor] nvarchar(500) NULL,
    [yuangunzs] int NULL,
    [yuangunxh] nvarchar(100) NULL,
    [yuangunwz] nvarchar(100) NULL,
    [hxsf] nvarchar(100) NULL,
    [ysfs] nvarchar(100) NULL,
    [jcxwidth] nvarchar(100) NULL,
    [jcxColor] nvarchar(100) NULL,
    [jcxTuoBai] nvarchar(100) NULL,
    [jcxWangCheng] nvarchar(100) NULL,
    [jgxh] nvarchar(100) NULL,
    [jgzs] int NULL
)
GO

CREATE TABLE [sa_BanJPG] (
    [iBanID] nvarchar(100) NULL,
    [iJpgID] int NULL
)
GO

CREATE TABLE [sa_CompPerson] (
    [syscompid] nvarchar(100) NULL,
    [sysperid] nvarchar(100) NULL
)
GO

CREATE TABLE [sa_CustomJpg] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [cJpgName] nvarchar(100) NULL,
    [iCustID] nvarchar(100) NULL
)
GO

CREATE TABLE [sa_PRD_UnitSProSet] (
    [UnitID] int NULL,
    [Enabled] bit NULL,
    [CompeleteInOrder] int NULL
)
GO

CREATE TABLE [sa_jeiyong] (
    [jeiyongbanhao] nvarchar(100) NULL,
    [banhao] nvarchar(100) NULL,
    [company] nvarchar(100) NULL
)
GO

CREATE TABLE [sa_roledept] (
    [cdeptcode] nvarchar(100) NULL,
    [sysroleid] nvarchar(100) NULL
)
GO

CREATE TABLE [sa_userRole] (
    [sysroleid] nvarchar(100) NULL,
    [sysUserid] nvarchar(100) NULL
)
GO

CREATE TABLE [sb_Bank] (
    [cBank] nvarchar(100) NULL,
    [cAccount] nvarchar(100) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [sb_ChengYinWu] (
    [CYW05] nvarchar(50) NULL,
    [CYW01] int NULL,
    [CYW04] nvarchar(100) NULL,
    [CYW06] nvarchar(100) NULL,
    [CYW02] nvarchar(100) NULL,
    [CYW03] nvarchar(100) NULL,
    [CYW80] nvarchar(100) NULL,
    [CYW07] nvarchar(100) NULL,
    [en-US] nvarchar(100) NULL
)
GO

CREATE TABLE [sb_CompInfo] (
    [CIN02] int NULL,
    [CIN31] nvarchar(50) NULL,
    [CIN12] nvarchar(100) NULL,
    [CIN43] nvarchar(100) NULL,
    [CIN51] nvarchar(100) NULL,
    [CIN42] nvarchar(100) NULL,
    [CIN20] nvarchar(100) NULL,
    [CIN07] nvarchar(100) NULL,
    [CIN13] int NULL,
    [CIN46] int NULL,
    [CIN47] nvarchar(100) NULL
)
GO

CREATE TABLE [sb_Company] (
    [sysCompID] int NULL,
    [cCompName] nvarchar(100) NULL,
    [bdel] bit NULL,
    [sysTypeCode] int NULL
)
GO

CREATE TABLE [sb_CustomerMKX] (
    [MKX03] nvarchar(100) NULL,
    [MKX01] int NULL,
    [MKX07] image NULL,
    [MKX04] int NULL,
    [MKX08] int NULL,
    [MKX02] nvarchar(100) NULL,
    [en-US] nvarchar(100) NULL
)
GO

CREATE TABLE [sb_Department] (
    [cDeptCode] nvarchar(100) NULL,
    [cDeptName] nvarchar(100) NULL,
    [cFeeType] nvarchar(100) NULL,
    [cFaCode] nvarchar(50) NULL,
    [zzbtype] int NULL,
    [iZhQA] int NULL,
    [bUse] bit NULL,
    [iEmployeeQty] int NULL,
    [iLimit] int NULL,
    [iZhQB] int NULL,
    [sysDeptID] int NULL,
    [cDuty] nvarchar(100) NULL,
    [bBase] bit NULL,
    [cFree1] nvarchar(100) NULL,
    [cFree2] nvarchar(100) NULL,
    [cFree3] nvarchar(100) NULL,
    [cFree4] nvarchar(100) NULL,
    [cFree5] nvarchar(100) NULL,
    [iLevel] int NULL,
    [iOrder] int NULL,
    [bDisplay] bit NULL,
    [IsFinishOrder] bit NULL,
    [en-US] nvarchar(100) NULL
)
GO

CREATE TABLE [sb_Help] (
    [HEL02] nvarchar(100) NULL,
    [HEL03] nvarchar(100) NULL,
    [HEL04] nvarchar(100) NULL,
    [en-US] nvarchar(100) NULL
)
GO

CREATE TABLE [sb_HolidaySet] (
    [假期] datetime NULL,
    [endtime] int NULL,
    [begintime] int NULL,
    [bDel] bit NULL
)
GO

CREATE TABLE [sb_NormalType] (
    [cCode] nvarchar(50) NULL,
    [cType] nvarchar(100) NULL,
    [cText] nvarchar(500) NULL,
    [cDescription] nvarchar(100) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [cMemo] nvarchar(100) NULL,
    [iType] int NULL,
    [en-US] nvarchar(100) NULL
)
GO

CREATE TABLE [sb_Person] (
    [cPerFeature2] nvarchar(100) NULL,
    [cPerFeature1] nvarchar(100) NULL,
    [cPerFeature26] nvarchar(100) NULL,
    [cPerFeature49] int NULL,
    [cPerFeature28] nvarchar(100) NULL,
    [cPerFeature13] nvarchar(100) NULL,
    [cPerFeature16] nvarchar(100) NULL,
    [cPerFeature3] nvarchar(100) NULL,
    [cDeptCode] nvarchar(100) NULL,
    [cPerFeature29] nvarchar(100) NULL,
    [cPerFeature27] nvarchar(100) NULL,
    [cPerFeature37] decimal(18,4) NULL,
    [cPerFeature38] decimal(18,4) NULL,
    [cPerFeature48] decimal(18,4) NULL
)
GO

CREATE TABLE [sb_Person2_0] (
    [sysPerID] nvarchar(100) NULL,
    [cFeature30] nvarchar(100) NULL,
    [cFeature3] nvarchar(100) NULL,
    [cfeature1] nvarchar(100) NULL,
    [cFeature28] nvarchar(50) NULL
)
GO

CREATE TABLE [sb_User] (
    [sysUserID] nvarchar(100) NULL,
    [cUserName] nvarchar(100) NULL,
    [cDeptCode] nvarchar(100) NULL
)
GO

CREATE TABLE [sb_ZhiBan] (
    [ZBI04] nvarchar(100) NULL,
    [ZBI01] int NULL,
    [en-US] nvarchar(100) NULL
)
GO

CREATE TABLE [sb_ZhiDai] (
    [ZDT01] int NULL,
    [ZDT04] nvarchar(100) NULL,
    [ZDT06] nvarchar(100) NULL,
    [ZDT02] nvarchar(100) NULL,
    [ZDT03] nvarchar(100) NULL,
    [ZDT07] nvarchar(100) NULL,
    [ZDT05] nvarchar(100) NULL,
    [en-US] nvarchar(100) NULL
)
GO

CREATE TABLE [sb_color] (
    [COL01] int NULL,
    [COL04] nvarchar(100) NULL,
    [COL05] nvarchar(100) NULL,
    [COL02] nvarchar(100) NULL,
    [COL03] nvarchar(100) NULL,
    [COL06] int NULL,
    [en-US] nvarchar(100) NULL
)
GO

CREATE TABLE [temp_JM] (
    [bdel] bit NULL,
    [版号] nvarchar(100) NULL,
    [减免金额] decimal(18,4) NULL,
    [申请ID] int NULL,
    [减免类别] nvarchar(100) NULL,
    [品名] nvarchar(100) NULL,
    [客户名称] nvarchar(50) NULL,
    [业务员] nvarchar(100) NULL,
    [印版品种] nvarchar(100) NULL,
    [版辊类别] nvarchar(100) NULL,
    [审批人] nvarchar(100) NULL,
    [减免原因] nvarchar(500) NULL,
    [申请人] nvarchar(100) NULL,
    [cFree1] nvarchar(100) NULL,
    [cFree2] nvarchar(100) NULL,
    [cFree3] nvarchar(100) NULL,
    [cFree4] nvarchar(100) NULL,
    [cFree5] nvarchar(100) NULL
)
GO

CREATE TABLE [temp_YH] (
    [bdel] bit NULL,
    [版号] nvarchar(100) NULL,
    [优惠金额] decimal(18,4) NULL,
    [客户名称] nvarchar(50) NULL,
    [业务员] nvarchar(100) NULL,
    [办事处] nvarchar(100) NULL,
    [版类] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [印刷品种] nvarchar(100) NULL,
    [发版日期] datetime NULL,
    [开票号码] nvarchar(100) NULL,
    [State] bit NULL,
    [申请ID] int NULL,
    [申请人] nvarchar(100) NULL,
    [审批人] nvarchar(100) NULL,
    [品名] nvarchar(100) NULL,
    [cYHTYpe] nvarchar(100) NULL
)
GO

CREATE TABLE [业务目标] (
    [项目名称] nvarchar(100) NULL,
    [目标范围] nvarchar(50) NULL,
    [目标] decimal(18,4) NULL
)
GO

CREATE TABLE [优惠表] (
    [State] bit NULL,
    [优惠日期] datetime NULL,
    [开票号码] nvarchar(100) NULL,
    [优惠金额] decimal(18,4) NULL,
    [版号] nvarchar(100) NULL,
    [业务员] nvarchar(100) NULL,
    [客户名称] nvarchar(50) NULL,
    [发版日期] datetime NULL,
    [备注] nvarchar(500) NULL,
    [办事处] nvarchar(100) NULL,
    [印刷品种] nvarchar(100) NULL,
    [版类] nvarchar(100) NULL,
    [申请ID] int NULL,
    [申请人] nvarchar(100) NULL,
    [审批人] nvarchar(100) NULL,
    [品名] nvarchar(100) NULL,
    [cYHTYpe] nvarchar(100) NULL
)
GO

CREATE TABLE [借款表] (
    [日期] datetime NULL,
    [金额] nvarchar(100) NULL,
    [是否归还] nvarchar(50) NULL,
    [姓名] nvarchar(100) NULL,
    [预计还款日期] datetime NULL,
    [借款原因] nvarchar(500) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [还款日期] datetime NULL
)
GO

CREATE TABLE [减免表] (
    [减免日期] datetime NULL,
    [减免原因] nvarchar(500) NULL,
    [申请ID] int NULL,
    [减免类别] nvarchar(100) NULL,
    [版号] nvarchar(100) NULL,
    [品名] nvarchar(100) NULL,
    [客户名称] nvarchar(50) NULL,
    [业务员] nvarchar(100) NULL,
    [印版品种] nvarchar(100) NULL,
    [版辊类别] nvarchar(100) NULL,
    [审批人] nvarchar(100) NULL,
    [申请人] nvarchar(100) NULL,
    [cFree1] nvarchar(100) NULL,
    [cFree2] nvarchar(100) NULL,
    [cFree3] nvarchar(100) NULL,
    [cFree4] nvarchar(100) NULL,
    [cFree5] nvarchar(100) NULL,
    [减免金额] decimal(18,4) NULL
)
GO

CREATE TABLE [参数表] (
    [参数名称] nvarchar(100) NULL,
    [参数] nvarchar(500) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [发票明细表] (
    [发票ID] int NULL,
    [版号] nvarchar(100) NULL,
    [开票金额] decimal(18,4) NULL,
    [尾款] decimal(18,4) NULL,
    [状态] int NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [到账金额] decimal(18,4) NULL,
    [最后修改日期] datetime NULL,
    [序号] nvarchar(100) NULL,
    [应回款时间] datetime NULL
)
GO

CREATE TABLE [发票签收明细表] (
    [版号] nvarchar(100) NULL,
    [发票明细ID] int NULL,
    [开票金额] decimal(18,4) NULL,
    [签收明细ID] int NULL,
    [到账金额] decimal(18,4) NULL,
    [到账日期] datetime NULL
)
GO

CREATE TABLE [发票表] (
    [开票号码] nvarchar(100) NULL,
    [开票日期] datetime NULL,
    [客户名称] nvarchar(50) NULL,
    [业务员] nvarchar(100) NULL,
    [办事处] nvarchar(100) NULL,
    [开票单位] nvarchar(100) NULL,
    [版类] nvarchar(100) NULL,
    [开票金额] decimal(18,4) NULL,
    [发票代码] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [发票类型] nvarchar(100) NULL,
    [货物名称] nvarchar(100) NULL,
    [规格型号] nvarchar(100) NULL,
    [单位] nvarchar(100) NULL,
    [数量] nvarchar(100) NULL,
    [申请ID] nvarchar(100) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [iTax] decimal(18,4) NULL,
    [iNoTax] decimal(18,4) NULL,
    [iCustomerID] nvarchar(100) NULL,
    [HZKPHM] nvarchar(100) NULL,
    [OldKPHM] nvarchar(100) NULL,
    [iVoucherID] int NULL
)
GO

CREATE TABLE [回款表] (
    [回款金额] decimal(18,4) NULL,
    [回款日期] datetime NULL,
    [客户名称] nvarchar(50) NULL,
    [业务员] nvarchar(100) NULL,
    [回款方式] nvarchar(100) NULL,
    [办事处] nvarchar(100) NULL,
    [剩余] decimal(18,4) NULL,
    [cYSKMode] nvarchar(100) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [版类] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [cBank] int NULL,
    [cCDHM] nvarchar(100) NULL,
    [iInvoiceType] int NULL
)
GO

CREATE TABLE [回款记录] (
    [版号] nvarchar(100) NULL,
    [回款ID] nvarchar(100) NULL,
    [日期] datetime NULL,
    [客户] nvarchar(100) NULL,
    [金额] nvarchar(100) NULL,
    [方式] nvarchar(100) NULL,
    [业务员] nvarchar(100) NULL,
    [撤销] int NULL,
    [到帐日期] datetime NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [学习心得] (
    [心得日期] datetime NULL,
    [培训项目] nvarchar(100) NULL,
    [学习心得] nvarchar(500) NULL,
    [姓名] nvarchar(100) NULL,
    [员工编号] nvarchar(100) NULL
)
GO

CREATE TABLE [工资_绩效表] (
    [月] datetime NULL,
    [车间] nvarchar(100) NULL,
    [职务] nvarchar(100) NULL,
    [工序] nvarchar(100) NULL,
    [员工编号] nvarchar(100) NULL
)
GO

CREATE TABLE [工资_辊线] (
    [职务] nvarchar(100) NULL,
    [月] datetime NULL,
    [提交] int NULL,
    [车间] nvarchar(100) NULL,
    [经理审核] int NULL,
    [经理审核时间] datetime NULL,
    [提交时间] datetime NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [工序] nvarchar(100) NULL,
    [财务审核] int NULL,
    [财务审核时间] datetime NULL,
    [员工编号] nvarchar(100) NULL,
    [类别] nvarchar(100) NULL,
    [记工数] decimal(18,4) NULL,
    [生产支数] decimal(18,4) NULL,
    [其他记工] decimal(18,4) NULL,
    [上浮记工] decimal(18,4) NULL,
    [工资定额] decimal(18,4) NULL,
    [支数] decimal(18,4) NULL,
    [线条] decimal(18,4) NULL,
    [层次] decimal(18,4) NULL,
    [记件工资] decimal(18,4) NULL,
    [满勤] decimal(18,4) NULL,
    [缺勤] decimal(18,4) NULL,
    [出勤] decimal(18,4) NULL,
    [返工罚款] decimal(18,4) NULL,
    [记条奖励] decimal(18,4) NULL,
    [拼版记条罚款] decimal(18,4) NULL,
    [业务记条奖励] decimal(18,4) NULL,
    [补助] decimal(18,4) NULL,
    [车间奖罚] decimal(18,4) NULL,
    [返工支数] decimal(18,4) NULL,
    [返工率] decimal(18,4) NULL,
    [版费] decimal(18,4) NULL,
    [优惠] decimal(18,4) NULL,
    [回款金额] decimal(18,4) NULL,
    [回款提成] decimal(18,4) NULL,
    [欠款] decimal(18,4) NULL,
    [欠款罚款] decimal(18,4) NULL,
    [工资系数] decimal(18,4) NULL,
    [学员工资] decimal(18,4) NULL,
    [生产工资] decimal(18,4) NULL,
    [质量工资] decimal(18,4) NULL,
    [材料工资] decimal(18,4) NULL,
    [考试工资] decimal(18,4) NULL,
    [保密工资] decimal(18,4) NULL,
    [定置工资] decimal(18,4) NULL,
    [值班工资] decimal(18,4) NULL,
    [定置管理] decimal(18,4) NULL,
    [日常管理] decimal(18,4) NULL,
    [车间评价] decimal(18,4) NULL,
    [其它工资] decimal(18,4) NULL,
    [公积金] decimal(18,4) NULL,
    [物业] decimal(18,4) NULL,
    [水费] decimal(18,4) NULL,
    [电费] decimal(18,4) NULL,
    [宽带费] decimal(18,4) NULL,
    [有线费] decimal(18,4) NULL,
    [暖气费] decimal(18,4) NULL,
    [个人所得税] decimal(18,4) NULL,
    [公司基数] decimal(18,4) NULL,
    [个人基数] decimal(18,4) NULL,
    [公司保险] decimal(18,4) NULL,
    [个人保险] decimal(18,4) NULL,
    [应发工资] decimal(18,4) NULL,
    [实发工资] decimal(18,4) NULL,
    [备注] nvarchar(500) NULL,
    [非生产工资] decimal(18,4) NULL,
    [姓名] nvarchar(100) NULL
)
GO

CREATE TABLE [工资业务提成规则表] (
    [业务员] nvarchar(100) NULL,
    [客户名称] nvarchar(100) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [下限] decimal(18,4) NULL,
    [上限] decimal(18,4) NULL,
    [百分比] decimal(18,4) NULL,
    [人员编号] nvarchar(100) NULL,
    [客户编号] int NULL
)
GO

CREATE TABLE [工资业务欠款罚款规则表] (
    [业务员] nvarchar(100) NULL,
    [客户名称] nvarchar(100) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [下限] decimal(18,4) NULL,
    [上限] decimal(18,4) NULL,
    [百分比] decimal(18,4) NULL,
    [人员编号] nvarchar(100) NULL,
    [客户编号] int NULL
)
GO

CREATE TABLE [工资折算规则表] (
    [车间] nvarchar(100) NULL,
    [首字符] nvarchar(100) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [周长下限] nvarchar(50) NULL,
    [周长上限] nvarchar(50) NULL,
    [版长下限] nvarchar(50) NULL,
    [版长上限] nvarchar(50) NULL,
    [多品种下限] nvarchar(50) NULL,
    [多品种上限] nvarchar(50) NULL,
    [支数下限] nvarchar(50) NULL,
    [支数上限] nvarchar(50) NULL,
    [比较1] nvarchar(10) NULL,
    [比较2] nvarchar(10) NULL,
    [比较3] nvarchar(10) NULL,
    [比较4] nvarchar(10) NULL,
    [比较5] nvarchar(10) NULL,
    [比较6] nvarchar(10) NULL,
    [比较7] nvarchar(10) NULL,
    [比较8] nvarchar(10) NULL,
    [折算表达式] nvarchar(500) NULL,
    [折算方式] nvarchar(50) NULL,
    [包含字符] nvarchar(100) NULL,
    [客户名] nvarchar(100) NULL,
    [版辊来源] nvarchar(100) NULL,
    [版辊结构] nvarchar(100) NULL,
    [菜种版] nvarchar(10) NULL,
    [配版] nvarchar(10) NULL
)
GO

CREATE TABLE [工资考核对应表] (
    [工资考核对应项] nvarchar(100) NULL,
    [车间] nvarchar(100) NULL
)
GO

CREATE TABLE [工资车间设定表] (
    [负责车间] nvarchar(100) NULL,
    [负责人编号] nvarchar(100) NOT NULL PRIMARY KEY,
    [负责人] nvarchar(100) NULL
)
GO

CREATE TABLE [工资项目公式表] (
    [项目公式] nvarchar(500) NULL,
    [工资项目] nvarchar(100) NULL,
    [车间] nvarchar(100) NULL
)
GO

CREATE TABLE [总结表] (
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [日期] datetime NULL,
    [类型] nvarchar(100) NULL,
    [总结人编号] nvarchar(100) NULL,
    [总结人] nvarchar(100) NULL,
    [总结名称] nvarchar(100) NULL,
    [总结内容] image NULL,
    [总结后缀] nvarchar(100) NULL,
    [总结人级别] nvarchar(100) NULL
)
GO

CREATE TABLE [成本_材料定额] (
    [车间工序] nvarchar(100) NULL,
    [材料名称] nvarchar(100) NULL,
    [值] decimal(18,4) NULL,
    [单位] nvarchar(100) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [方式] nvarchar(100) NULL,
    [料号] nvarchar(100) NULL,
    [说明] nvarchar(500) NULL,
    [材料类型] nvarchar(100) NULL
)
GO

CREATE TABLE [日志表] (
    [日期] datetime NULL,
    [部门] nvarchar(100) NULL,
    [人员编号] nvarchar(100) NULL,
    [日志] nvarchar(500) NULL,
    [人员] nvarchar(100) NULL,
    [ip地址] nvarchar(500) NULL
)
GO

CREATE TABLE [月结算] (
    [结算日期] datetime NULL,
    [业务员] nvarchar(100) NULL,
    [客户名称] nvarchar(50) NULL,
    [累计欠款] decimal(18,4) NULL,
    [月初欠款] decimal(18,4) NULL,
    [本月版费] decimal(18,4) NULL,
    [本月回款] decimal(18,4) NULL,
    [优惠] decimal(18,4) NULL,
    [年初欠款] decimal(18,4) NULL,
    [月初欠款人民币] decimal(18,4) NULL,
    [减免] decimal(18,4) NULL,
    [累计欠款人民币] decimal(18,4) NULL,
    [本年版费累计] decimal(18,4) NULL,
    [本年回款累计] decimal(18,4) NULL,
    [办事处] nvarchar(100) NULL,
    [到账日期] datetime NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [权限_业务员留言表] (
    [usernumber] nvarchar(100) NULL,
    [username] nvarchar(100) NULL,
    [conent] nvarchar(500) NULL,
    [writetime] datetime NULL,
    [hf] nvarchar(500) NULL,
    [oid] int IDENTITY(1,1) NOT NULL,
    [hfr] nvarchar(100) NULL,
    [hftime] datetime NULL
)
GO

CREATE TABLE [权限_客户管理表] (
    [客户名称] nvarchar(100) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [公司地址] nvarchar(500) NULL,
    [主导产品] nvarchar(100) NULL,
    [隶属部门] nvarchar(100) NULL,
    [服务业务员] nvarchar(100) NULL,
    [客户结算类别] nvarchar(100) NULL,
    [版费额度] nvarchar(100) NULL,
    [业务员id] nvarchar(100) NULL,
    [发货时间] nvarchar(100) NULL,
    [企业性质] nvarchar(100) NULL,
    [初次合作时间] datetime NULL,
    [主要设备] nvarchar(100) NULL,
    [版辊规格] nvarchar(100) NULL,
    [董事长] nvarchar(100) NULL,
    [法人] nvarchar(100) NULL,
    [总经理] nvarchar(100) NULL,
    [生产经理] nvarchar(100) NULL,
    [制版主管] nvarchar(100) NULL,
    [制版量] nvarchar(100) NULL,
    [电话] nvarchar(100) NULL,
    [传真] nvarchar(100) NULL,
    [网址] nvarchar(100) NULL,
    [Email] nvarchar(100) NULL,
    [外径] nvarchar(100) NULL,
    [斜度] nvarchar(100) NULL,
    [内径] nvarchar(100) NULL,
    [法兰厚] nvarchar(100) NULL,
    [键槽规格] nvarchar(100) NULL,
    [客户类别] nvarchar(100) NULL,
    [F1Data] nvarchar(100) NULL,
    [sysCompID] int NULL,
    [机加要求] nvarchar(500) NULL,
    [雕刻要求] nvarchar(500) NULL,
    [做稿要求] nvarchar(500) NULL,
    [bdel] bit NULL,
    [递增] nvarchar(100) NULL
)
GO

CREATE TABLE [权限_文件管理表] (
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [文件名称] nvarchar(100) NULL,
    [颁发日期] datetime NULL,
    [执行单位] nvarchar(100) NULL,
    [抄送单位] nvarchar(100) NULL,
    [报送单位] nvarchar(100) NULL,
    [文件当前状态] nvarchar(100) NULL,
    [终止日期] datetime NULL,
    [文件类型] nvarchar(100) NULL,
    [文件内容] image NULL,
    [颁发部门] nvarchar(100) NULL,
    [审批人] nvarchar(100) NULL,
    [文件后缀] nvarchar(100) NULL,
    [用户名] nvarchar(100) NULL,
    [起草人] nvarchar(100) NULL,
    [审核人] nvarchar(100) NULL,
    [批准人] nvarchar(100) NULL,
    [执行单位权限] nvarchar(100) NULL,
    [抄送单位权限] nvarchar(100) NULL,
    [报送单位权限] nvarchar(100) NULL
)
GO

CREATE TABLE [权限_用户表] (
    [用户名称] nvarchar(100) NULL,
    [ftp地址] nvarchar(500) NULL,
    [ftp名称] nvarchar(100) NULL,
    [ftp密码] nvarchar(100) NULL,
    [姓名] nvarchar(100) NULL,
    [员工编号] nvarchar(100) NULL,
    [用户权限] nvarchar(100) NULL
)
GO

CREATE TABLE [档案_工作站] (
    [版号] nvarchar(100) NULL,
    [支数] nvarchar(100) NULL,
    [品名] nvarchar(100) NULL,
    [客户名称] nvarchar(50) NULL,
    [画稿人] nvarchar(100) NULL,
    [硬盘编号] nvarchar(100) NULL,
    [存档时间] datetime NULL,
    [存档人] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [入库时间] datetime NULL,
    [State] bit NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [档案_档案袋] (
    [版号] nvarchar(100) NULL,
    [品名] nvarchar(100) NULL,
    [客户名称] nvarchar(50) NULL,
    [入档时间] datetime NULL,
    [State] bit NULL,
    [是否在档] bit NULL,
    [支数] nvarchar(100) NULL,
    [入库时间] datetime NULL,
    [入档资料] nvarchar(100) NULL,
    [入档人] nvarchar(100) NULL,
    [存放位置] nvarchar(100) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [档案_烟版] (
    [版号] nvarchar(100) NULL,
    [支数] nvarchar(100) NULL,
    [品名] nvarchar(100) NULL,
    [客户名称] nvarchar(50) NULL,
    [色数] nvarchar(100) NULL,
    [文件个数] nvarchar(500) NULL,
    [画稿人] nvarchar(100) NULL,
    [硬盘编号] nvarchar(100) NULL,
    [存档时间] datetime NULL,
    [存档人] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [入库时间] datetime NULL,
    [State] bit NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [档案_画稿] (
    [版号] nvarchar(100) NULL,
    [支数] nvarchar(100) NULL,
    [品名] nvarchar(100) NULL,
    [客户名称] nvarchar(50) NULL,
    [画稿人] nvarchar(100) NULL,
    [硬盘编号] nvarchar(100) NULL,
    [存档时间] datetime NULL,
    [存档人] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [入库时间] datetime NULL,
    [State] bit NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [档案_调档] (
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [State] bit NULL,
    [调档时间] datetime NULL,
    [版号] nvarchar(100) NULL,
    [调档原因] nvarchar(500) NULL,
    [调档人] nvarchar(100) NULL,
    [还档时间] datetime NULL,
    [还档人] nvarchar(100) NULL
)
GO

CREATE TABLE [片线发活规则表] (
    [姓名] nvarchar(100) NULL,
    [出勤] int NULL,
    [类别] nvarchar(100) NULL,
    [版号] nvarchar(100) NULL
)
GO

CREATE TABLE [版号临时表] (
    [版号] nvarchar(100) NULL
)
GO

CREATE TABLE [版号表] (
    [版号] nvarchar(100) NULL,
    [支数] int NULL,
    [版类] nvarchar(100) NULL,
    [办事处] nvarchar(100) NULL,
    [业务员] nvarchar(100) NULL,
    [客户名称] nvarchar(50) NULL,
    [品名] nvarchar(100) NULL,
    [接稿时间] datetime NULL,
    [版长] decimal(18,4) NULL,
    [周长] decimal(18,4) NULL,
    [version] int NULL,
    [类别] nvarchar(100) NULL DEFAULT ''
)
GO

CREATE TABLE [版费明细表] (
    [版号] nvarchar(100) NULL,
    [项目] nvarchar(100) NULL,
    [序号] nvarchar(100) NULL,
    [支数] int NULL,
    [单价] decimal(18,4) NULL,
    [金额] decimal(18,4) NULL,
    [备注] nvarchar(500) NULL,
    [修改人] nvarchar(100) NULL,
    [修改时间] datetime NULL
)
GO

CREATE TABLE [版费规则表] (
    [版辊结构] nvarchar(100) NULL,
    [制袋类型] nvarchar(100) NULL,
    [图案类型] nvarchar(500) NULL,
    [图案品种数] nvarchar(500) NULL,
    [客户名称] nvarchar(50) NULL,
    [品种类别] nvarchar(100) NULL,
    [品种名称] nvarchar(100) NULL,
    [版长下限] nvarchar(100) NULL,
    [周长下限] nvarchar(100) NULL,
    [版长上限] nvarchar(100) NULL,
    [周长上限] nvarchar(100) NULL,
    [新料（支）] nvarchar(100) NULL,
    [新料（CM）] nvarchar(100) NULL,
    [原辊（减）] nvarchar(100) NULL,
    [原辊（面积减）] nvarchar(100) NULL,
    [退镀（支）] nvarchar(100) NULL,
    [底价（支）] nvarchar(100) NULL,
    [包装费（毯）] nvarchar(100) NULL,
    [包装费（木）] nvarchar(100) NULL,
    [包装费（铁）] nvarchar(100) NULL,
    [运费（汽）] nvarchar(100) NULL,
    [运费（铁）] nvarchar(100) NULL,
    [运费（空）] nvarchar(100) NULL,
    [说明] nvarchar(500) NULL,
    [纸箱] nvarchar(100) NULL,
    [车磨加收] nvarchar(100) NULL,
    [光雕加收] nvarchar(100) NULL,
    [改版加收] nvarchar(100) NULL,
    [逻辑删除] int NULL DEFAULT 0,
    [限价（支）] nvarchar(100) NULL,
    [限价（CM）] nvarchar(100) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [生产_下料表] (
    [State] bit NULL,
    [版号] nvarchar(100) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [序号] nvarchar(100) NULL,
    [版类] nvarchar(100) NULL
)
GO

CREATE TABLE [生产_产品资料主表] (
    [State] bit NULL,
    [版号] nvarchar(100) NULL,
    [入库时间] datetime NULL,
    [状态] nvarchar(100) NULL,
    [归类] nvarchar(50) NULL,
    [版类] nvarchar(100) NULL,
    [接稿日期] datetime NULL,
    [支数] int NULL,
    [颜色] nvarchar(100) NULL,
    [预付日期] datetime NULL,
    [分类] nvarchar(100) NULL,
    [版长] decimal(18,4) NULL,
    [周长] decimal(18,4) NULL,
    [序号] nvarchar(100) NULL,
    [发版时间] datetime NULL,
    [品名] nvarchar(100) NULL,
    [客户名称] nvarchar(50) NULL,
    [版类顺序] int NULL,
    [市场部] nvarchar(100) NULL,
    [版辊结构] nvarchar(100) NULL,
    [办事处] nvarchar(100) NULL,
    [接稿人] nvarchar(100) NULL,
    [电雕工艺] nvarchar(500) NULL,
    [设计人] nvarchar(100) NULL,
    [多品种] int NULL,
    [画稿工艺] nvarchar(500) NULL,
    [机加工艺] nvarchar(500) NULL,
    [镀铜工艺] nvarchar(500) NULL,
    [镀铬工艺] nvarchar(500) NULL,
    [凹样工艺] nvarchar(500) NULL,
    [总检工艺] nvarchar(500) NULL,
    [业务员] nvarchar(100) NULL,
    [印版类别] nvarchar(100) NULL,
    [配版] bit NULL,
    [菜种版] bit NULL,
    [重制] bit NULL,
    [系列类别] nvarchar(100) NULL,
    [接轴] bit NULL,
    [雕刻深度] nvarchar(100) NULL,
    [系列活版号] nvarchar(100) NULL,
    [起始颜色] nvarchar(100) NULL,
    [业务员编号] nvarchar(100) NULL,
    [合同编号] nvarchar(100) NULL,
    [交货方式] nvarchar(100) NULL,
    [层次线条支数] nvarchar(100) NULL,
    [制袋类型] nvarchar(100) NULL,
    [印刷方式] nvarchar(100) NULL,
    [承印物] nvarchar(100) NULL,
    [油墨] nvarchar(100) NULL,
    [设计类型] nvarchar(100) NULL,
    [条码编号] nvarchar(100) NULL,
    [单元尺寸] nvarchar(100) NULL,
    [透明边尺寸] nvarchar(100) NULL,
    [马克线] nvarchar(100) NULL,
    [制版资料] nvarchar(100) NULL,
    [递增] decimal(18,4) NULL,
    [直径] decimal(18,4) NULL,
    [版辊来源] nvarchar(100) NULL,
    [自带料支数] nvarchar(100) NULL,
    [自带料序号] nvarchar(100) NULL,
    [自带料位置] nvarchar(100) NULL,
    [堵头] nvarchar(100) NULL,
    [键槽] nvarchar(100) NULL,
    [壁厚要求] nvarchar(500) NULL,
    [动平衡要求] nvarchar(500) NULL,
    [审稿人] nvarchar(100) NULL,
    [签收人] nvarchar(100) NULL,
    [图纸号] nvarchar(500) NULL,
    [做稿要求] nvarchar(500) NULL,
    [雕刻要求] nvarchar(500) NULL,
    [机加要求] nvarchar(500) NULL,
    [镀铜要求] nvarchar(500) NULL,
    [镀铬要求] nvarchar(500) NULL,
    [打样要求] nvarchar(500) NULL,
    [发版要求] nvarchar(500) NULL,
    [横排] int NULL,
    [竖排] int NULL,
    [排版出血] int NULL,
    [排版出血2] nvarchar(100) NULL,
    [出血颜色] nvarchar(100) NULL,
    [检测线] nvarchar(100) NULL,
    [光点出血2] nvarchar(100) NULL,
    [检测线位置] nvarchar(100) NULL,
    [检测线宽度] nvarchar(100) NULL,
    [马克线距离] nvarchar(100) NULL,
    [光点] nvarchar(100) NULL,
    [试雕块] nvarchar(100) NULL,
    [四面无缝说明] nvarchar(500) NULL,
    [排版内出血] int NULL,
    [烟包类别] nvarchar(100) NULL,
    [登记部门] nvarchar(100) NULL,
    [退镀原因] nvarchar(500) NULL,
    [返工原因] nvarchar(500) NULL,
    [排版图] nvarchar(500) NULL,
    [联系人] nvarchar(100) NULL,
    [电话] nvarchar(100) NULL,
    [雕刻宽度] nvarchar(100) NULL,
    [注册证号] nvarchar(100) NULL,
    [涨力] int NULL,
    [离边] int NULL,
    [做稿操作] nvarchar(100) NULL,
    [折合支数] decimal(18,4) NULL,
    [工艺] nvarchar(500) NULL,
    [雕刻工艺] nvarchar(500) NULL,
    [停制日期] datetime NULL,
    [图像操作] nvarchar(100) NULL,
    [电分操作] nvarchar(100) NULL,
    [图像工艺] nvarchar(500) NULL,
    [拼版工艺] nvarchar(500) NULL,
    [研磨工艺] nvarchar(500) NULL,
    [铜抛工艺] nvarchar(500) NULL,
    [铬抛工艺] nvarchar(500) NULL,
    [电雕工艺2] nvarchar(500) NULL,
    [是否过光雕] bit NULL,
    [停制时间] decimal(18,4) NULL,
    [是否有图像] bit NULL,
    [辊流程] nvarchar(100) NULL,
    [激光序号] nvarchar(100) NULL,
    [激光支数] decimal(18,4) NULL,
    [发版单打印标志] nvarchar(50) NULL,
    [发版单打印时间] datetime NULL,
    [业务提交时间] datetime NULL,
    [试雕块位置] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [是否东莞排版图] bit NULL,
    [东莞排版图] image NULL,
    [做稿方式] nvarchar(100) NULL,
    [做图方式] int NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [生产_产品资料表] (
    [State] bit NULL,
    [版类] nvarchar(100) NULL,
    [版号] nvarchar(100) NULL,
    [归类] nvarchar(50) NULL,
    [支数] int NULL,
    [状态] nvarchar(100) NULL,
    [版长] decimal(18,4) NULL,
    [周长] decimal(18,4) NULL,
    [分类] nvarchar(100) NULL,
    [预付日期] datetime NULL,
    [序号] nvarchar(100) NULL,
    [颜色] nvarchar(100) NULL,
    [版类顺序] int NULL,
    [接稿日期] datetime NULL,
    [配版] bit NULL,
    [菜种版] bit NULL,
    [重制] bit NULL,
    [多品种] int NULL,
    [系列类别] nvarchar(100) NULL,
    [接轴] bit NULL,
    [入库时间] datetime NULL,
    [画稿工艺] nvarchar(500) NULL,
    [机加工艺] nvarchar(500) NULL,
    [镀铜工艺] nvarchar(500) NULL,
    [电雕工艺] nvarchar(500) NULL,
    [镀铬工艺] nvarchar(500) NULL,
    [凹样工艺] nvarchar(500) NULL,
    [总检工艺] nvarchar(500) NULL,
    [折合支数] decimal(18,4) NULL,
    [品名] nvarchar(100) NULL,
    [客户名称] nvarchar(50) NULL,
    [市场部] nvarchar(100) NULL,
    [办事处] nvarchar(100) NULL,
    [业务员编号] nvarchar(100) NULL,
    [业务员] nvarchar(100) NULL,
    [合同编号] nvarchar(100) NULL,
    [交货方式] nvarchar(100) NULL,
    [印版类别] nvarchar(100) NULL,
    [层次线条支数] nvarchar(100) NULL,
    [制袋类型] nvarchar(100) NULL,
    [印刷方式] nvarchar(100) NULL,
    [承印物] nvarchar(100) NULL,
    [油墨] nvarchar(100) NULL,
    [设计类型] nvarchar(100) NULL,
    [设计人] nvarchar(100) NULL,
    [条码编号] nvarchar(100) NULL,
    [单元尺寸] nvarchar(100) NULL,
    [透明边尺寸] nvarchar(100) NULL,
    [马克线] nvarchar(100) NULL,
    [制版资料] nvarchar(100) NULL,
    [递增] decimal(18,4) NULL,
    [直径] decimal(18,4) NULL,
    [版辊来源] nvarchar(100) NULL,
    [自带料支数] nvarchar(100) NULL,
    [自带料序号] nvarchar(100) NULL,
    [自带料位置] nvarchar(100) NULL,
    [堵头] nvarchar(100) NULL,
    [键槽] nvarchar(100) NULL,
    [壁厚要求] nvarchar(500) NULL,
    [动平衡要求] nvarchar(500) NULL,
    [版辊结构] nvarchar(100) NULL,
    [接稿人] nvarchar(100) NULL,
    [审稿人] nvarchar(100) NULL,
    [签收人] nvarchar(100) NULL,
    [图纸号] nvarchar(500) NULL,
    [做稿要求] nvarchar(500) NULL,
    [雕刻要求] nvarchar(500) NULL,
    [机加要求] nvarchar(500) NULL,
    [镀铜要求] nvarchar(500) NULL,
    [镀铬要求] nvarchar(500) NULL,
    [打样要求] nvarchar(500) NULL,
    [发版要求] nvarchar(500) NULL,
    [横排] int NULL,
    [竖排] int NULL,
    [排版出血] int NULL,
    [出血颜色] nvarchar(100) NULL,
    [检测线] nvarchar(100) NULL,
    [检测线位置] nvarchar(100) NULL,
    [马克线距离] nvarchar(100) NULL,
    [光点] nvarchar(100) NULL,
    [试雕块] nvarchar(100) NULL,
    [四面无缝说明] nvarchar(500) NULL,
    [排版内出血] int NULL,
    [烟包类别] nvarchar(100) NULL,
    [登记部门] nvarchar(100) NULL,
    [退镀原因] nvarchar(500) NULL,
    [返工原因] nvarchar(500) NULL,
    [排版图] nvarchar(500) NULL,
    [联系人] nvarchar(100) NULL,
    [电话] nvarchar(100) NULL,
    [雕刻深度] nvarchar(100) NULL,
    [涨力] int NULL,
    [离边] int NULL,
    [起始颜色] nvarchar(100) NULL,
    [雕刻宽度] nvarchar(100) NULL,
    [注册证号] nvarchar(100) NULL,
    [发版时间] datetime NULL,
    [系列活版号] nvarchar(100) NULL,
    [工艺] nvarchar(500) NULL,
    [雕刻工艺] nvarchar(500) NULL,
    [排版出血2] nvarchar(100) NULL,
    [光点出血2] nvarchar(100) NULL,
    [检测线宽度] nvarchar(100) NULL,
    [图像工艺] nvarchar(500) NULL,
    [拼版工艺] nvarchar(500) NULL,
    [研磨工艺] nvarchar(500) NULL,
    [铜抛工艺] nvarchar(500) NULL,
    [铬抛工艺] nvarchar(500) NULL,
    [是否过光雕] bit NULL,
    [停制时间] decimal(18,4) NULL,
    [业务提交时间] datetime NULL,
    [试雕块位置] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [做稿方式] nvarchar(100) NULL,
    [做图方式] int NULL,
    [单支显示标志] int NULL,
    [激光序号] nvarchar(100) NULL,
    [激光支数] decimal(18,4) NULL,
    [做稿操作] nvarchar(100) NULL,
    [图像操作] nvarchar(100) NULL,
    [电分操作] nvarchar(100) NULL,
    [是否东莞排版图] bit NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [生产_产品进度表] (
    [片位置] nvarchar(100) NULL,
    [辊位置] nvarchar(100) NULL,
    [版号] nvarchar(100) NULL
)
GO

CREATE TABLE [生产_品种版类] (
    [类别编号] nvarchar(100) NULL,
    [类别名称] nvarchar(100) NULL,
    [上级类别编号] nvarchar(100) NULL,
    [en-US] nvarchar(100) NULL
)
GO

CREATE TABLE [生产_开停制] (
    [版号] nvarchar(50) NULL,
    [停制日期] datetime NULL,
    [State] bit NULL,
    [停制原因] nvarchar(500) NULL,
    [停制部门] nvarchar(100) NULL,
    [开制人] nvarchar(100) NULL,
    [开制日期] datetime NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [开制原因] nvarchar(500) NULL,
    [停制片位置] nvarchar(100) NULL,
    [停制辊位置] nvarchar(100) NULL,
    [开制片位置] nvarchar(100) NULL,
    [开制辊位置] nvarchar(100) NULL,
    [开制部门] nvarchar(100) NULL,
    [类型] int NULL
)
GO

CREATE TABLE [生产_折算规则表] (
    [是否启用] bit NULL,
    [产品品种] nvarchar(100) NULL,
    [版辊类别] nvarchar(100) NULL,
    [归类] nvarchar(50) NULL,
    [版长范围] nvarchar(100) NULL,
    [周长范围] nvarchar(100) NULL,
    [折算支数] decimal(18,4) NULL
)
GO

CREATE TABLE [生产_机加流程] (
    [工序] nvarchar(100) NULL,
    [版类别] nvarchar(100) NULL,
    [材料] nvarchar(100) NULL,
    [流程] nvarchar(500) NULL
)
GO

CREATE TABLE [生产_槽号设置] (
    [车间] nvarchar(100) NULL,
    [设备号] nvarchar(100) NULL,
    [系数] decimal(18,4) NULL,
    [研磨余量] decimal(18,4) NULL,
    [镀镍厚度] decimal(18,4) NULL,
    [电流密度] decimal(18,4) NULL,
    [镀铬时间] decimal(18,4) NULL,
    [添加剂消耗] decimal(18,4) NULL,
    [槽输出电压] decimal(18,4) NULL,
    [槽输入电压] decimal(18,4) NULL
)
GO

CREATE TABLE [生产_流程] (
    [车间] nvarchar(100) NULL DEFAULT '',
    [类别] nvarchar(100) NULL,
    [版号] nvarchar(100) NULL,
    [流程] nvarchar(500) NULL,
    [序号] nvarchar(100) NULL,
    [State] bit NULL,
    [创建时间] datetime NULL
)
GO

CREATE TABLE [生产_流程2] (
    [版号] nvarchar(100) NULL,
    [类别] nvarchar(100) NULL,
    [序号] nvarchar(100) NULL,
    [车间] nvarchar(100) NULL,
    [流程] nvarchar(100) NULL,
    [创建时间] datetime NULL,
    [state] bit NULL
)
GO

CREATE TABLE [生产_片线发活规则表] (
    [姓名] nvarchar(100) NULL,
    [出勤] int NULL,
    [类别] nvarchar(100) NULL
)
GO

CREATE TABLE [生产_版号规则] (
    [产品品种] nvarchar(100) NULL,
    [版辊类别] nvarchar(100) NULL,
    [首字符] nvarchar(100) NULL,
    [是否隐藏] bit NULL,
    [新制周期] int NULL,
    [改版周期] int NULL,
    [版号长度] decimal(18,4) NULL,
    [生成方式] bit NULL,
    [备注] nvarchar(500) NULL,
    [分摊比例] decimal(18,4) NULL,
    [计算方式] int NULL,
    [生产能力] int NULL,
    [运输时间] decimal(18,4) NULL,
    [重制周期] decimal(18,4) NULL,
    [配版周期] int NULL,
    [外返周期] int NULL,
    [退镀周期] int NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [cPCode_SAP] nvarchar(100) NULL,
    [cPName_SAP] nvarchar(100) NULL,
    [cBCode_SAP] nvarchar(100) NULL,
    [cBName_SAP] nvarchar(100) NULL,
    [en-US] nvarchar(100) NULL
)
GO

CREATE TABLE [生产_生产记录表] (
    [版号] nvarchar(100) NULL,
    [序号] nvarchar(100) NULL,
    [生产支数] decimal(18,4) NULL,
    [出活部门] nvarchar(100) NULL,
    [接活部门] nvarchar(100) NULL,
    [日期] datetime NULL,
    [备注] nvarchar(500) NULL
)
GO

CREATE TABLE [生产_生产进度表] (
    [版号] nvarchar(100) NULL,
    [State] bit NULL,
    [片位置] nvarchar(100) NULL,
    [辊位置] nvarchar(100) NULL,
    [停制标志] bit NULL,
    [辊位置2] nvarchar(100) NULL,
    [料库计划] datetime NULL,
    [返工标志] int NULL,
    [机加工计划] datetime NULL,
    [进总检时间] datetime NULL,
    [画稿系数] decimal(18,4) NULL,
    [看样标志] bit NULL,
    [图像系数] decimal(18,4) NULL,
    [制作部计划] datetime NULL,
    [画稿计划] datetime NULL,
    [图像计划] datetime NULL,
    [片停标志] bit NULL,
    [辊停标志] bit NULL,
    [生产工艺部计划] datetime NULL,
    [拼版计划] datetime NULL,
    [镀铜计划] datetime NULL,
    [研磨计划] datetime NULL,
    [镀铬计划] datetime NULL,
    [电雕计划] datetime NULL,
    [凹样计划] datetime NULL,
    [总检计划] datetime NULL,
    [进画稿时间] datetime NULL,
    [特急] nvarchar(50) NULL,
    [画稿] nvarchar(100) NULL,
    [电分计划] datetime NULL,
    [进制作部时间] datetime NULL,
    [进光刻时间] datetime NULL,
    [进电雕时间] datetime NULL,
    [进凹样时间] datetime NULL,
    [镀铜工序计划] datetime NULL,
    [镀铬工序计划] datetime NULL,
    [光雕计划] datetime NULL,
    [机加下料计划] datetime NULL,
    [机加卷版计划] datetime NULL,
    [机加配堵计划] datetime NULL,
    [机加精车计划] datetime NULL,
    [机加磨床计划] datetime NULL,
    [机加辊检计划] datetime NULL,
    [包装计划] datetime NULL,
    [发版计划] datetime NULL,
    [包装发版计划] datetime NULL,
    [进镀铜时间] datetime NULL,
    [进研磨时间] datetime NULL,
    [进光雕时间] datetime NULL,
    [进镀铬时间] datetime NULL,
    [进料库时间] datetime NULL,
    [片位置2] nvarchar(100) NULL,
    [进拼版时间] datetime NULL,
    [进生产工艺部时间] datetime NULL,
    [制作部完成时间] datetime NULL,
    [总检完成时间] datetime NULL,
    [辊位顺序] nvarchar(100) NULL,
    [允许发版] int NULL,
    [铜抛计划] datetime NULL,
    [铬抛计划] datetime NULL,
    [挂胶计划] datetime NULL,
    [光刻计划] datetime NULL,
    [腐蚀计划] datetime NULL,
    [料库完成时间] datetime NULL,
    [卷版计划] datetime NULL,
    [车床计划] datetime NULL,
    [磨床计划] datetime NULL,
    [进机加工时间] datetime NULL,
    [机加工完成时间] datetime NULL,
    [镀铜完成时间] datetime NULL,
    [进镀铜工序时间] datetime NULL,
    [镀铜工序完成时间] datetime NULL,
    [研磨完成时间] datetime NULL,
    [电雕完成时间] datetime NULL,
    [光雕完成时间] datetime NULL,
    [镀铬完成时间] datetime NULL,
    [进镀铬工序时间] datetime NULL,
    [镀铬工序完成时间] datetime NULL,
    [凹样完成时间] datetime NULL,
    [进包装时间] datetime NULL,
    [包装完成时间] datetime NULL,
    [进发版时间] datetime NULL,
    [发版完成时间] datetime NULL,
    [进包装发版时间] datetime NULL,
    [包装发版完成时间] datetime NULL,
    [生产工艺部完成时间] datetime NULL,
    [画稿完成时间] datetime NULL,
    [进图像时间] datetime NULL,
    [图像完成时间] datetime NULL,
    [进电分时间] datetime NULL,
    [电分完成时间] datetime NULL,
    [拼版完成时间] datetime NULL,
    [进腐蚀时间] datetime NULL,
    [进挂胶时间] datetime NULL,
    [进修版时间] datetime NULL,
    [进片检时间] datetime NULL,
    [片难干] int NULL,
    [进铜抛时间] datetime NULL,
    [进铬抛时间] datetime NULL,
    [进卷版时间] datetime NULL,
    [进磨床时间] datetime NULL,
    [机加是否打印] int NULL,
    [片位顺序] nvarchar(100) NULL,
    [返工次数] int NULL,
    [重打样标志] decimal(18,4) NULL,
    [重打样原因] nvarchar(500) NULL,
    [图像] nvarchar(100) NULL,
    [电分] nvarchar(100) NULL,
    [电分系数] decimal(18,4) NULL,
    [画稿小组] nvarchar(100) NULL,
    [图像小组] nvarchar(100) NULL,
    [电分小组] nvarchar(100) NULL,
    [进档案室时间] datetime NULL,
    [片下工序] nvarchar(100) NULL,
    [退镀库处理] nvarchar(100) NULL,
    [画稿标志] int NULL,
    [图像标志] int NULL,
    [车间报返] int NULL,
    [光刻完成时间] datetime NULL,
    [片检计划] datetime NULL,
    [电雕备注] nvarchar(500) NULL,
    [卷版完成时间] datetime NULL,
    [进车床时间] datetime NULL,
    [车床完成时间] datetime NULL,
    [磨床完成时间] datetime NULL,
    [画稿编号] nvarchar(100) NULL,
    [图像编号] nvarchar(100) NULL,
    [电分编号] nvarchar(100) NULL,
    [进机加下料时间] datetime NULL,
    [进机加卷版时间] datetime NULL,
    [进机加配堵时间] datetime NULL,
    [进机加精车时间] datetime NULL,
    [进机加磨床时间] datetime NULL,
    [进机加辊检时间] datetime NULL,
    [铜抛完成时间] datetime NULL,
    [进退铬时间] datetime NULL,
    [退铬计划] datetime NULL,
    [退铬完成时间] datetime NULL,
    [铬抛完成时间] datetime NULL,
    [辊位信息] nvarchar(500) NULL,
    [返工序号] nvarchar(100) NULL,
    [档案室完成时间] datetime NULL,
    [gzzhjhua] datetime NULL,
    [文件路径] nvarchar(500) NULL,
    [修版完成时间] datetime NULL,
    [修版计划] datetime NULL,
    [挂胶完成时间] datetime NULL,
    [机加下料完成时间] datetime NULL,
    [机加卷版完成时间] datetime NULL,
    [机加磨床完成时间] datetime NULL,
    [机加精车完成时间] datetime NULL,
    [机加辊检完成时间] datetime NULL,
    [机加配堵完成时间] datetime NULL,
    [档案室计划] datetime NULL,
    [片检完成时间] datetime NULL,
    [腐蚀完成时间] datetime NULL
)
GO

CREATE TABLE [生产_生产进度表2] (
    [画稿计划] datetime NULL,
    [图像计划] datetime NULL,
    [电分计划] datetime NULL,
    [片检计划] datetime NULL,
    [制作部计划] datetime NULL,
    [拼版计划] datetime NULL,
    [镀铜计划] datetime NULL,
    [镀铜工序计划] datetime NULL,
    [研磨计划] datetime NULL,
    [铜抛计划] datetime NULL,
    [镀铬计划] datetime NULL,
    [镀铬工序计划] datetime NULL,
    [退计划] datetime NULL,
    [修计划] datetime NULL,
    [铬抛计划] datetime NULL,
    [电雕计划] datetime NULL,
    [光雕计划] datetime NULL,
    [挂胶计划] datetime NULL,
    [光刻计划] datetime NULL,
    [腐蚀计划] datetime NULL,
    [凹样计划] datetime NULL,
    [总检计划] datetime NULL,
    [机加计划] datetime NULL,
    [料库计划] datetime NULL,
    [机加下料计划] datetime NULL,
    [机加卷版计划] datetime NULL,
    [机加配堵计划] datetime NULL,
    [机加精车计划] datetime NULL,
    [机加磨床计划] datetime NULL,
    [机加辊检计划] datetime NULL,
    [包装发版计划] datetime NULL,
    [包装计划] datetime NULL,
    [发版计划] datetime NULL,
    [版号] nvarchar(100) NULL,
    [序号] nvarchar(100) NULL
)
GO

CREATE TABLE [生产_看板选项] (
    [项目] nvarchar(100) NULL,
    [车间] nvarchar(100) NULL
)
GO

CREATE TABLE [生产_车间存活表] (
    [日期] datetime NULL,
    [车间] nvarchar(100) NULL,
    [存活数] int NULL,
    [目标] decimal(18,4) NULL,
    [目标完成率] decimal(18,4) NULL
)
GO

CREATE TABLE [生产_车间完成记录表] (
    [车间] nvarchar(50) NULL,
    [完成时间] datetime NULL,
    [State] bit NULL,
    [版号] nvarchar(100) NULL,
    [分类] nvarchar(100) NULL,
    [版类] nvarchar(100) NULL,
    [支数] int NULL,
    [计划时间] datetime NULL,
    [序号] nvarchar(100) NULL,
    [重打样] decimal(18,4) NULL,
    [类别] nvarchar(100) NULL,
    [返工标志] int NULL,
    [版长] decimal(18,4) NULL,
    [周长] decimal(18,4) NULL,
    [操作者] nvarchar(100) NULL,
    [看样标志] bit NULL,
    [特急] nvarchar(100) NULL,
    [进车间时间] datetime NULL,
    [累计时间] decimal(18,2) NULL,
    [误时] decimal(18,2) NULL,
    [原因] nvarchar(500) NULL,
    [小组] nvarchar(100) NULL,
    [电雕工艺] nvarchar(500) NULL,
    [种类] nvarchar(100) NULL,
    [bAutoLineJG] int NULL,
    [工序] nvarchar(100) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [生产_辊位置表] (
    [版号] nvarchar(100) NULL,
    [辊位置] nvarchar(100) NULL,
    [State] bit NULL,
    [序号] nvarchar(100) NULL,
    [电雕工艺] nvarchar(500) NULL,
    [辊位置2] nvarchar(100) NULL,
    [辊下工序] nvarchar(100) NULL,
    [顺序] int NULL,
    [返工标志] bit NULL,
    [理论尺寸] decimal(18,4) NULL,
    [辊难干] int NULL,
    [成活尺寸] decimal(18,4) NULL,
    [铜厚度] decimal(18,4) NULL,
    [铬厚度] decimal(18,4) NULL,
    [颜色] nvarchar(100) NULL,
    [辊位顺序] nvarchar(100) NULL,
    [报返工序] nvarchar(100) NULL,
    [创建时间] datetime NULL,
    [雕刻深度] nvarchar(100) NULL,
    [理论下发设备] nvarchar(100) NULL,
    [实际下发设备] nvarchar(100) NULL,
    [优先级] nvarchar(100) NULL,
    [钢辊尺寸] decimal(18,4) NULL,
    [镍编号] nvarchar(100) NULL
)
GO

CREATE TABLE [生产目标] (
    [目标范围] nvarchar(50) NULL,
    [车间名称] nvarchar(100) NULL,
    [目标] decimal(18,4) NULL
)
GO

CREATE TABLE [生产管理_车间存活表] (
    [日期] datetime NULL,
    [车间] nvarchar(100) NULL,
    [存活数] int NULL,
    [目标] decimal(18,4) NULL,
    [目标完成率] decimal(18,4) NULL
)
GO

CREATE TABLE [电子档案_机加工] (
    [State] bit NULL,
    [版号] nvarchar(100) NULL,
    [序号] nvarchar(100) NULL,
    [日期] datetime NULL,
    [加工后尺寸] nvarchar(100) NULL
)
GO

CREATE TABLE [电子档案_研磨操作] (
    [State] bit NULL,
    [版号] nvarchar(100) NULL,
    [序号] nvarchar(100) NULL,
    [加工后尺寸] nvarchar(100) NULL
)
GO

CREATE TABLE [短信_待发表] (
    [手机号] nvarchar(100) NULL,
    [短信内容] nvarchar(500) NULL,
    [创建时间] datetime NULL,
    [发送标志] bit NULL
)
GO

CREATE TABLE [系统参数] (
    [参数值] nvarchar(50) NULL,
    [id] int NOT NULL PRIMARY KEY,
    [参数名称] nvarchar(100) NULL
)
GO

CREATE TABLE [维修] (
    [维修时间] datetime NULL,
    [是否完成] nvarchar(50) NULL,
    [使用车间] nvarchar(100) NULL,
    [故障原因] nvarchar(500) NULL,
    [故障性质] nvarchar(100) NULL,
    [设备名称] nvarchar(100) NULL,
    [厂内编号] nvarchar(100) NULL,
    [维修内容] nvarchar(500) NULL,
    [故障现象] nvarchar(500) NULL,
    [报障人] nvarchar(100) NULL,
    [人员编号] nvarchar(100) NULL,
    [任务安排人] nvarchar(100) NULL,
    [任务类型] nvarchar(100) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [完成时间] datetime NULL,
    [维修记录] nvarchar(500) NULL,
    [误期原因] nvarchar(500) NULL,
    [考核] nvarchar(100) NULL,
    [故障级别] nvarchar(100) NULL,
    [验收] nvarchar(50) NULL,
    [备注] nvarchar(500) NULL,
    [验收结果] nvarchar(100) NULL,
    [验收时间] datetime NULL
)
GO

CREATE TABLE [考核] (
    [日期] datetime NULL,
    [被考核人部门] nvarchar(100) NULL,
    [考核类型] nvarchar(100) NULL,
    [被考核人] nvarchar(100) NULL,
    [奖罚] decimal(18,4) NULL,
    [考核摘要] nvarchar(500) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [被考核人编号] nvarchar(100) NULL,
    [被考核人工序] nvarchar(100) NULL,
    [考核人编号] nvarchar(100) NULL,
    [被考核人权限] nvarchar(100) NULL
)
GO

CREATE TABLE [记工_上浮设置表] (
    [上浮类别] nvarchar(50) NULL,
    [上浮比例] decimal(18,4) NULL,
    [状态] int NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [工序] nvarchar(100) NULL,
    [开始时间] datetime NULL,
    [结束时间] datetime NULL,
    [工序名称] nvarchar(100) NULL
)
GO

CREATE TABLE [记工_机加工] (
    [输入时间] datetime NULL,
    [工序] nvarchar(100) NULL,
    [版号] nvarchar(100) NULL,
    [员工编号] nvarchar(100) NULL,
    [姓名] nvarchar(100) NULL,
    [记工比例] decimal(18,4) NULL,
    [记工序号] nvarchar(100) NULL,
    [车间] nvarchar(100) NULL,
    [折合系数] decimal(18,4) NULL,
    [记工数] decimal(18,4) NULL,
    [公司上浮] decimal(18,4) NULL,
    [车间上浮] decimal(18,4) NULL,
    [特急上浮] decimal(18,4) NULL,
    [记工合计] decimal(18,4) NULL,
    [计划时间] datetime NULL,
    [误期原因] nvarchar(500) NULL,
    [备注] nvarchar(500) NULL,
    [记工支数] decimal(18,4) NULL,
    [支数] decimal(18,4) NULL,
    [ID1] int NULL,
    [ID2] int NULL,
    [版长] decimal(18,4) NULL,
    [周长] decimal(18,4) NULL,
    [折算支数] decimal(18,4) NULL,
    [返工标志] int NULL,
    [EqCode] nvarchar(100) NULL,
    [版类] nvarchar(100) NULL,
    [材料] nvarchar(100) NULL,
    [定额] decimal(18,4) NULL,
    [工资] decimal(18,4) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [记工人员] (
    [小组] nvarchar(100) NULL,
    [车间] nvarchar(100) NULL,
    [员工姓名] nvarchar(100) NULL,
    [员工编号] nvarchar(100) NULL,
    [记工系数] decimal(18,4) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [类别] nvarchar(100) NULL,
    [工序] nvarchar(100) NULL
)
GO

CREATE TABLE [记工表] (
    [时间] datetime NULL,
    [版号] nvarchar(100) NULL,
    [车间] nvarchar(100) NULL,
    [序号] nvarchar(100) NULL,
    [员工编号] nvarchar(100) NULL,
    [工序] nvarchar(100) NULL,
    [记工系数] decimal(18,4) NULL,
    [记工数] decimal(18,4) NULL,
    [姓名] nvarchar(100) NULL,
    [折合系数] decimal(18,4) NULL,
    [记工合计] decimal(18,4) NULL,
    [公司上浮] decimal(18,4) NULL,
    [车间上浮] decimal(18,4) NULL,
    [特急上浮] decimal(18,4) NULL,
    [支数] decimal(18,4) NULL,
    [票类型] nvarchar(100) NULL,
    [计划时间] datetime NULL,
    [误期原因] nvarchar(500) NULL,
    [备注] nvarchar(500) NULL,
    [折算支数] decimal(18,4) NULL,
    [ID1] int NULL,
    [ID2] int NULL,
    [返工] int NULL,
    [小组] nvarchar(100) NULL,
    [多品种] int NULL,
    [槽号] nvarchar(100) NULL,
    [EqCode] nvarchar(100) NULL,
    [返工支数] decimal(18,4) NULL,
    [提档次数] int NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [设备表] (
    [设备名称] nvarchar(100) NULL,
    [使用车间] nvarchar(100) NULL,
    [厂内编号] nvarchar(100) NULL,
    [入厂时间] datetime NULL,
    [设备状态] nvarchar(100) NULL,
    [型号] nvarchar(100) NULL,
    [经手人] nvarchar(100) NULL,
    [验收人] nvarchar(100) NULL,
    [序列号] nvarchar(100) NULL,
    [设备类型] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [办事处] nvarchar(100) NULL,
    [产地] nvarchar(100) NULL,
    [技术指标] nvarchar(100) NULL,
    [随机技术] nvarchar(100) NULL,
    [保养人] nvarchar(100) NULL,
    [人员编号] nvarchar(100) NULL,
    [原值] int NULL,
    [累计折旧值] int NULL,
    [残值率] decimal(18,4) NULL,
    [折旧方式] nvarchar(100) NULL,
    [是否记提] int NULL,
    [最大工作值] int NULL,
    [开始记提时间] datetime NULL,
    [cJGLXCode] nvarchar(100) NULL,
    [cJGType] int NULL,
    [JGLimit1] int NULL,
    [JGLimit2] int NULL,
    [JGLimit3] int NULL,
    [JGLimit4] int NULL,
    [JGLimit5] int NULL,
    [JGLimit6] int NULL,
    [JgZq1] int NULL,
    [JgZq2] int NULL,
    [JgZq3] int NULL,
    [iWidth] int NULL,
    [iHeight] int NULL,
    [工序] nvarchar(100) NULL
)
GO

CREATE TABLE [设置_列宽表] (
    [程序名称] nvarchar(100) NULL,
    [窗体名称] nvarchar(100) NULL,
    [控件名] nvarchar(100) NULL,
    [标识] nvarchar(100) NULL,
    [列序号] int NULL,
    [列名] nvarchar(100) NULL,
    [列宽度] decimal(18,4) NULL,
    [修改时间] datetime NULL
)
GO

CREATE TABLE [设置_铜厚度] (
    [铜厚度] decimal(18,4) NULL,
    [铬厚度] decimal(18,4) NULL,
    [版号] nvarchar(100) NULL,
    [版类] nvarchar(100) NULL
)
GO

CREATE TABLE [设置_顺序表] (
    [项目] nvarchar(100) NULL,
    [顺序] nvarchar(100) NULL
)
GO

CREATE TABLE [财务日志表] (
    [日期] datetime NULL,
    [用户] nvarchar(100) NULL,
    [部门] nvarchar(100) NULL,
    [人员编号] nvarchar(100) NULL,
    [ip地址] nvarchar(500) NULL,
    [业务模块] nvarchar(100) NULL,
    [业务操作] nvarchar(100) NULL,
    [操作内容] nvarchar(500) NULL,
    [是否删除] bit NULL
)
GO

CREATE TABLE [财务表] (
    [版号] nvarchar(100) NULL,
    [输入日期] datetime NULL,
    [总价] decimal(18,4) NULL,
    [客户名称] nvarchar(50) NULL,
    [业务员] nvarchar(50) NULL,
    [加工支数] int NULL,
    [State] bit NULL,
    [优惠] decimal(18,4) NULL,
    [周长] decimal(18,4) NULL,
    [版长] decimal(18,4) NULL,
    [登记日期] datetime NULL,
    [发票号] nvarchar(100) NULL,
    [品名] nvarchar(100) NULL,
    [dModify] datetime NULL,
    [开票金额] decimal(18,4) NULL,
    [到帐金额] decimal(18,4) NULL,
    [审核] nvarchar(50) NULL,
    [办事处] nvarchar(100) NULL,
    [加工材料] nvarchar(100) NULL,
    [印刷品种] nvarchar(100) NULL,
    [尾款] decimal(18,4) NULL,
    [版类] nvarchar(100) NULL,
    [激光支数] nvarchar(100) NULL,
    [自带料支数] nvarchar(100) NULL,
    [类别] nvarchar(100) NULL,
    [cJMTotal] decimal(18,4) NULL,
    [备注] nvarchar(500) NULL,
    [市场部] nvarchar(100) NULL,
    [合同号] nvarchar(100) NULL,
    [入库时间] datetime NULL,
    [到帐日期] datetime NULL,
    [发版号] nvarchar(100) NULL,
    [议定价] nvarchar(100) NULL,
    [保价金额] nvarchar(100) NULL,
    [运费] nvarchar(100) NULL,
    [付款金额] decimal(18,4) NULL,
    [付款日期] datetime NULL,
    [付款方式] nvarchar(100) NULL,
    [到帐方式] nvarchar(100) NULL,
    [计算单价] decimal(18,4) NULL,
    [审核时间] datetime NULL,
    [死帐] nvarchar(50) NULL,
    [计算类别] nvarchar(100) NULL,
    [LLBF] decimal(18,4) NULL,
    [客户级别] int NULL,
    [死帐审核] nvarchar(100) NULL,
    [结算方式] nvarchar(100) NULL,
    [iInvoiceType] int NULL,
    [付款] decimal(18,4) NULL,
    [到帐] nvarchar(100) NULL,
    [申免批准理由] nvarchar(100) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [发版单打印] bit NULL,
    [应回款时间] datetime NULL,
    [iTaxRate] decimal(18,4) NULL,
    [iTax] decimal(18,4) NULL,
    [iProductType] nvarchar(100) NULL,
    [iAdvancesReceivedDays] nvarchar(100) NULL,
    [dAdvancesReceivedTime] datetime NULL,
    [结算周期] int NULL,
    [cJSLB] nvarchar(100) NULL,
    [iYHTax] decimal(18,4) NULL,
    [iJMTax] decimal(18,4) NULL,
    [cTaxCode] nvarchar(100) NULL,
    [审核人] nvarchar(100) NULL
)
GO

CREATE TABLE [质管] (
    [返工类别] nvarchar(50) NULL,
    [State] bit NULL,
    [返工日期] datetime NULL,
    [版号] nvarchar(100) NULL,
    [部门编号] nvarchar(100) NULL,
    [返工方式] nvarchar(100) NULL,
    [车间出错支数] int NULL,
    [输入部门] nvarchar(100) NULL,
    [责任车间] nvarchar(100) NULL,
    [责任人] nvarchar(100) NULL,
    [支数] int NULL,
    [制单人] nvarchar(100) NULL,
    [责任工序] nvarchar(100) NULL,
    [wtlxing] nvarchar(100) NULL,
    [版长] decimal(18,4) NULL,
    [版类] nvarchar(100) NULL,
    [出错支数] int NULL,
    [递增] nvarchar(100) NULL,
    [电雕机号] nvarchar(100) NULL,
    [罚款] decimal(18,4) NULL,
    [返工类型] nvarchar(100) NULL,
    [返工性质] nvarchar(100) NULL,
    [返工原因] nvarchar(500) NULL,
    [奖励] decimal(18,4) NULL,
    [客户名称] nvarchar(100) NULL,
    [品名] nvarchar(100) NULL,
    [序号] nvarchar(100) NULL,
    [直径] decimal(18,4) NULL,
    [周长] decimal(18,4) NULL,
    [总检责任人] nvarchar(100) NULL,
    [市场部] nvarchar(100) NULL
)
GO

CREATE TABLE [质量_返工原因表] (
    [车间] nvarchar(100) NULL,
    [返工原因] nvarchar(500) NULL,
    [罚款] decimal(18,4) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [费用名称表] (
    [费用名称] nvarchar(100) NULL,
    [当前节点编号] nvarchar(100) NULL,
    [费用类别编号] nvarchar(100) NULL,
    [en-US] nvarchar(100) NULL
)
GO

CREATE TABLE [车间版号通知] (
    [版号] nvarchar(100) NULL,
    [通知内容] nvarchar(500) NULL
)
GO

CREATE TABLE [车间短信_权限表] (
    [功能字段] nvarchar(100) NULL,
    [姓名] nvarchar(100) NULL,
    [手机号] nvarchar(100) NULL
)
GO

CREATE TABLE [车间通知] (
    [车间名称] nvarchar(100) NULL,
    [通知内容] nvarchar(500) NULL
)
GO

CREATE TABLE [返工率] (
    [车间名称] nvarchar(100) NULL,
    [返工目标] decimal(18,4) NULL,
    [年] nvarchar(100) NULL,
    [月份] nvarchar(100) NULL
)
GO

CREATE TABLE [预排版文件] (
    [版号] nvarchar(100) NULL,
    [雕宽] decimal(18,4) NULL,
    [拼版备注] nvarchar(500) NULL,
    [颜色信息] nvarchar(500) NULL,
    [cdm] image NULL,
    [htm] image NULL,
    [jpg] image NULL,
    [pdf] image NULL
)
GO

