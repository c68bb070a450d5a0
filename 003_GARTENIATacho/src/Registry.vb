''' <summary>
''' Reads one registry value through My.Computer.Registry and returns DefaultValue when the lookup
''' yields Nothing, as it does for a missing key.
''' </summary>
Public Class Registry

  Public Shared Function GetValue(ByVal KeyName As String, ByVal ValueName As String, ByVal DefaultValue As Object) As Object
    Dim tmpValue As Object

    tmpValue = My.Computer.Registry.GetValue(KeyName, ValueName, DefaultValue)
    If tmpValue Is Nothing Then
      GetValue = DefaultValue
    Else
      GetValue = tmpValue
    End If
  End Function

End Class
