' cTripleDES: Triple DES with a key and an IV/salt given as text (each hashed to the sizes the
' cipher needs), for the keys put into e-mailed links. The "AlphaNum" form is hexadecimal text,
' which survives URLs and e-mail unchanged.
Imports System.Security.Cryptography

Public Class cTripleDES

    Private ReadOnly Key As Byte()
    Private ReadOnly IV As Byte()

    Public Sub New(ByVal KeyText As String, ByVal IVText As String)
        Using SHA As SHA256 = SHA256.Create()
            Key = SHA.ComputeHash(Encoding.UTF8.GetBytes(If(KeyText, ""))).Take(24).ToArray()
            IV = SHA.ComputeHash(Encoding.UTF8.GetBytes(If(IVText, ""))).Take(8).ToArray()
        End Using
    End Sub

    ''' <summary>Encrypts the text and returns it as upper-case hexadecimal.</summary>
    Public Function EncryptToAlphaNum(ByVal PlainText As String) As String
        Using Alg As TripleDES = TripleDES.Create(), Enc As ICryptoTransform = Alg.CreateEncryptor(Key, IV)
            Dim Data As Byte() = Encoding.UTF8.GetBytes(If(PlainText, ""))
            Return BitConverter.ToString(Enc.TransformFinalBlock(Data, 0, Data.Length)).Replace("-", "")
        End Using
    End Function

    ''' <summary>Reverses EncryptToAlphaNum; "" when the text is not a value it produced with this key.</summary>
    Public Function DecryptFrAlphaNum(ByVal AlphaNum As String) As String
        Try
            Dim Data As Byte() = Enumerable.Range(0, Len(AlphaNum) \ 2).Select(Function(i) Convert.ToByte(AlphaNum.Substring(i * 2, 2), 16)).ToArray()
            Using Alg As TripleDES = TripleDES.Create(), Dec As ICryptoTransform = Alg.CreateDecryptor(Key, IV)
                Return Encoding.UTF8.GetString(Dec.TransformFinalBlock(Data, 0, Data.Length))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
