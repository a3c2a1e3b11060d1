Imports System.Text
Public Class clsAESV2
    Implements IDisposable


    ''' <summary>
    ''' Number of 32-bit words in the key, set by SelectMode to 4, 6 or 8. It sizes Key to Nk*4
    ''' bytes and sets how often CreateW applies RotWord, SubWord and Rcon.
    ''' </summary>
    Private Nk As Integer
    ''' <summary>
    ''' Number of state columns, which SelectMode always sets to 4. State is therefore 4 by 4, and
    ''' each column holds four consecutive input bytes. The step methods loop 0 To 3 directly; only
    ''' the shift methods and the array sizes use Nb.
    ''' </summary>
    Private Nb As Integer
    ''' <summary>
    ''' Number of rounds: 10, 12 or 14. The key schedule holds Nb*(Nr+1) words, so Cipher and
    ''' InvCipher have one four-word round key for each AddRoundKey call from 0 to Nr.
    ''' </summary>
    Private Nr As Integer
    ''' <summary>
    ''' Key bytes after Init has fitted the caller's bytes to exactly Nk*4 bytes. CreateW reads only
    ''' this array and never the caller's original input.
    ''' </summary>
    Private Key() As Byte
    ''' <summary>
    ''' 16 by 16 lookup used by SubBytes and SubWord. The high nibble of a byte picks the row and
    ''' the low nibble picks the column.
    ''' </summary>
    Private SubstitutionTable As Byte(,)
    ''' <summary>
    ''' Lookup that undoes SubstitutionTable and is indexed the same way. InvSubBytes uses it so
    ''' that InvCipher can restore each byte that SubBytes replaced.
    ''' </summary>
    Private InverseSubstitutionTable As Byte(,)
    ''' <summary>
    ''' Round constants, one four-byte word per row. Only byte 0 of each row is nonzero, so XORing a
    ''' row into a key-schedule word changes only that word's first byte.
    ''' </summary>
    Private Rcon As Byte(,)
    ''' <summary>
    ''' Expanded key schedule. Row k is word k, four bytes wide. AddRoundKey for round r uses rows
    ''' r*4 to r*4+3, one per state column. It is built once in Init and reused for every block of
    ''' every call.
    ''' </summary>
    Private W2D As Byte(,)
    ''' <summary>
    ''' Working block for Cipher and InvCipher, indexed (row, column). It is reallocated at the
    ''' start of each block, and the round-step methods read and write it in place. Those methods
    ''' therefore only work after Cipher or InvCipher has loaded it.
    ''' </summary>
    Private State As Byte(,)

    ''' <summary>
    ''' Encrypt pads data to a multiple of this size, and both Encrypt and Decrypt step through
    ''' their buffers in jumps of it.
    ''' </summary>
    Private AESBlocksize As Integer = 16 '128 bit

    ''' <summary>
    ''' Chooses the key length; SelectMode turns it into Nk and Nr. A value outside these three
    ''' members matches no branch in SelectMode, so Nk and Nr keep whatever they held before, which
    ''' is 0 on a new instance.
    ''' </summary>
    Enum KeySize
        Bits128 = 0
        Bits192 = 1
        Bits256 = 2
    End Enum

    ''' <summary>
    ''' Uses the password's ASCII bytes as key material. Init fits them to Nk*4 bytes, so only the
    ''' first 16, 24 or 32 characters of a longer password affect the key.
    ''' </summary>
    Public Sub New(ByVal keySize As KeySize, ByVal Password As String)
        Dim kBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(Password)
        Init(keySize, kBytes)
    End Sub

    ''' <summary>
    ''' Takes raw key bytes. Init copies their values into a new Key array, so later changes to the
    ''' caller's array do not alter this instance's key or schedule.
    ''' </summary>
    Public Sub New(ByVal keySize As KeySize, ByVal keyBytes() As Byte)
        Init(keySize, keyBytes)
    End Sub

    'Structure AES
    Private Sub Init(ByVal size As KeySize, ByVal keyBytes As Byte())

        ' Sets the sizes, fits the key to Nk*4 bytes, then builds the lookup tables and the key
        ' schedule. The table builders must run before CreateW, because CreateW reads Rcon and
        ' calls SubWord, which reads SubstitutionTable. A Nothing keyBytes fails at
        ' keyBytes.Length, and the exception is rethrown to the constructor's caller.
        Dim i As Integer = 0
        Dim intKeyLength As Integer = 0
        Dim intKeyBytesLength As Integer = 0
        ' Filler counter for a short key. It is incremented before each use, so the first filler
        ' byte is 2. At most 32 filler bytes are ever written, so it peaks at 33 and cannot
        ' overflow the Byte.
        Dim bytFill As Byte = 1

        Try
            'nk = (KeySize/32)
            Call SelectMode(size)
            ' ReDim with an upper bound of Nk*4-1 gives 16, 24 or 32 bytes for the three key
            ' sizes.
            ReDim Key(Nk * 4 - 1)

            ' Equal lengths are copied straight across. Otherwise the loop below truncates a
            ' longer input or extends a shorter one.
            If Key.Length = keyBytes.Length Then
                'no length difference, just do a basic arraycopy
                keyBytes.CopyTo(Key, 0)
            Else
                'lengths are different
                'copy what we can of the array
                intKeyLength = Key.Length
                intKeyBytesLength = keyBytes.Length

                ' Example with a 10-byte key at Bits128: Key(0) to Key(9) are the input bytes, and
                ' Key(10) to Key(15) become 2, 3, 4, 5, 6 and 7. An empty input gives the key
                ' bytes 2 through 17. Bytes past Key.Length in a longer input are ignored.
                For i = 0 To intKeyLength - 1
                    If i < intKeyBytesLength Then
                        Key(i) = keyBytes(i)
                    Else
                        'populate the rest with an continuing non random number
                        'otherwise we have to do a lot more calculations
                        bytFill += 1
                        Key(i) = bytFill
                    End If
                Next i
            End If

            ' The order matters: SubstitutionTable and Rcon must exist before CreateW reads them.
            ' The inverse table is only used when decrypting, but it is built here so every
            ' instance can work in both directions.
            CreateSubstitutionTable()
            CreateInverseSubstitutionTable()
            CreateRcon()
            CreateW()

        Catch ex As Exception
            Throw
        End Try

    End Sub

    Private Sub CleanUp()
        Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Suppresses finalization, then calls CleanUp. Any exception from either call is swallowed, so
    ''' Dispose never throws and can be called more than once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            GC.SuppressFinalize(Me)
            CleanUp()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The finalizer goes through Dispose, which also calls GC.SuppressFinalize on this object.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Dispose()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' String round trip: text to UTF-8 bytes, then block encryption, then Base64. Decrypt(String)
    ''' expects exactly this Base64 form back. A Nothing input makes GetBytes throw, and the Catch
    ''' rethrows it.
    ''' </summary>
    Public Function Encrypt(ByVal input As String) As String
        Dim algInput As Byte()
        Dim algOutput As Byte()
        Dim output As String = ""

        Try
            ' UTF-8 lets text beyond ASCII survive the round trip, unlike the password
            ' constructor, which encodes as ASCII.
            algInput = System.Text.Encoding.UTF8.GetBytes(input)
            algOutput = Encrypt(algInput)
            ' The encrypted bytes are always a multiple of 16 long. For example, "hello" is 5
            ' UTF-8 bytes, which pad to 16, and Base64 renders those as 24 characters.
            output = Convert.ToBase64String(algOutput)
        Catch ex As Exception
            Throw
        End Try

        Return output
    End Function

    ''' <summary>
    ''' Electronic-codebook style. The input is zero-padded up to a whole number of 16-byte blocks,
    ''' and each block goes through Cipher on its own with the same key schedule, so equal plaintext
    ''' blocks give equal ciphertext blocks. The output is never shorter than the input and carries
    ''' no record of the original length.
    ''' </summary>
    Public Function Encrypt(ByVal input As Byte()) As Byte()

        Dim i As Integer = 0
        Dim cipherIn(AESBlocksize - 1) As Byte
        Dim ecbIn() As Byte
        Dim ecbOut() As Byte
        Dim roundedLen As Integer = 0

        Try
            'pad the array with nulls
            'because it has to be divisible by 16 to fit the 128bit AES blocks
            roundedLen = AddPad(input.Length)
            ' The fresh arrays are zero-filled, so the bytes past input.Length form the 0x00
            ' padding. An empty input gives zero-length arrays: the loop runs no times and an
            ' empty array is returned.
            ReDim ecbIn(roundedLen - 1)
            ReDim ecbOut(roundedLen - 1)
            Array.Copy(input, 0, ecbIn, 0, input.Length)

            'loop thru the input, and do the encryption 16 bytes at a time
            For i = 0 To (roundedLen - AESBlocksize) Step AESBlocksize
                ' Cipher takes exactly 16 bytes, so each block is first copied into the reused
                ' cipherIn buffer. Cipher returns a new array, which is copied to the same offset
                ' i in ecbOut.
                Array.Copy(ecbIn, i, cipherIn, 0, AESBlocksize)
                Array.Copy(Cipher(cipherIn), 0, ecbOut, i, AESBlocksize)
            Next

        Catch ex As Exception
            Throw
        End Try

        Return ecbOut

    End Function

    'Adds extra bytes, 0x00, to the incoming buffer to round out to X number of 16-byte
    'blocks for AES encryption.
    Private Function AddPad(ByVal bufferLength As Integer) As Integer

        ' Returns only the padded length, not a padded buffer. Example: 20 gives Int(20/16 + 1) =
        ' Int(2.25) = 2, so 32; 32 stays 32; and 0 stays 0.
        If bufferLength Mod AESBlocksize = 0 Then
            Return bufferLength
        Else
            Return CInt(Int(bufferLength / AESBlocksize + 1) * AESBlocksize)
        End If

    End Function

    ''' <summary>
    ''' Reverses Encrypt(String): Base64 to bytes, block decryption, then UTF-8 text with the
    ''' trailing zero padding removed. Any exception, such as a FormatException from malformed
    ''' Base64, is caught and shown in a message box rather than rethrown. In that case output was
    ''' never assigned, and Nothing is returned.
    ''' </summary>
    Public Function Decrypt(ByVal input As String) As String

        Dim algInput As Byte()
        Dim algOutput As Byte()
        Dim output As String

        Try
            ' Base64 decoding restores the padded ciphertext, whose length is a multiple of 16
            ' when it came from Encrypt.
            algInput = Convert.FromBase64String(input)
            algOutput = Decrypt(algInput)
            ' TrimEnd removes every trailing NUL character. That strips the padding, and it also
            ' strips any NUL characters that ended the original text.
            output = System.Text.Encoding.UTF8.GetString(algOutput).TrimEnd(ChrW(0))
        Catch ex As Exception
            MsgBox(ECRI1, MsgBoxStyle.Information, APPTITLE)
        End Try

        Return output

    End Function

    ''' <summary>
    ''' Splits the input into 16-byte blocks and runs InvCipher on each. No padding is removed here,
    ''' so the result has the same length as the input. If the length is not a multiple of 16, only
    ''' the whole blocks are decrypted and the tail of ecbOut stays zero. For example, with 20 bytes
    ''' one block is decrypted and bytes 16 to 19 are 0.
    ''' </summary>
    Public Function Decrypt(ByVal input As Byte()) As Byte()

        Dim i As Integer = 0
        Dim inputLen As Integer = input.Length
        Dim cipherIn(AESBlocksize - 1) As Byte
        ' Sized to the whole input up front and zero-filled. An empty input therefore yields an
        ' empty result without entering the loop.
        Dim ecbOut(input.Length - 1) As Byte

        Try
            For i = 0 To inputLen - AESBlocksize Step AESBlocksize
                Array.Copy(input, i, cipherIn, 0, AESBlocksize)
                Array.Copy(InvCipher(cipherIn), 0, ecbOut, i, AESBlocksize)
            Next
        Catch ex As Exception
            Throw
        End Try

        Return ecbOut

    End Function

    ''' <summary>
    ''' One block forward: load the bytes column by column into State, whiten with round key 0, and
    ''' run Nr-1 full rounds. A last round then runs without MixColumns, and State is read back out
    ''' in the same column order.
    ''' </summary>
    Private Function Cipher(ByVal input As Byte()) As Byte()
        'input is a 16-byte (128-bit) array
        'output is a 16-byte (128-bit) array
        'encipher input buffer and put into output buffer
        'The state is a 4 x Nb array of bytes.


        Dim output(AESBlocksize - 1) As Byte
        Dim i As Integer
        Dim j As Integer
        Dim Round As Integer

        Try
            'copy the input array into state
            ReDim State(3, Nb - 1)
            For i = 0 To 4 * Nb - 1
                ' Column-major load: byte i goes to row i Mod 4, column Int(i/4). For example,
                ' input(5) lands in State(1, 1) and input(12) in State(0, 3).
                State(i Mod 4, Int(i / 4)) = input(i)
            Next

            ' Round key 0 is the first four words of W2D, which for every key size are the first
            ' 16 key bytes.
            AddRoundKey(0)

            'loop thru the rounds
            For Round = 1 To Nr - 1
                ' One full round: byte substitution, row shifts, column mixing, then this round's
                ' key. The loop runs Nr-1 times, e.g. 9 times for a 128-bit key.
                SubBytes()
                ShiftRows()
                MixColumns()
                AddRoundKey(Round)
            Next

            ' The final round leaves out MixColumns. InvCipher matches this by starting with
            ' InvShiftRows and InvSubBytes, with no InvMixColumns before them.
            SubBytes()
            ShiftRows()
            AddRoundKey(Nr)

            'copy the state into the output array
            For j = 0 To 4 * Nb - 1
                output(j) = State(j Mod 4, Int(j / 4))
            Next

        Catch ex As Exception
            Throw
        End Try

        Return output

    End Function

    ''' <summary>
    ''' Undoes Cipher step for step in reverse. Round keys are applied from Nr down to 0, and within
    ''' each round the inverse steps run in the opposite order to Cipher's. InvMixColumns therefore
    ''' comes after AddRoundKey, because in Cipher MixColumns came before it.
    ''' </summary>
    Private Function InvCipher(ByVal input As Byte()) As Byte()

        Dim output(AESBlocksize - 1) As Byte
        Dim i As Integer
        Dim j As Integer
        Dim Round As Integer

        Try
            'copy the input array into state
            ReDim State(3, Nb - 1)
            For i = 0 To 4 * Nb - 1
                State(i Mod 4, Int(i / 4)) = input(i)
            Next

            ' Removing round key Nr first undoes the last thing Cipher did.
            AddRoundKey(Nr)

            'loop thru the rounds
            For Round = Nr - 1 To 1 Step -1
                ' InvShiftRows only moves bytes and InvSubBytes only changes each byte on its own,
                ' so swapping these two would give the same result.
                InvShiftRows()
                InvSubBytes()
                AddRoundKey(Round)
                InvMixColumns()
            Next

            InvShiftRows()
            InvSubBytes()
            AddRoundKey(0)

            'copy the state into the output array
            For j = 0 To 4 * Nb - 1
                ' Reads State out with the same row and column mapping used to load it, so the
                ' bytes come back in input order.
                output(j) = State(j Mod 4, Int(j / 4))
            Next

        Catch ex As Exception
            Throw
        End Try

        Return output

    End Function

    ''' <summary>
    ''' Picks Nk and Nr from the key size: 128 bits gives 4 words and 10 rounds, 192 gives 6 and 12,
    ''' and 256 gives 8 and 14.
    ''' </summary>
    Private Sub SelectMode(ByVal size As KeySize)
        ' The block is four columns of four bytes for every key size; only the key length and the
        ' round count vary.
        Nb = 4
        If size = KeySize.Bits128 Then
            Nk = 4
            Nr = 10
        ElseIf size = KeySize.Bits192 Then
            Nk = 6
            Nr = 12
        ElseIf size = KeySize.Bits256 Then
            Nk = 8
            Nr = 14
        End If
    End Sub

    Private Sub CreateSubstitutionTable()
        SubstitutionTable = New Byte(15, 15) {}
        ' Filled entry by entry. The entry at (r, c) is the substitute for the byte value r*16+c;
        ' for example, 0x53 looks up (5, 3) and gets 0xED.
        SubstitutionTable(0, 0) = &H63
        SubstitutionTable(0, 1) = &H7C
        SubstitutionTable(0, 2) = &H77
        SubstitutionTable(0, 3) = &H7B
        SubstitutionTable(0, 4) = &HF2
        SubstitutionTable(0, 5) = &H6B
        SubstitutionTable(0, 6) = &H6F
        SubstitutionTable(0, 7) = &HC5
        SubstitutionTable(0, 8) = &H30
        SubstitutionTable(0, 9) = &H1
        SubstitutionTable(0, 10) = &H67
        SubstitutionTable(0, 11) = &H2B
        SubstitutionTable(0, 12) = &HFE
        SubstitutionTable(0, 13) = &HD7
        SubstitutionTable(0, 14) = &HAB
        SubstitutionTable(0, 15) = &H76
        SubstitutionTable(1, 0) = &HCA
        SubstitutionTable(1, 1) = &H82
        SubstitutionTable(1, 2) = &HC9
        SubstitutionTable(1, 3) = &H7D
        SubstitutionTable(1, 4) = &HFA
        SubstitutionTable(1, 5) = &H59
        SubstitutionTable(1, 6) = &H47
        SubstitutionTable(1, 7) = &HF0
        SubstitutionTable(1, 8) = &HAD
        SubstitutionTable(1, 9) = &HD4
        SubstitutionTable(1, 10) = &HA2
        SubstitutionTable(1, 11) = &HAF
        SubstitutionTable(1, 12) = &H9C
        SubstitutionTable(1, 13) = &HA4
        SubstitutionTable(1, 14) = &H72
        SubstitutionTable(1, 15) = &HC0
        SubstitutionTable(2, 0) = &HB7
        SubstitutionTable(2, 1) = &HFD
        SubstitutionTable(2, 2) = &H93
        SubstitutionTable(2, 3) = &H26
        SubstitutionTable(2, 4) = &H36
        SubstitutionTable(2, 5) = &H3F
        SubstitutionTable(2, 6) = &HF7
        SubstitutionTable(2, 7) = &HCC
        SubstitutionTable(2, 8) = &H34
        SubstitutionTable(2, 9) = &HA5
        SubstitutionTable(2, 10) = &HE5
        SubstitutionTable(2, 11) = &HF1
        SubstitutionTable(2, 12) = &H71
        SubstitutionTable(2, 13) = &HD8
        SubstitutionTable(2, 14) = &H31
        SubstitutionTable(2, 15) = &H15
        SubstitutionTable(3, 0) = &H4
        SubstitutionTable(3, 1) = &HC7
        SubstitutionTable(3, 2) = &H23
        SubstitutionTable(3, 3) = &HC3
        SubstitutionTable(3, 4) = &H18
        SubstitutionTable(3, 5) = &H96
        SubstitutionTable(3, 6) = &H5
        SubstitutionTable(3, 7) = &H9A
        SubstitutionTable(3, 8) = &H7
        SubstitutionTable(3, 9) = &H12
        SubstitutionTable(3, 10) = &H80
        SubstitutionTable(3, 11) = &HE2
        SubstitutionTable(3, 12) = &HEB
        SubstitutionTable(3, 13) = &H27
        SubstitutionTable(3, 14) = &HB2
        SubstitutionTable(3, 15) = &H75
        SubstitutionTable(4, 0) = &H9
        SubstitutionTable(4, 1) = &H83
        SubstitutionTable(4, 2) = &H2C
        SubstitutionTable(4, 3) = &H1A
        SubstitutionTable(4, 4) = &H1B
        SubstitutionTable(4, 5) = &H6E
        SubstitutionTable(4, 6) = &H5A
        SubstitutionTable(4, 7) = &HA0
        SubstitutionTable(4, 8) = &H52
        SubstitutionTable(4, 9) = &H3B
        SubstitutionTable(4, 10) = &HD6
        SubstitutionTable(4, 11) = &HB3
        SubstitutionTable(4, 12) = &H29
        SubstitutionTable(4, 13) = &HE3
        SubstitutionTable(4, 14) = &H2F
        SubstitutionTable(4, 15) = &H84
        SubstitutionTable(5, 0) = &H53
        SubstitutionTable(5, 1) = &HD1
        SubstitutionTable(5, 2) = &H0
        SubstitutionTable(5, 3) = &HED
        SubstitutionTable(5, 4) = &H20
        SubstitutionTable(5, 5) = &HFC
        SubstitutionTable(5, 6) = &HB1
        SubstitutionTable(5, 7) = &H5B
        SubstitutionTable(5, 8) = &H6A
        SubstitutionTable(5, 9) = &HCB
        SubstitutionTable(5, 10) = &HBE
        SubstitutionTable(5, 11) = &H39
        SubstitutionTable(5, 12) = &H4A
        SubstitutionTable(5, 13) = &H4C
        SubstitutionTable(5, 14) = &H58
        SubstitutionTable(5, 15) = &HCF
        SubstitutionTable(6, 0) = &HD0
        SubstitutionTable(6, 1) = &HEF
        SubstitutionTable(6, 2) = &HAA
        SubstitutionTable(6, 3) = &HFB
        SubstitutionTable(6, 4) = &H43
        SubstitutionTable(6, 5) = &H4D
        SubstitutionTable(6, 6) = &H33
        SubstitutionTable(6, 7) = &H85
        SubstitutionTable(6, 8) = &H45
        SubstitutionTable(6, 9) = &HF9
        SubstitutionTable(6, 10) = &H2
        SubstitutionTable(6, 11) = &H7F
        SubstitutionTable(6, 12) = &H50
        SubstitutionTable(6, 13) = &H3C
        SubstitutionTable(6, 14) = &H9F
        SubstitutionTable(6, 15) = &HA8
        SubstitutionTable(7, 0) = &H51
        SubstitutionTable(7, 1) = &HA3
        SubstitutionTable(7, 2) = &H40
        SubstitutionTable(7, 3) = &H8F
        SubstitutionTable(7, 4) = &H92
        SubstitutionTable(7, 5) = &H9D
        SubstitutionTable(7, 6) = &H38
        SubstitutionTable(7, 7) = &HF5
        SubstitutionTable(7, 8) = &HBC
        SubstitutionTable(7, 9) = &HB6
        SubstitutionTable(7, 10) = &HDA
        SubstitutionTable(7, 11) = &H21
        SubstitutionTable(7, 12) = &H10
        SubstitutionTable(7, 13) = &HFF
        SubstitutionTable(7, 14) = &HF3
        SubstitutionTable(7, 15) = &HD2
        SubstitutionTable(8, 0) = &HCD
        SubstitutionTable(8, 1) = &HC
        SubstitutionTable(8, 2) = &H13
        SubstitutionTable(8, 3) = &HEC
        SubstitutionTable(8, 4) = &H5F
        SubstitutionTable(8, 5) = &H97
        SubstitutionTable(8, 6) = &H44
        SubstitutionTable(8, 7) = &H17
        SubstitutionTable(8, 8) = &HC4
        SubstitutionTable(8, 9) = &HA7
        SubstitutionTable(8, 10) = &H7E
        SubstitutionTable(8, 11) = &H3D
        SubstitutionTable(8, 12) = &H64
        SubstitutionTable(8, 13) = &H5D
        SubstitutionTable(8, 14) = &H19
        SubstitutionTable(8, 15) = &H73
        SubstitutionTable(9, 0) = &H60
        SubstitutionTable(9, 1) = &H81
        SubstitutionTable(9, 2) = &H4F
        SubstitutionTable(9, 3) = &HDC
        SubstitutionTable(9, 4) = &H22
        SubstitutionTable(9, 5) = &H2A
        SubstitutionTable(9, 6) = &H90
        SubstitutionTable(9, 7) = &H88
        SubstitutionTable(9, 8) = &H46
        SubstitutionTable(9, 9) = &HEE
        SubstitutionTable(9, 10) = &HB8
        SubstitutionTable(9, 11) = &H14
        SubstitutionTable(9, 12) = &HDE
        SubstitutionTable(9, 13) = &H5E
        SubstitutionTable(9, 14) = &HB
        SubstitutionTable(9, 15) = &HDB
        SubstitutionTable(10, 0) = &HE0
        SubstitutionTable(10, 1) = &H32
        SubstitutionTable(10, 2) = &H3A
        SubstitutionTable(10, 3) = &HA
        SubstitutionTable(10, 4) = &H49
        SubstitutionTable(10, 5) = &H6
        SubstitutionTable(10, 6) = &H24
        SubstitutionTable(10, 7) = &H5C
        SubstitutionTable(10, 8) = &HC2
        SubstitutionTable(10, 9) = &HD3
        SubstitutionTable(10, 10) = &HAC
        SubstitutionTable(10, 11) = &H62
        SubstitutionTable(10, 12) = &H91
        SubstitutionTable(10, 13) = &H95
        SubstitutionTable(10, 14) = &HE4
        SubstitutionTable(10, 15) = &H79
        SubstitutionTable(11, 0) = &HE7
        SubstitutionTable(11, 1) = &HC8
        SubstitutionTable(11, 2) = &H37
        SubstitutionTable(11, 3) = &H6D
        SubstitutionTable(11, 4) = &H8D
        SubstitutionTable(11, 5) = &HD5
        SubstitutionTable(11, 6) = &H4E
        SubstitutionTable(11, 7) = &HA9
        SubstitutionTable(11, 8) = &H6C
        SubstitutionTable(11, 9) = &H56
        SubstitutionTable(11, 10) = &HF4
        SubstitutionTable(11, 11) = &HEA
        SubstitutionTable(11, 12) = &H65
        SubstitutionTable(11, 13) = &H7A
        SubstitutionTable(11, 14) = &HAE
        SubstitutionTable(11, 15) = &H8
        SubstitutionTable(12, 0) = &HBA
        SubstitutionTable(12, 1) = &H78
        SubstitutionTable(12, 2) = &H25
        SubstitutionTable(12, 3) = &H2E
        SubstitutionTable(12, 4) = &H1C
        SubstitutionTable(12, 5) = &HA6
        SubstitutionTable(12, 6) = &HB4
        SubstitutionTable(12, 7) = &HC6
        SubstitutionTable(12, 8) = &HE8
        SubstitutionTable(12, 9) = &HDD
        SubstitutionTable(12, 10) = &H74
        SubstitutionTable(12, 11) = &H1F
        SubstitutionTable(12, 12) = &H4B
        SubstitutionTable(12, 13) = &HBD
        SubstitutionTable(12, 14) = &H8B
        SubstitutionTable(12, 15) = &H8A
        SubstitutionTable(13, 0) = &H70
        SubstitutionTable(13, 1) = &H3E
        SubstitutionTable(13, 2) = &HB5
        SubstitutionTable(13, 3) = &H66
        SubstitutionTable(13, 4) = &H48
        SubstitutionTable(13, 5) = &H3
        SubstitutionTable(13, 6) = &HF6
        SubstitutionTable(13, 7) = &HE
        SubstitutionTable(13, 8) = &H61
        SubstitutionTable(13, 9) = &H35
        SubstitutionTable(13, 10) = &H57
        SubstitutionTable(13, 11) = &HB9
        SubstitutionTable(13, 12) = &H86
        SubstitutionTable(13, 13) = &HC1
        SubstitutionTable(13, 14) = &H1D
        SubstitutionTable(13, 15) = &H9E
        SubstitutionTable(14, 0) = &HE1
        SubstitutionTable(14, 1) = &HF8
        SubstitutionTable(14, 2) = &H98
        SubstitutionTable(14, 3) = &H11
        SubstitutionTable(14, 4) = &H69
        SubstitutionTable(14, 5) = &HD9
        SubstitutionTable(14, 6) = &H8E
        SubstitutionTable(14, 7) = &H94
        SubstitutionTable(14, 8) = &H9B
        SubstitutionTable(14, 9) = &H1E
        SubstitutionTable(14, 10) = &H87
        SubstitutionTable(14, 11) = &HE9
        SubstitutionTable(14, 12) = &HCE
        SubstitutionTable(14, 13) = &H55
        SubstitutionTable(14, 14) = &H28
        SubstitutionTable(14, 15) = &HDF
        SubstitutionTable(15, 0) = &H8C
        SubstitutionTable(15, 1) = &HA1
        SubstitutionTable(15, 2) = &H89
        SubstitutionTable(15, 3) = &HD
        SubstitutionTable(15, 4) = &HBF
        SubstitutionTable(15, 5) = &HE6
        SubstitutionTable(15, 6) = &H42
        SubstitutionTable(15, 7) = &H68
        SubstitutionTable(15, 8) = &H41
        SubstitutionTable(15, 9) = &H99
        SubstitutionTable(15, 10) = &H2D
        SubstitutionTable(15, 11) = &HF
        SubstitutionTable(15, 12) = &HB0
        SubstitutionTable(15, 13) = &H54
        SubstitutionTable(15, 14) = &HBB
        SubstitutionTable(15, 15) = &H16
    End Sub

    Private Sub CreateInverseSubstitutionTable()

        InverseSubstitutionTable = New Byte(15, 15) {}
        ' Entry (r, c) holds the byte that SubstitutionTable maps to r*16+c. For example, 0xED
        ' looks up (14, 13) and gets 0x53, which reverses the SubstitutionTable example.
        InverseSubstitutionTable(0, 0) = &H52
        InverseSubstitutionTable(0, 1) = &H9
        InverseSubstitutionTable(0, 2) = &H6A
        InverseSubstitutionTable(0, 3) = &HD5
        InverseSubstitutionTable(0, 4) = &H30
        InverseSubstitutionTable(0, 5) = &H36
        InverseSubstitutionTable(0, 6) = &HA5
        InverseSubstitutionTable(0, 7) = &H38
        InverseSubstitutionTable(0, 8) = &HBF
        InverseSubstitutionTable(0, 9) = &H40
        InverseSubstitutionTable(0, 10) = &HA3
        InverseSubstitutionTable(0, 11) = &H9E
        InverseSubstitutionTable(0, 12) = &H81
        InverseSubstitutionTable(0, 13) = &HF3
        InverseSubstitutionTable(0, 14) = &HD7
        InverseSubstitutionTable(0, 15) = &HFB
        InverseSubstitutionTable(1, 0) = &H7C
        InverseSubstitutionTable(1, 1) = &HE3
        InverseSubstitutionTable(1, 2) = &H39
        InverseSubstitutionTable(1, 3) = &H82
        InverseSubstitutionTable(1, 4) = &H9B
        InverseSubstitutionTable(1, 5) = &H2F
        InverseSubstitutionTable(1, 6) = &HFF
        InverseSubstitutionTable(1, 7) = &H87
        InverseSubstitutionTable(1, 8) = &H34
        InverseSubstitutionTable(1, 9) = &H8E
        InverseSubstitutionTable(1, 10) = &H43
        InverseSubstitutionTable(1, 11) = &H44
        InverseSubstitutionTable(1, 12) = &HC4
        InverseSubstitutionTable(1, 13) = &HDE
        InverseSubstitutionTable(1, 14) = &HE9
        InverseSubstitutionTable(1, 15) = &HCB
        InverseSubstitutionTable(2, 0) = &H54
        InverseSubstitutionTable(2, 1) = &H7B
        InverseSubstitutionTable(2, 2) = &H94
        InverseSubstitutionTable(2, 3) = &H32
        InverseSubstitutionTable(2, 4) = &HA6
        InverseSubstitutionTable(2, 5) = &HC2
        InverseSubstitutionTable(2, 6) = &H23
        InverseSubstitutionTable(2, 7) = &H3D
        InverseSubstitutionTable(2, 8) = &HEE
        InverseSubstitutionTable(2, 9) = &H4C
        InverseSubstitutionTable(2, 10) = &H95
        InverseSubstitutionTable(2, 11) = &HB
        InverseSubstitutionTable(2, 12) = &H42
        InverseSubstitutionTable(2, 13) = &HFA
        InverseSubstitutionTable(2, 14) = &HC3
        InverseSubstitutionTable(2, 15) = &H4E
        InverseSubstitutionTable(3, 0) = &H8
        InverseSubstitutionTable(3, 1) = &H2E
        InverseSubstitutionTable(3, 2) = &HA1
        InverseSubstitutionTable(3, 3) = &H66
        InverseSubstitutionTable(3, 4) = &H28
        InverseSubstitutionTable(3, 5) = &HD9
        InverseSubstitutionTable(3, 6) = &H24
        InverseSubstitutionTable(3, 7) = &HB2
        InverseSubstitutionTable(3, 8) = &H76
        InverseSubstitutionTable(3, 9) = &H5B
        InverseSubstitutionTable(3, 10) = &HA2
        InverseSubstitutionTable(3, 11) = &H49
        InverseSubstitutionTable(3, 12) = &H6D
        InverseSubstitutionTable(3, 13) = &H8B
        InverseSubstitutionTable(3, 14) = &HD1
        InverseSubstitutionTable(3, 15) = &H25
        InverseSubstitutionTable(4, 0) = &H72
        InverseSubstitutionTable(4, 1) = &HF8
        InverseSubstitutionTable(4, 2) = &HF6
        InverseSubstitutionTable(4, 3) = &H64
        InverseSubstitutionTable(4, 4) = &H86
        InverseSubstitutionTable(4, 5) = &H68
        InverseSubstitutionTable(4, 6) = &H98
        InverseSubstitutionTable(4, 7) = &H16
        InverseSubstitutionTable(4, 8) = &HD4
        InverseSubstitutionTable(4, 9) = &HA4
        InverseSubstitutionTable(4, 10) = &H5C
        InverseSubstitutionTable(4, 11) = &HCC
        InverseSubstitutionTable(4, 12) = &H5D
        InverseSubstitutionTable(4, 13) = &H65
        InverseSubstitutionTable(4, 14) = &HB6
        InverseSubstitutionTable(4, 15) = &H92
        InverseSubstitutionTable(5, 0) = &H6C
        InverseSubstitutionTable(5, 1) = &H70
        InverseSubstitutionTable(5, 2) = &H48
        InverseSubstitutionTable(5, 3) = &H50
        InverseSubstitutionTable(5, 4) = &HFD
        InverseSubstitutionTable(5, 5) = &HED
        InverseSubstitutionTable(5, 6) = &HB9
        InverseSubstitutionTable(5, 7) = &HDA
        InverseSubstitutionTable(5, 8) = &H5E
        InverseSubstitutionTable(5, 9) = &H15
        InverseSubstitutionTable(5, 10) = &H46
        InverseSubstitutionTable(5, 11) = &H57
        InverseSubstitutionTable(5, 12) = &HA7
        InverseSubstitutionTable(5, 13) = &H8D
        InverseSubstitutionTable(5, 14) = &H9D
        InverseSubstitutionTable(5, 15) = &H84
        InverseSubstitutionTable(6, 0) = &H90
        InverseSubstitutionTable(6, 1) = &HD8
        InverseSubstitutionTable(6, 2) = &HAB
        InverseSubstitutionTable(6, 3) = &H0
        InverseSubstitutionTable(6, 4) = &H8C
        InverseSubstitutionTable(6, 5) = &HBC
        InverseSubstitutionTable(6, 6) = &HD3
        InverseSubstitutionTable(6, 7) = &HA
        InverseSubstitutionTable(6, 8) = &HF7
        InverseSubstitutionTable(6, 9) = &HE4
        InverseSubstitutionTable(6, 10) = &H58
        InverseSubstitutionTable(6, 11) = &H5
        InverseSubstitutionTable(6, 12) = &HB8
        InverseSubstitutionTable(6, 13) = &HB3
        InverseSubstitutionTable(6, 14) = &H45
        InverseSubstitutionTable(6, 15) = &H6
        InverseSubstitutionTable(7, 0) = &HD0
        InverseSubstitutionTable(7, 1) = &H2C
        InverseSubstitutionTable(7, 2) = &H1E
        InverseSubstitutionTable(7, 3) = &H8F
        InverseSubstitutionTable(7, 4) = &HCA
        InverseSubstitutionTable(7, 5) = &H3F
        InverseSubstitutionTable(7, 6) = &HF
        InverseSubstitutionTable(7, 7) = &H2
        InverseSubstitutionTable(7, 8) = &HC1
        InverseSubstitutionTable(7, 9) = &HAF
        InverseSubstitutionTable(7, 10) = &HBD
        InverseSubstitutionTable(7, 11) = &H3
        InverseSubstitutionTable(7, 12) = &H1
        InverseSubstitutionTable(7, 13) = &H13
        InverseSubstitutionTable(7, 14) = &H8A
        InverseSubstitutionTable(7, 15) = &H6B
        InverseSubstitutionTable(8, 0) = &H3A
        InverseSubstitutionTable(8, 1) = &H91
        InverseSubstitutionTable(8, 2) = &H11
        InverseSubstitutionTable(8, 3) = &H41
        InverseSubstitutionTable(8, 4) = &H4F
        InverseSubstitutionTable(8, 5) = &H67
        InverseSubstitutionTable(8, 6) = &HDC
        InverseSubstitutionTable(8, 7) = &HEA
        InverseSubstitutionTable(8, 8) = &H97
        InverseSubstitutionTable(8, 9) = &HF2
        InverseSubstitutionTable(8, 10) = &HCF
        InverseSubstitutionTable(8, 11) = &HCE
        InverseSubstitutionTable(8, 12) = &HF0
        InverseSubstitutionTable(8, 13) = &HB4
        InverseSubstitutionTable(8, 14) = &HE6
        InverseSubstitutionTable(8, 15) = &H73
        InverseSubstitutionTable(9, 0) = &H96
        InverseSubstitutionTable(9, 1) = &HAC
        InverseSubstitutionTable(9, 2) = &H74
        InverseSubstitutionTable(9, 3) = &H22
        InverseSubstitutionTable(9, 4) = &HE7
        InverseSubstitutionTable(9, 5) = &HAD
        InverseSubstitutionTable(9, 6) = &H35
        InverseSubstitutionTable(9, 7) = &H85
        InverseSubstitutionTable(9, 8) = &HE2
        InverseSubstitutionTable(9, 9) = &HF9
        InverseSubstitutionTable(9, 10) = &H37
        InverseSubstitutionTable(9, 11) = &HE8
        InverseSubstitutionTable(9, 12) = &H1C
        InverseSubstitutionTable(9, 13) = &H75
        InverseSubstitutionTable(9, 14) = &HDF
        InverseSubstitutionTable(9, 15) = &H6E
        InverseSubstitutionTable(10, 0) = &H47
        InverseSubstitutionTable(10, 1) = &HF1
        InverseSubstitutionTable(10, 2) = &H1A
        InverseSubstitutionTable(10, 3) = &H71
        InverseSubstitutionTable(10, 4) = &H1D
        InverseSubstitutionTable(10, 5) = &H29
        InverseSubstitutionTable(10, 6) = &HC5
        InverseSubstitutionTable(10, 7) = &H89
        InverseSubstitutionTable(10, 8) = &H6F
        InverseSubstitutionTable(10, 9) = &HB7
        InverseSubstitutionTable(10, 10) = &H62
        InverseSubstitutionTable(10, 11) = &HE
        InverseSubstitutionTable(10, 12) = &HAA
        InverseSubstitutionTable(10, 13) = &H18
        InverseSubstitutionTable(10, 14) = &HBE
        InverseSubstitutionTable(10, 15) = &H1B
        InverseSubstitutionTable(11, 0) = &HFC
        InverseSubstitutionTable(11, 1) = &H56
        InverseSubstitutionTable(11, 2) = &H3E
        InverseSubstitutionTable(11, 3) = &H4B
        InverseSubstitutionTable(11, 4) = &HC6
        InverseSubstitutionTable(11, 5) = &HD2
        InverseSubstitutionTable(11, 6) = &H79
        InverseSubstitutionTable(11, 7) = &H20
        InverseSubstitutionTable(11, 8) = &H9A
        InverseSubstitutionTable(11, 9) = &HDB
        InverseSubstitutionTable(11, 10) = &HC0
        InverseSubstitutionTable(11, 11) = &HFE
        InverseSubstitutionTable(11, 12) = &H78
        InverseSubstitutionTable(11, 13) = &HCD
        InverseSubstitutionTable(11, 14) = &H5A
        InverseSubstitutionTable(11, 15) = &HF4
        InverseSubstitutionTable(12, 0) = &H1F
        InverseSubstitutionTable(12, 1) = &HDD
        InverseSubstitutionTable(12, 2) = &HA8
        InverseSubstitutionTable(12, 3) = &H33
        InverseSubstitutionTable(12, 4) = &H88
        InverseSubstitutionTable(12, 5) = &H7
        InverseSubstitutionTable(12, 6) = &HC7
        InverseSubstitutionTable(12, 7) = &H31
        InverseSubstitutionTable(12, 8) = &HB1
        InverseSubstitutionTable(12, 9) = &H12
        InverseSubstitutionTable(12, 10) = &H10
        InverseSubstitutionTable(12, 11) = &H59
        InverseSubstitutionTable(12, 12) = &H27
        InverseSubstitutionTable(12, 13) = &H80
        InverseSubstitutionTable(12, 14) = &HEC
        InverseSubstitutionTable(12, 15) = &H5F
        InverseSubstitutionTable(13, 0) = &H60
        InverseSubstitutionTable(13, 1) = &H51
        InverseSubstitutionTable(13, 2) = &H7F
        InverseSubstitutionTable(13, 3) = &HA9
        InverseSubstitutionTable(13, 4) = &H19
        InverseSubstitutionTable(13, 5) = &HB5
        InverseSubstitutionTable(13, 6) = &H4A
        InverseSubstitutionTable(13, 7) = &HD
        InverseSubstitutionTable(13, 8) = &H2D
        InverseSubstitutionTable(13, 9) = &HE5
        InverseSubstitutionTable(13, 10) = &H7A
        InverseSubstitutionTable(13, 11) = &H9F
        InverseSubstitutionTable(13, 12) = &H93
        InverseSubstitutionTable(13, 13) = &HC9
        InverseSubstitutionTable(13, 14) = &H9C
        InverseSubstitutionTable(13, 15) = &HEF
        InverseSubstitutionTable(14, 0) = &HA0
        InverseSubstitutionTable(14, 1) = &HE0
        InverseSubstitutionTable(14, 2) = &H3B
        InverseSubstitutionTable(14, 3) = &H4D
        InverseSubstitutionTable(14, 4) = &HAE
        InverseSubstitutionTable(14, 5) = &H2A
        InverseSubstitutionTable(14, 6) = &HF5
        InverseSubstitutionTable(14, 7) = &HB0
        InverseSubstitutionTable(14, 8) = &HC8
        InverseSubstitutionTable(14, 9) = &HEB
        InverseSubstitutionTable(14, 10) = &HBB
        InverseSubstitutionTable(14, 11) = &H3C
        InverseSubstitutionTable(14, 12) = &H83
        InverseSubstitutionTable(14, 13) = &H53
        InverseSubstitutionTable(14, 14) = &H99
        InverseSubstitutionTable(14, 15) = &H61
        InverseSubstitutionTable(15, 0) = &H17
        InverseSubstitutionTable(15, 1) = &H2B
        InverseSubstitutionTable(15, 2) = &H4
        InverseSubstitutionTable(15, 3) = &H7E
        InverseSubstitutionTable(15, 4) = &HBA
        InverseSubstitutionTable(15, 5) = &H77
        InverseSubstitutionTable(15, 6) = &HD6
        InverseSubstitutionTable(15, 7) = &H26
        InverseSubstitutionTable(15, 8) = &HE1
        InverseSubstitutionTable(15, 9) = &H69
        InverseSubstitutionTable(15, 10) = &H14
        InverseSubstitutionTable(15, 11) = &H63
        InverseSubstitutionTable(15, 12) = &H55
        InverseSubstitutionTable(15, 13) = &H21
        InverseSubstitutionTable(15, 14) = &HC
        InverseSubstitutionTable(15, 15) = &H7D

    End Sub

    Private Sub CreateRcon()
        ' Eleven rows of four bytes. CreateW reads row j/Nk only when j is a multiple of Nk. That
        ' row index reaches at most 10 for Nk = 4, 8 for Nk = 6 and 7 for Nk = 8.
        Rcon = New Byte(10, 3) {}
        Rcon(0, 0) = 0
        Rcon(0, 1) = 0
        Rcon(0, 2) = 0
        Rcon(0, 3) = 0
        Rcon(1, 0) = 1
        Rcon(1, 1) = 0
        Rcon(1, 2) = 0
        Rcon(1, 3) = 0
        Rcon(2, 0) = 2
        Rcon(2, 1) = 0
        Rcon(2, 2) = 0
        Rcon(2, 3) = 0
        Rcon(3, 0) = 4
        Rcon(3, 1) = 0
        Rcon(3, 2) = 0
        Rcon(3, 3) = 0
        Rcon(4, 0) = 8
        Rcon(4, 1) = 0
        Rcon(4, 2) = 0
        Rcon(4, 3) = 0
        Rcon(5, 0) = 16
        Rcon(5, 1) = 0
        Rcon(5, 2) = 0
        Rcon(5, 3) = 0
        Rcon(6, 0) = 32
        Rcon(6, 1) = 0
        Rcon(6, 2) = 0
        Rcon(6, 3) = 0
        Rcon(7, 0) = 64
        Rcon(7, 1) = 0
        Rcon(7, 2) = 0
        Rcon(7, 3) = 0
        Rcon(8, 0) = 128
        Rcon(8, 1) = 0
        Rcon(8, 2) = 0
        Rcon(8, 3) = 0
        ' From row 1 on, each first byte is xtime of the one before: 1, 2, 4 up to 128. Doubling
        ' 128 drops bit 7 and XORs in 0x1B, giving 27, and xtime(27) = 54.
        Rcon(9, 0) = 27
        Rcon(9, 1) = 0
        Rcon(9, 2) = 0
        Rcon(9, 3) = 0
        Rcon(10, 0) = 54
        Rcon(10, 1) = 0
        Rcon(10, 2) = 0
        Rcon(10, 3) = 0
    End Sub

    ''' <summary>
    ''' XORs the round key into State. Column j takes word Round*4 + j of W2D, and row i takes byte
    ''' i of that word. XOR is its own inverse, so the same method removes a round key in InvCipher.
    ''' </summary>
    Private Sub AddRoundKey(ByVal Round As Integer)
        Dim i As Integer
        Dim j As Integer
        For i = 0 To 3
            For j = 0 To 3
                ' For example, in round 1 column 2 uses W2D row 6, so State(3, 2) is XORed with
                ' W2D(6, 3).
                State(i, j) = State(i, j) Xor W2D(Round * 4 + j, i)
            Next j
        Next i
    End Sub

    Private Sub SubBytes()
        Dim i As Integer
        Dim j As Integer
        For i = 0 To 3
            For j = 0 To 3
                ' Byte >> 4 gives the high nibble (0 to 15) for the row, and And &HF gives the low
                ' nibble for the column. Every byte value therefore has exactly one table entry.
                State(i, j) = SubstitutionTable((State(i, j) >> 4), (State(i, j) And &HF))
            Next j
        Next i
    End Sub

    Private Sub InvSubBytes()
        Dim i As Integer
        Dim j As Integer
        For i = 0 To 3
            For j = 0 To 3
                ' Uses the same nibble split as SubBytes but reads the inverse table, as the pair
                ' 0x53 to 0xED and 0xED back to 0x53 shows.
                State(i, j) = InverseSubstitutionTable((State(i, j) >> 4), (State(i, j) And &HF))
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Key expansion. The first Nk words are the key itself, and every later word j is word j-Nk
    ''' XORed with a transformed copy of word j-1. It needs Key, Nk, Nb, Nr, SubstitutionTable and
    ''' Rcon to be set first, which Init's call order provides.
    ''' </summary>
    Private Sub CreateW()
        Dim i As Integer
        Dim j As Integer
        Dim temp() As Byte
        ' Nb*(Nr+1) words: 44 for 128-bit, 52 for 192-bit and 60 for 256-bit keys. That is enough
        ' for Nr+1 round keys of four words each.
        W2D = New Byte(Nb * (Nr + 1) - 1, 3) {}
        'populate the first Nk words with the cipher key
        For i = 0 To Nk - 1
            W2D(i, 0) = Key(4 * i)
            W2D(i, 1) = Key(4 * i + 1)
            W2D(i, 2) = Key(4 * i + 2)
            W2D(i, 3) = Key(4 * i + 3)
        Next i
        ' temp receives a copy of the previous word before any change, so RotWord and SubWord
        ' never alter the schedule itself.
        temp = New Byte(3) {}
        For j = Nk To Nb * (Nr + 1) - 1
            temp(0) = W2D(j - 1, 0)
            temp(1) = W2D(j - 1, 1)
            temp(2) = W2D(j - 1, 2)
            temp(3) = W2D(j - 1, 3)
            ' At each multiple of Nk, the word is rotated and substituted, and its first byte is
            ' XORed with Rcon(j/Nk). Example with Nk = 4 and j = 4: temp = SubWord(RotWord(w3)),
            ' temp(0) is XORed with 1, then w4 = w0 XOR temp.
            If j Mod Nk = 0 Then
                temp = SubWord(RotWord(temp))
                temp(0) = temp(0) Xor Rcon(CInt(j / Nk), 0)
                temp(1) = temp(1) Xor Rcon(CInt(j / Nk), 1)
                temp(2) = temp(2) Xor Rcon(CInt(j / Nk), 2)
                temp(3) = temp(3) Xor Rcon(CInt(j / Nk), 3)
            ElseIf Nk > 6 AndAlso j Mod Nk = 4 Then
                temp = SubWord(temp)
            End If
            ' Each new word depends on the word Nk positions back and on the one just before it,
            ' so the loop must run in increasing j.
            W2D(j, 0) = W2D(j - Nk, 0) Xor temp(0)
            W2D(j, 1) = W2D(j - Nk, 1) Xor temp(1)
            W2D(j, 2) = W2D(j - Nk, 2) Xor temp(2)
            W2D(j, 3) = W2D(j - Nk, 3) Xor temp(3)
        Next j
    End Sub

    ''' <summary>
    ''' Returns a new array with each of the four bytes passed through SubstitutionTable; the input
    ''' array is left unchanged.
    ''' </summary>
    Private Function SubWord(ByVal input As Byte()) As Byte()
        Dim newVal(3) As Byte
        newVal(0) = SubstitutionTable((input(0) >> 4), (input(0) And &HF))
        newVal(1) = SubstitutionTable((input(1) >> 4), (input(1) And &HF))
        newVal(2) = SubstitutionTable((input(2) >> 4), (input(2) And &HF))
        newVal(3) = SubstitutionTable((input(3) >> 4), (input(3) And &HF))
        Return newVal
    End Function

    'all this function does is shift all the elements of the array to the left by one element
    'the first element becomes the last element
    Private Function RotWord(ByVal input As Byte()) As Byte()
        ' Builds a new array rather than rotating in place, so the caller's temp is not modified.
        ' For example, {a, b, c, d} becomes {b, c, d, a}.
        Dim newVal(3) As Byte
        newVal(0) = input(1)
        newVal(1) = input(2)
        newVal(2) = input(3)
        newVal(3) = input(0)
        Return newVal
    End Function

    'shifts row r of the state array by r elements to the right
    Private Sub InvShiftRows()
        ' Copies State first, because writing into it directly would overwrite bytes that still
        ' have to be moved. Row 0 is skipped and stays put. Row i moves i places right; for
        ' example, row 1 [a, b, c, d] becomes [d, a, b, c].
        Dim temp(3, 3) As Byte
        Dim i, j As Integer
        For i = 0 To 3
            For j = 0 To 3
                temp(i, j) = State(i, j)
            Next j
        Next i
        For i = 1 To 3
            For j = 0 To 3
                State(i, (j + i) Mod Nb) = temp(i, j)
            Next j
        Next i
    End Sub

    'shifts row r of the state array by r elements to the left
    Private Sub ShiftRows()
        ' Row i moves i places left, reading from the copy so no source byte is lost. For example,
        ' row 2 [a, b, c, d] becomes [c, d, a, b] and row 3 becomes [d, a, b, c]. InvShiftRows
        ' reverses each of these moves.
        Dim temp(3, 3) As Byte
        Dim i, j As Integer
        For i = 0 To 3
            For j = 0 To 3
                temp(i, j) = State(i, j)
            Next j
        Next i
        For i = 1 To 3
            For j = 0 To 3
                State(i, j) = temp(i, (j + i) Mod Nb)
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Mixes each column on its own. Each new byte is a GF(2^8) sum, using XOR, of the four old
    ''' bytes multiplied by 2, 3, 1 and 1, with the coefficients rotating one place per row. temp
    ''' keeps the original column so every row uses the values from before mixing.
    ''' </summary>
    Private Sub MixColumns()
        Dim temp(3, 3) As Byte
        Dim i, j As Integer
        For i = 0 To 3
            For j = 0 To 3
                temp(i, j) = State(i, j)
            Next j
        Next i
        For j = 0 To 3
            State(0, j) = (xtime(temp(0, j)) Xor xtime3(temp(1, j)) Xor xtime1(temp(2, j)) Xor xtime1(temp(3, j)))
            State(1, j) = (xtime1(temp(0, j)) Xor xtime(temp(1, j)) Xor xtime3(temp(2, j)) Xor xtime1(temp(3, j)))
            State(2, j) = (xtime1(temp(0, j)) Xor xtime1(temp(1, j)) Xor xtime(temp(2, j)) Xor xtime3(temp(3, j)))
            State(3, j) = (xtime3(temp(0, j)) Xor xtime1(temp(1, j)) Xor xtime1(temp(2, j)) Xor xtime(temp(3, j)))
        Next j

    End Sub

    ''' <summary>
    ''' Undoes MixColumns with the coefficients 14, 11, 13 and 9 in the same rotating pattern,
    ''' computed by xtimeE, xtimeB, xtimeD and xtime9. temp again holds the unmixed column.
    ''' </summary>
    Private Sub InvMixColumns()
        Dim temp(3, 3) As Byte
        Dim i, j As Integer
        For i = 0 To 3
            For j = 0 To 3
                temp(i, j) = State(i, j)
            Next j
        Next i
        For j = 0 To 3
            State(0, j) = (xtimeE(temp(0, j)) Xor xtimeB(temp(1, j)) Xor xtimeD(temp(2, j)) Xor xtime9(temp(3, j)))
            State(1, j) = (xtime9(temp(0, j)) Xor xtimeE(temp(1, j)) Xor xtimeB(temp(2, j)) Xor xtimeD(temp(3, j)))
            State(2, j) = (xtimeD(temp(0, j)) Xor xtime9(temp(1, j)) Xor xtimeE(temp(2, j)) Xor xtimeB(temp(3, j)))
            State(3, j) = (xtimeB(temp(0, j)) Xor xtimeD(temp(1, j)) Xor xtime9(temp(2, j)) Xor xtimeE(temp(3, j)))
        Next j
    End Sub

    ''' <summary>
    ''' Multiplication by 1; it keeps the four MixColumns formulas uniform.
    ''' </summary>
    Private Shared Function xtime1(ByVal x As Byte) As Byte
        Return x
    End Function

    ''' <summary>
    ''' Multiplies by 2 in GF(2^8). Shifting a Byte left discards bit 7, and when that bit was set
    ''' the result is reduced by XOR with 0x1B. Example: 0x57 becomes 0xAE, and 0xAE becomes 0x5C
    ''' XOR 0x1B = 0x47.
    ''' </summary>
    Private Shared Function xtime(ByVal x As Byte) As Byte
        ' Values below 0x80 have bit 7 clear, so the shift loses no bit and no reduction is
        ' needed.
        If x < &H80 Then
            Return x << 1
        Else
            'the 5 low bits of 1B (00011011)
            Return CType(((x << 1) Xor &H1B), Byte)
        End If
    End Function

    ''' <summary>
    ''' 3x = 2x XOR x, because XOR is addition in GF(2^8).
    ''' </summary>
    Private Shared Function xtime3(ByVal x As Byte) As Byte
        Return (xtime(x) Xor x)
    End Function

    ''' <summary>
    ''' 9x = 8x XOR x, with 8x coming from three doublings.
    ''' </summary>
    Private Shared Function xtime9(ByVal x As Byte) As Byte
        Return (xtime(xtime(xtime(x))) Xor x)
    End Function

    ''' <summary>
    ''' 11x = 8x XOR 2x XOR x.
    ''' </summary>
    Private Shared Function xtimeB(ByVal x As Byte) As Byte
        Return (xtime(xtime(xtime(x))) Xor xtime(x) Xor x)
    End Function

    ''' <summary>
    ''' 13x = 8x XOR 4x XOR x.
    ''' </summary>
    Private Shared Function xtimeD(ByVal x As Byte) As Byte
        Return (xtime(xtime(xtime(x))) Xor xtime(xtime(x)) Xor x)
    End Function

    ''' <summary>
    ''' 14x = 8x XOR 4x XOR 2x.
    ''' </summary>
    Private Shared Function xtimeE(ByVal x As Byte) As Byte
        Return (xtime(xtime(xtime(x))) Xor xtime(xtime(x)) Xor xtime(x))
    End Function

End Class
