' Stand-in for the Marlin cryptography library, which no package registry serves: only the
' member that the DAL calls, doing real DES encryption.
Imports System.Security.Cryptography
Imports System.Text

Namespace Marlin

    Public Class DESCrypt

        ' The stand-in's own key and vector, used when the caller passes Nothing.
        Private Shared ReadOnly ChavePadrao As Byte() = Encoding.ASCII.GetBytes("Evi#2013")
        Private Shared ReadOnly VetorPadrao As Byte() = Encoding.ASCII.GetBytes("VOL$DAL1")

        ''' <summary>
        ''' Encrypts the UTF-8 text with DES (CBC, PKCS7) and returns it in Base64. Key and vector
        ''' are 8-character texts.
        ''' </summary>
        Public Function Encrypt(ByVal texto As String, ByVal chave As String, ByVal vetor As String) As String
            Using des As New DESCryptoServiceProvider()
                des.Key = If(chave Is Nothing, ChavePadrao, Encoding.ASCII.GetBytes(chave))
                des.IV = If(vetor Is Nothing, VetorPadrao, Encoding.ASCII.GetBytes(vetor))
                Dim dados As Byte() = Encoding.UTF8.GetBytes(texto)
                Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(dados, 0, dados.Length))
            End Using
        End Function

    End Class

End Namespace
