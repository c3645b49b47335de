Namespace GeoData
Partial Friend NotInheritable Class TripleDesCipher
    Private TripleDES As System.Security.Cryptography.TripleDESCryptoServiceProvider

#Region "Constructors, Initialization and Destructors"
    ''' <summary>
    ''' Key and IV are cut to the provider's sizes: KeySize \ 8 bytes (192 bits gives 24) and
    ''' BlockSize \ 8 bytes (64 bits gives 8).
    ''' </summary>
    Friend Sub New(key As String)
        'Setup the cryptographic service object
        TripleDES = New System.Security.Cryptography.TripleDESCryptoServiceProvider
        'Make a the key byte array  
        TripleDES.Key = TruncateHash(key, TripleDES.KeySize \ 8)     'TripleDES.KeySize \ 8 = key length in byte
        'Make the IV byte array  
        TripleDES.IV = TruncateHash("", TripleDES.BlockSize \ 8)                        'TripleDES.BlockSize \ 8 = block length in byte
    End Sub
#End Region

    ''' <summary>
    ''' The SHA-1 hash of the key, cut or padded with zeros to length bytes.
    ''' </summary>
    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim hash() As Byte = sha1.ComputeHash(System.Text.Encoding.Unicode.GetBytes(key))
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

End Class
End Namespace
