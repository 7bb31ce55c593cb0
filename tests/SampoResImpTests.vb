Public Class SampoResImpTests

    ''' <summary>
    ''' The import requires this header line; a file without it is refused as invalid.
    ''' </summary>
    Private Const Header As String = "ostja;arve nr.;arve summa;valuuta;arve kuup.;tahtaeg;6;7;8;reserv" & vbCrLf

    ''' <summary>
    ''' The final line is a totals line with empty fields after its label.
    ''' </summary>
    Friend Shared ReadOnly File As String = Header &
        "Alpha;INV-1;1,200.00;EUR;2024-03-01;2024-04-01;0;0;0;1,100.50" & vbCrLf &
        "Beta;INV-2;200.00;EUR;2024-03-02;2024-04-02;0;0;0;180.00" & vbCrLf &
        "Gamma;INV-9;50.00;EUR;2024-03-03;2024-04-03;0;0;0;45.00" & vbCrLf &
        "Faktooringarvete summa;;;;;;;;;" & vbCrLf

    <Fact>
    Public Sub BooksTheMatchedRowsAndReportsTheUnmatchedRow()
        Using host = SEBResImpTests.NewHost()
            Dim output = host.Import("SampoResImp", "res.csv", File, "Second account" & vbLf)
            Dim docs = host.Rows("SELECT * FROM GDocument ORDER BY ID")
            Assert.Equal({201L, 202L}, docs.Select(Function(d) d("IDPartner")))
            Assert.All(docs, Sub(d)
                                 Assert.Equal(Date.Today, d("DocDate"))
                                 Assert.Equal(11L, d("IDOwnerBAcc"))
                                 Assert.Equal(3L, d("IDGRDocType"))
                                 Assert.Equal(4L, d("IDGRDocSeries"))
                                 Assert.Equal(1L, d("IDGRCurrency"))
                             End Sub)
            Dim rows = host.Rows("SELECT * FROM VDVoucherRow ORDER BY ID")
            Assert.Equal(docs.Select(Function(d) d("ID")), rows.Select(Function(r) r("IDVDVoucher")))
            Assert.Equal({1L, 2L}, rows.Select(Function(r) r("IDFactInvoice")))
            Assert.Equal({1L, 2L}, rows.Select(Function(r) r("IDSourceDoc")))
            Assert.Equal({"INV-1, 2024-03-01, 1200, Alpha", "INV-2, 2024-03-02, 200, Beta"}, rows.Select(Function(r) r("Explanation")))
            ' Amounts come from the last column: 1,100.50 is read as 1100.5.
            Assert.Equal({1100.5, 180.0}, rows.Select(Function(r) r("Amount")))
            Assert.Equal({201L, 202L}, rows.Select(Function(r) r("IDGRCompany")))
            Assert.Equal({5L, 5L}, rows.Select(Function(r) r("IDBRAccount")))
            Assert.Contains("INV-9;2024-03-03;50;Gamma", host.ReadFile("res.res.err"))
            Assert.Contains("Press Enter to close the messages form.", output)
        End Using
    End Sub

    <Fact>
    Public Sub RefusesAFileWithoutTheHeaderOrWithAShortRow()
        Using host = SEBResImpTests.NewHost()
            Assert.Contains("[message 1] Invalid file structure", host.Import("SampoResImp", "bad.csv", File.Substring(Header.Length)))
            ' The data line has only five fields, so reading the later columns fails with an index
            ' error, which goes to short.errlog.
            host.Import("SampoResImp", "short.csv", Header & "Alpha;INV-1;1,200.00;EUR;2024-03-01" & vbCrLf & vbCrLf)
            Assert.Contains("Index was outside the bounds of the array.", host.ReadFile("short.errlog"))
            Assert.Empty(host.Rows("SELECT ID FROM GDocument"))
        End Using
    End Sub

End Class
