' Maps a fixed list of Windows time zone IDs to integer numbers and back, where each number is the
' ID's position in msTimeZoneIDs. It also narrows the system's time zone list to those IDs.
Option Strict On

Public Class TimeZoneInfoEx

  ''' <summary>
  ''' The positions are the numbers handed out; for example, UTC is 0 and GMT Standard Time is 9.
  ''' New IDs must therefore go at the end of the list.
  ''' </summary>
  Private Shared msTimeZoneIDs() As String = {"UTC", "W. Europe Standard Time", _
                "Central Europe Standard Time", "Romance Standard Time", "Central European Standard Time", _
                "GTB Standard Time", "FLE Standard Time", "E. Europe Standard Time", _
                "Russian Standard Time", "GMT Standard Time", "Greenwich Standard Time"}

  Public Shared Function GetTimeZoneInfoExID(ByVal TimeZoneInfoID As String) As Integer
    ' An unknown ID, or one with different casing, gives -1 here, whereas the TimeZoneInfo
    ' overload throws.
    Return Array.IndexOf(msTimeZoneIDs, TimeZoneInfoID)
  End Function

  Public Shared Function GetTimeZoneInfoEx(ByVal TimeZoneInfoExID As Integer) As TimeZoneInfo
    Try
      Return TimeZoneInfo.FindSystemTimeZoneById(msTimeZoneIDs(TimeZoneInfoExID))
    Catch Ex As Exception
      Throw New Exception("Error GetTimeZoneInfoEx", Ex)
    End Try
  End Function

  Public Shared Function GetTimeZoneInfoExID(ByVal TimeZoneInfo As TimeZoneInfo) As Integer
    Dim tmpID As Integer

    Try
      tmpID = Array.IndexOf(Of String)(msTimeZoneIDs, TimeZoneInfo.Id)
      If tmpID < 0 Then
        Throw New Exception("Not supported time zone")
      Else
        Return tmpID
      End If
    Catch Ex As Exception
      ' The "Not supported time zone" exception is also caught here and wrapped as the inner
      ' exception.
      Throw New Exception("Error GetTimeZoneInfoExID", Ex)
    End Try
  End Function

  Public Shared Function GetSystemTimeZones() As ObjectModel.ReadOnlyCollection(Of TimeZoneInfo)
    Dim tmpTimeZones As ObjectModel.ReadOnlyCollection(Of TimeZoneInfo)
    Dim tmpList As Generic.List(Of TimeZoneInfo)

    tmpTimeZones = TimeZoneInfo.GetSystemTimeZones
    tmpList = New Generic.List(Of TimeZoneInfo)()
    ' The result keeps the order of the system list, and any listed ID missing on this machine is
    ' left out.
    For Each tmpTimeZone In tmpTimeZones
      If Array.IndexOf(Of String)(msTimeZoneIDs, tmpTimeZone.Id) >= 0 Then
        tmpList.Add(tmpTimeZone)
      End If
    Next
    Return New ObjectModel.ReadOnlyCollection(Of TimeZoneInfo)(tmpList)
  End Function

End Class
