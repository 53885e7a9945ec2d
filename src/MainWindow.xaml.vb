' Shows logged exceptions filtered by handler, day window, source and search text; exports the
' current filter as an Excel workbook; and opens solutions linked to a clicked row. The
' constructor checks the database connection, runs two embedded SQL scripts, then loads the grid
' through DoSearch. Typing in the filter boxes restarts a 500 ms DispatcherTimer whose tick calls
' DoSearch, so a query runs only after typing pauses. DoSearch detaches the change handlers while
' it resets the handler combo and reattaches them at the end. The export copies an embedded
' workbook template, rewrites its connection and label placeholders, then opens it in Excel and
' refreshes its connections.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Xml
Imports DevExpress.Xpf.Grid
Imports Ionic.Zip
Imports KeyhouseData
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices.Marshal

Public Class MainWindow
    ''' <summary>
    ''' Filled in the constructor from the window resource "MyExceptionInfo"; every search goes
    ''' through its DoSearch.
    ''' </summary>
    Private moExceptionInfo As ExceptionInfo
    ''' <summary>
    ''' Handler filter shared by DoSearch and the export; Nothing means all handlers.
    ''' </summary>
    Private moSelectedHandler As ExceptionUser = Nothing
    ''' <summary>
    ''' Day window for searches and exports. It starts at 7 and is replaced only by a whole number
    ''' from 1 to Integer.MaxValue accepted in tbDays_TextChanged.
    ''' </summary>
    Private mnSelectedDays As Integer = 7
    ''' <summary>
    ''' Debounce timer. WithEvents lets the Handles clause on mtDoSearch_Tick attach to each new
    ''' instance assigned to this field.
    ''' </summary>
    Private WithEvents mtDoSearch As DispatcherTimer

    ''' <summary>
    ''' Used at the end of the export to bring a newly started Excel window to the front.
    ''' </summary>
    Public Declare Auto Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As Long

    Public Sub New()

        Dim loKeyhouseData As KeyhouseData.KHData = Nothing

        Try

            ' A failed construction is swallowed, so the check below sees Nothing and exits.
            loKeyhouseData = New KeyhouseData.KHData

        Catch
            ' NOP
        End Try

        If loKeyhouseData Is Nothing Then
            ' End terminates the whole application before any window content is built.
            MsgBox("Cannot establish a database connection. Please ensure that your Keyhouse application is running successfully on this machine.", MsgBoxStyle.Exclamation, "Cannot proceed")
            End
        End If

        Dim lsIndexSQL As String

        ' Both scripts are read as UTF-8 text from embedded resources before any statement runs.
        lsIndexSQL = System.Text.Encoding.UTF8.GetString(GetEmbeddedResourceBytes("ExceptionLogIndex.sql"))

        Dim lsProcedureSQL As String

        lsProcedureSQL = System.Text.Encoding.UTF8.GetString(GetEmbeddedResourceBytes("ExceptionLogProcedure.sql"))

        Dim lnResult As Integer = 0
        Dim loError As Exception = Nothing

        Try

            ' A return of -1 counts as success. Any other value, including the 0 left when the
            ' call throws, shows a message, and construction still continues.
            lnResult = loKeyhouseData.ExecuteStatement(lsIndexSQL, True)

        Catch ex As Exception

            loError = ex

        End Try

        ' When the call threw, lnResult is still 0, so the branch reports the exception's message
        ' instead of the return code.
        If lnResult <> -1 Then

            If loError IsNot Nothing Then

                MsgBox("An error occurred checking for a required index." + ControlChars.CrLf + ControlChars.CrLf + loError.Message, MsgBoxStyle.Exclamation, "Cannot proceed")

            Else

                MsgBox("An unknown error occurred checking for a required index." + ControlChars.CrLf + ControlChars.CrLf + "Call returned " + lnResult.ToString, MsgBoxStyle.Exclamation, "Cannot proceed")

            End If

        End If

        ' Reset so that the second statement is judged only by its own result and exception.
        loError = Nothing
        lnResult = 0

        Try

            lnResult = loKeyhouseData.ExecuteStatement(lsProcedureSQL, True)

        Catch ex As Exception

            loError = ex

        End Try

        If lnResult <> -1 Then

            If loError IsNot Nothing Then

                MsgBox("An error occurred checking for a required index." + ControlChars.CrLf + ControlChars.CrLf + loError.Message, MsgBoxStyle.Exclamation, "Cannot proceed")

            Else

                MsgBox("An unknown error occurred checking for a required index." + ControlChars.CrLf + ControlChars.CrLf + "Call returned " + lnResult.ToString, MsgBoxStyle.Exclamation, "Cannot proceed")

            End If

        End If

        Try

            ' This connection exists only for the setup scripts; the grid gets its data through
            ' moExceptionInfo.
            loKeyhouseData.Dispose()

        Catch
            ' NOP
        End Try

        loKeyhouseData = Nothing

        InitializeComponent()

        ' Access the current resource
        Try

            ' TryCast leaves Nothing if the resource is not an ExceptionInfo.
            moExceptionInfo = TryCast(FindResource("MyExceptionInfo"), ExceptionInfo)

        Catch
            ' NOP
        End Try

        ' The first load uses no handler, 7 days and whatever the source and search boxes hold.
        DoSearch()

    End Sub

    ''' <summary>
    ''' Runs the query for the current filters and syncs the combo and user detail boxes. The
    ''' handlers are removed first because setting cmbHandlers.SelectedItem below would raise
    ''' cmbHandlers_SelectionChanged, which calls DoSearch again.
    ''' </summary>
    Private Sub DoSearch()

        RemoveHandler cmbHandlers.SelectionChanged, AddressOf cmbHandlers_SelectionChanged

        RemoveHandler tbDays.TextChanged, AddressOf tbDays_TextChanged
        RemoveHandler tbSource.TextChanged, AddressOf tbDays_TextChanged
        RemoveHandler tbSearch.TextChanged, AddressOf tbDays_TextChanged

        Dim lsHandlerCode As String = Nothing

        ' The detail boxes are filled only for a selected handler; they are cleared further down
        ' when there is none.
        If moSelectedHandler IsNot Nothing Then
            lsHandlerCode = moSelectedHandler.HandlerCode
            tbUserHandlerCode.Text = moSelectedHandler.HandlerCode
            tbUserName.Text = moSelectedHandler.USER
            tbUserTotal.Text = moSelectedHandler.TOTAL.ToString
        End If

        Dim lsSource As String
        Dim lsSearchField As String

        lsSource = Nothing
        lsSearchField = Nothing

        ' An empty box becomes Nothing so the query applies no filter for it.
        If Not String.IsNullOrEmpty(tbSource.Text) Then
            lsSource = tbSource.Text
        End If

        If Not String.IsNullOrEmpty(tbSearch.Text) Then
            lsSearchField = tbSearch.Text
        End If

        ' Example: handler "ABC", 7 days, empty source and search "timeout" gives DoSearch("ABC",
        ' Nothing, 7, Nothing, Nothing, "timeout"). The two fixed Nothing arguments match the %05
        ' and %07 placeholders that the export always sets to NULL.
        moExceptionInfo.DoSearch(lsHandlerCode, Nothing, mnSelectedDays, Nothing, lsSource, lsSearchField)

        Dim lnIndex As Integer
        Dim loExceptionUser As ExceptionUser

        ' With no handler, the combo selection and detail boxes are cleared to show that all
        ' handlers are included.
        If lsHandlerCode Is Nothing Then
            ' All
            cmbHandlers.SelectedItem = Nothing

            tbUserHandlerCode.Text = String.Empty
            tbUserName.Text = String.Empty
            tbUserTotal.Text = String.Empty

        Else

            ' Matches on HandlerCode rather than object reference, so any item with the same code
            ' is selected. If nothing matches, the selection is left as it is.
            For lnIndex = 0 To cmbHandlers.Items.Count - 1

                loExceptionUser = Nothing

                Try

                    loExceptionUser = TryCast(cmbHandlers.Items(lnIndex), ExceptionUser)

                    If loExceptionUser IsNot Nothing AndAlso loExceptionUser.HandlerCode = lsHandlerCode Then

                        cmbHandlers.SelectedItem = loExceptionUser
                        Exit For

                    End If

                Catch
                    ' NOP
                End Try

            Next

        End If

        ' Reattached in the same order they were removed, so each event keeps a single
        ' subscription to its handler.
        AddHandler cmbHandlers.SelectionChanged, AddressOf cmbHandlers_SelectionChanged

        AddHandler tbDays.TextChanged, AddressOf tbDays_TextChanged
        AddHandler tbSource.TextChanged, AddressOf tbDays_TextChanged
        AddHandler tbSearch.TextChanged, AddressOf tbDays_TextChanged

    End Sub

    ''' <summary>
    ''' Stores the chosen handler, or Nothing when the selection is cleared or is not an
    ''' ExceptionUser, then searches again.
    ''' </summary>
    Private Sub cmbHandlers_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        moSelectedHandler = Nothing

        If cmbHandlers.SelectedItem IsNot Nothing Then

            Try

                moSelectedHandler = TryCast(cmbHandlers.SelectedItem, ExceptionUser)

            Catch
                ' NOP
            End Try

        End If

        DoSearch()

    End Sub

    Private Sub gClearHandlers_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gClearHandlers.MouseLeftButtonUp
        ' Clearing the selection raises SelectionChanged, which resets moSelectedHandler and
        ' searches all handlers.
        cmbHandlers.SelectedItem = Nothing
    End Sub

    ''' <summary>
    ''' Returns a running instance of the COM class if there is one, otherwise one from GetObject
    ''' with an empty path, otherwise a new one from CreateObject. Each failure is swallowed, and
    ''' the result is Nothing if all three fail. DebuggerHidden keeps the debugger from stopping on
    ''' the expected failures.
    ''' </summary>
    <DebuggerHidden()>
    Private Shared Function GetOrCreateCOMObject(sTypeName As String) As Object

        Dim loResult As Object = Nothing

        Try
            loResult = GetActiveObject(sTypeName)
        Catch
            ' NOP
        End Try

        If loResult IsNot Nothing Then Return loResult

        Try
            loResult = GetObject("", sTypeName)
        Catch
            ' NOP
        End Try

        If loResult IsNot Nothing Then Return loResult

        Try
            loResult = CreateObject(sTypeName)
        Catch

        End Try

        Return loResult

    End Function

    ''' <summary>
    ''' Exports the current filter. It writes the template file, patches its connection and label
    ''' parts inside the zip package, saves it, then opens and refreshes it in Excel, or falls back
    ''' to a shell open.
    ''' </summary>
    Private Sub bExport_Click(sender As Object, e As RoutedEventArgs) Handles bExport.Click

        Dim loSaveFileDialog As New Forms.SaveFileDialog

        loSaveFileDialog.FilterIndex = 1
        loSaveFileDialog.RestoreDirectory = True
        ' The overwrite prompt is off because an existing file is rejected outright below.
        loSaveFileDialog.OverwritePrompt = False
        loSaveFileDialog.Filter = "Excel File|*.xlsx"

        Dim loBinaryWriter As BinaryWriter = Nothing
        Dim loFileStream As FileStream = Nothing

        Dim lsOutputFile As String = String.Empty

        ' Win32Wrapper passes this WPF window as the owner of the WinForms dialog.
        If loSaveFileDialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = Forms.DialogResult.OK Then
            ' Here is the output file name
            If File.Exists(loSaveFileDialog.FileName) Then
                MsgBox("This file already exists. Enter a new file name.", MsgBoxStyle.Exclamation, "Cannot proceed")

                Try

                    loSaveFileDialog.Dispose()

                Catch

                End Try

                loSaveFileDialog = Nothing
                Return
            Else
                ' If the dialog is cancelled, lsOutputFile stays empty and the method exits after
                ' the dialog is disposed.
                lsOutputFile = loSaveFileDialog.FileName
            End If
        End If

        Try

            loSaveFileDialog.Dispose()

        Catch ex As Exception

        End Try

        If String.IsNullOrEmpty(lsOutputFile) Then Exit Sub

        ' FileMode.Create writes the template bytes into the chosen new file.
        loFileStream = New FileStream(lsOutputFile, FileMode.Create)
        loBinaryWriter = New BinaryWriter(loFileStream)

        loBinaryWriter.Write(GetEmbeddedResourceBytes("ExceptionLogOutput.xlsx"))

        loBinaryWriter.Close()
        loBinaryWriter.Dispose()

        loFileStream.Close()
        loFileStream.Dispose()

        Dim loZipFile As ZipFile = Nothing

        Try

            ' An .xlsx file is a zip package, so its parts can be replaced as zip entries.
            loZipFile = New ZipFile(lsOutputFile)

        Catch ex As Exception

            ' NOP

        End Try

        ' A separate connection object supplies the server, database and credential values for the
        ' workbook connection.
        Dim lokhData As New KeyhouseData.KHData

        Dim lsOut As String = String.Empty

        ' A "WindowsLogon" setting of "0" selects the template that receives the decrypted
        ' credentials in %11 and %10. Any other value selects the other template, which has no
        ' credential placeholders.
        If lokhData.GetSAMValue("database", "WindowsLogon") = "0" Then
            lsOut = System.Text.Encoding.UTF8.GetString(GetEmbeddedResourceBytes("connectionsSA.xml"))
            lsOut = lsOut.Replace("%11", System.Security.SecurityElement.Escape(Encryption.Decrypt(lokhData.TDF)))
            lsOut = lsOut.Replace("%10", System.Security.SecurityElement.Escape(Encryption.Decrypt(lokhData.Keyhouse)))
        Else
            lsOut = System.Text.Encoding.UTF8.GetString(GetEmbeddedResourceBytes("connectionsIS.xml"))
        End If

        lsOut = lsOut.Replace("%01", lokhData.KeyhouseServer)
        ' Values are escaped with SecurityElement.Escape so they stay valid inside the XML
        ' attribute text.
        lsOut = lsOut.Replace("%02", System.Security.SecurityElement.Escape(lokhData.KeyhouseDatabase))
        lokhData.Dispose()
        lsOut = lsOut.Replace("%03", Environment.MachineName)
        If moSelectedHandler IsNot Nothing Then
            ' Single quotes are doubled for a SQL literal, then escaped for XML, and the outer
            ' quotes are added unescaped. For example, O'Neil becomes 'O&apos;&apos;Neil'.
            lsOut = lsOut.Replace("%04", "'" + System.Security.SecurityElement.Escape(moSelectedHandler.HandlerCode.Replace("'", "''")) + "'")
        Else
            lsOut = lsOut.Replace("%04", "NULL")
        End If
        ' %05 and %07 are always NULL, matching the Nothing arguments that DoSearch passes.
        lsOut = lsOut.Replace("%05", "NULL")
        lsOut = lsOut.Replace("%06", mnSelectedDays.ToString)
        lsOut = lsOut.Replace("%07", "NULL")
        If String.IsNullOrEmpty(tbSource.Text) Then
            lsOut = lsOut.Replace("%08", "NULL")
        Else
            lsOut = lsOut.Replace("%08", "'" + System.Security.SecurityElement.Escape(tbSource.Text.Replace("'", "''")) + "'")
        End If
        If String.IsNullOrEmpty(tbSearch.Text) Then
            lsOut = lsOut.Replace("%09", "NULL")
        Else
            lsOut = lsOut.Replace("%09", "'" + System.Security.SecurityElement.Escape(tbSearch.Text.Replace("'", "''")) + "'")
        End If

        ' Writes the patched connection definition back into the package.
        loZipFile.UpdateEntry("xl\connections.xml", System.Text.Encoding.UTF8.GetBytes(lsOut))

        Dim loMemStream As MemoryStream = New MemoryStream
        ' The entry is extracted into memory and the position is rewound before reading it back
        ' into a byte array.
        loZipFile("xl\sharedStrings.xml").Extract(loMemStream)
        loMemStream.Position = 0
        ' In VB the bound is the upper index, so Length - 1 gives an array of exactly Length
        ' bytes.
        Dim laContent(loMemStream.Length - 1) As Byte
        loMemStream.Read(laContent, 0, loMemStream.Length)
        loMemStream.Dispose()

        Dim lsSharedStrings As String
        Dim loXmlDocument As XmlDocument
        Dim loXmlNamespaceManager As XmlNamespaceManager
        Dim loXmlNode As XmlNode

        lsSharedStrings = System.Text.Encoding.UTF8.GetString(laContent)
        loXmlDocument = New XmlDocument
        loXmlDocument.LoadXml(lsSharedStrings)
        loXmlNamespaceManager = New XmlNamespaceManager(loXmlDocument.NameTable)
        ' SpreadsheetML elements are in a namespace, so XPath needs a prefix bound to it. An
        ' unprefixed name would match nothing.
        loXmlNamespaceManager.AddNamespace("x", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")
        loXmlNode = loXmlDocument.SelectSingleNode("x:sst", loXmlNamespaceManager)

        Dim loXmlElement As XmlNode
        Dim loXMLNodeText As XmlNode

        ' Only shared strings with a direct t child are considered. Rich-text entries made of runs
        ' have no direct t and are skipped.
        For Each loXmlElement In loXmlNode.SelectNodes("x:si", loXmlNamespaceManager)

            loXMLNodeText = Nothing

            Try

                loXMLNodeText = loXmlElement.SelectSingleNode("x:t", loXmlNamespaceManager)

            Catch
                ' NOP
            End Try

            If loXMLNodeText IsNot Nothing Then

                ' Label cells in the template are swapped for filter descriptions. For example, 30
                ' days becomes "30 days", and no handler gives an empty label.
                Select Case loXMLNodeText.InnerText
                    Case "%Handler01"
                        If moSelectedHandler IsNot Nothing Then
                            loXMLNodeText.InnerText = moSelectedHandler.USER + " (" + moSelectedHandler.HandlerCode + ")"
                        Else
                            loXMLNodeText.InnerText = ""
                        End If

                    Case "%Days02"
                        loXMLNodeText.InnerText = mnSelectedDays.ToString + " days"

                    Case "%Source03"
                        loXMLNodeText.InnerText = tbSource.Text

                    Case "%Search04"
                        loXMLNodeText.InnerText = tbSearch.Text

                End Select

            End If

        Next

        ' Saving commits both replaced entries to the file on disk.
        loZipFile.UpdateEntry("xl\sharedStrings.xml", loXmlDocument.OuterXml)

        loZipFile.Save()
        loZipFile.Dispose()

        ' Excel processes already in this session are recorded so that only a newly started one is
        ' brought forward at the end.
        Dim lnSessionId As Integer = 0
        Dim loProcess As Process = Nothing
        Dim lodictExcel As New Dictionary(Of Integer, Process)
        Dim loMainProcess As Process

        loProcess = Process.GetCurrentProcess
        lnSessionId = loProcess.SessionId
        loProcess.Dispose()
        loProcess = Nothing

        Dim loApp As Excel.Application = Nothing

        Try

            Dim laProcesses() As Process

            laProcesses = Process.GetProcessesByName("excel")

            For Each loMainProcess In laProcesses
                If loMainProcess.SessionId = lnSessionId Then
                    lodictExcel.Add(loMainProcess.Id, loMainProcess)
                End If
            Next

        Catch

        End Try

        Try

            ' This may attach to an Excel instance the user already has open.
            loApp = TryCast(GetOrCreateCOMObject("Excel.Application"), Excel.Application)

        Catch

        End Try

        If loApp IsNot Nothing Then

            Try

                ' An instance created through COM may start hidden, so it is made visible for the
                ' user.
                If loApp.Visible = False Then

                    loApp.Visible = True

                End If

            Catch

            End Try

            Dim loWorkbooks As Excel.Workbooks = Nothing
            Dim loWorkbook As Excel.Workbook = Nothing

            Try

                loWorkbooks = loApp.Workbooks

            Catch ex As Exception

            End Try

            If loWorkbooks IsNot Nothing Then

                Try

                    loWorkbook = loWorkbooks.Open(lsOutputFile)

                Catch

                End Try

            End If

            If loWorkbook IsNot Nothing Then

                Try

                    ' Enables the workbook's data connections before the refresh loop below.
                    loWorkbook.EnableConnections()

                Catch ex As Exception

                End Try

                Try

                    ' BackgroundQuery is turned off during each Refresh so the refresh finishes
                    ' before Save. The original setting is restored afterwards. An exception ends
                    ' the loop for the remaining connections.
                    For Each Connection In loWorkbook.Connections

                        Dim lbBackgroundQuery As Boolean

                        lbBackgroundQuery = Connection.OLEDBConnection.BackgroundQuery
                        Connection.OLEDBConnection.BackgroundQuery = False
                        Connection.Refresh()
                        If lbBackgroundQuery Then
                            Connection.OLEDBConnection.BackgroundQuery = True
                        End If
                    Next

                Catch ex As Exception

                End Try

                ' Saves the refreshed data into the exported file.
                loWorkbook.Save()

                Try

                    ' Explicit release plus GC.Collect drops this process's COM references so
                    ' Excel is not held open by them.
                    ReleaseComObject(loWorkbook)

                Catch

                End Try

                loWorkbook = Nothing

            End If

            If loWorkbooks IsNot Nothing Then

                Try

                    ReleaseComObject(loWorkbooks)

                Catch

                End Try

                loWorkbooks = Nothing

            End If

            Call GC.Collect()

        Else

            Try

                ' Without COM access to Excel, the file is opened through the shell with its
                ' default program.
                Process.Start(lsOutputFile)

            Catch

                ' NOP

            End Try

        End If

        ' Only Excel processes in this session that were not recorded earlier are brought to the
        ' front.
        Try

            Dim laProcesses() As Process

            laProcesses = Process.GetProcessesByName("excel")

            For Each loMainProcess In laProcesses
                If loMainProcess.SessionId = lnSessionId Then
                    If Not lodictExcel.ContainsKey(loMainProcess.Id) Then
                        SetForegroundWindow(loMainProcess.MainWindowHandle)
                    End If
                End If
            Next

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Shared TextChanged handler for the days, source and search boxes. It cancels any pending
    ''' search, validates the days text, then starts a fresh 500 ms timer.
    ''' </summary>
    Private Sub tbDays_TextChanged(sender As Object, e As TextChangedEventArgs)
        If mtDoSearch IsNot Nothing Then
            Try
                mtDoSearch.Stop()

            Catch

            End Try

            Try

                mtDoSearch = Nothing

            Catch

            End Try

        End If

        ' Validate

        If Not IsNumeric(tbDays.Text) Then
            ' Reverting the text raises TextChanged again. That pass validates the restored value
            ' and starts the timer, so a change in any box still schedules a search.
            tbDays.Text = mnSelectedDays.ToString
            Exit Sub
        Else
            Dim lnTest As Double

            lnTest = CDbl(tbDays.Text)

            ' Fractions are rejected: "2.5" is restored to the previous value, while "14" sets
            ' mnSelectedDays to 14.
            If Math.Round(lnTest, 0) <> lnTest Then
                tbDays.Text = mnSelectedDays.ToString
                Exit Sub
            End If

            ' This range check keeps CInt below from overflowing and rules out zero or negative
            ' windows.
            If lnTest < 1 OrElse lnTest > Integer.MaxValue Then
                tbDays.Text = mnSelectedDays.ToString
                Exit Sub
            End If

            mnSelectedDays = CInt(lnTest)

        End If

        ' The timer runs at ApplicationIdle priority. Because the earlier timer is stopped and
        ' dropped on each change, only the last keystroke's timer reaches its tick.
        mtDoSearch = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
        mtDoSearch.Interval = TimeSpan.FromMilliseconds(500)
        mtDoSearch.Start()

    End Sub

    ''' <summary>
    ''' Stops and drops the timer so it fires only once, then runs the search.
    ''' </summary>
    Private Sub mtDoSearch_Tick(sender As Object, e As EventArgs) Handles mtDoSearch.Tick
        If mtDoSearch IsNot Nothing Then
            Try
                mtDoSearch.Stop()

            Catch

            End Try

            Try

                mtDoSearch = Nothing

            Catch

            End Try

        End If

        DoSearch()

    End Sub

    ''' <summary>
    ''' Shows the filter menu items only when the selected row has a value for them, with that value
    ''' placed in the header.
    ''' </summary>
    Private Sub gExceptionLog_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles gExceptionLog.ContextMenuOpening

        If gExceptionLog.SelectedItem Is Nothing Then
            bError.Visibility = Visibility.Collapsed
            bSource.Visibility = Visibility.Collapsed
            Exit Sub
        End If

        Dim loExceptionLogItem As ExceptionLogItem

        loExceptionLogItem = Nothing

        Try

            loExceptionLogItem = TryCast(gExceptionLog.SelectedItem, ExceptionLogItem)

        Catch
            ' NOP
        End Try

        If loExceptionLogItem Is Nothing Then
            bError.Visibility = Visibility.Collapsed
            bSource.Visibility = Visibility.Collapsed
            Exit Sub
        End If

        If String.IsNullOrEmpty(loExceptionLogItem.ErrorCode) Then
            bError.Visibility = Visibility.Collapsed
        Else
            bError.Visibility = Visibility.Visible
            bError.Header = "Show only Exceptions with this Error Code (" + loExceptionLogItem.ErrorCode + ")"
        End If

        If String.IsNullOrEmpty(loExceptionLogItem.Source) Then
            bSource.Visibility = Visibility.Collapsed
        Else
            bSource.Visibility = Visibility.Visible
            bSource.Header = "Show only Exceptions from this Source (" + loExceptionLogItem.Source + ")"
        End If

    End Sub

    Private Sub bError_Click(sender As Object, e As RoutedEventArgs) Handles bError.Click

        If gExceptionLog.SelectedItem Is Nothing Then Exit Sub

        Dim loExceptionLogItem As ExceptionLogItem
        loExceptionLogItem = Nothing

        Try

            loExceptionLogItem = TryCast(gExceptionLog.SelectedItem, ExceptionLogItem)

        Catch
            ' NOP
        End Try

        If loExceptionLogItem Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(loExceptionLogItem.ErrorCode) Then Exit Sub

        ' Setting the text raises TextChanged, which schedules the debounced search.
        tbSearch.Text = loExceptionLogItem.ErrorCode

    End Sub

    Private Sub bSource_Click(sender As Object, e As RoutedEventArgs) Handles bSource.Click

        If gExceptionLog.SelectedItem Is Nothing Then Exit Sub

        Dim loExceptionLogItem As ExceptionLogItem
        loExceptionLogItem = Nothing

        Try

            loExceptionLogItem = TryCast(gExceptionLog.SelectedItem, ExceptionLogItem)

        Catch
            ' NOP
        End Try

        If loExceptionLogItem Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(loExceptionLogItem.Source) Then Exit Sub

        ' Setting the text raises TextChanged, which schedules the debounced search.
        tbSource.Text = loExceptionLogItem.Source

    End Sub

    ''' <summary>
    ''' Opens solutions for the row of the clicked cell. It looks up problem elements in
    ''' ExceptionInfo.moSolutions that match the row's source and error code. Entries with an empty
    ''' method attribute are used when present; otherwise entries whose method matches the row's
    ''' procedure or method name are used.
    ''' </summary>
    Private Sub ShowSolutions(sender As Object, e As MouseButtonEventArgs)

        If sender Is Nothing Then Exit Sub

        Dim loCurrentCell As EditGridCellData = Nothing

        Try

            loCurrentCell = TryCast(sender.DataContext, EditGridCellData)

        Catch ex As Exception

            ' NOP

        End Try

        If loCurrentCell Is Nothing Then Exit Sub

        Dim loExceptionLogItem As ExceptionLogItem = Nothing

        Try

            loExceptionLogItem = TryCast(loCurrentCell.RowData.Row, ExceptionLogItem)

        Catch

        End Try

        If loExceptionLogItem Is Nothing Then Exit Sub

        Dim loMainElement As XmlNode = Nothing

        Try
            loMainElement = ExceptionInfo.moSolutions.SelectSingleNode("solutions")

        Catch ex As Exception

        End Try

        If loMainElement Is Nothing Then Exit Sub

        ' XPathLiteral quotes the row values so they can be embedded in the XPath predicates.
        If loMainElement.SelectNodes("problem[@source=" + XPathLiteral(loExceptionLogItem.Source) + "][@errorcode=" + XPathLiteral(loExceptionLogItem.ErrorCode) + "][@method=""""]").Count = 0 Then

            Dim lsMethod As String

            lsMethod = loExceptionLogItem.ProcedureName

            If String.IsNullOrEmpty(lsMethod) Then

                lsMethod = loExceptionLogItem.MethodName
                ' The method name is cut after the second bracketed name. For "[dbo].[usp_Get].x",
                ' the search for "]" starts at index 5, past the first ']' at 4, and finds 14,
                ' giving "[dbo].[usp_Get]".
                If lsMethod.IndexOf("[dbo].[") = 0 Then
                    Dim lnEndBracket As Integer
                    lnEndBracket = lsMethod.IndexOf("]", 5)
                    If lnEndBracket < 0 Then
                        lsMethod = String.Empty
                    Else
                        lsMethod = lsMethod.Substring(0, lnEndBracket + 1)
                    End If
                End If

            End If

            If Not String.IsNullOrEmpty(lsMethod) Then

                ' Nothing is opened unless at least one method-specific entry matches.
                If loMainElement.SelectNodes("problem[@source=" + XPathLiteral(loExceptionLogItem.Source) + "][@errorcode=" + XPathLiteral(loExceptionLogItem.ErrorCode) + "][@method=" + XPathLiteral(lsMethod) + "]").Count > 0 Then

                    Dim loElement As XmlElement
                    Dim loSolution As XmlAttribute

                    For Each loElement In loMainElement.SelectNodes("problem[@source=" + XPathLiteral(loExceptionLogItem.Source) + "][@errorcode=" + XPathLiteral(loExceptionLogItem.ErrorCode) + "][@method=" + XPathLiteral(lsMethod) + "]")

                        loSolution = loElement.Attributes.GetNamedItem("solution")

                        If loSolution IsNot Nothing Then

                            ' Each solution attribute value is handed to the shell, which opens it
                            ' with its associated program.
                            Process.Start(loSolution.Value)

                        End If

                    Next

                End If

            End If

        Else

            Dim loElement As XmlElement
            Dim loSolution As XmlAttribute

            ' Each generic entry whose method attribute is empty gets its solution opened.
            For Each loElement In loMainElement.SelectNodes("problem[@source=" + XPathLiteral(loExceptionLogItem.Source) + "][@errorcode=" + XPathLiteral(loExceptionLogItem.ErrorCode) + "][@method=""""]")

                loSolution = loElement.Attributes.GetNamedItem("solution")

                If loSolution IsNot Nothing Then

                    Process.Start(loSolution.Value)

                End If

            Next

        End If

    End Sub

End Class
