-- dbStore: the store (warehouse) database, reached through g_DataStore and HD_StoreServer.dbStore.dbo.
-- T-SQL for SQL Server; plain tables, no data.

CREATE TABLE [WHSKCC] (
    [实物数量] decimal(18,4) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PC] nvarchar(100) NULL,
    [料号] nvarchar(100) NULL,
    [HW] nvarchar(100) NULL,
    [VPC] nvarchar(100) NULL,
    [dLastIn] datetime NULL,
    [账面数量] decimal(18,4) NULL,
    [总额] decimal(18,4) NULL
)
GO

CREATE TABLE [sb_Warehouse] (
    [cStorageName] nvarchar(100) NULL,
    [sysStorageID] int NULL
)
GO

CREATE TABLE [出库表] (
    [公司] nvarchar(100) NULL,
    [车间] nvarchar(100) NULL,
    [料号] nvarchar(100) NULL,
    [金额] decimal(18,4) NULL,
    [出库日期] datetime NULL,
    [材料类型] nvarchar(100) NULL,
    [出库数量] decimal(18,4) NULL,
    [领用人] nvarchar(100) NULL,
    [单价] decimal(18,4) NULL,
    [dModify] datetime NULL,
    [审批人] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [版辊类别] nvarchar(100) NULL,
    [版辊品种] nvarchar(100) NULL,
    [版号] nvarchar(100) NULL,
    [提货人] nvarchar(100) NULL,
    [出库方式] nvarchar(100) NULL,
    [HW] nvarchar(100) NULL,
    [PC] nvarchar(100) NULL,
    [VPC] nvarchar(100) NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [库存月份统计表] (
    [月份] datetime NULL,
    [料号] nvarchar(100) NULL,
    [物品名称] nvarchar(100) NULL,
    [规格] nvarchar(100) NULL,
    [型号] nvarchar(100) NULL,
    [材料类型] nvarchar(100) NULL,
    [单位] nvarchar(100) NULL,
    [产地] nvarchar(100) NULL,
    [总额] decimal(18,4) NULL,
    [实物数量] decimal(18,4) NULL,
    [账面数量] decimal(18,4) NULL,
    [平均单价] decimal(18,4) NULL,
    [库存下线] nvarchar(100) NULL,
    [库房] nvarchar(100) NULL
)
GO

CREATE TABLE [库存表] (
    [料号] nvarchar(100) NULL,
    [库房] nvarchar(100) NULL,
    [材料类型] nvarchar(100) NULL,
    [实物数量] decimal(18,4) NULL,
    [物品名称] nvarchar(100) NULL,
    [规格] nvarchar(100) NULL,
    [型号] nvarchar(100) NULL,
    [总额] decimal(18,4) NULL,
    [当地语言名称] nvarchar(100) NULL,
    [单位] nvarchar(100) NULL,
    [使用频率] decimal(18,4) NULL,
    [平均单价] decimal(18,4) NULL,
    [账面数量] decimal(18,4) NULL,
    [最后使用时间] datetime NULL,
    [产地] nvarchar(100) NULL,
    [库存下线] nvarchar(100) NULL
)
GO

CREATE TABLE [库房入库表] (
    [料号] nvarchar(100) NULL,
    [入库日期] datetime NULL,
    [入库数量] decimal(18,4) NULL,
    [经手人] nvarchar(100) NULL,
    [保管] nvarchar(100) NULL,
    [供应商] nvarchar(100) NULL,
    [库房] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [入库方式] nvarchar(100) NULL,
    [公司] nvarchar(100) NULL,
    [产地] nvarchar(100) NULL,
    [申购部门] nvarchar(100) NULL,
    [申购人] nvarchar(100) NULL,
    [采购人] nvarchar(100) NULL,
    [入库单号] nvarchar(100) NULL,
    [发票号] nvarchar(100) NULL,
    [金额] decimal(18,4) NULL,
    [单价] decimal(18,4) NULL,
    [加权均价] decimal(18,4) NULL,
    [当前库存] decimal(18,4) NULL,
    [当前金额] decimal(18,4) NULL,
    [当前均价] decimal(18,4) NULL,
    [入后库存] decimal(18,4) NULL,
    [入后金额] decimal(18,4) NULL,
    [id] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [旧料待使用表] (
    [版长] decimal(18,4) NULL,
    [周长] decimal(18,4) NULL,
    [旧料编号] nvarchar(100) NULL,
    [iCK] int NULL,
    [iHW] int NULL,
    [版号] nvarchar(100) NULL,
    [序号] nvarchar(100) NULL,
    [公司] nvarchar(100) NULL,
    [bDel] bit NULL,
    [材料名称] nvarchar(50) NULL,
    [数量] nvarchar(100) NULL,
    [金额] decimal(18,4) NULL,
    [匹配时间] datetime NULL,
    [dModifyDate] datetime NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO

CREATE TABLE [旧料登记表] (
    [直径] decimal(18,4) NULL,
    [支数] int NULL,
    [版长] decimal(18,4) NULL,
    [iCK] int NULL,
    [iHW] int NULL,
    [材料名称] nvarchar(100) NULL,
    [bDel] bit NULL,
    [堵孔外径] decimal(18,4) NULL,
    [dModifyDate] datetime NULL,
    [材料编号] nvarchar(100) NULL,
    [iGG] int NULL,
    [周长] decimal(18,4) NULL,
    [单价] decimal(18,4) NULL
)
GO

CREATE TABLE [财务入库表] (
    [料号] nvarchar(100) NULL,
    [入库日期] datetime NULL,
    [金额] decimal(18,4) NULL,
    [入库数量] decimal(18,4) NULL,
    [发票编号] nvarchar(100) NULL,
    [入库单号] nvarchar(100) NULL,
    [单价] decimal(18,4) NULL,
    [财会] nvarchar(100) NULL,
    [采购] nvarchar(100) NULL,
    [供应商] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL
)
GO

CREATE TABLE [车间出库表] (
    [数量] decimal(18,4) NULL,
    [是否付货] bit NULL,
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [车间] nvarchar(100) NULL,
    [料号] nvarchar(100) NULL,
    [物品名称] nvarchar(100) NULL,
    [申请日期] datetime NULL,
    [领用人] nvarchar(100) NULL,
    [审批人] nvarchar(100) NULL,
    [备注] nvarchar(500) NULL,
    [公司] nvarchar(100) NULL,
    [版辊类别] nvarchar(100) NULL,
    [版辊品种] nvarchar(100) NULL,
    [版号] nvarchar(100) NULL,
    [材料类型] nvarchar(100) NULL,
    [HW] nvarchar(100) NULL,
    [PC] nvarchar(100) NULL,
    [VPC] nvarchar(100) NULL
)
GO

