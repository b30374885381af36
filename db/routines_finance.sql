-- Routines of plate fees, payments and invoices (J41-J48), loaded into dbZhiBan after the tables.
-- HD_fn_GetYHKDate and HD_fn_GetZSDays live in routines_flow.sql.

-- The new company id (sysCompID, = sb_Company.sysCompID = sb_CompInfo.CIN02) of a legacy customer
-- id (权限_客户管理表.id, which 财务表/回款表.客户名称 hold); NULL when the customer has none.
CREATE FUNCTION dbo.HD_fn_GetNewKHid_ByOldid(@oldid int)
RETURNS int
AS
BEGIN
    RETURN (SELECT MAX(sysCompID) FROM 权限_客户管理表 WHERE id = @oldid)
END
GO

-- Every legacy customer id (权限_客户管理表.id) of the company @sysCompID as a comma list, for
-- "客户名称 in (<list>)"; '0' (no customer has id 0) when the company has none. @flag: callers pass 0.
CREATE FUNCTION dbo.HD_fn_GetAllKHid_BySyscompid(@sysCompID nvarchar(50), @flag int)
RETURNS nvarchar(4000)
AS
BEGIN
    RETURN (SELECT ISNULL(STRING_AGG(CAST(id AS nvarchar(20)), ','), '0') FROM 权限_客户管理表
            WHERE CAST(sysCompID AS nvarchar(50)) = @sysCompID)
END
GO

-- Amount of a plate in applications still waiting for approval (FINSQA header SQA01, type SQA03,
-- state SQA16 in 1 or 2 = pending; FINSQB line SQB02 = header, SQB04 = 版号, SQB11 = amount):
-- @iType is the application type, 1 = invoicing (待开票金额), 4 = discount/deduction (待审批优惠减免).
-- @iExclude: callers pass 0. 0 when nothing is pending.
CREATE FUNCTION dbo.HD_fn_GetDSPJE(@banhao nvarchar(100), @iExclude int, @iType int)
RETURNS decimal(18,2)
AS
BEGIN
    RETURN (SELECT ISNULL(SUM(b.SQB11), 0) FROM FINSQB b INNER JOIN FINSQA a ON a.SQA01 = b.SQB02
            WHERE b.SQB04 = @banhao AND a.SQA03 = @iType AND a.SQA16 IN (1, 2))
END
GO
