Imports Xunit

''' <summary>
''' The tables are shaped like the search procedure's result sets 0 (handlers) and 4 (exceptions).
''' </summary>
Public Class GetDataTests

  <Fact>
  Public Sub HandlersAreReadFromTheirColumns()
    ' The columns carry the names and types of result set 0, and the single row must come back as
    ' exactly one handler with each field filled.
    Dim oDT As New DataTable
    oDT.Columns.Add("HandlerCode", GetType(String))
    oDT.Columns.Add("USER", GetType(String))
    oDT.Columns.Add("TOTAL", GetType(Integer))
    oDT.Rows.Add("JD", "Jane Doe", 12)

    Dim oHandlers As List(Of ExceptionUser) = ExceptionUser.GetData(oDT)

    Assert.Equal(1, oHandlers.Count)
    Assert.Equal("JD", oHandlers(0).HandlerCode)
    Assert.Equal("Jane Doe", oHandlers(0).USER)
    Assert.Equal(12, oHandlers(0).TOTAL)
    ' Clone copies the columns without the rows, so an empty result set must give an empty list,
    ' not Nothing and not an error.
    Assert.Empty(ExceptionUser.GetData(oDT.Clone))
  End Sub

  <Fact>
  Public Sub ExceptionsTakeTheProcedureNameFromColumnSP()
    ' The procedure's name arrives in column SP but must surface as ProcedureName; every other
    ' column matches its property by name.
    Dim oDT As New DataTable
    oDT.Columns.Add("ExceptionLogId", GetType(Integer))
    oDT.Columns.Add("ExceptionDate", GetType(Date))
    oDT.Columns.Add("ErrorCode", GetType(String))
    oDT.Columns.Add("User", GetType(String))
    oDT.Columns.Add("ExceptionMessage", GetType(String))
    oDT.Columns.Add("Source", GetType(String))
    oDT.Columns.Add("MethodName", GetType(String))
    oDT.Columns.Add("SP", GetType(String))
    oDT.Rows.Add(7, New Date(2026, 3, 4, 15, 6, 7), "E42", "Jane Doe", "Deadlock", "Billing", "PostInvoice", "[dbo].[ky_Post]")

    Dim oItems As List(Of ExceptionLogItem) = ExceptionLogItem.GetData(oDT)

    Assert.Equal(1, oItems.Count)
    Assert.Equal(7, oItems(0).ExceptionLogId)
    ' The expected value keeps its time of day down to the second, so GetData must not cut the
    ' date to a day.
    Assert.Equal(New Date(2026, 3, 4, 15, 6, 7), oItems(0).ExceptionDate)
    Assert.Equal("E42", oItems(0).ErrorCode)
    Assert.Equal("Jane Doe", oItems(0).User)
    Assert.Equal("Deadlock", oItems(0).ExceptionMessage)
    Assert.Equal("Billing", oItems(0).Source)
    Assert.Equal("PostInvoice", oItems(0).MethodName)
    Assert.Equal("[dbo].[ky_Post]", oItems(0).ProcedureName)
    ' A schema-only clone must again give an empty list.
    Assert.Empty(ExceptionLogItem.GetData(oDT.Clone))
  End Sub

End Class
