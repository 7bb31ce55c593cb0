''' <summary>
''' Runs the SEB recourse advance importer on SEBFactImpTests' file plus a second Doc_PDF, against
''' SEBFactImpTests' data as changed by NewHost. Unlike the non-recourse importer, it books all
''' matched rows into a single document for the factoring partner. Each row still names its own
''' invoice's partner and takes the liability account.
''' </summary>
Public Class SEBFactRegrImpTests

    ' Alpha's and Beta's rows match on TotalAmount; Gamma's does not; PD-2 has no row section.
    ' Alpha's row carries an IDInvoice of the bank's own.
    Private Shared ReadOnly File As String = Replace(SEBFactImpTests.File, "<Prow>", "<Prow><IDInvoice>7</IDInvoice>", 1, 1).Replace("</Payment_Explanation>",
        "<Doc_PDF><Header C_Crc=""22"" Paym_Doc_Num=""PD-2"" Paym_Date=""2024-03-16""/></Doc_PDF></Payment_Explanation>")

    ' SEBFactImp's data, with invoice 1 matching on TotalAmount (1000) but not on TotalAmountBase.
    Private Shared Function NewHost() As TestHost
        ' Factoring partner 300 becomes the default offered in the dialog, and liability account
        ' 2510 becomes every row's IDBRAccount.
        Dim host = SEBFactImpTests.NewHost()
        host.Sql("UPDATE SDInvoice SET TotalAmount = 1000, TotalAmountBase = 900 WHERE ID = 1")
        host.Setting("VDBankIn", "FactPartner", 300)
        host.Setting("Default_BRAccount", "FactLiability", 2510)
        Return host
    End Function

    <Fact>
    Public Sub BooksOneDocumentToTheFactoringPartnerAndReportsTheUnmatchedRows()
        Using host = NewHost()
            ' With this setting on, rows carry the AKT values 1.5 and 3.0 as ApproxDifference.
            host.Setting("VDBankIn", "FactRegrFillApproxDifference", 1)
            ' There are two answers: the bank account, then an empty line that keeps the offered
            ' factoring partner FACT.
            Dim output = host.Import("SEBFactRegrImp", "pay.xml", File, "Second account" & vbLf & vbLf)
            Assert.Contains("factpartner: OWN | ALPHA | BETA | FACT [FACT]", output)
            Dim doc = Assert.Single(host.Rows("SELECT * FROM GDocument"))
            Assert.Equal(300L, doc("IDPartner"))
            Assert.Equal("Factor Bank", doc("PartnerName"))
            Assert.Equal(New Date(2024, 3, 15), doc("DocDate"))
            Assert.Equal("PD-1", doc("SourceDocNo"))
            Assert.Equal(11L, doc("IDOwnerBAcc"))
            ' 1165.5 is 988.50 plus 177.00, the two matched rows.
            Assert.Equal(1165.5, doc("Total"))
            Dim rows = host.Rows("SELECT * FROM VDVoucherRow ORDER BY IDFactInvoice")
            ' Alpha's row is tied to invoice 1, not to the 7 in its IDInvoice element.
            Assert.Equal({1L, 2L}, rows.Select(Function(r) r("IDFactInvoice")))
            ' The explanation joins the number, the date, the amount as written in the file, and
            ' the payer.
            Assert.Equal({"INV-1, 2024-03-01, 1 000.00, Alpha", "INV-2, 2024-03-02, 200.00, Beta"}, rows.Select(Function(r) r("Explanation")))
            Assert.Equal({988.5, 177.0}, rows.Select(Function(r) r("Amount")))
            Assert.Equal({1.5, 3.0}, rows.Select(Function(r) r("ApproxDifference")))
            Assert.Equal({2510L, 2510L}, rows.Select(Function(r) r("IDBRAccount")))
            Assert.Equal({201L, 202L}, rows.Select(Function(r) r("IDGRCompany")))
            Dim report = host.ReadFile("pay.adv.err")
            Assert.Contains("PD-1;2024-03-15;INV-9;Gamma;2024-03-03;2024-04-30;50;1;0.5;44.5", report)
            ' PD-2 has no row section, so it is reported, while PD-1's rows are still booked.
            Assert.Contains("Advance section dont exist. DocNo:PD-2 PaymDate:2024-03-16", report)
            Assert.Contains("Press Enter to close the messages form.", output)
        End Using
    End Sub

    <Fact>
    Public Sub BooksNothingWithoutTheLiabilityAccountOrWhenTheDialogIsCancelled()
        Using host = NewHost()
            host.Sql("DELETE FROM SAFSettings WHERE Name = 'FactLiability'")
            Assert.Contains("[message 124] Default_BRACCOUNT - Liability account is missing!", host.Import("SEBFactRegrImp", "a.xml", File))
            Assert.Contains("Default_BRACCOUNT - Liability account is missing!", host.ReadFile("a.errlog"))
            host.Setting("Default_BRAccount", "FactLiability", 2510)
            ' An empty script leaves the bank account prompt unanswered, and nothing is booked.
            Assert.Contains("grbankaccount:", host.Import("SEBFactRegrImp", "b.xml", File, ""))
            Assert.Empty(host.Rows("SELECT ID FROM GDocument"))
            Assert.Empty(host.Rows("SELECT ID FROM VDVoucherRow"))
        End Using
    End Sub

End Class
