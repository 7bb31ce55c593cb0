''' <summary>
''' Tests for the SwedResImp plug-in. Each test builds a report with File and Res, imports it
''' through TestHost and reads the voucher rows back with Col. NewHost seeds document type 5, series
''' 6 for reserve documents and type 7, series 8 for the other kinds, with EUR as base and reference
''' currency. The tests cover LIST_RES_BUYER with its check and fee row, List_Off set-offs without a
''' reserve line, LIST_FWD_BUYER forwardings, and a USD payment that yields a rate difference.
''' </summary>
Public Class SwedResImpTests

    ''' <summary>A reserve line in EUR; Rest is InvResCalc, InvResPaid, InvInterest, ResInvInfo and InvLessPmt, ";"-separated.</summary>
    Private Shared Function Res(ByVal Number As String, ByVal InvDate As String, ByVal Amount As String, ByVal Rest As String, Optional ByVal Fees As String = "", Optional ByVal AmountE As String = Nothing) As String
        ' Rest must have at least five parts, or v(4) throws. AmountE defaults to Amount, and Fees
        ' is appended verbatim, so it may be empty or hold fee elements.
        Dim v = Rest.Split(";"c)
        Return "<Res><InvNo>" & Number & "</InvNo><InvDate>" & InvDate & "</InvDate><InvAmt>" & Amount & "</InvAmt><InvAmt_E>" & If(AmountE, Amount) &
            "</InvAmt_E><InvCcy>EUR</InvCcy><InvCurrRate>1</InvCurrRate><InvResCalc>" & v(0) & "</InvResCalc><InvResPaid>" & v(1) & "</InvResPaid><InvInterest>" & v(2) &
            "</InvInterest><ResInvInfo>" & v(3) & "</ResInvInfo><InvLessPmt>" & v(4) & "</InvLessPmt><InvLastPaidDate>2024-03-14</InvLastPaidDate>" & Fees & "</Res>"
    End Function

    ''' <summary>A file paid in Currency with one list of buyers (element, name, lines); the caller ends it with "</Report>".</summary>
    Private Shared Function File(ByVal Currency As String, ByVal List As String, ParamArray ByVal Buyers() As String) As String
        Dim b As String = ""
        ' Buyers is read in triples of element, buyer name and inner lines. A count that is not a
        ' multiple of 3 fails on Buyers(i + 1) or Buyers(i + 2).
        For i As Integer = 0 To Buyers.Length - 1 Step 3
            b &= "<" & Buyers(i) & "><InvBuyerName>" & Buyers(i + 1) & "</InvBuyerName>" & Buyers(i + 2) & "</" & Buyers(i) & ">"
        Next
        ' Every file carries payment RES-1 of 330.00 dated 2024-03-15. The report is left open, so
        ' a test can append List_Off before closing it.
        Return "<Report><Pmt><PmtCcy>" & Currency & "</PmtCcy><PmtNr>RES-1</PmtNr><PmtDate>2024-03-15</PmtDate><PmtAmt>330.00</PmtAmt></Pmt><" & List & ">" & b & "</" & List & ">"
    End Function

    Private Shared Function NewHost() As TestHost
        Dim host As New TestHost
        host.Sql("INSERT INTO SAFSettings VALUES (1, 'VDBankIn', 'FactResDocType', 5), (1, 'VDBankIn', 'FactResDocSeries', 6), (1, 'VDBankIn', 'GRDocType', 7),
            (1, 'VDBankIn', 'GRDocSeries', 8), (1, 'GRCurrency', 'BaseCurrency', 1), (1, 'GRCurrency', 'RefCurrency', 1)")
        host.Invoice(1, 201, "INV-1", "2024-03-01", 1000)
        host.Invoice(2, 202, "INV-2", "2024-03-02", 500)
        Return host
    End Function

    ''' <summary>Column Name of every voucher row (with its document's columns), in row order, as "a|b|..".</summary>
    Private Shared Function Col(ByVal host As TestHost, ByVal Name As String) As String
        ' Values render with the invariant culture, so decimals read like 0.9 on any machine. Null
        ' columns render as empty strings, as in "0||0".
        Return String.Join("|", host.Rows("SELECT R.*, G.IDPartner, G.IDGRDocType, G.IDGRDocSeries, G.SourceDocNo, G.IDGRCurrency AS Ccy, G.ExchangeRate AS Rate FROM VDVoucherRow R
            JOIN GDocument G ON G.ID = R.IDVDVoucher ORDER BY R.ID").Select(Function(r) Convert.ToString(r(Name), Globalization.CultureInfo.InvariantCulture)))
    End Function

    <Fact>
    Public Sub ReservesBookOneDocumentPerPartnerWithAnFXFeeRowAndReportTheLineFailingTheCheck()
        Using host = NewHost()
            ' INV-4 shares partner 201 with INV-1, so both Alpha lines belong in one document.
            ' LastPaidDateField points the import at the added LastPaid column.
            host.Invoice(4, 201, "INV-4", "2024-03-04", 300)
            host.Sql("ALTER TABLE SDInvoice ADD COLUMN LastPaid DATE")
            host.Setting("VDBankIn", "LastPaidDateField", "LastPaid")
            host.Sql("UPDATE GRCurrency SET ExchangeRate = 2 WHERE ID = 1")
            Dim output = host.Import("SwedResImp", "res.xml", File("EUR", "LIST_RES_BUYER",
                "Res_Buyer", "Alpha", Res("INV-1", "2024-03-01", "1000.00", "200;150;5;Less payment;40", "<InvResFXFee>4</InvResFXFee><InvResFXFeeVAT>1</InvResFXFeeVAT>") &
                                      Res("INV-4", "2024-03-04", "300.00", "100;90;5;;0"),
                "Res_Buyer", "Beta", Res("INV-2", "2024-03-02", "500.00", "100;90;10;CN: credit;3")) & "</Report>")
            Assert.Equal("201|201|202", Col(host, "IDPartner"))
            Assert.Equal("RES-1|RES-1|RES-1 5|5|5 6|6|6", Col(host, "SourceDocNo") & " " & Col(host, "IDGRDocType") & " " & Col(host, "IDGRDocSeries"))
            Assert.Equal(2L, host.Rows("SELECT COUNT(*) AS N FROM GDocument")(0)("N"))
            Assert.Equal("1|1|2 1|1|2", Col(host, "IDFactInvoice") & " " & Col(host, "IDSourceDoc"))
            ' INV-1 expects Amount 190, which is InvResPaid 150 + InvLessPmt 40, and DocAmount
            ' 195, which adds InvInterest 5. The fee row's 5 is InvResFXFee 4 + InvResFXFeeVAT 1.
            ' INV-2 expects 90 and 100, InvResPaid alone and InvResPaid + InvInterest.
            Assert.Equal("195|5|100", Col(host, "DocAmount"))
            Assert.Equal("190|0|90", Col(host, "Amount"))
            Assert.Equal("5|5|10", Col(host, "ApproxDifference"))
            Assert.Equal("0||0 0||0", Col(host, "RateDiffLoss") & " " & Col(host, "RateDiffProfit"))
            ' Rows are ordered by ID, so the three values belong to INV-1, INV-2 and INV-4. INV-4
            ' is the line that fails the check: it is not booked and gets no last paid date.
            Assert.Equal("2024-03-14|2024-03-14|", String.Join("|", host.Rows("SELECT LastPaid || '' AS D FROM SDInvoice ORDER BY ID").Select(Function(r) r("D"))))
            Assert.Contains("EUR;RES-1;2024-03-15;330.00;INV-4;;;EUR;Alpha;2024-03-04;;300;1;300.00;2024-03-14;;100;0;;0;0;5;90", host.ReadFile("res.res.err"))
            Assert.DoesNotContain("INV-1", host.ReadFile("res.res.err"))
            Assert.Contains("Press Enter to close the messages form.", output)
        End Using
    End Sub

    <Fact>
    Public Sub SetOffOfAPartnerWithoutReserveLineGetsASetOffDocument()
        Using host = NewHost()
            ' CN-3 is booked at -250.1 but set off at 250.00, so Amount -250 leaves
            ' ApproxDifference -0.1. Beta has no reserve line, so its set-off gets its own type 7
            ' document with no DocAmount.
            host.Invoice(3, 202, "CN-3", "2024-03-05", -250.1)
            host.Import("SwedResImp", "off.xml", File("EUR", "LIST_RES_BUYER", "Res_Buyer", "Alpha", Res("INV-1", "2024-03-01", "1000.00", "100;90;10;;0")) &
                "<List_Off><Off><InvBuyerName>Beta</InvBuyerName><SetOffInvNo>CN-3</SetOffInvNo><SetOffInvDate>2024-03-05</SetOffInvDate><SetOffInvAmt>250.00</SetOffInvAmt></Off></List_Off></Report>")
            Assert.Equal("201|202 5|7 6|8 RES-1|RES-1", Col(host, "IDPartner") & " " & Col(host, "IDGRDocType") & " " & Col(host, "IDGRDocSeries") & " " & Col(host, "SourceDocNo"))
            Assert.Equal("1|3 1|3 100|", Col(host, "IDSourceDoc") & " " & Col(host, "IDFactInvoice") & " " & Col(host, "DocAmount"))
            Assert.Equal("90|-250", Col(host, "Amount"))
            Assert.Equal(-0.1, Val(Col(host, "ApproxDifference").Split("|"c)(1)), 6)
            Assert.EndsWith("|CN-3, 2024-03-05, 250.00, Beta", Col(host, "Explanation"))
        End Using
    End Sub

    <Fact>
    Public Sub ForwardingsGetForwardingDocumentsAndReportToFwdErr()
        Using host = NewHost()
            ' {2} fills both InvAmt and InvAmt_E. INV-8 has no invoice, so it is the line expected
            ' in fwd.fwd.err.
            Dim fwd = "<Fwd><InvNo>{0}</InvNo><InvDate>{1}</InvDate><InvAmt>{2}</InvAmt><InvAmt_E>{2}</InvAmt_E><InvCcy>EUR</InvCcy><InvCurrRate>1</InvCurrRate><InvFwdPaid>{3}</InvFwdPaid></Fwd>"
            host.Import("SwedResImp", "fwd.xml", File("EUR", "LIST_FWD_BUYER", "Fwd_Buyer", "Alpha", String.Format(fwd, "INV-1", "2024-03-01", "1000.00", "950.00") &
                String.Format(fwd, "INV-8", "2024-03-08", "60.00", "60.00")) & "</Report>")
            Assert.Equal("201 7 8 RES-1 1 1 950 950 ", String.Join(" ", {"IDPartner", "IDGRDocType", "IDGRDocSeries", "SourceDocNo", "IDSourceDoc", "IDFactInvoice", "DocAmount", "Amount", "ApproxDifference"}.Select(Function(c) Col(host, c))))
            Assert.Contains("EUR;RES-1;2024-03-15;330.00;INV-8;;EUR;Alpha;2024-03-08;;60;1;60.00;0;;0;0;60", host.ReadFile("fwd.fwd.err"))
            ' An empty string means no reserve line failed, or the file was never written.
            Assert.Equal("", host.ReadFile("fwd.res.err"))
        End Using
    End Sub

    <Fact>
    Public Sub PaymentInAnotherCurrencySetsTheRateDifferenceFromQPayment()
        Using host = NewHost()
            ' INV-5 is in USD at rate 0.8, 100 in its currency and 80 in base. The document takes
            ' USD's rate 0.9 from GRCurrency.
            host.Sql("INSERT INTO SDInvoice (ID, IDPartner, PartnerName, SourceDocNo, DocDate, TotalAmount, TotalAmountBase, ExchangeRate, IDGRCurrency, IDBRAccount)
                VALUES (5, 202, 'Beta Ltd', 'INV-5', '2024-03-06', 100, 80, 0.8, 2, 5)")
            host.Import("SwedResImp", "usd.xml", File("USD", "LIST_RES_BUYER", "Res_Buyer", "Beta", Res("INV-5", "2024-03-06", "100.00", "80;70;2;;0", "<InvResFXFee>8</InvResFXFee>", "80.00")) & "</Report>")
            Assert.Equal("2|2 0.9|0.9 5|5", Col(host, "Ccy") & " " & Col(host, "Rate") & " " & Col(host, "IDGRDocType"))
            ' The expected 90 and 10 equal 72 (InvResPaid 70 + InvInterest 2) and the InvResFXFee
            ' 8, each times 100 / 80, the InvAmt to InvAmt_E ratio.
            Assert.Equal("90|10 70|0", Col(host, "DocAmount") & " " & Col(host, "Amount"))
            ' Q_Payment: 100 of 100 paid in the invoice's currency, but (72 + 8) x 0.9 = 72 of 80 in base currency.
            Assert.Equal(8.0, Val(Col(host, "RateDiffLoss").Split("|"c)(0)), 6)
            Assert.Equal("0|", Col(host, "RateDiffProfit"))
        End Using
    End Sub

End Class
