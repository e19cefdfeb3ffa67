Option Strict On
Option Explicit On

Partial Public Class AesCipher
    Implements IDisposable

    Enum KeySize
        Bits128
        Bits192
        Bits256
    End Enum

    Private _wordCount As Integer
    Private _keyLength As Integer
    Private _roundCount As Integer
    Private _keyBytes() As Byte
    Private _sBox(,) As Byte
    Private _expandedKey(,) As Byte
    Private _roundConstants(,) As Byte
    Private _state(,) As Byte
    Private _inverseSBox(,) As Byte

    ''' <summary>
    ''' Starts a cipher of four-word blocks. A key of 4, 6 or 8 words (Bits128, Bits192, Bits256)
    ''' takes 10, 12 or 14 rounds; keyBytes must hold at least 4 bytes a word.
    ''' </summary>
    Public Sub New(ByVal keySize As KeySize, ByVal keyBytes As Byte())
        _wordCount = 4
        _keyLength = 4 + 2 * CInt(keySize)
        _roundCount = _keyLength + 6
        _keyBytes = CType(keyBytes.Clone(), Byte())
        InitializeLookupTable()

        ' Where the S-box maps x to v, the inverse S-box maps v back to x.
        ReDim _inverseSBox(15, 15)
        For x As Integer = 0 To 255
            Dim v As Byte = _sBox(x >> 4, x And &HF)
            _inverseSBox(v >> 4, v And &HF) = CByte(x)
        Next

        ' Row n of the round constants holds x^(n-1) in GF(2^8) in its first byte.
        ReDim _roundConstants(10, 3)
        _roundConstants(1, 0) = 1
        For n As Integer = 2 To 10
            _roundConstants(n, 0) = XTime(_roundConstants(n - 1, 0))
        Next
        ExpandKey()
    End Sub

    ''' <summary>
    ''' Overwrites the key bytes and the expanded key with zeros.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Array.Clear(_keyBytes)
        Array.Clear(_expandedKey)
    End Sub

    ''' <summary>
    ''' Encrypts one 16-byte block (FIPS-197 Cipher) into a new 16-byte array.
    ''' </summary>
    Public Function Encrypt(ByVal input As Byte()) As Byte()
        LoadState(input)
        AddRoundKey(0)
        For round As Integer = 1 To _roundCount - 1
            SubstituteState(_sBox)
            ShiftRows(1)
            MixColumns()
            AddRoundKey(round)
        Next
        SubstituteState(_sBox)
        ShiftRows(1)
        AddRoundKey(_roundCount)
        Return ReadState()
    End Function

    ''' <summary>
    ''' Decrypts one 16-byte block (FIPS-197 InvCipher) into a new 16-byte array.
    ''' </summary>
    Public Function Decrypt(ByVal input As Byte()) As Byte()
        LoadState(input)
        AddRoundKey(_roundCount)
        For round As Integer = _roundCount - 1 To 1 Step -1
            ShiftRows(3)
            SubstituteState(_inverseSBox)
            AddRoundKey(round)
            InverseMixColumns()
        Next
        ShiftRows(3)
        SubstituteState(_inverseSBox)
        AddRoundKey(0)
        Return ReadState()
    End Function

    ''' <summary>
    ''' Fills the state column by column: byte r + 4c of the block is row r, column c.
    ''' </summary>
    Private Sub LoadState(ByVal input As Byte())
        ReDim _state(3, 3)
        For c As Integer = 0 To 3
            For r As Integer = 0 To 3
                _state(r, c) = input(r + 4 * c)
            Next
        Next
    End Sub

    Private Function ReadState() As Byte()
        Dim output(15) As Byte
        For c As Integer = 0 To 3
            For r As Integer = 0 To 3
                output(r + 4 * c) = _state(r, c)
            Next
        Next
        Return output
    End Function

    Private Sub AddRoundKey(ByVal round As Integer)
        For c As Integer = 0 To 3
            For r As Integer = 0 To 3
                _state(r, c) = _state(r, c) Xor _expandedKey(round * _wordCount + c, r)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Looks every state byte up in table, the high nibble picking the row and the low nibble the
    ''' column, as SubstituteWord does.
    ''' </summary>
    Private Sub SubstituteState(ByVal table As Byte(,))
        For c As Integer = 0 To 3
            For r As Integer = 0 To 3
                _state(r, c) = table(_state(r, c) >> 4, _state(r, c) And &HF)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Moves row r of the state r * places columns left: places 1 is ShiftRows, and places 3, one
    ''' column right, is its inverse.
    ''' </summary>
    Private Sub ShiftRows(ByVal places As Integer)
        Dim temp As Byte(,) = CType(_state.Clone(), Byte(,))
        For r As Integer = 1 To 3
            For c As Integer = 0 To 3
                _state(r, c) = temp(r, (c + r * places) Mod 4)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The forward AES column mix: the coefficients 2, 3, 1 and 1, rotated one place per row.
    ''' </summary>
    Private Sub MixColumns()
        Dim temp As Byte(,) = CType(_state.Clone(), Byte(,))
        For j As Integer = 0 To 3
            _state(0, j) = XTime(temp(0, j)) Xor MultiplyByThree(temp(1, j)) Xor Identity(temp(2, j)) Xor Identity(temp(3, j))
            _state(1, j) = Identity(temp(0, j)) Xor XTime(temp(1, j)) Xor MultiplyByThree(temp(2, j)) Xor Identity(temp(3, j))
            _state(2, j) = Identity(temp(0, j)) Xor Identity(temp(1, j)) Xor XTime(temp(2, j)) Xor MultiplyByThree(temp(3, j))
            _state(3, j) = MultiplyByThree(temp(0, j)) Xor Identity(temp(1, j)) Xor Identity(temp(2, j)) Xor XTime(temp(3, j))
        Next
    End Sub

    Private Sub InverseMixColumns()
        Dim temp(3, 3) As Byte

        ' Every output byte of a column reads all four original bytes, so the state is copied
        ' first. Updating in place would feed changed values into later rows.
        For i As Integer = 0 To 3
            For j As Integer = 0 To 3
                temp(i, j) = _state(i, j)
            Next
        Next

        ' The coefficients 14, 11, 13 and 9, rotated one place per row, are the inverse AES column
        ' mix over GF(2^8).
        For j As Integer = 0 To 3
            _state(0, j) = MultiplyByFourteen(temp(0, j)) Xor MultiplyByEleven(temp(1, j)) Xor MultiplyByThirteen(temp(2, j)) Xor MultiplyByNine(temp(3, j))
            _state(1, j) = MultiplyByNine(temp(0, j)) Xor MultiplyByFourteen(temp(1, j)) Xor MultiplyByEleven(temp(2, j)) Xor MultiplyByThirteen(temp(3, j))
            _state(2, j) = MultiplyByThirteen(temp(0, j)) Xor MultiplyByNine(temp(1, j)) Xor MultiplyByFourteen(temp(2, j)) Xor MultiplyByEleven(temp(3, j))
            _state(3, j) = MultiplyByEleven(temp(0, j)) Xor MultiplyByThirteen(temp(1, j)) Xor MultiplyByNine(temp(2, j)) Xor MultiplyByFourteen(temp(3, j))
        Next
    End Sub

    Private Shared Function Identity(ByVal value As Byte) As Byte
        Return value
    End Function

    ''' <summary>
    ''' Doubles in GF(2^8); a carry out of the top bit is reduced with &amp;H1B. Example: &amp;H57
    ''' gives &amp;HAE, and &amp;HAE gives &amp;H47.
    ''' </summary>
    Private Shared Function XTime(ByVal value As Byte) As Byte
        'RIGHT "SHIFT" ES EQUIVALENTE A DIVIDIR POR 2
        'LEFT SHIFT ES MULTIPLICAR POR 2
        If value < &H80 Then
            Return value << 1
        Else
            Return CType(((value << 1) Xor &H1B), Byte)
        End If

    End Function

    Private Shared Function MultiplyByThree(ByVal value As Byte) As Byte
        Return XTime(value) Xor value
    End Function

    ''' <summary>
    ''' Nine is 8x Xor x; eleven, thirteen and fourteen below add 2x and 4x the same way.
    ''' </summary>
    Private Shared Function MultiplyByNine(ByVal value As Byte) As Byte
        Return XTime(XTime(XTime(value))) Xor value
    End Function

    Private Shared Function MultiplyByEleven(ByVal value As Byte) As Byte
        Return XTime(XTime(XTime(value))) Xor XTime(value) Xor value
    End Function

    Private Shared Function MultiplyByThirteen(ByVal value As Byte) As Byte
        Return XTime(XTime(XTime(value))) Xor XTime(XTime(value)) Xor value
    End Function

    Private Shared Function MultiplyByFourteen(ByVal value As Byte) As Byte
        Return XTime(XTime(XTime(value))) Xor XTime(XTime(value)) Xor XTime(value)
    End Function

    Private Sub ExpandKey()
        ReDim _expandedKey(_wordCount * (_roundCount + 1) - 1, 3)

        ' _keyBytes must hold at least 4 * _keyLength bytes, since each word takes four
        ' consecutive bytes.
        For i As Integer = 0 To _keyLength - 1
            _expandedKey(i, 0) = Me._keyBytes(4 * i)
            _expandedKey(i, 1) = Me._keyBytes(4 * i + 1)
            _expandedKey(i, 2) = Me._keyBytes(4 * i + 2)
            _expandedKey(i, 3) = Me._keyBytes(4 * i + 3)
        Next


        Dim temp(3) As Byte
        ' Each new word is the word _keyLength places back, Xor temp.
        For i As Integer = _keyLength To _wordCount * (_roundCount + 1) - 1
            temp(0) = _expandedKey(i - 1, 0)
            temp(1) = _expandedKey(i - 1, 1)
            temp(2) = _expandedKey(i - 1, 2)
            temp(3) = _expandedKey(i - 1, 3)

            If (i Mod _keyLength = 0) Then
                temp = SubstituteWord(RotateWord(temp))
                temp(0) = temp(0) Xor _roundConstants(i \ _keyLength, 0)
                temp(1) = temp(1) Xor _roundConstants(i \ _keyLength, 1)
                temp(2) = temp(2) Xor _roundConstants(i \ _keyLength, 2)
                temp(3) = temp(3) Xor _roundConstants(i \ _keyLength, 3)

            ElseIf _keyLength > 6 AndAlso i Mod _keyLength = 4 Then
                temp = Me.SubstituteWord(temp)
            End If

            _expandedKey(i, 0) = _expandedKey(i - _keyLength, 0) Xor temp(0)
            _expandedKey(i, 1) = _expandedKey(i - _keyLength, 1) Xor temp(1)
            _expandedKey(i, 2) = _expandedKey(i - _keyLength, 2) Xor temp(2)
            _expandedKey(i, 3) = _expandedKey(i - _keyLength, 3) Xor temp(3)
        Next
    End Sub

    Private Function SubstituteWord(ByVal word As Byte()) As Byte()
        Dim returnstate(3) As Byte
        ' The high nibble picks the row and the low nibble the column, so _sBox needs at
        ' least 16 by 16 entries.
        returnstate(0) = _sBox(word(0) >> 4, word(0) And &HF)
        returnstate(1) = _sBox(word(1) >> 4, word(1) And &HF)
        returnstate(2) = _sBox(word(2) >> 4, word(2) And &HF)
        returnstate(3) = _sBox(word(3) >> 4, word(3) And &HF)
        Return returnstate
    End Function


    ''' <summary>
    ''' Returns the word rotated one byte left ([a0, a1, a2, a3] becomes [a1, a2, a3, a0]) in a new
    ''' array, so the caller's word is left unchanged.
    ''' </summary>
    Private Function RotateWord(ByVal word As Byte()) As Byte()
        Dim returnstate(3) As Byte
        returnstate(0) = word(1)
        returnstate(1) = word(2)
        returnstate(2) = word(3)
        returnstate(3) = word(0)
        Return returnstate
    End Function


End Class
