' Stand-in for the licence component that solbeniaBlowFishEncFromLic reaches by CreateObject: only
' the two members it calls, doing real Blowfish (ECB, PKCS7 padding) through BouncyCastle. The tag
' selects the key: its SHA-256 hash, so that any tag gives a valid key and another tag another key.
Imports System.Security.Cryptography
Imports System.Text
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Modes
Imports Org.BouncyCastle.Crypto.Paddings
Imports Org.BouncyCastle.Crypto.Parameters

Namespace Ray_Subscrib
    Public Class clsLicence
        Public Function EncryptStrToBlowFish(ByVal text As String, ByVal tag As String) As String
            Return Convert.ToBase64String(Run(True, Encoding.UTF8.GetBytes(text), tag))
        End Function

        Public Function DecryptBlowFishToString(ByVal text As String, ByVal tag As String) As String
            Return Encoding.UTF8.GetString(Run(False, Convert.FromBase64String(text), tag))
        End Function

        Private Shared Function Run(ByVal encrypt As Boolean, ByVal data As Byte(), ByVal tag As String) As Byte()
            Dim cipher As New PaddedBufferedBlockCipher(New EcbBlockCipher(New BlowfishEngine()), New Pkcs7Padding())
            Using sha As SHA256 = SHA256.Create()
                cipher.Init(encrypt, New KeyParameter(sha.ComputeHash(Encoding.UTF8.GetBytes(tag))))
            End Using
            Return cipher.DoFinal(data)
        End Function
    End Class
End Namespace
