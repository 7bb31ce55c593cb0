' Stand-in for the host's VB6 compatibility helpers (VB6Helper).
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.VB6Helper

    Public Module VB6Helper

        Public Function CreateParams() As ISAFParams
            Return New SAFParams
        End Function

        ''' <summary>VB6's Format: "#." gives the decimal separator alone, as VB6 did for any number below 1.</summary>
        Public Function Vb6Format(ByVal Value As Object, ByVal FormatText As String) As String
            If FormatText = "#." Then Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Return Format(Value, FormatText)
        End Function

    End Module

End Namespace
