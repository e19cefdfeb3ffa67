''' <summary>
''' Checks AesCipher against the FIPS-197 Appendix C vectors for each key size, both by encrypting
''' the shared plaintext and by decrypting the expected ciphertext back. The keys are the bytes 0,
''' 1, 2 and so on. Each test builds its own cipher, so no state is shared. Other tests cover using
''' the cipher after Dispose and passing a key shorter than its size.
''' </summary>
Public Class AesCipherTests

    Private Const PlainText As String = "00112233445566778899AABBCCDDEEFF"

    ' FIPS-197 Appendix C: the key is 000102... of 16, 24 or 32 bytes.
    Private Shared Function AppendixKey(ByVal keySize As AesCipher.KeySize) As Byte()
        ' The length is 16 plus 8 per step of the enum value, so a value of 2 gives 16 + 16 = 32
        ' bytes.
        Return Enumerable.Range(0, 16 + 8 * CInt(keySize)).Select(Function(i) CByte(i)).ToArray()
    End Function

    <Theory>
    <InlineData(AesCipher.KeySize.Bits128, "69C4E0D86A7B0430D8CDB78070B4C55A")>
    <InlineData(AesCipher.KeySize.Bits192, "DDA97CA4864CDFE06EAF70A0EC0D7191")>
    <InlineData(AesCipher.KeySize.Bits256, "8EA2B7CA516745BFEAFC49904B496089")>
    Public Sub EncryptGivesTheAppendixCCipherText(ByVal keySize As AesCipher.KeySize, ByVal cipherText As String)
        Using cipher As New AesCipher(keySize, AppendixKey(keySize))
            Assert.Equal(cipherText, Convert.ToHexString(cipher.Encrypt(Convert.FromHexString(PlainText))))
        End Using
    End Sub

    <Theory>
    <InlineData(AesCipher.KeySize.Bits128, "69C4E0D86A7B0430D8CDB78070B4C55A")>
    <InlineData(AesCipher.KeySize.Bits192, "DDA97CA4864CDFE06EAF70A0EC0D7191")>
    <InlineData(AesCipher.KeySize.Bits256, "8EA2B7CA516745BFEAFC49904B496089")>
    Public Sub DecryptGivesTheAppendixCPlainTextBack(ByVal keySize As AesCipher.KeySize, ByVal cipherText As String)
        Using cipher As New AesCipher(keySize, AppendixKey(keySize))
            Assert.Equal(PlainText, Convert.ToHexString(cipher.Decrypt(Convert.FromHexString(cipherText))))
        End Using
    End Sub

    <Fact>
    Public Sub DisposeClearsTheKeyMaterial()
        Dim cipher As New AesCipher(AesCipher.KeySize.Bits128, AppendixKey(AesCipher.KeySize.Bits128))
        cipher.Dispose()
        ' The test expects Encrypt to run without throwing after Dispose and only requires the
        ' output to differ from the Appendix C ciphertext.
        Assert.NotEqual("69C4E0D86A7B0430D8CDB78070B4C55A", Convert.ToHexString(cipher.Encrypt(Convert.FromHexString(PlainText))))
    End Sub

    <Fact>
    Public Sub KeyShorterThanItsKeySizeThrows()
        ' The key has 16 bytes but Bits256 needs 32, and the constructor is expected to read past
        ' the end of the array.
        Assert.Throws(Of IndexOutOfRangeException)(Function() New AesCipher(AesCipher.KeySize.Bits256, AppendixKey(AesCipher.KeySize.Bits128)))
    End Sub

End Class
