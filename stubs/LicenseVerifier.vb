' Stand-in for the licence check of the OCR engine that PdfOcrWorker (004_TelvoTraDrasaRel) unlocks
' with a licence key when it starts. The engine's licensing is not in the repository and is not
' rebuilt here: this stand-in holds no licence and refuses every check, so the worker logs the
' refusal as it does when the licence is not valid. It is linked into the project that calls it.

Friend NotInheritable Class LicenseVerifier

    Public Sub New(ByVal license As String)
    End Sub

    ''' <summary>
    ''' 1 when the licence unlocks the engine; here never.
    ''' </summary>
    Public Function CheckLicense(ByVal key As String) As Integer
        Return 0
    End Function

End Class
