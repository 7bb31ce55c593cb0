' Shared module-level state: two source-document flags, three register strings, and currency codes
' with IDs, all starting as False, Nothing or 0.
Option Strict Off
Option Explicit On

Module mdlGlobals

    Public tRegistersFromSourceDoc As Boolean
    Public tRowsFromSourceDoc As Boolean
    Public tINSERTRegisters As String

    Public tSELECTRegistersD As String
    Public tSELECTRegistersR As String

    Public mRefCurrency As String
    Public mBaseCurrency As String
    Public mIDRefCurrency As Integer
    Public mIDBaseCurrency As Integer

End Module
