CREATE OR ALTER PROCEDURE [dbo].[ky_NETSPSearchExceptionLog]
    @HANDLER       varchar(10),
    @Logon         varchar(100),
    @DAYS          int,
    @LogonType     varchar(100),
    @Source        varchar(200),
    @Search        varchar(200),
    @WithSelectors bit
AS
-- Searches the exceptions of the last @DAYS days; a NULL parameter sets no filter.
-- @WithSelectors = 1 returns 0 the handlers with their totals, 1 to 3 the logons, logon types and
-- sources that occur, 4 the matching exceptions; @WithSelectors = 0 the matching exceptions alone.
BEGIN
    SET NOCOUNT ON;

    -- Every filter but the handler.
    SELECT E.[ExceptionLogId],
           E.[ExceptionDate],
           ISNULL(E.[Logon], '')            AS [Logon],
           ISNULL(E.[LogonType], '')        AS [LogonType],
           ISNULL(E.[ErrorCode], '')        AS [ErrorCode],
           ISNULL(E.[ExceptionMessage], '') AS [ExceptionMessage],
           ISNULL(E.[Source], '')           AS [Source],
           ISNULL(E.[MethodName], '')       AS [MethodName],
           ISNULL(E.[ProcedureName], '')    AS [ProcedureName]
      INTO #Matching
      FROM [dbo].[ExceptionLog] E
     WHERE E.[ExceptionDate] >= DATEADD(DAY, -@DAYS, GETDATE())
       AND (@Logon IS NULL OR E.[Logon] = @Logon)
       AND (@LogonType IS NULL OR E.[LogonType] = @LogonType)
       AND (@Source IS NULL OR E.[Source] = @Source)
       AND (@Search IS NULL
            OR CHARINDEX(@Search, E.[ErrorCode]) > 0
            OR CHARINDEX(@Search, E.[ExceptionMessage]) > 0
            OR CHARINDEX(@Search, E.[MethodName]) > 0
            OR CHARINDEX(@Search, E.[ProcedureName]) > 0);

    IF @WithSelectors = 1
    BEGIN
        SELECT H.[HandlerCode],
               ISNULL(H.[Name], '') AS [USER],
               COUNT(*)             AS [TOTAL]
          FROM [dbo].[Handlers] H
               INNER JOIN #Matching M ON M.[Logon] = H.[Logon]
         GROUP BY H.[HandlerCode], H.[Name]
         ORDER BY H.[Name];

        SELECT DISTINCT [Logon] FROM #Matching ORDER BY [Logon];

        SELECT DISTINCT [LogonType] FROM #Matching ORDER BY [LogonType];

        SELECT DISTINCT [Source] FROM #Matching ORDER BY [Source];
    END;

    SELECT M.[ExceptionLogId],
           M.[ExceptionDate],
           M.[ErrorCode],
           ISNULL(U.[Name], M.[Logon]) AS [User],
           M.[ExceptionMessage],
           M.[Source],
           M.[MethodName],
           M.[ProcedureName]           AS [SP]
      FROM #Matching M
           OUTER APPLY (SELECT TOP 1 H.[Name]
                          FROM [dbo].[Handlers] H
                         WHERE H.[Logon] = M.[Logon]
                         ORDER BY H.[HandlerCode]) U
     WHERE @HANDLER IS NULL
        OR M.[Logon] IN (SELECT H.[Logon] FROM [dbo].[Handlers] H WHERE H.[HandlerCode] = @HANDLER)
     ORDER BY M.[ExceptionDate] DESC, M.[ExceptionLogId] DESC;
END;
