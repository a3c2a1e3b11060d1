'the program's constants that clsAESV2 shows when text can't be decrypted
Public Module modConstants

    Public Const APPTITLE As String = "Telvodex"
    Public Const ECRI1 As String = "The text could not be decrypted."

End Module
