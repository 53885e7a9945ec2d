' Represents one per-handler summary row from an exception-log search, with change notification
' for binding; GetData builds one item for each row of a DataTable.
Imports System.ComponentModel
Public Class ExceptionUser
  Implements INotifyPropertyChanged
  Private msHandlerCode As String
  Private msUser As String
  Private mnTotal As Integer
  Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

  Public Property HandlerCode As String
    Get
      Return msHandlerCode
    End Get
    Set(ByVal value As String)
      msHandlerCode = value
      NotifyPropertyChanged("HandlerCode")
    End Set
  End Property

  ''' <summary>
  ''' The upper-case names USER and TOTAL match the result columns that GetData reads them from.
  ''' </summary>
  Public Property USER As String
    Get
      Return msUser
    End Get
    Set(ByVal value As String)
      msUser = value
      NotifyPropertyChanged("USER")
    End Set
  End Property

  Public Property TOTAL As Integer
    Get
      Return mnTotal
    End Get
    Set(ByVal value As Integer)
      mnTotal = value
      NotifyPropertyChanged("TOTAL")
    End Set
  End Property

  Private Sub NotifyPropertyChanged(ByVal info As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
  End Sub

  Public Shared Function GetData(oDT As DataTable) As List(Of ExceptionUser)
    Dim oRet As New List(Of ExceptionUser)
    If oDT.Rows Is Nothing Then Return oRet
    If oDT.Rows.Count = 0 Then Return oRet
    ' The HandlerCode, USER and TOTAL columns must exist and be non-null: a DBNull fails the
    ' implicit conversion and throws, and no partial list is returned.
    For Each oRow As DataRow In oDT.Rows
      Dim oU As New ExceptionUser
      oU.HandlerCode = oRow("HandlerCode")
      oU.USER = oRow("USER")
      oU.TOTAL = oRow("TOTAL")
      oRet.Add(oU)
    Next
    Return oRet
  End Function
End Class
