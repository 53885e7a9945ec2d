' Holds the results of an exception-log search for binding, together with the solutions document
' used to flag log entries. The constructor loads the embedded solutions.xml into a shared
' document, which ExceptionLogItem.HasSolutions reads. DoSearch runs a stored procedure and clears
' both lists. It then refills handler summaries from the first result table and log entries from
' the fifth, raising PropertyChanged at each step.
Imports System.Linq
Imports System.Text
Imports System.ComponentModel
Imports KeyhouseData

Public Class ExceptionInfo
  Implements INotifyPropertyChanged
  Private moHandlers As List(Of ExceptionUser) = Nothing
  Private moExceptions As List(Of ExceptionLogItem) = Nothing
  ''' <summary>
  ''' Shared across instances, so each new ExceptionInfo replaces the document for every
  ''' ExceptionLogItem.
  ''' </summary>
  Friend Shared moSolutions As Xml.XmlDocument
  Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
  Public ReadOnly Property Exceptions As List(Of ExceptionLogItem)
    Get
      Return moExceptions
    End Get
  End Property

  Public ReadOnly Property Handlers As List(Of ExceptionUser)
    Get
      Return moHandlers
    End Get
  End Property

  Private Sub NotifyPropertyChanged(ByVal info As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
  End Sub

  Public Sub DoSearch(sHandler As String, sLogon As String, nDays As Integer, sLogonType As String, sSource As String, sSearch As String)
    Dim oDS As DataSet = Nothing
    Dim oKH As KHData = Nothing

    Try
      oKH = New KHData
    Catch ex As Exception

    End Try
    ' If the data object cannot be created the search is abandoned, and the previous lists and
    ' notifications stay untouched.
    If oKH Is Nothing Then Exit Sub

    'execute the sp
    Dim pHandler As OleDb.OleDbParameter = New OleDb.OleDbParameter("@HANDLER", OleDb.OleDbType.VarChar, 10)
    Dim pLogon As OleDb.OleDbParameter = New OleDb.OleDbParameter("@Logon", OleDb.OleDbType.VarChar, 100)
    Dim pDays As OleDb.OleDbParameter = New OleDb.OleDbParameter("@DAYS", OleDb.OleDbType.Integer)
    Dim pLogonType As OleDb.OleDbParameter = New OleDb.OleDbParameter("@LogonType", OleDb.OleDbType.VarChar, 100)
    Dim pSource As OleDb.OleDbParameter = New OleDb.OleDbParameter("@Source", OleDb.OleDbType.VarChar, 200)
    Dim pSearch As OleDb.OleDbParameter = New OleDb.OleDbParameter("@Search", OleDb.OleDbType.VarChar, 200)
    Dim pWithSelectors As OleDb.OleDbParameter = New OleDb.OleDbParameter("@WithSelectors", OleDb.OleDbType.Boolean)

    ' Each filter passed as Nothing is sent as DBNull, while an empty string is sent as a value;
    ' nDays is always sent.
    If sHandler Is Nothing Then
      pHandler.Value = DBNull.Value
    Else
      pHandler.Value = sHandler
    End If
    If sLogon Is Nothing Then
      pLogon.Value = DBNull.Value
    Else
      pLogon.Value = sLogon
    End If

    pDays.Value = nDays

    If sLogonType Is Nothing Then
      pLogonType.Value = DBNull.Value
    Else
      pLogonType.Value = sLogonType
    End If

    If sSource Is Nothing Then
      pSource.Value = DBNull.Value
    Else
      pSource.Value = sSource
    End If

    If sSearch Is Nothing Then
      pSearch.Value = DBNull.Value
    Else
      pSearch.Value = sSearch
    End If

    pWithSelectors.Value = True

    Dim sqlParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter(6) {pHandler, pLogon, pDays, pLogonType, pSource, pSearch, pWithSelectors}

    Try
      oDS = oKH.FillDataSetWithoutTransaction("[dbo].[ky_NETSPSearchExceptionLog]", sqlParams, True)
    Catch ex As Exception

    End Try

    ' Both lists are cleared and announced before refilling, so a failed query (oDS is Nothing) or
    ' a result with too few tables leaves them Nothing rather than showing stale rows.
    moHandlers = Nothing
    NotifyPropertyChanged("Handlers")

    moExceptions = Nothing
    NotifyPropertyChanged("Exceptions")

    Try
      If Not oDS Is Nothing Then
        If Not oDS.Tables Is Nothing Then
          If oDS.Tables.Count > 0 Then
            moHandlers = ExceptionUser.GetData(oDS.Tables(0))
            NotifyPropertyChanged("Handlers")
          End If

          ' Only tables 0 and 4 are read; the Count > 4 test confirms that the fifth table exists.
          If oDS.Tables.Count > 4 Then
            moExceptions = ExceptionLogItem.GetData(oDS.Tables(4))
            NotifyPropertyChanged("Exceptions")
          End If
        End If
      End If
    Finally
      Try
        oKH.Dispose()
      Catch ex As Exception

      End Try
      oKH = Nothing
    End Try
  End Sub

  Public Sub New()
    ' A missing resource comes back as Nothing, and decoding Nothing throws here, outside the Try,
    ' so the resource must be present; malformed XML only leaves the document empty.
    Dim sSolutions As String = Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("solutions.xml"))
    moSolutions = New Xml.XmlDocument
    Try
      moSolutions.LoadXml(sSolutions)
    Catch ex As Exception

    End Try
  End Sub
End Class
