Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Cryptographic hash of bytes (SHA-256).
''' </summary>
Public Module CryptoHash
    ''' <summary>Lowercase hexadecimal SHA-256 of the UTF-8 representation of the input.</summary>
    Public Function Sha256Hex(ByVal input As String) As String
        ' Nothing hashes the same as an empty string.
        Dim s As String = If(input, String.Empty)
        Return Sha256Hex(Encoding.UTF8.GetBytes(s))
    End Function

    ''' <summary>Return lowercase hexadecimal SHA-256 of the byte array.</summary>
    Public Function Sha256Hex(ByVal bytes As Byte()) As String
        ' BitConverter gives uppercase pairs joined by dashes, so dropping the dashes and lowering
        ' keeps the output as 64 lowercase hex characters.
        Return BitConverter.ToString(SHA256.Create().ComputeHash(bytes)).Replace("-", "").ToLowerInvariant()
    End Function

    ''' <summary>Lowercase hexadecimal SHA-256 of the file content (full stream).</summary>
    Public Function Sha256HexFromFile(ByVal path As String) As String
        ' The whole file is loaded into memory before hashing.
        Return Sha256Hex(File.ReadAllBytes(path))
    End Function
End Module
