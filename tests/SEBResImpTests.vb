''' <summary>
''' Tests the SEB reserves importer, whose RRow rows carry a reserve (RG_Rest) and its paid part
''' (RG_Rest_Real). NewHost seeds reserve document type 3, series 4 and invoices 1 and 2, and
''' SampoResImpTests reuses it. By default each partner gets its own document; when a factoring
''' partner is configured and chosen in the dialog, all rows go into one document for that partner.
''' AssertRows holds the row checks both modes share.
''' </summary>
Public Class SEBResImpTests

    ''' <summary>
    ''' RG_Paym, RG_Inv_AKT and RG_Paym_Real are fixed at 1.00, 2.00 and 9.00, and RestReal becomes
    ''' the row's Amount.
    ''' </summary>
    Private Shared Function RRow(ByVal Payer As String, ByVal Number As String, ByVal InvDate As String, ByVal Amount As String, ByVal RestReal As String, ByVal Rest As String) As String
        Return "<RRow><RG_Inv_Payer>" & Payer & "</RG_Inv_Payer><RG_Inv_Num>" & Number & "</RG_Inv_Num><RG_Inv_Dt>" & InvDate & "</RG_Inv_Dt><RG_Inv_Amt>" & Amount &
            "</RG_Inv_Amt><RG_Inv_Deadline>2024-04-30</RG_Inv_Deadline><RG_Paym>1.00</RG_Paym><RG_Inv_AKT>2.00</RG_Inv_AKT><RG_Paym_Real>9.00</RG_Paym_Real><RG_Rest_Real>" & RestReal &
            "</RG_Rest_Real><RG_Rest>" & Rest & "</RG_Rest></RRow>"
    End Function

    Private Shared Function Header(ByVal Number As String, ByVal PaymDate As String) As String
        Return "<Header C_Crc=""22"" Paym_Doc_Num=""" & Number & """ Paym_Date=""" & PaymDate & """/>"
    End Function

    ''' <summary>
    ''' Gamma's INV-9 matches no seeded invoice, so its row must be reported.
    ''' </summary>
    Private Shared ReadOnly File As String = "<Payment_Explanation><Doc_PDF>" & Header("RD-1", "2024-03-15") & "<Rest_Rows><RG_Payer_Total>" &
        RRow("Alpha", "INV-1", "2024-03-01", "1 000.00", "98.50", "100.00") & RRow("Beta", "INV-2", "2024-03-02", "200.00", "17.00", "20.00") &
        RRow("Gamma", "INV-9", "2024-03-03", "50.00", "4.50", "5.00") & "</RG_Payer_Total></Rest_Rows></Doc_PDF></Payment_Explanation>"

    Friend Shared Function NewHost() As TestHost
        Dim host As New TestHost
        host.Setting("VDBankIn", "FactResDocType", 3)
        host.Setting("VDBankIn", "FactResDocSeries", 4)
        host.Invoice(1, 201, "INV-1", "2024-03-01", 1200, 1000)
        host.Invoice(2, 202, "INV-2", "2024-03-02", 200)
        Return host
    End Function

    Private Shared Sub AssertRows(ByVal host As TestHost)
        Dim rows = host.Rows("SELECT * FROM VDVoucherRow ORDER BY IDSourceDoc")
        ' IDFactInvoice and IDSourceDoc both point at the matched invoice.
        Assert.Equal({1L, 2L}, rows.Select(Function(r) r("IDFactInvoice")))
        Assert.Equal({1L, 2L}, rows.Select(Function(r) r("IDSourceDoc")))
        Assert.Equal({"INV-1, 2024-03-01, 1 000.00, Alpha", "INV-2, 2024-03-02, 200.00, Beta"}, rows.Select(Function(r) r("Explanation")))
        Assert.Equal({98.5, 17.0}, rows.Select(Function(r) r("Amount")))
        ' Worked numbers: Alpha's rest of 100.00 less its paid 98.50 gives 1.5, and Beta's 20.00
        ' less 17.00 gives 3.0.
        Assert.Equal({1.5, 3.0}, rows.Select(Function(r) r("ApproxDifference")))
        Assert.Equal({201L, 202L}, rows.Select(Function(r) r("IDGRCompany")))
        Assert.Equal({1L, 1L}, rows.Select(Function(r) r("IDGRCurrency")))
    End Sub

    <Fact>
    Public Sub BooksOneReserveDocumentPerPartnerAndReportsTheUnmatchedRow()
        Using host = NewHost()
            Dim output = host.Import("SEBResImp", "res.xml", File, "Second account" & vbLf)
            Dim docs = host.Rows("SELECT * FROM GDocument ORDER BY IDPartner")
            Assert.Equal({201L, 202L}, docs.Select(Function(d) d("IDPartner")))
            ' Each document's total equals its single row's Amount.
            Assert.Equal({98.5, 17.0}, docs.Select(Function(d) d("Total")))
            Assert.All(docs, Sub(d)
                                 Assert.Equal("RD-1", d("SourceDocNo"))
                                 Assert.Equal("", d("DocState"))
                                 Assert.Equal(New Date(2024, 3, 15), d("DocDate"))
                                 Assert.Equal(11L, d("IDOwnerBAcc"))
                                 Assert.Equal(3L, d("IDGRDocType"))
                                 Assert.Equal(4L, d("IDGRDocSeries"))
                             End Sub)
            ' Document IDs in partner order equal the row voucher IDs in invoice order, so each
            ' row sits in its own partner's document.
            Assert.Equal(docs.Select(Function(d) d("ID")), host.Rows("SELECT IDVDVoucher FROM VDVoucherRow ORDER BY IDSourceDoc").Select(Function(r) r("IDVDVoucher")))
            AssertRows(host)
            ' The report line carries every RRow field in file order, with amounts written
            ' plainly: 1.00 as 1 and 4.50 as 4.5.
            Assert.Contains("RD-1;2024-03-15;INV-9;Gamma;2024-03-03;2024-04-30;50;1;2;9;4.5;5", host.ReadFile("res.adv.err"))
            Assert.Contains("Press Enter to close the messages form.", output)
        End Using
    End Sub

    <Fact>
    Public Sub BooksAllRowsInOneDocumentToTheChosenFactoringPartner()
        Using host = NewHost()
            host.Sql("INSERT INTO GRCompany VALUES (301, 'FACT2', 'Second Factor')")
            ' With a factoring partner configured, the dialog adds a partner prompt whose default
            ' is FACT.
            host.Setting("VDBankIn", "FactPartner", 300)
            ' The empty first answer keeps the default bank account, which appears as IDOwnerBAcc
            ' 10, and the second answer picks FACT2 over FACT.
            Dim output = host.Import("SEBResImp", "res.xml", File, vbLf & "FACT2" & vbLf)
            Assert.Contains("factpartner: OWN | ALPHA | BETA | FACT | FACT2 [FACT]", output)
            Dim doc = Assert.Single(host.Rows("SELECT * FROM GDocument"))
            Assert.Equal(301L, doc("IDPartner"))
            Assert.Equal("Second Factor", doc("PartnerName"))
            Assert.Equal(10L, doc("IDOwnerBAcc"))
            ' 115.5 is 98.50 plus 17.00.
            Assert.Equal(115.5, doc("Total"))
            Assert.Equal("", doc("DocState"))
            Assert.Equal({doc("ID"), doc("ID")}, host.Rows("SELECT IDVDVoucher FROM VDVoucherRow").Select(Function(r) r("IDVDVoucher")))
            AssertRows(host)
        End Using
    End Sub

    <Fact>
    Public Sub ALaterDocPdfTakesOnlyItsOwnPartners()
        Using host = NewHost()
            Dim output = host.Import("SEBResImp", "res.xml", File.Replace("</Payment_Explanation>", "<Doc_PDF>" & Header("RD-2", "2024-03-16") & "<Rest_Rows><RG_Payer_Total>" &
                RRow("Beta", "INV-2", "2024-03-02", "200.00", "8.00", "10.00") & "</RG_Payer_Total></Rest_Rows></Doc_PDF></Payment_Explanation>"), "Second account" & vbLf)
            ' Each element's progress step is split among its own partners: two in RD-1, one in RD-2.
            Assert.Contains("Import data...58%" & vbLf & "Loading file structure...83%" & vbLf & "Import data...96%", output)
            ' RD-2's Beta row becomes a third document instead of joining Beta's RD-1 document.
            Assert.Equal({"RD-1|201", "RD-1|202", "RD-2|202"}, host.Rows("SELECT SourceDocNo || '|' || IDPartner AS D FROM GDocument ORDER BY ID").Select(Function(r) r("D")))
        End Using
    End Sub

    <Fact>
    Public Sub ReportsADocPdfWithoutRestRows()
        Using host = NewHost()
            Dim output = host.Import("SEBResImp", "empty.xml", "<Payment_Explanation><Doc_PDF>" & Header("RD-2", "2024-03-16") & "</Doc_PDF></Payment_Explanation>")
            Assert.Contains("Reserve section dont exist. DocNo:RD-2 PaymDate:2024-03-16", host.ReadFile("empty.adv.err"))
            ' With no rows to book, the bank account prompt is never shown and nothing is written.
            Assert.DoesNotContain("grbankaccount", output)
            Assert.Empty(host.Rows("SELECT ID FROM GDocument"))
        End Using
    End Sub

End Class
