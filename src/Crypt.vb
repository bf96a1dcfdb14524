' The encoding of the chat protocol: every packet on the wire, both ways, and the password hashes in the database.
Public Module Crypt

    ' XORs the UTF-8 bytes of the text in turn with the UTF-8 bytes of the key; Base64 keeps a packet on one line
    Public Function Encrypt(ByVal Text As String, ByVal Key As String) As String
        Return Convert.ToBase64String(XorWithKey(Encoding.UTF8.GetBytes(Text), Key))
    End Function

    ' undoes Encrypt; Nothing, what ReadLine returns once a client has closed, throws
    Public Function Decrypt(ByVal Text As String, ByVal Key As String) As String
        Return Encoding.UTF8.GetString(XorWithKey(Convert.FromBase64String(Text), Key))
    End Function

    Private Function XorWithKey(ByVal Data() As Byte, ByVal Key As String) As Byte()
        Dim KeyBytes() As Byte = Encoding.UTF8.GetBytes(Key)
        For i As Integer = 0 To Data.Length - 1
            Data(i) = Data(i) Xor KeyBytes(i Mod KeyBytes.Length)
        Next
        Return Data
    End Function

    ' the MD5 of the UTF-8 bytes as 32 lowercase hex digits
    Public Function String2MD5(ByVal Text As String) As String
        Using Hasher As MD5 = MD5.Create()
            Return BitConverter.ToString(Hasher.ComputeHash(Encoding.UTF8.GetBytes(Text))).Replace("-", "").ToLower()
        End Using
    End Function

End Module
