' Stands in for the host's library Mellaria.SAF.VB6Helper: Format with the old rules its callers rely on.
Imports System.Globalization

Namespace Mellaria.SAF.VB6Helper
    Public Class VB6Helper
        ''' <summary>
        ''' Numeric text is formatted as the number it reads as in the current culture, and a decimal
        ''' point in the style is always written; the rest is Visual Basic's Format.
        ''' </summary>
        Public Shared Function Vb6Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Dim number As Double
            If TypeOf Expression Is String AndAlso Double.TryParse(Expression, NumberStyles.Float, CultureInfo.CurrentCulture, number) Then Expression = number
            Dim result As String = Format(Expression, Style)
            Dim point As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            If Style.Contains(".") AndAlso Not result.Contains(point) Then result &= point
            Return result
        End Function
    End Class
End Namespace
