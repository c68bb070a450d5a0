''' <summary>
''' Shared helpers that turn text into file-name-safe strings, map nation numbers to letter codes
''' and back, and convert strings to and from bytes under a small set of numbered tacho code pages.
''' GetTachoCodePage finds a code page by encoding a string with GetBytes and decoding it with
''' GetString, so those two must stay exact inverses for every page it tries. Page 16 is handled by
''' the private GetString16 and GetBytes16 pair, whose tables mirror each other. The other pages are
''' passed to System.Text.Encoding.
''' </summary>
Public Module Functions
    ''' <summary>
    ''' Replaces nine characters that Windows rejects in file names, both slash kinds included, with
    ''' underscores, so the result stays one path component; "a/b:c?" becomes "a_b_c_". Other
    ''' characters, such as control characters, pass through unchanged.
    ''' </summary>
    Function CleanFileName(FileName As String) As String
        CleanFileName = FileName.Replace("\", "_").Replace("/", "_").Replace(":", "_").Replace("*", "_").Replace("?", "_").Replace("""", "_").Replace("<", "_").Replace(">", "_").Replace("|", "_")
    End Function
    ''' <summary>
    ''' Works like CleanFileName but also turns spaces into underscores, so "Tacho 1:2" becomes
    ''' "Tacho_1_2".
    ''' </summary>
    Function CleanFileNameEx(FileName As String) As String
        CleanFileNameEx = CleanFileName(FileName).Replace(" ", "_")
    End Function

    ''' <summary>
    ''' Maps a nation number to its letter code. Both 0 and any number not listed give an empty
    ''' string, so the two cannot be told apart afterwards. NationToNumeric holds the reverse table,
    ''' and the two must change together.
    ''' </summary>
    Function NationToAlpha(Numeric As Integer) As String
        Select Case Numeric
            Case 0 : NationToAlpha = ""
            Case 1 : NationToAlpha = "A"
            Case 2 : NationToAlpha = "AL"
            Case 3 : NationToAlpha = "AND"
            Case 4 : NationToAlpha = "ARM"
            Case 5 : NationToAlpha = "AZ"
            Case 6 : NationToAlpha = "B"
            Case 7 : NationToAlpha = "BG"
            Case 8 : NationToAlpha = "BIH"
            Case 9 : NationToAlpha = "BY"
            Case 10 : NationToAlpha = "CH"
            Case 11 : NationToAlpha = "CY"
            Case 12 : NationToAlpha = "CZ"
            Case 13 : NationToAlpha = "D"
            Case 14 : NationToAlpha = "DK"
            Case 15 : NationToAlpha = "E"
            Case 16 : NationToAlpha = "EST"
            Case 17 : NationToAlpha = "F"
            Case 18 : NationToAlpha = "FIN"
            Case 19 : NationToAlpha = "FL"
            Case 20 : NationToAlpha = "FR"
            Case 21 : NationToAlpha = "UK"
            Case 22 : NationToAlpha = "GE"
            Case 23 : NationToAlpha = "GR"
            Case 24 : NationToAlpha = "H"
            Case 25 : NationToAlpha = "HR"
            Case 26 : NationToAlpha = "I"
            Case 27 : NationToAlpha = "IRL"
            Case 28 : NationToAlpha = "IS"
            Case 29 : NationToAlpha = "KZ"
            Case 30 : NationToAlpha = "L"
            Case 31 : NationToAlpha = "LT"
            Case 32 : NationToAlpha = "LV"
            Case 33 : NationToAlpha = "M"
            Case 34 : NationToAlpha = "MC"
            Case 35 : NationToAlpha = "MD"
            Case 36 : NationToAlpha = "MK"
            Case 37 : NationToAlpha = "N"
            Case 38 : NationToAlpha = "NL"
            Case 39 : NationToAlpha = "P"
            Case 40 : NationToAlpha = "PL"
            Case 41 : NationToAlpha = "RO"
            Case 42 : NationToAlpha = "RSM"
            Case 43 : NationToAlpha = "RUS"
            Case 44 : NationToAlpha = "S"
            Case 45 : NationToAlpha = "SK"
            Case 46 : NationToAlpha = "SLO"
            Case 47 : NationToAlpha = "TM"
            Case 48 : NationToAlpha = "TR"
            Case 49 : NationToAlpha = "UA"
            Case 50 : NationToAlpha = "V"
            Case 51 : NationToAlpha = "YU"
            ' Numbers 52 to 252 have no entry and fall through to Case Else.
            Case 253 : NationToAlpha = "EC"
            Case 254 : NationToAlpha = "EUR"
            Case 255 : NationToAlpha = "WLD"
            Case Else : NationToAlpha = ""
        End Select
    End Function
    ''' <summary>
    ''' Reverses NationToAlpha after trimming and upper-casing the input, so " d " yields 13.
    ''' Unknown codes return 0, the same as an empty string. Alpha must not be Nothing, because Trim
    ''' is called on it.
    ''' </summary>
    Function NationToNumeric(Alpha As String) As Integer
        Select Case Alpha.Trim.ToUpper
            Case "" : NationToNumeric = 0
            Case "A" : NationToNumeric = 1
            Case "AL" : NationToNumeric = 2
            Case "AND" : NationToNumeric = 3
            Case "ARM" : NationToNumeric = 4
            Case "AZ" : NationToNumeric = 5
            Case "B" : NationToNumeric = 6
            Case "BG" : NationToNumeric = 7
            Case "BIH" : NationToNumeric = 8
            Case "BY" : NationToNumeric = 9
            Case "CH" : NationToNumeric = 10
            Case "CY" : NationToNumeric = 11
            Case "CZ" : NationToNumeric = 12
            Case "D" : NationToNumeric = 13
            Case "DK" : NationToNumeric = 14
            Case "E" : NationToNumeric = 15
            Case "EST" : NationToNumeric = 16
            Case "F" : NationToNumeric = 17
            Case "FIN" : NationToNumeric = 18
            Case "FL" : NationToNumeric = 19
            Case "FR" : NationToNumeric = 20
            Case "UK" : NationToNumeric = 21
            Case "GE" : NationToNumeric = 22
            Case "GR" : NationToNumeric = 23
            Case "H" : NationToNumeric = 24
            Case "HR" : NationToNumeric = 25
            Case "I" : NationToNumeric = 26
            Case "IRL" : NationToNumeric = 27
            Case "IS" : NationToNumeric = 28
            Case "KZ" : NationToNumeric = 29
            Case "L" : NationToNumeric = 30
            Case "LT" : NationToNumeric = 31
            Case "LV" : NationToNumeric = 32
            Case "M" : NationToNumeric = 33
            Case "MC" : NationToNumeric = 34
            Case "MD" : NationToNumeric = 35
            Case "MK" : NationToNumeric = 36
            Case "N" : NationToNumeric = 37
            Case "NL" : NationToNumeric = 38
            Case "P" : NationToNumeric = 39
            Case "PL" : NationToNumeric = 40
            Case "RO" : NationToNumeric = 41
            Case "RSM" : NationToNumeric = 42
            Case "RUS" : NationToNumeric = 43
            Case "S" : NationToNumeric = 44
            Case "SK" : NationToNumeric = 45
            Case "SLO" : NationToNumeric = 46
            Case "TM" : NationToNumeric = 47
            Case "TR" : NationToNumeric = 48
            Case "UA" : NationToNumeric = 49
            Case "V" : NationToNumeric = 50
            Case "YU" : NationToNumeric = 51
            Case "EC" : NationToNumeric = 253
            Case "EUR" : NationToNumeric = 254
            Case "WLD" : NationToNumeric = 255
            Case Else : NationToNumeric = 0
        End Select
    End Function

    ''' <summary>
    ''' Tries the listed page numbers in ascending order and returns the first whose
    ''' encode-then-decode round trip reproduces Buffer unchanged, or 0 if none does. Plain ASCII
    ''' such as "ABC" survives page 1, so it returns 1. An empty string also returns 1, because an
    ''' empty byte array decodes back to "". The order decides ties, so reordering the Case list
    ''' changes results.
    ''' </summary>
    Function GetTachoCodePage(Buffer As String) As Byte
        ' The loop counts from 1 to 255, but the Select lets only eleven values reach the
        ' round-trip test.
        For i As Integer = 1 To 255
            Select Case i
                Case 1, 2, 3, 5, 7, 9, 13, 15, 16, 80, 85
                Case Else : Continue For
            End Select
            ' Return i narrows the Integer to the Byte return type; every value that reaches this
            ' line is below 256.
            If GetString(i, GetBytes(i, Buffer)) = Buffer Then Return i
        Next
        ' 0 is not a listed page, but GetString and GetBytes send it through Case Else to code
        ' page 28591.
        Return 0
    End Function
    ''' <summary>
    ''' Maps certain code page numbers to another page number; any number not listed comes back
    ''' unchanged.
    ''' </summary>
    Private Function GetAlternativeCodePage(iFullCodePageNumber As Integer) As Integer
        Select Case iFullCodePageNumber
            Case 28591 : Return 1252
            Case 28592 : Return 1250
            Case 28594 : Return 1257
            Case 28595 : Return 1251
            Case 28596 : Return 1256
            Case 28597 : Return 1253
            Case 28598 : Return 1255
            Case 28599 : Return 1254
            Case Else : Return iFullCodePageNumber
        End Select
    End Function
    ''' <summary>
    ''' Decodes bytes under a tacho code page number. Pages 1 to 15 in the list are offset into .NET
    ''' code page numbers, so page 2 becomes 28592. Pages 80 and 85 use fixed .NET code pages, and
    ''' 16 uses the local table. Anything else, including 0, decodes as 28591.
    ''' </summary>
    Function GetString(TachoCodePage As Integer, Buffer() As Byte) As String
        Select Case TachoCodePage
            Case 1, 2, 3, 5, 7, 9, 13, 15 : Return System.Text.Encoding.GetEncoding(28590 + TachoCodePage).GetString(Buffer, 0, Buffer.Length)
            Case 16 : Return GetString16(Buffer)
            Case 80 : Return System.Text.Encoding.GetEncoding(20866).GetString(Buffer, 0, Buffer.Length)
            Case 85 : Return System.Text.Encoding.GetEncoding(21866).GetString(Buffer, 0, Buffer.Length)
            Case Else : Return System.Text.Encoding.GetEncoding(28591).GetString(Buffer, 0, Buffer.Length)
        End Select
    End Function
    ''' <summary>
    ''' Encodes with the same page dispatch as GetString. Each branch must pick the same encoding as
    ''' its GetString branch, or GetTachoCodePage's round-trip test fails for that page.
    ''' </summary>
    Function GetBytes(TachoCodePage As Integer, Buffer As String) As Byte()
        Select Case TachoCodePage
            Case 1, 2, 3, 5, 7, 9, 13, 15 : Return System.Text.Encoding.GetEncoding(28590 + TachoCodePage).GetBytes(Buffer)
            Case 16 : Return GetBytes16(Buffer)
            Case 80 : Return System.Text.Encoding.GetEncoding(20866).GetBytes(Buffer)
            Case 85 : Return System.Text.Encoding.GetEncoding(21866).GetBytes(Buffer)
            Case Else : Return System.Text.Encoding.GetEncoding(28591).GetBytes(Buffer)
        End Select
    End Function
    ''' <summary>
    ''' Decodes page 16 one byte per character. Bytes in the first Case list map to the character
    ''' with the same code, the listed single bytes map to specific characters, and every other
    ''' byte, including those below &amp;H20 and &amp;H7F to &amp;H9F, becomes "?".
    ''' </summary>
    Private Function GetString16(Buffer() As Byte) As String
        Dim sbBuffer As New System.Text.StringBuilder

        For i As Integer = 0 To Buffer.Length - 1
            Dim cElement As Char
            Select Case Buffer(i)
                ' Any byte added here or below needs the matching character in GetBytes16,
                ' otherwise text decoded from it no longer round-trips.
                Case &H20 To &H7E, &HA0, &HA7, &HA9, &HAB, &HAD, &HB0, &HB1, &HB6, &HB7, &HBB, &HC0 To &HC2, &HC4, &HC6 To &HCF, &HD2 To &HD4, &HD6, &HD9 To &HDC, &HDF To &HE2, &HE4, &HE6 To &HEF, &HF2 To &HF4, &HF6, &HF9 To &HFC, &HFF : cElement = ChrW(Buffer(i))
                Case &HA1 : cElement = "Ą"c
                Case &HA2 : cElement = "ą"c
                Case &HA3 : cElement = "Ł"c
                Case &HA4 : cElement = "€"c
                Case &HA5 : cElement = ChrW(&H201E)
                Case &HA6 : cElement = "Š"c
                Case &HA8 : cElement = "š"c
                Case &HAA : cElement = "Ș"c
                Case &HAC : cElement = "Ź"c
                Case &HAE : cElement = "ź"c
                Case &HAF : cElement = "Ż"c
                Case &HB2 : cElement = "Č"c
                Case &HB3 : cElement = "ł"c
                Case &HB4 : cElement = "Ž"c
                Case &HB5 : cElement = ChrW(&H201D)
                Case &HB8 : cElement = "ž"c
                Case &HB9 : cElement = "č"c
                Case &HBA : cElement = "ș"c
                Case &HBC : cElement = "Œ"c
                Case &HBD : cElement = "œ"c
                Case &HBE : cElement = "Ÿ"c
                Case &HBF : cElement = "ż"c
                Case &HC3 : cElement = "Ă"c
                Case &HC5 : cElement = "Ć"c
                Case &HD0 : cElement = "Đ"c
                Case &HD1 : cElement = "Ń"c
                Case &HD5 : cElement = "Ő"c
                Case &HD7 : cElement = "Ś"c
                Case &HD8 : cElement = "Ű"c
                Case &HDD : cElement = "Ę"c
                Case &HDE : cElement = "Ț"c
                Case &HE3 : cElement = "ă"c
                Case &HE5 : cElement = "ć"c
                Case &HF0 : cElement = "đ"c
                Case &HF1 : cElement = "ń"c
                Case &HF5 : cElement = "ő"c
                Case &HF7 : cElement = "ś"c
                Case &HF8 : cElement = "ű"c
                Case &HFD : cElement = "ę"c
                Case &HFE : cElement = "ț"c
                ' Unmapped bytes are lost, so decoding and then re-encoding gives &H3F in their
                ' place.
                Case Else : cElement = "?"c
            End Select
            sbBuffer.Append(cElement)
        Next
        Return sbBuffer.ToString
    End Function
    ''' <summary>
    ''' Encodes page 16 one byte per character as the inverse of GetString16's table; characters
    ''' without an entry become &amp;H3F, the "?" byte. An empty string returns Nothing rather than
    ''' an empty array, so callers must check for Nothing.
    ''' </summary>
    Private Function GetBytes16(Buffer As String) As Byte()
        Dim oBuffer() As Byte = Nothing
        ' The Integer length is used as a Boolean, so any nonzero length is True.
        If Buffer.Length Then
            ReDim oBuffer(Buffer.Length - 1)
            For i = 0 To Buffer.Length - 1
                Dim cElement As Byte
                ' AscW gives a UTF-16 code unit, so a character outside the Basic Multilingual
                ' Plane arrives as two surrogates, and each becomes &H3F.
                Select Case AscW(Buffer.Substring(i, 1))
                    ' Every value in this list is at most &HFF, so the Integer from AscW fits in
                    ' the Byte.
                    Case &H20 To &H7E, &HA0, &HA7, &HA9, &HAB, &HAD, &HB0, &HB1, &HB6, &HB7, &HBB, &HC0 To &HC2, &HC4, &HC6 To &HCF, &HD2 To &HD4, &HD6, &HD9 To &HDC, &HDF To &HE2, &HE4, &HE6 To &HEF, &HF2 To &HF4, &HF6, &HF9 To &HFC, &HFF : cElement = AscW(Buffer.Substring(i, 1))
                    Case &H104 : cElement = &HA1
                    Case &H105 : cElement = &HA2
                    Case &H141 : cElement = &HA3
                    Case &H20AC : cElement = &HA4
                    Case &H201E : cElement = &HA5
                    Case &H160 : cElement = &HA6
                    Case &H161 : cElement = &HA8
                    Case &H218 : cElement = &HAA
                    Case &H179 : cElement = &HAC
                    Case &H17A : cElement = &HAE
                    Case &H17B : cElement = &HAF
                    Case &H10C : cElement = &HB2
                    Case &H142 : cElement = &HB3
                    Case &H17D : cElement = &HB4
                    Case &H201D : cElement = &HB5
                    Case &H17E : cElement = &HB8
                    Case &H10D : cElement = &HB9
                    Case &H219 : cElement = &HBA
                    Case &H152 : cElement = &HBC
                    Case &H153 : cElement = &HBD
                    Case &H178 : cElement = &HBE
                    Case &H17C : cElement = &HBF
                    Case &H102 : cElement = &HC3
                    Case &H106 : cElement = &HC5
                    Case &H110 : cElement = &HD0
                    Case &H143 : cElement = &HD1
                    Case &H150 : cElement = &HD5
                    Case &H15A : cElement = &HD7
                    Case &H170 : cElement = &HD8
                    Case &H118 : cElement = &HDD
                    Case &H21A : cElement = &HDE
                    Case &H103 : cElement = &HE3
                    Case &H107 : cElement = &HE5
                    Case &H111 : cElement = &HF0
                    Case &H144 : cElement = &HF1
                    Case &H151 : cElement = &HF5
                    Case &H15B : cElement = &HF7
                    Case &H171 : cElement = &HF8
                    Case &H119 : cElement = &HFD
                    Case &H21B : cElement = &HFE
                    Case Else : cElement = &H3F
                End Select
                oBuffer(i) = cElement
            Next
        End If
        Return oBuffer
    End Function
End Module
