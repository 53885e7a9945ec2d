IF NOT EXISTS (SELECT 1
                 FROM sys.indexes
                WHERE [object_id] = OBJECT_ID(N'[dbo].[ExceptionLog]')
                  AND [name] = N'IX_ExceptionLog_ExceptionDate')
    CREATE NONCLUSTERED INDEX [IX_ExceptionLog_ExceptionDate]
        ON [dbo].[ExceptionLog] ([ExceptionDate] DESC);
