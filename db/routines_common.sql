-- Routines shared by several job groups (loaded into dbZhiBan after the tables).

-- The department @cDeptCode and every department below it (sb_Department.cFaCode is the parent code),
-- as column 工序编号; @bSelf = 1 keeps @cDeptCode itself, 0 leaves it out. Called as
-- FunDo_fn_GetChildDeps_ByNum('008',1) by TBan2_0.GetBanBase (the bag-making operators).
CREATE FUNCTION dbo.FunDo_fn_GetChildDeps_ByNum(@cDeptCode varchar(50), @bSelf int)
RETURNS TABLE
AS
RETURN (
    WITH Deps (cDeptCode) AS (
        SELECT cDeptCode FROM sb_Department WHERE cDeptCode = @cDeptCode
        UNION ALL
        SELECT d.cDeptCode FROM sb_Department d INNER JOIN Deps p ON d.cFaCode = p.cDeptCode
        WHERE d.cDeptCode <> p.cDeptCode
    )
    SELECT cDeptCode AS 工序编号 FROM Deps WHERE @bSelf = 1 OR cDeptCode <> @cDeptCode
)
GO
