Public Class SampoFactRegrImpTests

    ''' <summary>
    ''' Amounts use a comma as the thousands separator. The seventh column becomes Amount and the
    ''' tenth becomes ApproxDifference.
    ''' </summary>
    Friend Shared ReadOnly File As String = "ostja;arve nr.;summa;valuuta;arve kuupaev;tahtaeg;makstud;x;y;ligikaudne vahe" & vbCrLf &
        "Alpha;INV-1;1,200.00;EUR;2024-03-01;2024-04-30;960.00;0;0;240.00" & vbCrLf &
        "Beta;INV-2;200.00;EUR;2024-03-02;2024-04-30;160.00;0;0;40.00" & vbCrLf &
        "Gamma;INV-9;50.00;EUR;2024-03-03;2024-04-30;40.00;0;0;10.00" & vbCrLf &
        "Faktooritud kokku;;1450.00" & vbCrLf

    Private Shared Function NewHost() As TestHost
        Dim host As New TestHost
        ' Adds a second factoring company so the dialog has a partner other than the default FACT.
        host.Sql("INSERT INTO GRCompany VALUES (301, 'FACT2', 'Second Factor')")
        host.Setting("VDBankIn", "FactAdvDocType", 3)
        host.Setting("VDBankIn", "FactAdvDocSeries", 4)
        host.Setting("VDBankIn", "FactPartner", 300)
        host.Setting("Default_BRAccount", "FactLiability", 2510)
        host.Invoice(1, 201, "INV-1", "2024-03-01", 1200, 1000)
        host.Invoice(2, 202, "INV-2", "2024-03-02", 200)
        Return host
    End Function

    <Fact>
    Public Sub BooksOneBankDocumentToTheChosenPartnerAndReportsTheUnmatchedRow()
        Using host = NewHost()
            host.Setting("VDBankIn", "FactRegrFillApproxDifference", 1)
            ' The answers pick the bank account, then FACT2 instead of the default.
            Dim output = host.Import("SampoFactRegrImp", "reg.csv", File, "Second account" & vbLf & "FACT2" & vbLf)
            Dim doc = Assert.Single(host.Rows("SELECT * FROM GDocument"))
            Assert.Equal(301L, doc("IDPartner"))
            Assert.Equal("Second Factor", doc("PartnerName"))
            Assert.Equal(Today, doc("DocDate"))
            Assert.Equal(11L, doc("IDOwnerBAcc"))
            Assert.Equal(3L, doc("IDGRDocType"))
            Assert.Equal(4L, doc("IDGRDocSeries"))
            ' 1120 is 960 plus 160.
            Assert.Equal(1120.0, doc("Total"))
            Dim rows = host.Rows("SELECT * FROM VDVoucherRow ORDER BY IDFactInvoice")
            Assert.All(rows, Sub(r) Assert.Equal(doc("ID"), r("IDVDVoucher")))
            Assert.Equal({1L, 2L}, rows.Select(Function(r) r("IDFactInvoice")))
            ' The explanation shows the parsed amount, 1200, rather than the file's 1,200.00.
            Assert.Equal({"INV-1, 2024-03-01, 1200, Alpha", "INV-2, 2024-03-02, 200, Beta"}, rows.Select(Function(r) r("Explanation")))
            Assert.Equal({960.0, 160.0}, rows.Select(Function(r) r("Amount")))
            Assert.Equal({240.0, 40.0}, rows.Select(Function(r) r("ApproxDifference")))
            Assert.Equal({2510L, 2510L}, rows.Select(Function(r) r("IDBRAccount")))
            Assert.Equal({201L, 202L}, rows.Select(Function(r) r("IDGRCompany")))
            ' Unmatched lines are listed under a header line as number, date, plain amount and
            ' payer.
            Assert.Contains("Not imported records(Docno,Docdate,Amount,Payer):" & vbCrLf & "INV-9;2024-03-03;50;Gamma", host.ReadFile("reg.adv.err"))
            Assert.Contains("Press Enter to close the messages form.", output)
        End Using
    End Sub

    <Fact>
    Public Sub BooksNothingWithoutTheLiabilityAccountOrWhenTheDialogIsCancelled()
        Using host = NewHost()
            host.Sql("DELETE FROM SAFSettings WHERE Name = 'FactLiability'")
            Assert.Contains("[message 124] Default_BRACCOUNT - Liability account is missing!", host.Import("SampoFactRegrImp", "a.csv", File))
            Assert.Contains("Default_BRACCOUNT - Liability account is missing!", host.ReadFile("a.errlog"))
            host.Setting("Default_BRAccount", "FactLiability", 2510)
            ' The empty script answers no prompt, so the import books nothing.
            host.Import("SampoFactRegrImp", "b.csv", File, "")
            Assert.Empty(host.Rows("SELECT ID FROM GDocument"))
            Assert.Empty(host.Rows("SELECT ID FROM VDVoucherRow"))
            ' The unmatched-row report also stays empty, even though Gamma matches no invoice.
            Assert.Equal("", host.ReadFile("b.adv.err"))
        End Using
    End Sub

End Class
