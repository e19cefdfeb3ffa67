Public Class AesCipherTests

    Private Const PlainText As String = "00112233445566778899AABBCCDDEEFF"

    ' FIPS-197 Appendix C: the key is 000102... of 16, 24 or 32 bytes.
    Private Shared Function AppendixKey(ByVal keySize As AesCipher.KeySize) As Byte()
        Return Enumerable.Range(0, 16 + 8 * CInt(keySize)).Select(Function(i) CByte(i)).ToArray()
    End Function

    <Fact>
    Public Sub KeyShorterThanItsKeySizeThrows()
        Assert.Throws(Of IndexOutOfRangeException)(Function() New AesCipher(AesCipher.KeySize.Bits256, AppendixKey(AesCipher.KeySize.Bits128)))
    End Sub

End Class
