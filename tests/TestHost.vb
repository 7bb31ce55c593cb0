' Test helper: a database made for one test, with the host's base data, and a run of a plug-in
' through DefaultPlugin with the stand-in connection and console callback, as the example does.
Imports SAFHost

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TestHost
    Implements IDisposable

    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "factimp-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Connect As SQLiteConnect
    Public ReadOnly Output As New IO.StringWriter

    ''' <summary>Owner company 100 with bank accounts 10 "Main account" and 11 "Second account",
    ''' partners 201 Alpha and 202 Beta, factoring partner 300 FACT, currency 1 EUR and 2 USD, user 1.</summary>
    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        Connect = New SQLiteConnect(IO.Path.Combine(Folder, "host.db"), 1)
        Sql("INSERT INTO SAFUser VALUES (1, 'demo', 7);
            INSERT INTO GRCurrency VALUES (1, 'EUR', 1), (2, 'USD', 0.9);
            INSERT INTO GRCompany VALUES (100, 'OWN', 'Owner Ltd'), (201, 'ALPHA', 'Alpha Ltd'), (202, 'BETA', 'Beta Ltd'), (300, 'FACT', 'Factor Bank');
            INSERT INTO GRBankAccount VALUES (10, 100, 'EE001', 'Main account'), (11, 100, 'EE002', 'Second account');")
        Setting("Owner", "GRCompany", 100)
        Setting("VDBankIn", "FactAccount", 10)
    End Sub

    Public Sub Sql(ByVal Text As String)
        Connect.Execute(Text)
    End Sub

    Public Sub Setting(ByVal ModuleName As String, ByVal Name As String, ByVal Value As Object)
        Connect.Execute("INSERT OR REPLACE INTO SAFSettings VALUES (1, @p0, @p1, @p2)", ModuleName, Name, Value)
    End Sub

    ''' <summary>An invoice of partner 201 (Alpha) or 202 (Beta) in EUR, account 5.</summary>
    Public Sub Invoice(ByVal ID As Integer, ByVal Partner As Integer, ByVal Number As String, ByVal DocDate As String, ByVal Total As Double, Optional ByVal TotalBase As Double = Double.NaN)
        Connect.Execute("INSERT INTO SDInvoice (ID, IDPartner, PartnerName, PartnerAddr, SourceDocNo, DocDate, TotalAmount, TotalAmountBase, IDGRCurrency, IDBRAccount)
            SELECT @p0, ID, Name, 'Street ' || ID, @p2, @p3, @p4, @p5, 1, 5 FROM GRCompany WHERE ID = @p1", ID, Partner, Number, DocDate, Total, If(Double.IsNaN(TotalBase), Total, TotalBase))
    End Sub

    ''' <summary>Writes the file and imports it; Answers are the lines typed into the dialogs.</summary>
    Public Function Import(ByVal PluginName As String, ByVal FileName As String, ByVal Content As String, Optional ByVal Answers As String = vbLf & vbLf) As String
        Dim path As String = IO.Path.Combine(Folder, FileName)
        IO.File.WriteAllText(path, Content)
        Dim plugin As ISAFImportExportNET = CType(New Mellaria.SAF.SAFFactoringImpNET.DefaultPlugin(), ISAFPluginNET).CreatePlugin(PluginName, SAFLanguageEnum.SAFLangEN)
        plugin.Callback = New ConsoleCallback(New IO.StringReader(Answers), Output)
        plugin.ImportData(Connect, path)
        Return Output.ToString()
    End Function

    Public Function Rows(ByVal Query As String) As List(Of Dictionary(Of String, Object))
        Return Connect.Query(Query)
    End Function

    ''' <summary>A file the import wrote beside its input, or "" when there is none.</summary>
    Public Function ReadFile(ByVal FileName As String) As String
        Dim path As String = IO.Path.Combine(Folder, FileName)
        Return If(IO.File.Exists(path), IO.File.ReadAllText(path), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Connect.Dispose()
        IO.Directory.Delete(Folder, True)
    End Sub

End Class
