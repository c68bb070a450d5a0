''' <summary>
''' Appends one-line, severity-tagged messages to a UTF-16 log file, with the severity packed into
''' the top hex digit of the printed event number.
''' </summary>
Public Module Logging
    Public Enum Severity As Integer
        ''' <summary>
        ''' These values are &amp;H10000000, &amp;H20000000 and &amp;H30000000, so each sets only
        ''' the top hex digit.
        ''' </summary>
        Information = 268435456
        Warning = 536870912
        [Error] = 805306368
    End Enum

    Public Sub WriteLog(FileName As String, Severity As Severity, Number As Integer, Message As String)
        ' A Nothing or empty FileName turns logging off silently.
        If FileName Is Nothing Then Return
        If FileName.Length = 0 Then Return

        Dim sbLine As New System.Text.StringBuilder
        Select Case Severity
            Case Severity.Information : sbLine.Append("I ")
            Case Severity.Warning : sbLine.Append("W ")
            Case Severity.Error : sbLine.Append("E ")
        End Select
        ' Or-ing puts the severity in the top digit, so Warning with Number 5 prints "20000005".
        sbLine.Append(CInt(Number Or Severity).ToString("X8"))
        sbLine.AppendFormat(" {0:yyyy-MM-dd}T{0:HH-mm-ss}Z ", Now.ToUniversalTime)
        sbLine.AppendLine(Message)
        Try
            ' The file is opened for appending, and any failure to open or write it is discarded.
            Dim oOutput = My.Computer.FileSystem.OpenTextFileWriter(FileName, True, System.Text.Encoding.Unicode)
            oOutput.Write(sbLine.ToString)
            oOutput.Close()
        Catch
        End Try
    End Sub
End Module
