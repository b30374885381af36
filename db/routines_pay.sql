-- Routines of wage sheets, departments and employees (J33-J40), loaded into dbZhiBan after the tables.
-- HD_fn_GetDutyNames uses dbo.TELLEVAN_fn_Split of routines_flow.sql.

-- The departments below @cDeptCode in the sb_Department tree (cFaCode is the parent's code), with
-- iLevel = their depth under it (1 = direct child); @bSelf = 1 adds @cDeptCode itself with iLevel 0.
-- @cFeeType keeps departments of that fee type only, '' keeps all (the callers pass '').
-- Called as ('', code, 1) for the people of a department and all below it (ClsEmployee.getAllRenYuansByNum)
-- and ('', code, 0) for the sub-departments (ClsEmployee.getAllSubBumenByNum). A department listed as
-- its own parent is not its own child; the depth stops at 32 so a loop in the tree ends.
CREATE FUNCTION dbo.TELLEVAN_fn_GetChildDepartments(@cFeeType nvarchar(100), @cDeptCode nvarchar(100), @bSelf int)
RETURNS TABLE
AS
RETURN (
    WITH Deps (cDeptCode, cDeptName, cFeeType, iLevel) AS (
        SELECT cDeptCode, cDeptName, cFeeType, 1 FROM sb_Department
        WHERE cFaCode = @cDeptCode AND cDeptCode <> @cDeptCode
        UNION ALL
        SELECT d.cDeptCode, d.cDeptName, d.cFeeType, p.iLevel + 1 FROM sb_Department d
        INNER JOIN Deps p ON d.cFaCode = p.cDeptCode
        WHERE d.cDeptCode <> p.cDeptCode AND p.iLevel < 32
    )
    SELECT cDeptCode, cDeptName, cFeeType, iLevel FROM Deps WHERE @cFeeType = '' OR cFeeType = @cFeeType
    UNION ALL
    SELECT cDeptCode, cDeptName, cFeeType, 0 FROM sb_Department
    WHERE @bSelf = 1 AND cDeptCode = @cDeptCode AND (@cFeeType = '' OR cFeeType = @cFeeType)
)
GO

-- The names of the departments a department looks after (those below it in the tree) whose
-- 制作部 type (sb_Department.zzbType) is @iType ('' = any type), joined with ',' in code order;
-- NULL when there are none. Called by ClsEmployee.GetDelegateDept(code, type).
CREATE FUNCTION dbo.TELLEVAN_fn_GetDelegateDeptNames(@cDeptCode nvarchar(100), @iType nvarchar(50))
RETURNS nvarchar(4000)
AS
BEGIN
    RETURN (SELECT STRING_AGG(d.cDeptName, ',') WITHIN GROUP (ORDER BY d.cDeptCode)
            FROM dbo.TELLEVAN_fn_GetChildDepartments('', @cDeptCode, 0) c
            INNER JOIN sb_Department d ON d.cDeptCode = c.cDeptCode
            WHERE @iType = '' OR CAST(d.zzbType AS nvarchar(50)) = @iType)
END
GO

-- The duty names (sb_NormalType, cType 'EmpDuty') of a comma list of duty codes such as 工资_辊线.职务
-- '3,9', joined with ',' in list order; NULL when no code is known, so that callers fall back to the
-- codes with isnull((select dbo.HD_fn_GetDutyNames([职务])),[职务]).
CREATE FUNCTION dbo.HD_fn_GetDutyNames(@codes nvarchar(200))
RETURNS nvarchar(1000)
AS
BEGIN
    RETURN (SELECT STRING_AGG(t.cText, ',') WITHIN GROUP (ORDER BY s.ID)
            FROM dbo.TELLEVAN_fn_Split(@codes, ',') s
            INNER JOIN sb_NormalType t ON t.cType = 'EmpDuty' AND t.cCode = s.[SubString])
END
GO
