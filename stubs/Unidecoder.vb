' Stand-in for the library BinaryAnalysis.UnidecodeSharp (Unicode to ASCII), which is not served
' here: the text is decomposed and its combining marks dropped, so "Café" gives "Cafe".
Imports System.Text
Imports System.Globalization

Namespace BinaryAnalysis.UnidecodeSharp
Public NotInheritable Class Unidecoder
    Public Shared Function Unidecode(ByVal input As String) As String
        Dim sb As New StringBuilder
        For Each c As Char In input.Normalize(NormalizationForm.FormD)
            If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function
End Class
End Namespace
