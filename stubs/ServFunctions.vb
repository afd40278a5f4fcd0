' Stands in for the host's library Mellaria.SAF.ServFunctions: the host's language and small helpers.
Namespace Mellaria.SAF.ServFunctions
    Public Enum languages
        langEng = 0
        langEst = 1
        langRus = 2
    End Enum

    Public Class SAFServFunctions
        ''' <summary>The host's language; English until the host sets it.</summary>
        Public Shared Property SAFLang As languages = languages.langEng

        ''' <summary>Half away from zero on the decimal value, so 12.345 gives 12.35.</summary>
        Public Shared Function Round(ByVal Value As Double, ByVal Digits As Integer) As Double
            Return CDbl(Math.Round(CDec(Value), Digits, MidpointRounding.AwayFromZero))
        End Function

        Public Shared Function GetSAFTempPath() As String
            Return IO.Path.GetTempPath()
        End Function
    End Class
End Namespace
