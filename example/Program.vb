' The example host: it does the host program's part for the plug-ins and no more (the start).
' Usage: mono Example.exe <database> [<plug-in name> <file> [EN|EE|RU]]
Module Program

    <STAThread>
    Function Main(ByVal args() As String) As Integer
        ' One argument lists the plug-ins, three import a file, and a fourth picks the language;
        ' any other count prints the usage and exits with 2.
        If args.Length <> 1 AndAlso args.Length <> 3 AndAlso args.Length <> 4 Then
            Console.Error.WriteLine("Usage: Example.exe <database> [<plug-in name> <file> [EN|EE|RU]]")
            Return 2
        End If
        Dim language As SAFLanguageEnum = SAFLanguageEnum.SAFLangEE
        ' The code is matched ignoring case after the SAFLang prefix, so "ru" gives SAFLangRU; an
        ' unknown code makes Enum.Parse throw.
        If args.Length = 4 Then language = CType([Enum].Parse(GetType(SAFLanguageEnum), "SAFLang" & args(3), True), SAFLanguageEnum)
        ' Runs as user 1, and Using closes the database on each return below.
        Using connect As New SAFHost.SQLiteConnect(args(0), 1)
            Dim host As ISAFPluginNET = New Mellaria.SAF.SAFFactoringImpNET.DefaultPlugin()
            If args.Length = 1 Then
                For Each info In host.PluginTypes()
                    Console.WriteLine(info.ClassName & vbTab & info.Description(language))
                Next
                Return 0
            End If
            Dim plugin As ISAFImportExportNET = host.CreatePlugin(args(1), language)
            If plugin Is Nothing Then
                Console.Error.WriteLine("Unknown plug-in: " & args(1))
                Return 1
            End If
            Console.WriteLine(plugin.ImportFileMask)
            ' Set before ImportData so the import's messages and list prompts reach the console.
            plugin.Callback = New SAFHost.ConsoleCallback()
            plugin.ImportData(connect, args(2))
        End Using
        Return 0
    End Function

End Module
