Imports System.Security.Cryptography

''' <summary>
''' Rijndael (AES block size) decryption of the activation data that the licence server sends.
''' The password bytes make a 256-bit key, cut or padded with zeros.
''' </summary>
Friend Class CRijndael
    Public Function DecryptData(ByVal Cipher As Byte(), ByVal Password As Byte()) As Byte()
        Dim Key(31) As Byte
        Array.Copy(Password, Key, Math.Min(Password.Length, Key.Length))
        Using Alg As New RijndaelManaged
            Alg.Mode = CipherMode.ECB
            Alg.Padding = PaddingMode.Zeros
            Alg.Key = Key
            Return Alg.CreateDecryptor.TransformFinalBlock(Cipher, 0, Cipher.Length)
        End Using
    End Function
End Class
