' RijndaelEnhanced: AES encryption of text under a pass phrase (key from PBKDF2 with a random salt,
' random IV), giving Base64 text that carries salt, IV and cipher text; used for the signup
' passwords kept in tblSecTmpSignup.
Imports System.Security.Cryptography

Public Class RijndaelEnhanced

    Private ReadOnly PassPhrase As String
    Private Const SaltSize As Integer = 16
    Private Const Iterations As Integer = 10000

    Public Sub New(ByVal PassPhrase As String)
        Me.PassPhrase = If(PassPhrase, "")
    End Sub

    Public Function Encrypt(ByVal PlainText As String) As String
        Dim Salt(SaltSize - 1) As Byte
        Using Rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            Rng.GetBytes(Salt)
        End Using
        Using Alg As Aes = Aes.Create(), KDF As New Rfc2898DeriveBytes(PassPhrase, Salt, Iterations)
            Alg.Key = KDF.GetBytes(32)
            Alg.GenerateIV()
            Dim Data As Byte() = Encoding.UTF8.GetBytes(If(PlainText, ""))
            Using Enc As ICryptoTransform = Alg.CreateEncryptor()
                Return Convert.ToBase64String(Salt.Concat(Alg.IV).Concat(Enc.TransformFinalBlock(Data, 0, Data.Length)).ToArray())
            End Using
        End Using
    End Function

    ''' <summary>Reverses Encrypt; "" when the text was not produced by Encrypt with this pass phrase.</summary>
    Public Function Decrypt(ByVal CipherText As String) As String
        Try
            Dim All As Byte() = Convert.FromBase64String(CipherText)
            Dim Salt As Byte() = All.Take(SaltSize).ToArray()
            Using Alg As Aes = Aes.Create(), KDF As New Rfc2898DeriveBytes(PassPhrase, Salt, Iterations)
                Alg.Key = KDF.GetBytes(32)
                Alg.IV = All.Skip(SaltSize).Take(16).ToArray()
                Dim Data As Byte() = All.Skip(SaltSize + 16).ToArray()
                Using Dec As ICryptoTransform = Alg.CreateDecryptor()
                    Return Encoding.UTF8.GetString(Dec.TransformFinalBlock(Data, 0, Data.Length))
                End Using
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
