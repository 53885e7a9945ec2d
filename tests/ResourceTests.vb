Imports Xunit

Public Class ResourceTests

  <Theory>
  <InlineData("solutions.xml")>
  <InlineData("ExceptionLogIndex.sql")>
  <InlineData("ExceptionLogProcedure.sql")>
  <InlineData("ExceptionLogOutput.xlsx")>
  <InlineData("connectionsSA.xml")>
  <InlineData("connectionsIS.xml")>
  Public Sub EachShippedResourceIsEmbedded(sName As String)
    ' Each name is looked up among the assembly's embedded resources, and a present resource must
    ' yield a non-empty byte array.
    Dim oBytes As Byte() = Globals.GetEmbeddedResourceBytes(sName)
    Assert.NotNull(oBytes)
    Assert.NotEmpty(oBytes)
  End Sub

  <Fact>
  Public Sub AnUnknownResourceGivesNothing()
    ' An unknown name must yield Nothing rather than throw.
    Assert.Null(Globals.GetEmbeddedResourceBytes("missing.xml"))
  End Sub

  <Fact>
  Public Sub NewExceptionInfoLoadsTheEmbeddedSolutions()
    ' moSolutions is Shared, so it is cleared first to make the constructor load it again instead
    ' of reusing one from an earlier test.
    ExceptionInfo.moSolutions = Nothing
    Dim oInfo As New ExceptionInfo
    Assert.NotNull(ExceptionInfo.moSolutions.SelectSingleNode("solutions"))
  End Sub

  <Fact>
  Public Sub DoSearchWithoutADatabaseLeavesTheResultsAlone()
    Dim oInfo As New ExceptionInfo
    Dim nChanges As Integer = 0
    AddHandler oInfo.PropertyChanged, Sub(sender, e) nChanges += 1
    ' With no database, DoSearch must neither raise PropertyChanged nor set Handlers or
    ' Exceptions.
    oInfo.DoSearch(Nothing, Nothing, 7, Nothing, Nothing, Nothing)
    Assert.Equal(0, nChanges)
    Assert.Null(oInfo.Handlers)
    Assert.Null(oInfo.Exceptions)
  End Sub

End Class
