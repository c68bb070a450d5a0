Namespace Global.GARTENIA.Common

  ''' <summary>
  ''' A container file as the card reader writes it: DigitalTREP.ID, DigitalTREP.Card, then the card
  ''' download data. Card stays Nothing for any other file.
  ''' </summary>
  Public Class Container

    Public ReadOnly Property Card As Tacho.Card

    Public Sub New(ByVal Buffer() As Byte)
      If Buffer.Length > 2 AndAlso Buffer(0) = Tacho.DigitalTREP.ID AndAlso Buffer(1) = Tacho.DigitalTREP.Card Then
        Card = New Tacho.Card(Buffer, 2)
      End If
    End Sub

  End Class

End Namespace
