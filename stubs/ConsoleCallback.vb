' Stand-in for the host program's user interface (not the host itself): ISAFCallback on a console.
' Messages and progress are printed; list parameters are chosen by typing a value.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFHost

    Public Class ConsoleCallback
        Implements ISAFCallback

        Private ReadOnly mIn As IO.TextReader
        Private ReadOnly mOut As IO.TextWriter

        Public Sub New(Optional ByVal Input As IO.TextReader = Nothing, Optional ByVal Output As IO.TextWriter = Nothing)
            mIn = If(Input, Console.In)
            mOut = If(Output, Console.Out)
        End Sub

        Public Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As Integer Implements ISAFCallback.MsgBox
            mOut.WriteLine("[message " & ID & "] " & Prompt)
            Return 1
        End Function

        ''' <summary>Offers each list parameter's values; an empty line takes its DefaultValue, a value
        ''' not in the list is asked again where "mustexist" is set, and the end of input cancels.</summary>
        Public Function InputBox(ByVal ID As Integer, ByVal Params As ISAFParams, ByVal Style As SAFMsgBoxStyle, ByVal Caption As String) As Boolean Implements ISAFCallback.InputBox
            For Each name As String In Params.Names.ToList()
                Dim values = TryCast(Params.Value(name), Array)
                If values Is Nothing Then Continue For
                Dim items As List(Of String) = values.Cast(Of Object)().Select(Function(v) CStr(v)).ToList()
                Dim defaultValue As String = CStr(Params.Value(name, "DefaultValue"))
                Do
                    mOut.WriteLine(name & ": " & String.Join(" | ", items) & If(defaultValue <> "", " [" & defaultValue & "]", ""))
                    Dim answer As String = mIn.ReadLine()
                    If answer Is Nothing Then Return False
                    If answer.Trim() = "" Then answer = defaultValue
                    Dim chosen As String = items.FirstOrDefault(Function(i) String.Equals(i, answer.Trim(), StringComparison.OrdinalIgnoreCase))
                    If chosen Is Nothing AndAlso Not CBool(If(Params.Value(name, "mustexist"), False)) AndAlso answer <> "" Then chosen = answer
                    If chosen IsNot Nothing Then
                        Params.Value(name) = chosen
                        Exit Do
                    End If
                Loop
            Next
            Return True
        End Function

        ''' <summary>Prints progress texts. Before the messages form (notice 0) it arms a timer that,
        ''' once the form is up, closes it when Enter is pressed or the input has ended.</summary>
        Public Function Notify(ByVal ID As Integer, ByVal Kind As enuSAFNotifies, ByVal Text As String, Optional ByVal Value As Object = Nothing) As Boolean Implements ISAFCallback.Notify
            Select Case Kind
                Case enuSAFNotifies.notifyStart
                    Dim timer As New Windows.Forms.Timer With {.Interval = 300}
                    AddHandler timer.Tick, Sub()
                                               timer.Dispose()
                                               mOut.WriteLine("Press Enter to close the messages form.")
                                               mIn.ReadLine()
                                               For Each f In Windows.Forms.Application.OpenForms.OfType(Of Mellaria.SAF.SAFCompNET.frmImpMessagesBase)().ToList()
                                                   f.Close()
                                               Next
                                           End Sub
                    timer.Start()
                Case enuSAFNotifies.notifyMax
                    mOut.WriteLine("progress: 0 of " & CStr(Value))
                Case enuSAFNotifies.notifyPrompt
                    If Trim(Text) <> "" Then mOut.WriteLine(Text)
            End Select
            Return True
        End Function

    End Class

End Namespace
