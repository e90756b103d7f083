Namespace SymphonyReceiptPrinterStar
    ' The control characters that the Star printer codes are built from.
    Module ControlCodes
        Friend Const ESC As String = Chr(27)
        Friend Const GS As String = Chr(29)
        Friend Const LF As String = Chr(10)
    End Module
End Namespace
