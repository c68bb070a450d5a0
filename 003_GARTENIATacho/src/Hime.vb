' Performs RSA decryption on hex strings through the native HIME.dll, which works on numbered
' registers. Register 0 is a staging slot: text is put there and then converted into a numbered
' big-number register, and results come back the same way. The constructor hands Key to the
' library through register 0 and calls HI_REGISTER. DecryptRSA fills registers 1 to 3, decrypts
' into register 4 and reads the hex result back from register 0.
Imports System.Runtime.InteropServices

Public Class Hime

  ''' <summary>
  ''' Every argument is ByRef, so the library receives the address of each index variable. The code
  ''' reloads those variables before every call because a call may change them.
  ''' </summary>
  <DllImport("HIME.dll", EntryPoint:="HI_REGISTER", SetLastError:=True, CharSet:=CharSet.Ansi, _
    ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
  Private Shared Function HI_REGISTER(ByRef LREG1 As Integer) As Integer
  End Function

  <DllImport("HIME.dll", EntryPoint:="HI_PUTREG", SetLastError:=True, CharSet:=CharSet.Ansi, _
    ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
  Private Shared Function HI_PUTREG(<MarshalAs(UnmanagedType.AnsiBStr)> _
    ByRef H As String, ByRef LREG As Integer) As Integer

  End Function

  <DllImport("HIME.dll", EntryPoint:="HI_GETREG", SetLastError:=True, CharSet:=CharSet.Ansi, _
    ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
  Private Shared Function HI_GETREG(ByRef LREG As Integer) As String

  End Function

  <DllImport("HIME.dll", EntryPoint:="HI_HEX2HUGE", SetLastError:=True, CharSet:=CharSet.Ansi, _
    ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
  Private Shared Function HI_HEX2HUGE(ByRef LREGIN As Integer, ByRef LREGOUT As Integer) As Integer

  End Function

  <DllImport("HIME.dll", EntryPoint:="HI_HUGE2HEX", SetLastError:=True, CharSet:=CharSet.Ansi, _
    ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
  Private Shared Function HI_HUGE2HEX(ByRef LREGIN As Integer, ByRef LREGOUT As Integer) As Integer

  End Function

  <DllImport("HIME.dll", EntryPoint:="HI_DECRYPT_RSA", SetLastError:=True, CharSet:=CharSet.Ansi, _
    ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
  Private Shared Function HI_DECRYPT_RSA(ByRef LREG_CIPHER As Integer, ByRef LREG_HD As Integer, _
      ByRef LREG_HMODUL As Integer, ByRef LREG_PLAIN As Integer) As Integer

  End Function

  Public Sub New(ByVal Key As String)
    Dim tmpRes As Integer
    Dim tmpInt As Integer
    Dim tmpStr As String

    tmpStr = Key
    tmpInt = 0
    tmpRes = HI_PUTREG(tmpStr, tmpInt)
    tmpInt = 0
    tmpRes = HI_REGISTER(tmpInt)
  End Sub

  Public Function DecryptRSA(ByVal Modulus As String, ByVal Exponent As String, _
      ByVal Buffer As String) As String
    Dim tmpRes As Integer
    Dim tmpInt1 As Integer
    Dim tmpInt2 As Integer
    Dim tmpInt3 As Integer
    Dim tmpInt4 As Integer
    Dim tmpHD As String
    Dim tmpHMOD As String
    Dim tmpHCMD As String

    ' Übergabe Register mit Daten
    tmpHCMD = Buffer
    tmpInt1 = 0
    tmpRes = HI_PUTREG(tmpHCMD, tmpInt1)
    tmpInt1 = 0
    tmpInt2 = 1
    ' The hex text in register 0 is converted into register 1, which then holds the cipher for
    ' HI_DECRYPT_RSA.
    tmpRes = HI_HEX2HUGE(tmpInt1, tmpInt2)
    ' Übergabe Reg.1 mit Schlüsseldaten
    tmpInt2 = 0
    tmpHD = Exponent
    tmpRes = HI_PUTREG(tmpHD, tmpInt2)
    tmpInt2 = 0
    tmpInt1 = 2
    tmpRes = HI_HEX2HUGE(tmpInt2, tmpInt1)
    ' Übergabe Reg.2 mit Modul ç=p*q
    tmpInt1 = 0
    tmpHMOD = Modulus
    tmpRes = HI_PUTREG(tmpHMOD, tmpInt1)
    tmpInt1 = 0
    tmpInt2 = 3
    tmpRes = HI_HEX2HUGE(tmpInt1, tmpInt2)
    ' aufruf abfunktion
    tmpInt2 = 1
    tmpInt1 = 2
    tmpInt3 = 3
    tmpInt4 = 4
    ' The arguments are the cipher in register 1, the exponent in 2, the modulus in 3 and the
    ' output in 4, matching the registers loaded above.
    tmpRes = HI_DECRYPT_RSA(tmpInt2, tmpInt1, tmpInt3, tmpInt4)
    tmpInt4 = 4
    tmpInt3 = 0
    ' Register 4 is converted back to hex into register 0, which overwrites the modulus text left
    ' there, and HI_GETREG then reads it as the result.
    tmpRes = HI_HUGE2HEX(tmpInt4, tmpInt3)
    tmpInt3 = 0
    DecryptRSA = HI_GETREG(tmpInt3)
  End Function

End Class
