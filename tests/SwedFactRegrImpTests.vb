''' <summary>
''' Tests for the SwedFactRegrImp plug-in. Each test runs on a fresh TestHost from NewHost and
''' imports the shared File report. That report holds one EUR payment, ADV-1 of 1350.00, and three
''' Adv lines: INV-1 and INV-2 match invoices seeded by NewHost, and INV-9 matches none. The tests
''' check the booked GDocument and VDVoucherRow rows, the files written beside the input and the
''' console output.
''' </summary>
Public Class SwedFactRegrImpTests

    ''' <summary>
    ''' Amount fills both InvAmt and InvAmt_E, and Paid fills both InvAdvPaid and InvAdvCalc, so six
    ''' values set every figure the expected rows depend on.
    ''' </summary>
    Private Shared Function Adv(ByVal Number As String, ByVal InvDate As String, ByVal Amount As String, ByVal Paid As String, ByVal Comm As String, ByVal CommVat As String) As String
        Return "<Adv><InvNo>" & Number & "</InvNo><InvDate>" & InvDate & "</InvDate><InvAmt>" & Amount & "</InvAmt><InvAmt_E>" & Amount &
            "</InvAmt_E><InvCcy>EUR</InvCcy><InvCurrRate>1</InvCurrRate><InvAdvPaid>" & Paid & "</InvAdvPaid><InvComm>" & Comm &
            "</InvComm><InvCommVat>" & CommVat & "</InvCommVat><InvBatchNo>B1</InvBatchNo><InvDueDate>2024-04-30</InvDueDate><InvAdvCalc>" & Paid & "</InvAdvCalc></Adv>"
    End Function

    ''' <summary>
    ''' PmtAmt 1350.00 is 900.00 + 450.00, the two matched InvAdvPaid values. INV-9 under Alpha has
    ''' no SDInvoice, so it is the line expected in the .adv.err file.
    ''' </summary>
    Private Shared ReadOnly File As String = "<Report><Pmt><PmtCcy>EUR</PmtCcy><PmtNr>ADV-1</PmtNr><PmtDate>2024-03-15</PmtDate><PmtAmt>1350.00</PmtAmt></Pmt><LIST_ADV_BUYER>" &
        "<Adv_Buyer><InvBuyerName>Alpha</InvBuyerName>" & Adv("INV-1", "2024-03-01", "1000.00", "900.00", "20.00", "4.00") & Adv("INV-9", "2024-03-03", "50.00", "45.00", "1.00", "0.20") & "</Adv_Buyer>" &
        "<Adv_Buyer><InvBuyerName>Beta</InvBuyerName>" & Adv("INV-2", "2024-03-02", "500.00", "450.00", "10.00", "2.00") & "</Adv_Buyer></LIST_ADV_BUYER></Report>"

    ''' <summary>
    ''' Seeds document type 3, series 4, liability account 2400 and factoring partner 300, plus
    ''' invoices 1 and 2, which the INV-1 and INV-2 lines are matched to.
    ''' </summary>
    Private Shared Function NewHost() As TestHost
        Dim host As New TestHost
        host.Setting("VDBankIn", "FactAdvDocType", 3)
        host.Setting("VDBankIn", "FactAdvDocSeries", 4)
        host.Setting("Default_BRAccount", "FactLiability", 2400)
        host.Setting("VDBankIn", "FactPartner", 300)
        host.Invoice(1, 201, "INV-1", "2024-03-01", 1000)
        host.Invoice(2, 202, "INV-2", "2024-03-02", 500)
        Return host
    End Function

    <Fact>
    Public Sub BooksOneDocumentToTheFactoringPartnerWithCommissionAndReportsTheUnmatchedAdv()
        Using host = NewHost()
            host.Setting("VDBankIn", "FactRegrFillApproxDifference", 1)
            ' The first answer picks bank account 11 by its name. Expected DocAmount 924 is
            ' InvAdvPaid 900 + InvComm 20 + InvCommVat 4, and with FactRegrFillApproxDifference
            ' set, ApproxDifference 24 is 924 - 900.
            host.Import("SwedFactRegrImp", "adv.xml", File, "Second account" & vbLf & vbLf)
            Dim doc = Assert.Single(host.Rows("SELECT * FROM GDocument"))
            Assert.Equal(300L, doc("IDPartner"))
            Assert.Equal("Factor Bank", doc("PartnerName"))
            Assert.Equal(11L, doc("IDOwnerBAcc"))
            Assert.Equal(New Date(2024, 3, 15), doc("DocDate"))
            Assert.Equal(3L, doc("IDGRDocType"))
            Assert.Equal(1L, doc("IDGRCurrency"))
            Assert.Equal(1350.0, doc("Total"))
            Dim rows = host.Rows("SELECT * FROM VDVoucherRow ORDER BY IDFactInvoice")
            Assert.Equal({1L, 2L}, rows.Select(Function(r) r("IDFactInvoice")))
            Assert.Equal({"INV-1, 2024-03-01, 1000.00, Alpha", "INV-2, 2024-03-02, 500.00, Beta"}, rows.Select(Function(r) r("Explanation")))
            Assert.Equal({924.0, 462.0}, rows.Select(Function(r) r("DocAmount")))
            Assert.Equal({900.0, 450.0}, rows.Select(Function(r) r("Amount")))
            Assert.Equal({24.0, 12.0}, rows.Select(Function(r) r("ApproxDifference")))
            Assert.Equal({2400L, 2400L}, rows.Select(Function(r) r("IDBRAccount")))
            Assert.Equal({201L, 202L}, rows.Select(Function(r) r("IDGRCompany")))
            Assert.Contains("EUR;ADV-1;2024-03-15;1350.00;INV-9;B1;EUR;Alpha;2024-03-03;2024-04-30;50;45.00;1;0.2;45", host.ReadFile("adv.adv.err"))
        End Using
    End Sub

    <Fact>
    Public Sub RefusesWithoutTheFactoringPartnerAndStopsOnADataError()
        Using host = NewHost()
            host.Sql("DELETE FROM SAFSettings WHERE Name = 'FactPartner'")
            Assert.Contains("[message 124] VDBankIn - Factoring default partner is missing!", host.Import("SwedFactRegrImp", "adv.xml", File))
            Assert.Contains("VDBankIn - Factoring default partner is missing!", host.ReadFile("adv.errlog"))
            Assert.Empty(host.Rows("SELECT ID FROM GDocument"))
            host.Setting("VDBankIn", "FactPartner", 300)
            ' Import returns everything the shared Output has collected, so this check also covers
            ' the refused first run. The non-numeric InvAdvPaid of INV-1 must end this run with a
            ' data import error.
            Assert.DoesNotContain("Data import finished", host.Import("SwedFactRegrImp", "b.xml", File.Replace("<InvAdvPaid>900.00<", "<InvAdvPaid>n/a<")))
            Assert.Contains("Data import error: ", host.ReadFile("b.errlog"))
        End Using
    End Sub

    <Fact>
    Public Sub CopiesTheInvoiceRegistersAfterAnotherImportTurnedThemOnInTheSameProcess()
        Using host = NewHost()
            ' The setting row uses company 0, not the 1 that Setting writes. Each invoice gets
            ' project 70 + ID and register 80 + ID, so INV-1 expects 71 and 81.
            host.Sql("INSERT INTO SAFSettings VALUES (0, 'VDVoucher', 'RegistersFromSourceDoc', 1); UPDATE SDInvoice SET IDGRProject = 70 + ID, IDGBRegister5 = 80 + ID")
            ' A SEBFactImp run comes first in the same process. Its booked rows are deleted next,
            ' so the assertions see only SwedFactRegrImp rows.
            host.Import("SEBFactImp", "pay.xml", SEBFactImpTests.File, vbLf)
            host.Sql("DELETE FROM VDVoucherRow; DELETE FROM GDocument")
            host.Import("SwedFactRegrImp", "adv.xml", File, vbLf & vbLf)
            Dim rows = host.Rows("SELECT * FROM VDVoucherRow ORDER BY IDFactInvoice")
            Assert.Equal({900.0, 450.0}, rows.Select(Function(r) r("Amount")))
            Assert.Equal({71L, 72L}, rows.Select(Function(r) r("IDGRProject")))
            Assert.Equal({81L, 82L}, rows.Select(Function(r) r("IDGBRegister5")))
            Assert.Equal(1350.0, Assert.Single(host.Rows("SELECT Total FROM GDocument"))("Total"))
        End Using
    End Sub

End Class
