''' <summary>
''' Drives the SEB advance (XML) importer through TestHost. Each test builds a fresh host from
''' NewHost, passes a file and scripted dialog answers to Import, then reads back the booked
''' GDocument and VDVoucherRow rows and the report files. File holds one Doc_PDF with three Prow
''' rows: Alpha's and Beta's match seeded invoices 1 and 2, and Gamma's INV-9 matches none.
''' SEBFactRegrImpTests reuses File and NewHost, so changing either one shifts its expectations too.
''' </summary>
Public Class SEBFactImpTests

    ''' <summary>
    ''' Every row gets deadline 2024-04-30 and PG_Paym 1.00. Akt becomes the voucher row's
    ''' ApproxDifference and PaidReal its Amount, for example Alpha's 1.50 and 988.50.
    ''' </summary>
    Private Shared Function Prow(ByVal Payer As String, ByVal Number As String, ByVal InvDate As String, ByVal Amount As String, ByVal Akt As String, ByVal PaidReal As String) As String
        Return "<Prow><PG_Inv_Payer>" & Payer & "</PG_Inv_Payer><PG_Inv_Num>" & Number & "</PG_Inv_Num><PG_Inv_Dt>" & InvDate &
            "</PG_Inv_Dt><PG_Inv_Amt>" & Amount & "</PG_Inv_Amt><PG_Inv_Deadline>2024-04-30</PG_Inv_Deadline><PG_Paym>1.00</PG_Paym><PG_Inv_AKT>" & Akt &
            "</PG_Inv_AKT><PG_Paym_Real>" & PaidReal & "</PG_Paym_Real></Prow>"
    End Function

    ''' <summary>
    ''' Alpha's amount is written "1 000.00" with a space, and the row is still expected to match
    ''' invoice 1.
    ''' </summary>
    Friend Shared ReadOnly File As String = "<Payment_Explanation><Doc_PDF><Header C_Crc=""22"" Paym_Doc_Num=""PD-1"" Paym_Date=""2024-03-15""/><Paym_Rows><PG_Payer_Total>" &
        Prow("Alpha", "INV-1", "2024-03-01", "1 000.00", "1.50", "988.50") & Prow("Beta", "INV-2", "2024-03-02", "200.00", "3.00", "177.00") &
        Prow("Gamma", "INV-9", "2024-03-03", "50.00", "0.50", "44.50") & "</PG_Payer_Total></Paym_Rows></Doc_PDF></Payment_Explanation>"

    ''' <summary>
    ''' Sets advance document type 3 and series 4. Invoices 1 and 2 belong to partners 201 and 202,
    ''' and no invoice is numbered INV-9.
    ''' </summary>
    Friend Shared Function NewHost() As TestHost
        Dim host As New TestHost
        host.Setting("VDBankIn", "FactAdvDocType", 3)
        host.Setting("VDBankIn", "FactAdvDocSeries", 4)
        host.Invoice(1, 201, "INV-1", "2024-03-01", 1200, 1000)
        host.Invoice(2, 202, "INV-2", "2024-03-02", 200)
        Return host
    End Function

    <Fact>
    Public Sub BooksOneBankDocumentPerPartnerAndReportsTheUnmatchedRow()
        Using host = NewHost()
            ' The last argument is the dialog script, one answer per line. "Second account" picks
            ' the owner bank account that appears as IDOwnerBAcc 11.
            Dim output = host.Import("SEBFactImp", "pay.xml", File, "Second account" & vbLf)
            Dim docs = host.Rows("SELECT * FROM GDocument ORDER BY IDPartner")
            Assert.Equal({201L, 202L}, docs.Select(Function(d) d("IDPartner")))
            Assert.All(docs, Sub(d)
                                 Assert.Equal("PD-1", d("SourceDocNo"))
                                 Assert.Equal(New Date(2024, 3, 15), d("DocDate"))
                                 Assert.Equal(11L, d("IDOwnerBAcc"))
                                 Assert.Equal(3L, d("IDGRDocType"))
                                 ' 7 is the employee of the connection's user, which GetEmployeeID
                                 ' reads from SAFUser.
                                 Assert.Equal(7L, d("IDEREmployee"))
                             End Sub)
            Dim rows = host.Rows("SELECT R.*, G.IDPartner FROM VDVoucherRow R JOIN GDocument G ON G.ID = R.IDVDVoucher ORDER BY R.IDSourceDoc")
            Assert.Equal({1L, 2L}, rows.Select(Function(r) r("IDSourceDoc")))
            Assert.Equal({988.5, 177.0}, rows.Select(Function(r) r("Amount")))
            ' Worked numbers: Alpha pays 988.50 with AKT 1.50 and Beta pays 177.00 with AKT 3.00,
            ' so Amount comes from PG_Paym_Real and ApproxDifference from PG_Inv_AKT.
            Assert.Equal({1.5, 3.0}, rows.Select(Function(r) r("ApproxDifference")))
            Assert.Equal({201L, 202L}, rows.Select(Function(r) r("IDGRCompany")))
            ' Each partner gets its own document, so a row's company equals its document's
            ' partner.
            Assert.Equal(rows.Select(Function(r) r("IDPartner")), rows.Select(Function(r) r("IDGRCompany")))
            Assert.Equal({5L, 5L}, rows.Select(Function(r) r("IDBRAccount")))
            ' A document totals only its own partner's rows, so the first document's total is
            ' Alpha's 988.50.
            Assert.Equal(988.5, docs(0)("Total"))
            Assert.Contains("PD-1;2024-03-15;INV-9;Gamma;2024-03-03;2024-04-30;50;1;0.5;44.5", host.ReadFile("pay.adv.err"))
            Assert.Contains("Press Enter to close the messages form.", output)
        End Using
    End Sub

    <Fact>
    Public Sub RefusesWithoutBookingOnMissingSettingsOrAWrongFile()
        Using host = NewHost()
            ' Every import in this test must stop before booking; the final check shows that none
            ' of the four left a document.
            host.Setting("VDVoucher", "RowsFromSourceDoc", 1)
            Assert.Contains("If 'RowsFromSourceDocument' option is enabled", host.Import("SEBFactImp", "a.xml", File))
            host.Setting("VDVoucher", "RowsFromSourceDoc", 0)
            Assert.Contains("[message 1] Invalid XML structure", host.Import("SEBFactImp", "b.xml", "<Payments/>"))
            host.Sql("DELETE FROM SAFSettings WHERE Name = 'FactAdvDocType'")
            Assert.Contains("[message 124] VDBankIn - Advance document type is missing!", host.Import("SEBFactImp", "c.xml", File))
            Assert.Contains("VDBankIn - Advance document type is missing!", host.ReadFile("c.errlog"))
            host.Setting("VDBankIn", "FactAdvDocType", 3)
            ' Only the header's C_Crc changes, so the currency lookup is what fails; the error is
            ' checked in d.errlog.
            host.Import("SEBFactImp", "d.xml", File.Replace("C_Crc=""22""", "C_Crc=""99"""))
            Assert.Contains("Cannot find corresponding currency", host.ReadFile("d.errlog"))
            Assert.Empty(host.Rows("SELECT ID FROM GDocument"))
        End Using
    End Sub

    <Fact>
    Public Sub ALaterPaymentDocumentBooksOnlyItsOwnPartners()
        Using host = NewHost()
            ' Removing vbCr lets the progress checks below use vbLf alone.
            Dim output = host.Import("SEBFactImp", "pay.xml", File.Replace("</Payment_Explanation>", "<Doc_PDF><Header C_Crc=""22"" Paym_Doc_Num=""PD-2"" Paym_Date=""2024-03-16""/><Paym_Rows><PG_Payer_Total>" &
                Prow("Beta", "INV-2", "2024-03-02", "200.00", "2.00", "20.00") & "</PG_Payer_Total></Paym_Rows></Doc_PDF></Payment_Explanation>")).Replace(vbCr, "")
            ' The progress maximum is the document's partner count plus one: two in PD-1, one in PD-2.
            Assert.Contains("progress: 0 of 3" & vbLf & "Import data...33%" & vbLf & "Import data...67%" & vbLf, output)
            ' The count restarts for PD-2: one partner plus one gives a maximum of 2, and 1 of 2
            ' shows as 50%.
            Assert.Contains("progress: 0 of 2" & vbLf & "Import data...50%" & vbLf, output)
            ' Beta gets a separate document under each payment document, in file order, while
            ' Alpha is not booked again under PD-2.
            Assert.Equal({"PD-1|201", "PD-1|202", "PD-2|202"}, host.Rows("SELECT SourceDocNo || '|' || IDPartner AS D FROM GDocument ORDER BY ID").Select(Function(r) r("D")))
        End Using
    End Sub

End Class
