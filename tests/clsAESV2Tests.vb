''' <summary>
''' Checks clsAESV2 against published known answers and against its own round trips, for byte arrays
''' and for text. Counting builds runs of consecutive bytes for keys and plaintexts. FromHex turns
''' expected hex into bytes, and ToHex turns cipher bytes into lowercase hex so results compare as
''' plain strings. Each test builds its own clsAESV2 instances.
''' </summary>
Public Class clsAESV2Tests

    'FIPS-197 appendix C: key 00 01 02 ..., plaintext 00112233445566778899aabbccddeeff
    <Theory>
    <InlineData(clsAESV2.KeySize.Bits128, 16, "69c4e0d86a7b0430d8cdb78070b4c55a")>
    <InlineData(clsAESV2.KeySize.Bits192, 24, "dda97ca4864cdfe06eaf70a0ec0d7191")>
    <InlineData(clsAESV2.KeySize.Bits256, 32, "8ea2b7ca516745bfeafc49904b496089")>
    Public Sub EncryptBytes_GivesKnownAnswer_AndDecryptsBack(ByVal size As clsAESV2.KeySize, ByVal keyLength As Integer, ByVal expected As String)
        Dim aes As New clsAESV2(size, Counting(0, keyLength))
        Dim plain As Byte() = FromHex("00112233445566778899aabbccddeeff")
        Dim cipher As Byte() = aes.Encrypt(plain)
        Assert.Equal(expected, ToHex(cipher))
        ' A full 16-byte block needs no padding, so decryption must give back exactly the 16
        ' original bytes.
        Assert.Equal(plain, aes.Decrypt(cipher))
    End Sub

    'input that is not a multiple of 16 is zero padded, each block enciphered on its own
    <Fact>
    Public Sub EncryptBytes_PadsToBlocks_EachBlockOnItsOwn()
        Dim aes As New clsAESV2(clsAESV2.KeySize.Bits128, Counting(0, 16))
        Dim plain As Byte() = Counting(100, 17)
        Dim lastBlock(15) As Byte
        ' The 17th byte spills into a second block, which should be that byte followed by 15
        ' zeros, since a new Byte array starts zeroed.
        lastBlock(0) = plain(16)
        Dim cipher As Byte() = aes.Encrypt(plain)
        Assert.Equal(32, cipher.Length)
        ' Joining the hex of two separate single-block encryptions proves that neither block's
        ' cipher depends on the other.
        Assert.Equal(ToHex(aes.Encrypt(Counting(100, 16))) & ToHex(aes.Encrypt(lastBlock)), ToHex(cipher))
        ' Decryption keeps the padding: 32 bytes come back, the 17 originals and then 15 zeros.
        Dim expected(31) As Byte
        Array.Copy(plain, expected, 17)
        Assert.Equal(expected, aes.Decrypt(cipher))
    End Sub

    'a short password is filled out with 2, 3, 4, ...; a long one is cut to the key length
    <Fact>
    Public Sub PasswordKey_IsFilledOutOrCut()
        Dim plain As Byte() = Counting(0, 16)
        ' "abc" fills 3 of the 24 key bytes, so the other 21 hold 2 through 22.
        Dim shortKey As Byte() = {Asc("a"), Asc("b"), Asc("c"), 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22}
        Assert.Equal(New clsAESV2(clsAESV2.KeySize.Bits192, shortKey).Encrypt(plain), New clsAESV2(clsAESV2.KeySize.Bits192, "abc").Encrypt(plain))
        Dim longPassword As String = "0123456789abcdefghijklmnopqrstuvwxyzABCD"
        ' The password has 40 characters, and a 256-bit key keeps only the first 32.
        Dim longKey As Byte() = System.Text.Encoding.ASCII.GetBytes(longPassword.Substring(0, 32))
        Assert.Equal(New clsAESV2(clsAESV2.KeySize.Bits256, longKey).Encrypt(plain), New clsAESV2(clsAESV2.KeySize.Bits256, longPassword).Encrypt(plain))
    End Sub

    'text goes out as the Base64 of the bytes form and comes back whole, without its NUL padding
    <Fact>
    Public Sub EncryptString_IsBase64_AndDecryptsBack()
        Dim aes As New clsAESV2(clsAESV2.KeySize.Bits256, "my pass")
        Dim cipher As String = aes.Encrypt("Hello")
        Assert.Equal(Convert.ToBase64String(aes.Encrypt(System.Text.Encoding.ASCII.GetBytes("Hello"))), cipher)
        Assert.Equal("Hello", aes.Decrypt(cipher))
        Assert.Equal("Grüße aus Köln", aes.Decrypt(aes.Encrypt("Grüße aus Köln")))
    End Sub

    Private Shared Function Counting(ByVal first As Integer, ByVal count As Integer) As Byte()
        ' A count of 0 gives an empty array; first + i above 255 makes CByte throw.
        Dim bytes(count - 1) As Byte
        For i As Integer = 0 To count - 1
            bytes(i) = CByte(first + i)
        Next
        Return bytes
    End Function

    Private Shared Function FromHex(ByVal hex As String) As Byte()
        ' An odd-length string drops its last digit, e.g. "abc" gives one byte, 0xab.
        Dim bytes(hex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next
        Return bytes
    End Function

    Private Shared Function ToHex(ByVal bytes As Byte()) As String
        ' BitConverter writes "69-C4-..." in upper case, so dashes are removed and the text
        ' lowered.
        Return BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant()
    End Function

End Class
