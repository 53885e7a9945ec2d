' Provides shared helpers: a per-name cache of embedded resource bytes, and XPath string quoting
' used when querying the solutions document.
Imports System.IO
Imports System.Reflection

Public Class Globals

  Private Shared moEmbeddedResources As Dictionary(Of String, Byte())

  Public Shared Function GetEmbeddedResourceBytes(sResourceName As String) As Byte()
    If moEmbeddedResources Is Nothing Then moEmbeddedResources = New Dictionary(Of String, Byte())
    ' Results are cached by name, Nothing included, so a missing resource is looked up only once,
    ' and every caller asking for a name gets the same array instance.
    If moEmbeddedResources.ContainsKey(sResourceName) Then Return moEmbeddedResources.Item(sResourceName)
    Dim oStrm As Stream = Nothing

    Try
      ' Manifest names carry the assembly name and a dot as prefix: in an assembly named App,
      ' solutions.xml is read from App.solutions.xml.
      oStrm = Assembly.GetExecutingAssembly.GetManifestResourceStream(Assembly.GetExecutingAssembly.GetName.Name & "." & sResourceName)
    Catch ex As Exception
      If Not oStrm Is Nothing Then
        Try
          oStrm.Close()
        Catch ex1 As Exception

        End Try
        Try
          oStrm.Dispose()
        Catch ex1 As Exception

        End Try
        oStrm = Nothing
      End If
    End Try

    Dim oRet As Byte() = Nothing

    If oStrm Is Nothing Then
      moEmbeddedResources.Add(sResourceName, oRet)
      Return oRet
    End If


    ' The array is sized to the stream length, so a zero-length resource gives an empty array.
    ReDim oRet(oStrm.Length - 1)
    Try
      oStrm.Read(oRet, 0, oStrm.Length)
    Catch ex As Exception
      oRet = Nothing
    End Try


    If Not oStrm Is Nothing Then
      Try
        oStrm.Close()
      Catch ex As Exception

      End Try
      Try
        oStrm.Dispose()
      Catch ex As Exception

      End Try
      oStrm = Nothing
    End If
    moEmbeddedResources.Add(sResourceName, oRet)
    Return oRet
  End Function

  ''' <summary>
  ''' Quotes a value as an XPath string literal. XPath 1.0 has no escape character, so a value
  ''' holding both kinds of quote is joined with concat().
  ''' </summary>
  Public Shared Function XPathLiteral(sValue As String) As String
    ' For a"b'c the result is concat("a", '"', "b'c"), and a Nothing value gives an empty
    ' double-quoted literal.
    If InStr(sValue, """") = 0 Then Return """" & sValue & """"
    If InStr(sValue, "'") = 0 Then Return "'" & sValue & "'"
    Return "concat(""" & sValue.Replace("""", """, '""', """) & """)"
  End Function

End Class
