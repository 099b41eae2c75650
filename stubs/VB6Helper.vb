' Stand-in for the maker's VB6Helper library: the Visual Basic 6 functions that the plug-in calls.
Imports System.Globalization
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.VB6Helper

    Public Module VB6Helper

        Public Function CreateParams() As ISAFParams
            Return New SAFParams
        End Function

        ''' <summary>VB6's Format; the format "." gives the current decimal separator.</summary>
        Public Function Vb6Format(Value As Object, Format As String) As String
            If Format = "." Then Return CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Return Strings.Format(Value, Format)
        End Function

    End Module

End Namespace
