-- Routines of the production flow of a plate (rollers, routes, release, completion, dispatch),
-- loaded into dbZhiBan after the tables.

-- A delimited list as rows in list order: ID (1, 2, ...) and SubString.
-- Called as dbo.TELLEVAN_fn_Split('009,010,013', ',') to turn a route into its workshop codes.
CREATE FUNCTION dbo.TELLEVAN_fn_Split(@str nvarchar(4000), @sep nvarchar(10))
RETURNS TABLE
AS
RETURN (
    WITH Parts (ID, Item, Rest) AS (
        SELECT 1,
               CAST(CASE WHEN CHARINDEX(@sep, @str) > 0 THEN LEFT(@str, CHARINDEX(@sep, @str) - 1) ELSE @str END AS nvarchar(4000)),
               CAST(CASE WHEN CHARINDEX(@sep, @str) > 0 THEN SUBSTRING(@str, CHARINDEX(@sep, @str) + LEN(@sep), 4000) ELSE NULL END AS nvarchar(4000))
        UNION ALL
        SELECT ID + 1,
               CAST(CASE WHEN CHARINDEX(@sep, Rest) > 0 THEN LEFT(Rest, CHARINDEX(@sep, Rest) - 1) ELSE Rest END AS nvarchar(4000)),
               CAST(CASE WHEN CHARINDEX(@sep, Rest) > 0 THEN SUBSTRING(Rest, CHARINDEX(@sep, Rest) + LEN(@sep), 4000) ELSE NULL END AS nvarchar(4000))
        FROM Parts WHERE Rest IS NOT NULL
    )
    SELECT ID, Item AS [SubString] FROM Parts
)
GO

-- The same split, column named substring: version numbers in 版号 in (select [substring] from ...).
CREATE FUNCTION dbo.TELLEVAN_fn_Split2(@str nvarchar(4000), @sep nvarchar(10))
RETURNS TABLE
AS
RETURN (
    SELECT ID, [SubString] AS [substring] FROM dbo.TELLEVAN_fn_Split(@str, @sep)
)
GO

-- 1 when @cDept is @cParent or lies below it in the department tree (sb_Department.cFaCode is the
-- parent's code, up to three levels), else 0. @cType names the kind of tree ('LB0004'); there is one.
CREATE FUNCTION dbo.HD_fn_IsChildDept(@cType nvarchar(50), @cParent nvarchar(50), @cDept nvarchar(50))
RETURNS int
AS
BEGIN
    RETURN (
        SELECT CASE WHEN @cDept = @cParent OR EXISTS (
                   SELECT 1 FROM sb_Department a
                   LEFT JOIN sb_Department b ON b.cDeptCode = a.cFaCode
                   LEFT JOIN sb_Department c ON c.cDeptCode = b.cFaCode
                   WHERE a.cDeptCode = @cDept
                     AND (a.cFaCode = @cParent OR b.cFaCode = @cParent OR c.cFaCode = @cParent))
               THEN 1 ELSE 0 END
    )
END
GO

-- When the payment of a plate falls due (应回款时间), as column yhkDate: the end of the day that lies
-- 结算周期 days (the plate's settlement period in 财务表) after @date. No row when 财务表 has no row.
CREATE FUNCTION dbo.HD_fn_GetYHKDate(@banhao nvarchar(50), @date datetime, @cFree1 nvarchar(50), @cFree2 nvarchar(50))
RETURNS TABLE
AS
RETURN (
    SELECT CONVERT(varchar(10), DATEADD(day, ISNULL(结算周期, 0), @date), 120) + ' 23:59:59' AS yhkDate
    FROM 财务表
    WHERE 版号 = @banhao AND (State = 0 OR State IS NULL)
)
GO

-- Days of advance payment (预收) for a settlement method, period and customer: the period itself.
CREATE FUNCTION dbo.HD_fn_GetZSDays(@jsfs nvarchar(50), @jszq int, @kh nvarchar(50))
RETURNS int
AS
BEGIN
    RETURN (ISNULL(@jszq, 0))
END
GO

-- Release of a plate (业务提交): saves the submission time @jgrqi and the delivery time @yfrqi on both
-- product tables, and spreads the plan times of the workshops on the plate's roller route over that
-- span in route order, each workshop weighted by its processing hours (sb_Department.iZhQA, at least 1),
-- into the column «workshop name»计划 of 生产_生产进度表 where the table has one.
CREATE PROCEDURE TELLEVAN_sp_SaveJiHua @banhao nvarchar(50), @jgrqi datetime, @yfrqi datetime
AS
BEGIN
    DECLARE @route nvarchar(1000)
    DECLARE @total decimal(18,4)
    DECLARE @done decimal(18,4)
    DECLARE @hours decimal(18,4)
    DECLARE @span decimal(18,4)
    DECLARE @i int
    DECLARE @n int
    DECLARE @col nvarchar(200)
    DECLARE @sql nvarchar(2000)

    UPDATE 生产_产品资料表 SET 业务提交时间 = @jgrqi, 预付日期 = @yfrqi WHERE 版号 = @banhao
    UPDATE 生产_产品资料主表 SET 业务提交时间 = @jgrqi, 预付日期 = @yfrqi WHERE 版号 = @banhao

    SET @route = ''
    SELECT @route = 流程 FROM 生产_流程
    WHERE 版号 = @banhao AND 类别 = '辊流程' AND ISNULL(序号, '') = '' AND ISNULL(车间, '') = '' AND (State = 0 OR State IS NULL)
    IF ISNULL(@route, '') = '' RETURN 0

    CREATE TABLE #plan (ID int, cDeptName nvarchar(100), iHours decimal(18,4))
    INSERT INTO #plan (ID, cDeptName, iHours)
    SELECT s.ID, d.cDeptName, CASE WHEN ISNULL(d.iZhQA, 0) < 1 THEN 1 ELSE d.iZhQA END
    FROM dbo.TELLEVAN_fn_Split(@route, ',') s
    INNER JOIN sb_Department d ON d.cDeptCode = s.[SubString] AND d.cFeeType <> 'LB0005'

    SELECT @total = SUM(iHours), @n = MAX(ID) FROM #plan
    SET @span = DATEDIFF(minute, @jgrqi, @yfrqi)
    SET @done = 0
    SET @i = 1
    WHILE @i <= ISNULL(@n, 0)
    BEGIN
        SET @col = NULL
        SELECT @hours = iHours, @col = cDeptName + '计划' FROM #plan WHERE ID = @i
        IF @col IS NOT NULL
        BEGIN
            SET @done = @done + @hours
            IF EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '生产_生产进度表' AND COLUMN_NAME = @col)
            BEGIN
                SET @sql = 'update 生产_生产进度表 set [' + @col + ']=''' + CONVERT(varchar(19), DATEADD(minute, CAST(@span * @done / @total AS int), @jgrqi), 120) + ''' where 版号=''' + REPLACE(@banhao, '''', '''''') + ''''
                EXEC (@sql)
            END
        END
        SET @i = @i + 1
    END
    DROP TABLE #plan
    RETURN 1
END
GO

-- Push (推版) in workshop @p_cj: every active roller there that has been completed with a next step
-- (辊下工序) moves on to that step as one batch. The last result set names the batch (@p_cj, date and
-- time); none when nothing was waiting. @p_iType is the caller's push type (1 and 3 never reach here).
CREATE PROCEDURE HD_sp_Prod_PushBan @p_cj nvarchar(50), @p_iType int = 0
AS
BEGIN
    DECLARE @n int
    DECLARE @name nvarchar(50)
    SELECT @n = COUNT(*) FROM 生产_辊位置表
    WHERE 辊位置 = @p_cj AND ISNULL(辊下工序, '') <> '' AND (State = 0 OR State IS NULL)
    IF @n = 0 RETURN 0
    SET @name = @p_cj + '-' + CONVERT(varchar(8), GETDATE(), 112) + REPLACE(CONVERT(varchar(8), GETDATE(), 108), ':', '')
    UPDATE 生产_辊位置表 SET 辊位置 = 辊下工序, 辊位置2 = '', 辊位顺序 = '0', 辊下工序 = ''
    WHERE 辊位置 = @p_cj AND ISNULL(辊下工序, '') <> '' AND (State = 0 OR State IS NULL)
    SELECT @name AS versionName
    RETURN 1
END
GO

-- Work in progress (车间存活) of workshop @cj (sub-step @subcj when given) for plates in state @state:
-- @flage '0' counts a plate by its piece position (片位置), any other value by its rollers (辊位置, not yet
-- pushed on). Each plate comes with the time it last reached the workshop (生产_生产记录表.接活部门).
-- With @p_banhao: only the plate that reached the workshop first among those that reached it before
-- @p_banhao (the one to complete first); otherwise every plate, first arrived first.
CREATE PROCEDURE TELLEVAN_sp_GetChejianCunhuo @state nvarchar(20) = '在制', @cj nvarchar(50) = '', @subcj nvarchar(50) = '',
    @flage nvarchar(10) = '0', @p_PartCols int = 0, @p_banhao nvarchar(50) = ''
AS
BEGIN
    CREATE TABLE #wip (版号 nvarchar(100), 到达时间 datetime)
    IF @flage = '0'
        INSERT INTO #wip (版号, 到达时间)
        SELECT a.版号, (SELECT MAX(r.日期) FROM 生产_生产记录表 r WHERE r.版号 = a.版号 AND (r.接活部门 = @cj OR r.接活部门 LIKE @cj + ':%'))
        FROM 生产_产品资料表 a INNER JOIN 生产_生产进度表 b ON b.版号 = a.版号
        WHERE a.状态 = @state AND (a.State = 0 OR a.State IS NULL)
          AND b.片位置 = @cj AND (@subcj = '' OR b.片位置2 = @subcj)
    ELSE
        INSERT INTO #wip (版号, 到达时间)
        SELECT a.版号, (SELECT MAX(r.日期) FROM 生产_生产记录表 r WHERE r.版号 = a.版号 AND (r.接活部门 = @cj OR r.接活部门 LIKE @cj + ':%'))
        FROM 生产_产品资料表 a
        WHERE a.状态 = @state AND (a.State = 0 OR a.State IS NULL)
          AND EXISTS (SELECT 1 FROM 生产_辊位置表 g WHERE g.版号 = a.版号 AND g.辊位置 = @cj
                      AND (@subcj = '' OR g.辊位置2 = @subcj) AND ISNULL(g.辊下工序, '') = ''
                      AND (g.State = 0 OR g.State IS NULL))
    IF @p_banhao <> ''
        SELECT TOP 1 w.版号 FROM #wip w INNER JOIN #wip me ON me.版号 = @p_banhao
        WHERE w.版号 <> @p_banhao AND w.到达时间 < me.到达时间
        ORDER BY w.到达时间
    ELSE
        SELECT 版号, 到达时间 FROM #wip ORDER BY 到达时间
    DROP TABLE #wip
END
GO
