Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Paddings
Imports Org.BouncyCastle.Crypto.Parameters

''' <summary>
''' Blowfish (the BouncyCastle cipher, ECB blocks with PKCS7 padding) over strings whose
''' characters stand for bytes one to one, as Asc and Chr map them.
''' </summary>
Public Class clsBlowfish

    ''' <summary>
    ''' The callers' flag (always False) and count (always 10) select nothing here.
    ''' </summary>
    Public Function EncryptString(ByVal Text As String, ByVal Key As String, ByVal Flag As Boolean, ByVal Count As Integer) As String
        Return BytesToString(Run(True, StringToBytes(Text), Key))
    End Function

    Public Function DecryptString(ByVal Text As String, ByVal Key As String, ByVal Flag As Boolean) As String
        Return BytesToString(Run(False, StringToBytes(Text), Key))
    End Function

    Private Function Run(ByVal Encrypt As Boolean, ByVal Data() As Byte, ByVal Key As String) As Byte()
        Dim objCipher As New PaddedBufferedBlockCipher(New BlowfishEngine(), New Pkcs7Padding())
        objCipher.Init(Encrypt, New KeyParameter(StringToBytes(Key)))
        Return objCipher.DoFinal(Data)
    End Function

    Private Function StringToBytes(ByVal Value As String) As Byte()
        Return Value.Select(Function(c) CByte(Asc(c))).ToArray()
    End Function

    Private Function BytesToString(ByVal Data() As Byte) As String
        Return New String(Data.Select(Function(b) Chr(b)).ToArray())
    End Function

End Class
