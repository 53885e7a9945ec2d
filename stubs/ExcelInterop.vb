' Stand-in for Microsoft.Office.Interop.Excel, which is not served here: only the members that the
' export calls. Nothing implements it, so the export opens the workbook through the shell; build
' against Excel's own interop assembly instead to have the export drive Excel.
Namespace Microsoft.Office.Interop.Excel

  Public Interface Application
    Property Visible As Boolean
    ReadOnly Property Workbooks As Workbooks
  End Interface

  Public Interface Workbooks
    Function Open(Filename As String) As Workbook
  End Interface

  Public Interface Workbook
    Sub EnableConnections()
    ReadOnly Property Connections As IEnumerable
    Sub Save()
  End Interface

End Namespace
