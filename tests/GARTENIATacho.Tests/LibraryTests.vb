''' <summary>
''' Checks the shared library helpers and the card container parser with xUnit facts and theories.
''' Nation codes, file name cleaning, tacho code page encoding, time zone lookup, log writing and
''' registry defaults are each tested directly through their public calls. The container tests
''' assemble byte streams of records in the download layout and check that Card picks the right
''' identification class and holder or company name for each card type. One test changes the thread
''' culture and restores it in a Finally block, so it leaves no state behind for other tests.
''' </summary>
Public Class FunctionsTests

  <Fact>
  Public Sub Nation_ToAlphaAndBack()
    Assert.Equal("D", NationToAlpha(13))
    ' Lookup trims and ignores case, so " d " gives the same 13 that "D" came from.
    Assert.Equal(13, NationToNumeric(" d "))
    ' Unknown values give the empty string one way and 0 the other way, not an exception.
    Assert.Equal("", NationToAlpha(100))
    Assert.Equal(0, NationToNumeric("XYZ"))
  End Sub

  <Fact>
  Public Sub CleanFileName_ReplacesForbiddenCharacters()
    ' Each of the nine characters \ / : * ? " < > | becomes an underscore, while the space is
    ' kept.
    Assert.Equal("a_b_c_d_e_f_g_h_i_j k", CleanFileName("a\b/c:d*e?f""g<h>i|j k"))
    ' The Ex variant also replaces spaces.
    Assert.Equal("A_B_C", CleanFileNameEx("A B:C"))
  End Sub

  <Theory>
  <InlineData(1, "Müller")>
  <InlineData(2, "Dvořák")>
  <InlineData(16, "Ștefan Łukasz €")>
  Public Sub GetStringGetBytes_RoundTrip(CodePage As Integer, Text As String)
    Dim tmpBytes = GetBytes(CodePage, Text)
    ' Equal lengths show one byte per character for code pages 1, 2 and 16.
    Assert.Equal(Text.Length, tmpBytes.Length)
    Assert.Equal(Text, GetString(CodePage, tmpBytes))
  End Sub

  <Fact>
  Public Sub GetTachoCodePage_ChoosesLatin1ThenCentralEuropean()
    ' Code page 1 is chosen when every character fits it; Ł needs code page 2.
    Assert.Equal(CByte(1), GetTachoCodePage("Müller"))
    Assert.Equal(CByte(2), GetTachoCodePage("Łódź"))
  End Sub

  <Fact>
  Public Sub CodePage16_SharedLatin1BytesIgnoreTheSystemCodePage()
    Dim tmpCulture = Threading.Thread.CurrentThread.CurrentCulture
    ' A culture whose default code page differs from Latin-1 shows that code page 16 decoding does
    ' not depend on the current culture.
    Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ru-RU")
    Try
      ' &HFC decodes to ü here, as it does in Latin-1.
      Assert.Equal("Müller", GetString(16, New Byte() {&H4D, &HFC, &H6C, &H6C, &H65, &H72}))
      Assert.Equal(New Byte() {&H4D, &HFC, &H6C, &H6C, &H65, &H72}, GetBytes(16, "Müller"))
    Finally
      Threading.Thread.CurrentThread.CurrentCulture = tmpCulture
    End Try
  End Sub

End Class

Public Class TimeZoneInfoExTests

  <Fact>
  Public Sub ID_OfListedAndUnlistedNames()
    Assert.Equal(1, TimeZoneInfoEx.GetTimeZoneInfoExID("W. Europe Standard Time"))
    ' A name outside the list gives -1, even a valid IANA name.
    Assert.Equal(-1, TimeZoneInfoEx.GetTimeZoneInfoExID("Europe/Berlin"))
  End Sub

  <Fact>
  Public Sub GetTimeZoneInfoEx_ZeroIsUtcAndOutOfRangeIsWrapped()
    Assert.Equal("UTC", TimeZoneInfoEx.GetTimeZoneInfoEx(0).Id)
    ' Index 99 is out of range; the IndexOutOfRangeException comes back wrapped in a plain
    ' Exception with a fixed message.
    Dim tmpEx = Assert.Throws(Of Exception)(Function() TimeZoneInfoEx.GetTimeZoneInfoEx(99))
    Assert.Equal("Error GetTimeZoneInfoEx", tmpEx.Message)
    Assert.IsType(Of IndexOutOfRangeException)(tmpEx.InnerException)
  End Sub


End Class

Public Class LoggingTests

  <Fact>
  Public Sub WriteLog_AppendsLineAndSkipsEmptyFileName()
    Dim tmpFile = IO.Path.GetTempFileName
    WriteLog(tmpFile, Logging.Severity.Warning, 42, "first")
    WriteLog(tmpFile, Logging.Severity.Error, 1, "second")
    ' An empty file name writes nothing, so the file gets exactly two lines.
    WriteLog("", Logging.Severity.Error, 1, "none")
    Dim tmpLines = IO.File.ReadAllLines(tmpFile)
    Assert.Equal(2, tmpLines.Length)
    ' 42 appears as hex 2A behind a leading 2 for Warning, and the UTC timestamp uses dashes in
    ' the time part.
    Assert.Matches("^W 2000002A \d{4}-\d\d-\d\dT\d\d-\d\d-\d\dZ first$", tmpLines(0))
    ' Error 1 appears as 30000001, so Error gives the leading 3.
    Assert.StartsWith("E 30000001 ", tmpLines(1))
  End Sub

End Class

Public Class RegistryTests

  <Fact>
  Public Sub GetValue_DefaultForMissingKey()
    ' A missing key gives the supplied default instead of Nothing.
    Assert.Equal("default", Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GARTENIA\NoSuchKey", "NoValue", "default"))
  End Sub

End Class

Public Class ContainerTests

  Private Shared Function Record(ID As Integer, Appendix As Byte, Data() As Byte) As Byte()
    ' Builds one record header in big-endian order: an ID of &H520 gives bytes 5 and &H20, and a
    ' length of 143 gives bytes 0 and 143.
    Return New Byte() {CByte(ID \ 256), CByte(ID Mod 256), Appendix, CByte(Data.Length \ 256), CByte(Data.Length Mod 256)}.Concat(Data).ToArray
  End Function

  ''' <summary>
  ''' 65 bytes of card identification, then each name as code page and 35 bytes of text.
  ''' </summary>
  Private Shared Function Identification(Length As Integer, ParamArray Names() As String) As Byte()
    ' Zero-filled buffer of the given length. Name i starts at 65 + 36 * i with code page 2, and
    ' its padded 35 bytes follow at 66 + 36 * i.
    Dim tmpData(Length - 1) As Byte
    For i = 0 To Names.Length - 1
      tmpData(65 + 36 * i) = 2
      GetBytes(2, Names(i).PadRight(35)).CopyTo(tmpData, 66 + 36 * i)
    Next
    Return tmpData
  End Function

  Private Shared Function CardContainer(CardType As Byte, Appendix As Byte, IdentificationData() As Byte) As Container
    ' The two leading bytes pass Container's check, so Card parses from offset 2. The file 0002
    ' record is ignored, and the appendix + 1 record is a signature that Card skips.
    Return New Container(New Byte() {&H76, 6}.Concat(Record(&H2, 0, New Byte(24) {})).Concat(Record(&H501, Appendix, {CardType, 0, 0, 0, 0})) _
      .Concat(Record(&H520, Appendix, IdentificationData)).Concat(Record(&H520, Appendix + 1, New Byte(127) {})).ToArray)
  End Function

  <Fact>
  Public Sub DriverCard_HolderName()
    Dim tmpCard = CardContainer(1, 0, Identification(143, "Nowak", "Łucja")).Card
    Assert.Equal(Equipment.DriverCard, CType(tmpCard.CardType.ToInt32, Equipment))
    Dim tmpName = tmpCard.DriverCardIdentification.DriverCardHolderIdentification.CardHolderName
    Assert.Equal("Nowak", tmpName.HolderSurname.ToString.Trim)
    Assert.Equal("Łucja", tmpName.HolderFirstNames.ToString.Trim)
  End Sub

  <Fact>
  Public Sub WorkshopCardGen2_HolderName()
    ' Appendix 2 takes the generation 2 path. The workshop name and address fill 65 and 101, so
    ' the holder's names land at 137 and 173.
    Dim tmpName = CardContainer(2, 2, Identification(211, "Werkstatt", "Hauptstr 1", "Schmidt", "Anna")).Card _
      .WorkshopCardIdentification.WorkshopCardHolderIdentification.CardHolderName
    Assert.Equal("Schmidt", tmpName.HolderSurname.ToString.Trim)
    Assert.Equal("Anna", tmpName.HolderFirstNames.ToString.Trim)
  End Sub

  <Fact>
  Public Sub CompanyCard_CompanyName()
    ' 139 bytes cover the company name at 65 to 100.
    Dim tmpCard = CardContainer(4, 0, Identification(139, "Spedition")).Card
    Assert.Equal("Spedition", tmpCard.CompanyCardIdentification.CompanyCardHolderIdentification.CompanyName.ToString.Trim)
    ' Only the property that matches the card type is set.
    Assert.Null(tmpCard.DriverCardIdentification)
  End Sub

  <Fact>
  Public Sub ControlCard_ControlBodyName()
    Dim tmpCard = CardContainer(3, 0, Identification(211, "Kontrollbehörde")).Card
    Assert.Equal("Kontrollbehörde", tmpCard.ControlCardIdentification.ControlCardHolderIdentification.ControlBodyName.ToString.Trim)
  End Sub

  <Fact>
  Public Sub OtherFile_HasNoCard()
    ' A first byte other than the expected ID leaves Card as Nothing without reading the records.
    Assert.Null(New Container(New Byte() {&H55, 6, 0, 0, 0, 0, 0}).Card)
  End Sub

End Class
