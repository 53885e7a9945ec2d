-- Stand-in for the host database's tables, which belong to the host application and are not here:
-- the definitions that src/ExceptionLogIndex.sql and src/ExceptionLogProcedure.sql assume. Run it
-- once in an empty SQL Server database to try the program (see README.md).
CREATE TABLE [dbo].[ExceptionLog] (
    [ExceptionLogId]   int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    [ExceptionDate]    datetime           NOT NULL DEFAULT GETDATE(),
    [Logon]            varchar(100)       NOT NULL,
    [LogonType]        varchar(100)       NULL,
    [ErrorCode]        varchar(50)        NULL,
    [ExceptionMessage] nvarchar(max)      NULL,
    [Source]           varchar(200)       NULL,
    [MethodName]       varchar(500)       NULL,
    [ProcedureName]    varchar(500)       NULL
);

-- A handler and the logon the handler works under.
CREATE TABLE [dbo].[Handlers] (
    [HandlerCode] varchar(10)  NOT NULL PRIMARY KEY,
    [Name]        varchar(100) NOT NULL,
    [Logon]       varchar(100) NULL
);
