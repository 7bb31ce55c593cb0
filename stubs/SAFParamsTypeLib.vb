' Stand-in for the host's parameter-list type library (SAFParamsTypeLib): named values, each with
' named attributes. The plug-ins reach it only through ParamsValue.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        ''' <summary>The value of a parameter, or of one of its attributes; Nothing when not set.</summary>
        Property Value(ByVal Name As String, Optional ByVal Attribute As String = "") As Object
        ''' <summary>The parameter names in the order they were first set.</summary>
        ReadOnly Property Names As List(Of String)
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mNames As New List(Of String)

        Public Property Value(ByVal Name As String, Optional ByVal Attribute As String = "") As Object Implements ISAFParams.Value
            Get
                Dim v As Object = Nothing
                mValues.TryGetValue(Name & ChrW(0) & Attribute, v)
                Return v
            End Get
            Set(ByVal v As Object)
                If Not mNames.Contains(Name, StringComparer.OrdinalIgnoreCase) Then mNames.Add(Name)
                mValues(Name & ChrW(0) & Attribute) = v
            End Set
        End Property

        Public ReadOnly Property Names As List(Of String) Implements ISAFParams.Names
            Get
                Return mNames
            End Get
        End Property
    End Class

End Namespace
