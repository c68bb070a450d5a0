''' <summary>
''' Card type of file 0501 (Application_Identification), first byte.
''' </summary>
Public Enum Equipment
  DriverCard = 1
  WorkshopCard = 2
  ControlCard = 3
  CompanyCard = 4
End Enum

''' <summary>
''' Wraps the raw first byte of file 0501; ToInt32 widens it unchanged, so values outside 1 to 4
''' survive and later match no Equipment case.
''' </summary>
Public Class EquipmentType

  Private mValue As Byte

  Public Sub New(ByVal Value As Byte)
    mValue = Value
  End Sub

  Public Function ToInt32() As Integer
    Return mValue
  End Function

End Class

''' <summary>
''' Card download data: records of file ID (2 bytes, big-endian), appendix (1 byte), length (2 bytes,
''' big-endian) and data. Appendix 0 and 2 are data of generation 1 and 2, 1 and 3 their signatures.
''' </summary>
Public Class Card

  Public ReadOnly Property CardType As EquipmentType
  Public ReadOnly Property DriverCardIdentification As DriverCardIdentification
  Public ReadOnly Property WorkshopCardIdentification As WorkshopCardIdentification
  Public ReadOnly Property ControlCardIdentification As ControlCardIdentification
  Public ReadOnly Property CompanyCardIdentification As CompanyCardIdentification

  ''' <summary>
  ''' Walks the records from Offset to the end of Buffer and keeps only the first data payload of
  ''' 0501 and 0520. Then it builds the one identification property that matches the card type, and
  ''' the other three stay Nothing.
  ''' </summary>
  Public Sub New(ByVal Buffer() As Byte, ByVal Offset As Integer)
    Dim tmpIdentification() As Byte = Nothing

    ' A record header is 5 bytes, so the loop stops once fewer than 5 bytes remain.
    Do While Offset + 5 <= Buffer.Length
      ' Big-endian: bytes 05 01 give 5 * 256 + 1 = 1281 = &H501.
      Dim tmpFileID As Integer = Buffer(Offset) * 256 + Buffer(Offset + 1)
      Dim tmpAppendix As Byte = Buffer(Offset + 2)
      Dim tmpLength As Integer = Buffer(Offset + 3) * 256 + Buffer(Offset + 4)
      Offset += 5
      ' A record whose length runs past the buffer ends parsing; records before it still count.
      If Offset + tmpLength > Buffer.Length Then Exit Do
      ' Signature records (appendix 1 and 3) and empty records are skipped; only their length is
      ' used to step over them.
      If (tmpAppendix = 0 OrElse tmpAppendix = 2) AndAlso tmpLength > 0 Then
        Select Case tmpFileID
          ' Only the first 0501 data record counts, so when a generation 1 record precedes a
          ' generation 2 one, the generation 1 card type wins. The same holds for 0520 below.
          Case &H501 : If CardType Is Nothing Then CardType = New EquipmentType(Buffer(Offset))
          Case &H520 : If tmpIdentification Is Nothing Then tmpIdentification = Buffer.Skip(Offset).Take(tmpLength).ToArray
        End Select
      End If
      Offset += tmpLength
    Loop
    ' If either file is missing, all four identification properties stay Nothing.
    If CardType Is Nothing OrElse tmpIdentification Is Nothing Then Return

    ' 65 bytes of card identification, then the holder identification of that card type.
    Select Case CardType.ToInt32
      ' Card type values other than 1 to 4 match no case, so no identification is built.
      Case Equipment.DriverCard : DriverCardIdentification = New DriverCardIdentification(tmpIdentification)
      Case Equipment.WorkshopCard : WorkshopCardIdentification = New WorkshopCardIdentification(tmpIdentification)
      Case Equipment.ControlCard : ControlCardIdentification = New ControlCardIdentification(tmpIdentification)
      Case Equipment.CompanyCard : CompanyCardIdentification = New CompanyCardIdentification(tmpIdentification)
    End Select
  End Sub

End Class

''' <summary>
''' A code page byte and 35 bytes of text.
''' </summary>
Public Class Name

  Private mCodePage As Byte
  Private mText() As Byte

  ''' <summary>
  ''' Occupies 36 bytes: code page at Offset, text at Offset + 1 to Offset + 35. Take returns fewer
  ''' bytes if the buffer ends early.
  ''' </summary>
  Public Sub New(ByVal Buffer() As Byte, ByVal Offset As Integer)
    mCodePage = Buffer(Offset)
    mText = Buffer.Skip(Offset + 1).Take(35).ToArray
  End Sub

  Public Overrides Function ToString() As String
    ' Decoding depends on the code page byte, so the same bytes can give different text.
    Return GetString(mCodePage, mText)
  End Function

End Class

Public Class HolderName

  Public ReadOnly Property HolderSurname As Name
  Public ReadOnly Property HolderFirstNames As Name

  Public Sub New(ByVal Buffer() As Byte, ByVal Offset As Integer)
    HolderSurname = New Name(Buffer, Offset)
    ' 36 = one Name (1 code page byte + 35 text bytes), so the first names follow the surname
    ' directly.
    HolderFirstNames = New Name(Buffer, Offset + 36)
  End Sub

End Class

Public Class DriverCardHolderIdentification
  Public ReadOnly Property CardHolderName As HolderName

  Public Sub New(ByVal Buffer() As Byte)
    ' The surname covers bytes 65 to 100 and the first names 101 to 136, so a full name needs at
    ' least 137 bytes.
    CardHolderName = New HolderName(Buffer, 65)
  End Sub
End Class

Public Class DriverCardIdentification
  Public ReadOnly Property DriverCardHolderIdentification As DriverCardHolderIdentification

  Public Sub New(ByVal Buffer() As Byte)
    DriverCardHolderIdentification = New DriverCardHolderIdentification(Buffer)
  End Sub
End Class

''' <summary>
''' Workshop name at 65 and address at 101 come before the holder's name.
''' </summary>
Public Class WorkshopCardHolderIdentification
  Public ReadOnly Property CardHolderName As HolderName

  Public Sub New(ByVal Buffer() As Byte)
    ' 137 = 65 + 36 (workshop name) + 36 (address). The surname runs to 172 and the first names to
    ' 208, so a full name needs 209 bytes.
    CardHolderName = New HolderName(Buffer, 137)
  End Sub
End Class

Public Class WorkshopCardIdentification
  Public ReadOnly Property WorkshopCardHolderIdentification As WorkshopCardHolderIdentification

  Public Sub New(ByVal Buffer() As Byte)
    WorkshopCardHolderIdentification = New WorkshopCardHolderIdentification(Buffer)
  End Sub
End Class

Public Class ControlCardHolderIdentification
  Public ReadOnly Property ControlBodyName As Name

  Public Sub New(ByVal Buffer() As Byte)
    ' Only the one Name at 65 to 100 is read, so 101 bytes suffice.
    ControlBodyName = New Name(Buffer, 65)
  End Sub
End Class

Public Class ControlCardIdentification
  Public ReadOnly Property ControlCardHolderIdentification As ControlCardHolderIdentification

  Public Sub New(ByVal Buffer() As Byte)
    ControlCardHolderIdentification = New ControlCardHolderIdentification(Buffer)
  End Sub
End Class

Public Class CompanyCardHolderIdentification
  Public ReadOnly Property CompanyName As Name

  Public Sub New(ByVal Buffer() As Byte)
    CompanyName = New Name(Buffer, 65)
  End Sub
End Class

Public Class CompanyCardIdentification
  Public ReadOnly Property CompanyCardHolderIdentification As CompanyCardHolderIdentification

  Public Sub New(ByVal Buffer() As Byte)
    CompanyCardHolderIdentification = New CompanyCardHolderIdentification(Buffer)
  End Sub
End Class
