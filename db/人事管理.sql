-- 人事管理: the personnel database, reached as [人事管理].[dbo].
-- T-SQL for SQL Server; plain tables, no data.

CREATE TABLE [员工基本信息表] (
    [在职状态] nvarchar(100) NULL
)
GO

