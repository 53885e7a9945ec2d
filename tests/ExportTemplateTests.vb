Imports System.IO
Imports System.Xml
Imports Ionic.Zip
Imports Xunit

''' <summary>
''' Reads the export's templates the way bExport_Click reads them.
''' </summary>
Public Class ExportTemplateTests

  <Fact>
  Public Sub TheTemplatesHoldThePlaceholdersTheExportFills()
    ' The workbook template is a zip package, and texts typed into its cells are kept in the
    ' shared strings part, so the placeholders are looked for there.
    Dim oZip As ZipFile = ZipFile.Read(New MemoryStream(Globals.GetEmbeddedResourceBytes("ExceptionLogOutput.xlsx")))
    Dim oStream As New MemoryStream
    oZip("xl\sharedStrings.xml").Extract(oStream)
    Dim oXml As New XmlDocument
    oXml.LoadXml(Text.Encoding.UTF8.GetString(oStream.ToArray))
    Dim oNS As New XmlNamespaceManager(oXml.NameTable)
    oNS.AddNamespace("x", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")
    Dim oTexts As New List(Of String)
    ' Only the t element directly under each si is read, so text held in rich-text runs is not
    ' collected.
    For Each oText As XmlNode In oXml.SelectNodes("x:sst/x:si/x:t", oNS)
      oTexts.Add(oText.InnerText)
    Next
    For Each sPlaceholder As String In {"%Handler01", "%Days02", "%Source03", "%Search04"}
      Assert.Contains(sPlaceholder, oTexts)
    Next

    ' Both connection templates must carry %01 to %09, and only the SA template must also carry
    ' %10 and %11.
    Dim sIS As String = Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("connectionsIS.xml"))
    Dim sSA As String = Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("connectionsSA.xml"))
    For Each sPlaceholder As String In {"%01", "%02", "%03", "%04", "%05", "%06", "%07", "%08", "%09"}
      Assert.Contains(sPlaceholder, sIS)
      Assert.Contains(sPlaceholder, sSA)
    Next
    Assert.Contains("%10", sSA)
    Assert.Contains("%11", sSA)
  End Sub

End Class
