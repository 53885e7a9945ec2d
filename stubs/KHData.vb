' Stand-in for KeyhouseData, the maker's data library, which is not to be had here. It holds only
' the members this program calls and does the real work with OLE DB against the SQL Server that
' its settings file names: KeyhouseData.ini beside the program (a sample ships in this folder).
Imports System.Data.OleDb
Imports System.IO

Namespace KeyhouseData

  Public Class KHData
    Implements IDisposable

    Private moSettings As Dictionary(Of String, String)
    Private moConnection As OleDbConnection

    ''' <summary>
    ''' Reads the settings and opens the connection; throws when either fails.
    ''' </summary>
    Public Sub New()
      moSettings = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      Dim sSection As String = String.Empty
      For Each sLine As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KeyhouseData.ini"))
        sLine = sLine.Trim
        If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then
          sSection = sLine.Substring(1, sLine.Length - 2).Trim
        ElseIf sLine.IndexOf("=") > 0 AndAlso Not sLine.StartsWith(";") Then
          moSettings(sSection & "\" & sLine.Substring(0, sLine.IndexOf("=")).Trim) = sLine.Substring(sLine.IndexOf("=") + 1).Trim
        End If
      Next

      Dim sConnection As String = "Provider=SQLOLEDB;Data Source=" & KeyhouseServer & ";Initial Catalog=" & KeyhouseDatabase & ";"
      If GetSAMValue("database", "WindowsLogon") = "0" Then
        sConnection = sConnection & "User ID=" & DecryptSetting(Keyhouse) & ";Password=" & DecryptSetting(TDF)
      Else
        sConnection = sConnection & "Integrated Security=SSPI"
      End If
      moConnection = New OleDbConnection(sConnection)
      moConnection.Open()
    End Sub

    ''' <summary>
    ''' The login and password are kept encrypted with the cipher of the program that loads this
    ''' library (its Encryption class), so that program's Decrypt reads them.
    ''' </summary>
    Private Shared Function DecryptSetting(sValue As String) As String
      Return Reflection.Assembly.GetEntryAssembly.GetType("ExceptionLogViewer.Encryption").GetMethod("Decrypt").Invoke(Nothing, New Object() {sValue})
    End Function

    ''' <summary>
    ''' The value of a key in a section of the settings file; empty when it is not there.
    ''' </summary>
    Public Function GetSAMValue(sSection As String, sKey As String) As String
      Dim sValue As String = Nothing
      If moSettings.TryGetValue(sSection & "\" & sKey, sValue) Then Return sValue
      Return String.Empty
    End Function

    Public ReadOnly Property KeyhouseServer As String
      Get
        Return GetSAMValue("database", "Server")
      End Get
    End Property

    Public ReadOnly Property KeyhouseDatabase As String
      Get
        Return GetSAMValue("database", "Database")
      End Get
    End Property

    ''' <summary>
    ''' The SQL login, encrypted.
    ''' </summary>
    Public ReadOnly Property Keyhouse As String
      Get
        Return GetSAMValue("database", "Keyhouse")
      End Get
    End Property

    ''' <summary>
    ''' The SQL login's password, encrypted.
    ''' </summary>
    Public ReadOnly Property TDF As String
      Get
        Return GetSAMValue("database", "TDF")
      End Get
    End Property

    ''' <summary>
    ''' Runs one batch and returns what ExecuteNonQuery returns (-1 for statements that count no
    ''' rows). Without bWithoutTransaction the batch runs in a transaction that a failure rolls back.
    ''' </summary>
    Public Function ExecuteStatement(sSQL As String, bWithoutTransaction As Boolean) As Integer
      Using oCommand As New OleDbCommand(sSQL, moConnection)
        If bWithoutTransaction Then Return oCommand.ExecuteNonQuery()
        oCommand.Transaction = moConnection.BeginTransaction
        Try
          ExecuteStatement = oCommand.ExecuteNonQuery()
          oCommand.Transaction.Commit()
        Catch
          oCommand.Transaction.Rollback()
          Throw
        End Try
      End Using
    End Function

    ''' <summary>
    ''' Runs a statement, or a stored procedure when bStoredProcedure is True, with the parameters in
    ''' their order, and returns every result set as a table.
    ''' </summary>
    Public Function FillDataSetWithoutTransaction(sName As String, oParams As OleDbParameter(), bStoredProcedure As Boolean) As DataSet
      Dim oDS As New DataSet
      Using oCommand As New OleDbCommand(sName, moConnection)
        If bStoredProcedure Then oCommand.CommandType = CommandType.StoredProcedure
        If oParams IsNot Nothing Then oCommand.Parameters.AddRange(oParams)
        Using oAdapter As New OleDbDataAdapter(oCommand)
          oAdapter.Fill(oDS)
        End Using
      End Using
      Return oDS
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      If moConnection IsNot Nothing Then moConnection.Dispose()
      moConnection = Nothing
    End Sub

  End Class

End Namespace
