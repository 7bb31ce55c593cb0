Public Class SwedFactImpTests

    ''' <summary>
    ''' Fee is inserted as raw elements, such as FXFee; every Adv built here has currency EUR and
    ''' rate 1.
    ''' </summary>
    Private Shared Function Adv(ByVal Number As String, ByVal InvDate As String, ByVal Amount As String, ByVal AmountE As String, ByVal Paid As String, ByVal Comm As String, ByVal CommVat As String, Optional ByVal Fee As String = "") As String
        Return "<Adv><InvNo>" & Number & "</InvNo><InvDate>" & InvDate & "</InvDate><InvAmt>" & Amount & "</InvAmt><InvAmt_E>" & AmountE &
            "</InvAmt_E><InvCcy>EUR</InvCcy><InvCurrRate>1</InvCurrRate><InvAdvPaid>" & Paid & "</InvAdvPaid><InvComm>" & Comm &
            "</InvComm><InvCommVat>" & CommVat & "</InvCommVat>" & Fee & "</Adv>"
    End Function

    Private Shared Function Buyer(ByVal Name As String, ParamArray ByVal Advs() As String) As String
        Return "<Adv_Buyer><InvBuyerName>" & Name & "</InvBuyerName>" & String.Concat(Advs) & "</Adv_Buyer>"
    End Function

    Private Shared Function File(ParamArray ByVal Buyers() As String) As String
        ' Payment ADV-1, dated 2024-03-15 in EUR, wraps all buyers; its fields lead each report
        ' line.
        Return "<SwedAdv><Pmt><PmtCcy>EUR</PmtCcy><PmtNr>ADV-1</PmtNr><PmtDate>2024-03-15</PmtDate><PmtAmt>1376.00</PmtAmt></Pmt><LIST_ADV_BUYER>" &
            String.Concat(Buyers) & "</LIST_ADV_BUYER></SwedAdv>"
    End Function

    Private Const FXFee As String = "<InvAdvFXFee>5.00</InvAdvFXFee><InvAdvFXFeeVAT>1.00</InvAdvFXFeeVAT>"

    Private Shared Function NewHost() As TestHost
        Dim host As New TestHost
        host.Setting("VDBankIn", "FactAdvDocType", 3)
        host.Setting("VDBankIn", "FactAdvDocSeries", 4)
        ' FactBalanceDiff 0.01 is the matching tolerance the second test probes.
        host.Setting("VDBankIn", "FactBalanceDiff", "0.01")
        host.Invoice(1, 201, "INV-1", "2024-03-01", 1000)
        host.Invoice(2, 202, "INV-2", "2024-03-02", 500, 450)
        Return host
    End Function

    ''' <summary>
    ''' Joining GDocument exposes each row's document partner, and ordering by row ID puts an FX fee
    ''' row after its invoice row.
    ''' </summary>
    Private Shared Function VoucherRows(ByVal host As TestHost) As List(Of Dictionary(Of String, Object))
        Return host.Rows("SELECT R.*, G.IDPartner FROM VDVoucherRow R JOIN GDocument G ON G.ID = R.IDVDVoucher ORDER BY R.ID")
    End Function

    <Fact>
    Public Sub BooksOneBankDocumentPerPartnerWithTheFXFeeRowAndReportsTheUnmatchedAdv()
        Using host = NewHost()
            Dim output = host.Import("SwedFactImp", "adv.xml", File(
                Buyer("Alpha", Adv("INV-1", "2024-03-01", "1000.00", "1000.00", "900.00", "20.00", "4.00", FXFee), Adv("INV-9", "2024-03-03", "50.00", "50.00", "45.00", "1.00", "0.20")),
                Buyer("Beta", Adv("INV-2", "2024-03-02", "500.00", "450.00", "450.00", "10.00", "2.00"))), "Second account" & vbLf)
            Dim docs = host.Rows("SELECT * FROM GDocument ORDER BY IDPartner")
            Assert.Equal({201L, 202L}, docs.Select(Function(d) d("IDPartner")))
            Assert.All(docs, Sub(d)
                                 Assert.Equal("ADV-1", d("SourceDocNo"))
                                 Assert.Equal(New Date(2024, 3, 15), d("DocDate"))
                                 Assert.Equal(1L, d("IDGRCurrency"))
                                 Assert.Equal(11L, d("IDOwnerBAcc"))
                                 Assert.Equal(3L, d("IDGRDocType"))
                                 Assert.Equal(4L, d("IDGRDocSeries"))
                             End Sub)
            ' Totals sum Amount only: 900 plus the fee row's 0 for Alpha, and 450 for Beta.
            Assert.Equal({900.0, 450.0}, docs.Select(Function(d) d("Total")))
            Dim rows = VoucherRows(host)
            Assert.Equal({1L, 1L, 2L}, rows.Select(Function(r) r("IDSourceDoc")))
            Assert.Equal({201L, 201L, 202L}, rows.Select(Function(r) r("IDPartner")))
            ' Worked numbers: INV-1 is 900 + 20 + 4 = 924, its FX fee is 5 + 1 = 6, and INV-2 is
            ' 450 + 10 + 2 = 462.
            Assert.Equal({924.0, 6.0, 462.0}, rows.Select(Function(r) r("DocAmount")))
            Assert.Equal({900.0, 0.0, 450.0}, rows.Select(Function(r) r("Amount")))
            ' ApproxDifference is commission plus VAT (24 and 12), and fee plus VAT for the fee
            ' row (6).
            Assert.Equal({24.0, 6.0, 12.0}, rows.Select(Function(r) r("ApproxDifference")))
            Assert.Equal({201L, 201L, 202L}, rows.Select(Function(r) r("IDGRCompany")))
            Assert.Equal({5L, 5L, 5L}, rows.Select(Function(r) r("IDBRAccount")))
            ' The report line holds the Pmt fields, then the Adv fields with empty places for
            ' absent elements; amounts are plain, so 0.20 appears as 0.2.
            Assert.Contains("EUR;ADV-1;2024-03-15;1376.00;INV-9;;EUR;Alpha;2024-03-03;;50;;1;0.2;45", host.ReadFile("adv.adv.err"))
            Assert.Contains("Press Enter to close the messages form.", output)
        End Using
    End Sub

    <Fact>
    Public Sub MatchesOnTotalAmountBaseStrictlyWithinFactBalanceDiff()
        Using host = NewHost()
            host.Invoice(3, 202, "INV-3", "2024-03-05", 700, 1010)
            host.Import("SwedFactImp", "adv.xml", File(Buyer("Beta",
                Adv("INV-2", "2024-03-02", "499.00", "454.00", "400.00", "8.00", "1.60"), Adv("INV-3", "2024-03-05", "699.00", "1000.00", "600.00", "12.00", "2.40"))))
            Dim rows = VoucherRows(host)
            ' INV-2's InvAmt_E of 454 is 4 away from the invoice's 450 and matches, while INV-3's
            ' 1000 is 10 away from 1010 and is reported. InvAmt (499, 699) differs from both
            ' invoices without preventing the match.
            Assert.Equal({2L}, rows.Select(Function(r) r("IDSourceDoc")))
            ' 409.6 is 400 + 8 + 1.6.
            Assert.Equal({409.6}, rows.Select(Function(r) r("DocAmount")))
            Assert.Equal({400.0}, rows.Select(Function(r) r("Amount")))
            Assert.Contains(";INV-3;", host.ReadFile("adv.adv.err"))
        End Using
    End Sub

    <Fact>
    Public Sub ConvertsDocAmountWhenInvCcyDiffersFromTheInvoiceCurrency()
        Using host = NewHost()
            ' Invoice 2 moves to currency 2 at rate 0.9, while the Adv stays in EUR.
            host.Sql("UPDATE SDInvoice SET IDGRCurrency = 2, ExchangeRate = 0.9 WHERE ID = 2")
            host.Import("SwedFactImp", "adv.xml", File(Buyer("Beta", Adv("INV-2", "2024-03-02", "500.00", "450.00", "450.00", "10.00", "2.00", FXFee))))
            Dim rows = VoucherRows(host)
            ' DocAmount is divided by the invoice's rate and rounded to two places: 462 / 0.9 =
            ' 513.33 and 6 / 0.9 = 6.67. Amount and ApproxDifference stay unconverted.
            Assert.Equal({513.33, 6.67}, rows.Select(Function(r) r("DocAmount")))
            Assert.Equal({450.0, 0.0}, rows.Select(Function(r) r("Amount")))
            Assert.Equal({12.0, 6.0}, rows.Select(Function(r) r("ApproxDifference")))
            Assert.Equal({1L, 1L}, rows.Select(Function(r) r("IDGRCurrency")))
        End Using
    End Sub

    <Fact>
    Public Sub AnAdvWithoutCurrencyCommissionOrFXFeeTakesNoneOfTheAdvBeforeIt()
        Using host = NewHost()
            ' Sets the base currency option that BaseCurrencyCode reads, which the USD Adv is
            ' measured against.
            host.Setting("GRCurrency", "BaseCurrency", 1)
            host.Invoice(3, 201, "INV-3", "2024-03-05", 300)
            host.Import("SwedFactImp", "adv.xml", File(Buyer("Alpha",
                Adv("INV-1", "2024-03-01", "1000.00", "1000.00", "900.00", "20.00", "4.00", FXFee).Replace(">EUR<", ">USD<").Replace("<InvCurrRate>1<", "<InvCurrRate>2<"),
                "<Adv><InvNo>INV-3</InvNo><InvDate>2024-03-05</InvDate><InvAmt>300.00</InvAmt><InvAmt_E>300.00</InvAmt_E><InvCurrRate>3</InvCurrRate><InvAdvPaid>270.00</InvAdvPaid><InvAdvFXFeeVAT>1.00</InvAdvFXFeeVAT></Adv>")))
            Dim rows = VoucherRows(host)
            ' The first Adv, in USD at rate 2, doubles its amounts: 924 × 2 = 1848 and 6 × 2 = 12.
            ' The second Adv has no currency, commission or fee, so it gets 270 unconverted
            ' despite rate 3, zero ApproxDifference, and a fee row of the VAT alone, 1.
            Assert.Equal({1L, 1L, 3L, 3L}, rows.Select(Function(r) r("IDSourceDoc")))
            Assert.Equal({1848.0, 12.0, 270.0, 1.0}, rows.Select(Function(r) r("DocAmount")))
            Assert.Equal({900.0, 0.0, 270.0, 0.0}, rows.Select(Function(r) r("Amount")))
            Assert.Equal({24.0, 6.0, 0.0, 1.0}, rows.Select(Function(r) r("ApproxDifference")))
        End Using
    End Sub

    <Fact>
    Public Sub ADataErrorInEitherPassIsReportedAndNotSkipped()
        Using host = NewHost()
            ' The first run has a bad InvAmt and the second a bad InvAdvPaid; each must show up in
            ' its .errlog.
            host.Import("SwedFactImp", "a.xml", File(Buyer("Alpha", Adv("INV-1", "2024-03-01", "n/a", "1000.00", "900.00", "20.00", "4.00"))))
            Assert.Contains("Data import error: ", host.ReadFile("a.errlog"))
            ' The failed run writes no unmatched-row report and books nothing.
            Assert.Equal("", host.ReadFile("a.adv.err"))
            Assert.Empty(host.Rows("SELECT ID FROM GDocument"))
            Dim output = host.Import("SwedFactImp", "b.xml", File(Buyer("Alpha", Adv("INV-1", "2024-03-01", "1000.00", "1000.00", "n/a", "20.00", "4.00"))))
            Assert.Contains("Data import error: ", host.ReadFile("b.errlog"))
            ' After the error, the run does not report success.
            Assert.DoesNotContain("Data import finished", output)
        End Using
    End Sub

End Class
