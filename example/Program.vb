' Usage: dotnet run --project example -- encrypt|decrypt Bits128|Bits192|Bits256 KEYHEX BLOCKHEX
Module Program

    ''' <summary>
    ''' args(0) picks the direction, args(1) the key size, args(2) the key in hex and args(3) the
    ''' block in hex.
    ''' </summary>
    Sub Main(ByVal args As String())
        ' args(1) must match a KeySize member name, such as Bits128; otherwise Enum.Parse throws.
        Dim keySize As AesCipher.KeySize = [Enum].Parse(Of AesCipher.KeySize)(args(1))
        Using cipher As New AesCipher(keySize, Convert.FromHexString(args(2)))
            Dim block As Byte() = Convert.FromHexString(args(3))
            ' Any first argument other than "encrypt" decrypts.
            Console.WriteLine(Convert.ToHexString(If(args(0) = "encrypt", cipher.Encrypt(block), cipher.Decrypt(block))))
        End Using
    End Sub

End Module
