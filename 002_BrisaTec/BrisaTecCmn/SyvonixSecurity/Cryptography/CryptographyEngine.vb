Imports System.Security.Cryptography
Imports System.Text

Namespace SyvonixSecurity.Cryptography

    ''' <summary>
    ''' Hashes (eMD5Cng, Sha256: upper-case hex of the UTF-8 bytes) and deterministic keyed
    ''' encryption (Rijndael: AES; Triples, Transposition: TripleDES) giving Base64 text.
    ''' </summary>
    Public Class CryptographyEngine

        ''' <summary>
        ''' Triples and Transposition both give TripleDES. In the one-argument Encrypt, every type
        ''' except Sha256 hashes with MD5.
        ''' </summary>
        Public Enum AlgorithmType
            Rijndael
            Triples
            Transposition
            eMD5Cng
            Sha256
        End Enum

        Private ReadOnly _type As AlgorithmType

        Public Sub New(ByVal type As AlgorithmType)
            _type = type
        End Sub

        Public Function Encrypt(ByVal plain As String) As String
            Dim hash As HashAlgorithm = If(_type = AlgorithmType.Sha256, CType(SHA256.Create(), HashAlgorithm), MD5.Create())
            ' The result is hex without dashes: 32 characters for MD5, 64 for SHA-256. Nothing
            ' hashes as "".
            Return BitConverter.ToString(hash.ComputeHash(Encoding.UTF8.GetBytes(plain & ""))).Replace("-", "")
        End Function

        ''' <summary>
        ''' The key and IV both come from the key text, so the same plain text and key always give
        ''' the same Base64 text.
        ''' </summary>
        Public Function Encrypt(ByVal plain As String, ByVal key As String) As String
            Using transform As ICryptoTransform = CreateAlgorithm(key).CreateEncryptor()
                Dim data As Byte() = Encoding.UTF8.GetBytes(plain & "")
                Return Convert.ToBase64String(transform.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        ''' <summary>The plain text, "" when cipher is empty or not one of this key's.</summary>
        Public Function Decrypt(ByVal cipher As String, ByVal key As String) As String
            If String.IsNullOrEmpty(cipher) Then Return ""
            Try
                Using transform As ICryptoTransform = CreateAlgorithm(key).CreateDecryptor()
                    Dim data As Byte() = Convert.FromBase64String(cipher)
                    Return Encoding.UTF8.GetString(transform.TransformFinalBlock(data, 0, data.Length))
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function CreateAlgorithm(ByVal key As String) As SymmetricAlgorithm
            ' SHA-256 yields 32 bytes, which is an AES-256 key as is.
            Dim secret As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(key & ""))
            Dim algorithm As SymmetricAlgorithm
            If _type = AlgorithmType.Rijndael Then
                algorithm = Aes.Create()
                algorithm.Key = secret
            Else
                algorithm = TripleDES.Create()
                ' TripleDES takes the first 24 of the 32 bytes.
                algorithm.Key = secret.Take(24).ToArray()
            End If
            ' The IV is the MD5 of the key bytes, cut to one block: 16 bytes for AES (all of the
            ' MD5), 8 for TripleDES.
            algorithm.IV = MD5.Create().ComputeHash(secret).Take(algorithm.BlockSize \ 8).ToArray()
            Return algorithm
        End Function

    End Class

End Namespace
