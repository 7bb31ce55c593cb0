' Stand-in for the host's server helper library (ServFunctions): the helpers the plug-ins call,
' answering from the connection they are given.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ''' <summary>A parameter's value, or one of its attributes when Attribute is given.</summary>
        Public Property ParamsValue(ByVal Params As ISAFParams, ByVal Name As String, Optional ByVal Attribute As String = "") As Object
            Get
                Return Params.Value(Name, Attribute)
            End Get
            Set(ByVal value As Object)
                Params.Value(Name, Attribute) = value
            End Set
        End Property

        ''' <summary>A number as an SQL literal, with "." as the decimal separator.</summary>
        Public Function SQLDouble(ByVal Value As Double) As String
            Return Value.ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A date as a quoted SQL literal; the time part only when IncludeTime is set.</summary>
        Public Function SQLDate(ByVal Value As Date, Optional ByVal IncludeTime As Boolean = False, Optional ByVal Quoted As Boolean = True) As String
            Dim s As String = Value.ToString(If(IncludeTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), Globalization.CultureInfo.InvariantCulture)
            Return If(Quoted, "'" & s & "'", s)
        End Function

        Public Function Round(ByVal Value As Double, Optional ByVal Digits As Integer = 0) As Double
            Return Math.Round(Value, Digits, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>The employee of the connection's user.</summary>
        Public Function GetEmployeeID(ByVal SAFConnect As ISAFConnect) As Object
            Return DirectCast(SAFConnect, SAFHost.SQLiteConnect).QueryValue("SELECT IDEREmployee FROM SAFUser WHERE ID = @p0", SAFConnect.UserID)
        End Function

        ''' <summary>The code of the base currency (option GRCurrency/BaseCurrency), in force on the date.</summary>
        Public Function BaseCurrencyCode(ByVal SAFConnect As ISAFConnect, ByVal OnDate As Date) As String
            Dim id As Object = SAFConnect.GetOption(SAFConnect.UserID, "GRCurrency", "BaseCurrency", 0)
            Return CStr(DirectCast(SAFConnect, SAFHost.SQLiteConnect).QueryValue("SELECT CODE FROM GRCurrency WHERE ID = @p0", id))
        End Function

    End Module

End Namespace
