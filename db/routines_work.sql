-- Routines of piece-work recording (记工), loaded into dbZhiBan after the tables.

-- 1 when department @cDept is @cParent or lies below it in the department tree, else 0.
-- Called as dbo.TELLEVAN_fn_IsChildDept(<workshop of the record>, '010') by Clsjigong.creatJg:
-- records of the prepress workshop and its sections get 记工系数 1.
CREATE FUNCTION dbo.TELLEVAN_fn_IsChildDept(@cDept nvarchar(50), @cParent nvarchar(50))
RETURNS int
AS
BEGIN
    RETURN (dbo.HD_fn_IsChildDept('LB0004', @cParent, @cDept))
END
GO
