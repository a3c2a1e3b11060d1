'example: encrypts or decrypts one text with clsAESV2
Module modMain

    Sub Main(ByVal args As String())
        Dim strUsage As String = "usage: example.exe <Bits128|Bits192|Bits256> <password> <encrypt|decrypt> <text>"
        Dim strResult As String

        If args.Length < 4 Then
            Console.WriteLine(strUsage)
            Return
        End If

        Dim size As clsAESV2.KeySize = CType([Enum].Parse(GetType(clsAESV2.KeySize), args(0)), clsAESV2.KeySize)
        Using aes As New clsAESV2(size, args(1))
            Select Case args(2)
                Case "encrypt"
                    Console.WriteLine(aes.Encrypt(args(3)))
                Case "decrypt"
                    'Nothing when the text can't be decrypted: clsAESV2 has shown its message box
                    strResult = aes.Decrypt(args(3))
                    If strResult IsNot Nothing Then Console.WriteLine(strResult)
                Case Else
                    Console.WriteLine(strUsage)
            End Select
        End Using
    End Sub

End Module
