' Represents one row of the exception log, with change notification for binding. GetData maps each
' row of a result table to an item. HasSolutions looks up the item's source, error code and
' procedure or method name in the solutions document loaded by ExceptionInfo, and caches whether a
' matching problem entry exists.
Imports System.ComponentModel
Imports System.Windows
Public Class ExceptionLogItem
  Implements INotifyPropertyChanged
  Private mnExceptionLogId As Integer
  Private mdExceptionDate As Date
  Private msUser As String
  Private msErrorCode As String
  Private msExceptionMessage As String
  Private msSource As String
  Private msMethodName As String
  Private msProcedureName As String
  ''' <summary>
  ''' Cached lookup result: 0 means not yet computed, 1 means a solution exists, 2 means none. The
  ''' setters never reset it, so fields must be set before HasSolutions is first read.
  ''' </summary>
  Private mnHasSolutions As Integer = 0
  Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
  Public Property ProcedureName As String
    Get
      Return msProcedureName
    End Get
    Set(ByVal value As String)
      msProcedureName = value
      NotifyPropertyChanged("ProcedureName")
    End Set
  End Property

  Public ReadOnly Property HasSolutions As Visibility
    Get
      If mnHasSolutions = 0 Then
        Dim oProblemNode As Xml.XmlNode = Nothing
        Dim sSearchMethodName As String
        Dim nEndBracket As Integer
        Try
          oProblemNode = ExceptionInfo.moSolutions.SelectSingleNode("solutions")
        Catch ex As Exception

        End Try
        If oProblemNode Is Nothing Then
          mnHasSolutions = 2
        Else
          ' First looks for a problem with this source and error code and an empty method
          ' attribute, which matches whatever the method is; XPathLiteral quotes each value so
          ' that quote characters in it cannot break the query.
          If oProblemNode.SelectNodes("problem[@source=" & XPathLiteral(msSource) & "][@errorcode=" & XPathLiteral(msErrorCode) & "][@method=""""]").Count = 0 Then
            sSearchMethodName = msProcedureName
            If String.IsNullOrEmpty(msProcedureName) Then
              ' Without a procedure name, a method name that starts with [dbo].[ is cut after the
              ' next closing bracket; the search starts at index 5 to skip the bracket that ends
              ' [dbo]. For example, [dbo].[ky_X].Run becomes [dbo].[ky_X].
              sSearchMethodName = msMethodName
              If sSearchMethodName.IndexOf("[dbo].[") = 0 Then
                nEndBracket = sSearchMethodName.IndexOf("]", 5)
                If nEndBracket < 0 Then
                  sSearchMethodName = String.Empty
                Else
                  sSearchMethodName = sSearchMethodName.Substring(0, nEndBracket + 1)
                End If
              End If
            End If
            ' An empty name, including one that started with [dbo].[ but had no closing bracket,
            ' counts as having no solution.
            If String.IsNullOrEmpty(sSearchMethodName) Then
              mnHasSolutions = 2
            Else
              If oProblemNode.SelectNodes("problem[@source=" & XPathLiteral(msSource) & "][@errorcode=" & XPathLiteral(msErrorCode) & "][@method=" & XPathLiteral(sSearchMethodName) & "]").Count = 0 Then
                mnHasSolutions = 2
              Else
                mnHasSolutions = 1
              End If
            End If
          Else
            mnHasSolutions = 1
          End If
        End If
      End If
      ' Hidden, unlike Collapsed, keeps the element's layout space, so rows line up whether or not
      ' they have solutions.
      If mnHasSolutions = 2 Then Return Visibility.Hidden
      Return Visibility.Visible
    End Get
  End Property

  Public Property ExceptionLogId As Integer
    Get
      Return mnExceptionLogId
    End Get
    Set(ByVal value As Integer)
      mnExceptionLogId = value
      NotifyPropertyChanged("ExceptionLogId")
    End Set
  End Property

  Public Property ExceptionDate As Date
    Get
      Return mdExceptionDate
    End Get
    Set(ByVal value As Date)
      mdExceptionDate = value
      NotifyPropertyChanged("ExceptionDate")
      ' ExceptionDateFormatted is derived from this field, so bindings to it are told to refresh
      ' as well.
      NotifyPropertyChanged("ExceptionDateFormatted")
    End Set
  End Property

  Public ReadOnly Property ExceptionDateFormatted As String
    Get
      ' Two-digit day, month abbreviation in the current culture, four-digit year and 24-hour
      ' time.
      Return mdExceptionDate.ToString("dd MMM yyyy HH:mm:ss")
    End Get
  End Property

  Public Property ErrorCode As String
    Get
      Return msErrorCode
    End Get
    Set(ByVal value As String)
      msErrorCode = value
      NotifyPropertyChanged("ErrorCode")
    End Set
  End Property

  Public Property User As String
    Get
      Return msUser
    End Get
    Set(ByVal value As String)
      msUser = value
      NotifyPropertyChanged("User")
    End Set
  End Property

  Public Property ExceptionMessage As String
    Get
      Return msExceptionMessage
    End Get
    Set(ByVal value As String)
      msExceptionMessage = value
      NotifyPropertyChanged("ExceptionMessage")
    End Set
  End Property

  Public Property Source As String
    Get
      Return msSource
    End Get
    Set(ByVal value As String)
      msSource = value
      NotifyPropertyChanged("Source")
    End Set
  End Property

  Public Property MethodName As String
    Get
      Return msMethodName
    End Get
    Set(ByVal value As String)
      msMethodName = value
      NotifyPropertyChanged("MethodName")
    End Set
  End Property

  Private Sub NotifyPropertyChanged(ByVal info As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
  End Sub

  Public Shared Function GetData(oDT As DataTable) As List(Of ExceptionLogItem)
    Dim oRet As New List(Of ExceptionLogItem)
    If oDT.Rows Is Nothing Then Return oRet
    If oDT.Rows.Count = 0 Then Return oRet
    ' Builds one item per row, in table order. Columns are assigned through implicit conversion,
    ' so a DBNull in any of them throws; the SP column feeds ProcedureName.
    For Each oRow As DataRow In oDT.Rows
      Dim oU As New ExceptionLogItem
      oU.ExceptionLogId = oRow("ExceptionLogId")
      oU.ExceptionDate = oRow("ExceptionDate")
      oU.ErrorCode = oRow("ErrorCode")
      oU.User = oRow("User")
      oU.ExceptionMessage = oRow("ExceptionMessage")
      oU.Source = oRow("Source")
      oU.MethodName = oRow("MethodName")
      oU.ProcedureName = oRow("SP")
      oRet.Add(oU)
    Next
    Return oRet
  End Function
End Class
