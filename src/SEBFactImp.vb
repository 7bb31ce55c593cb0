' Imports a factoring payment-explanation XML file and books its matched payments as incoming
' VDBank documents. ImportData checks the user's document settings and loads the file. For each
' Doc_PDF element it first matches every Prow against SDINVOICE rows, appending Error, IDInvoice
' and partner child elements to the row in memory and collecting the partner IDs found. It then
' asks once for an owner bank account and, for each partner, creates one VDBank document and
' inserts one voucher row per matched invoice by SQL. Unmatched rows and skipped sections go into
' MESSAGES, which is shown and saved beside the input, while configuration and runtime errors are
' appended to an error log there.
Option Compare Text
Option Explicit

Public Class SEBFactImp
    Implements SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' Host callback used by ImportData for message boxes, the bank account prompt and progress
    ''' notifications; set through the Callback property.
    ''' </summary>
    Private mCallback As SAFTypeLibNET.ISAFCallback
    ''' <summary>
    ''' Parameter set returned by Properties; created in the constructor with NeedLicense already
    ''' set, and replaceable through the setter.
    ''' </summary>
    Private mProperties As SAFParamsTypeLib.ISAFParams
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Document type, series and default owner bank account ID read from the user's options under
    ''' mDocName; a zero in any of them stops the import with a configuration message.
    ''' </summary>
    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    ''' <summary>
    ''' mDocName is set to VDBankIn by ImportData and is also translated to prefix the configuration
    ''' error messages.
    ''' </summary>
    Private mDocAccountID As Integer, mDocName As String

    ''' <summary>
    ''' Sets NeedLicense to the buy-seats server attribute, so the value is already present whenever
    ''' Properties is read.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mProperties = VB6Helper.VB6Helper.CreateParams()
        ServFunctions.SAFServFunctions.ParamsValue(mProperties, "NeedLicense") = SAFTypeLibNET.SAFServerAttributeEnum.safServerAttributeBuySeats
    End Sub
    
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub

    Private WriteOnly Property ISAFImportExportNET_Callback() As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal Value As SAFTypeLibNET.ISAFCallback)
            mCallback = Value
        End Set
    End Property
    Private ReadOnly Property ISAFImportExportNET_ImportFileMask() As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            ISAFImportExportNET_ImportFileMask = SStr(UIStrings.safStrings.strFileMask, "", "")
        End Get
    End Property

    Private Property ISAFImportExportNET_Properties() As SAFParamsTypeLib.ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
        Set(ByVal Value As SAFParamsTypeLib.ISAFParams)
            mProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True boxed in Object only after every Doc_PDF element has been processed; each abort
    ''' through CleanUp or parserror returns False, and a Nothing connection returns Nothing.
    ''' </summary>
    Private Function ISAFImportExportNET_ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData
        Dim MESSAGES As String, RetVal As Boolean, aDocAdvXML As System.Xml.XmlDocument
        Dim RootNode As System.Xml.XmlElement, DocCount As Integer
        Dim PartnersHash As System.Collections.Generic.HashSet(Of Integer)
        Dim arow, prow As System.Xml.XmlNode
        Dim ISOCurrency As String, InvoiceObj As SAFTypeLibNET.ISAFObject, VDBank As SAFTypeLibNET.ISAFObject
        Dim CurrencyObj As SAFTypeLibNET.ISAFObject
        Dim SDNr As String, SDDate As String, PayerName As String
        Dim PaymDocNr As String, PaymDate As String
        Dim GRCurrencyID As String
        Dim node, node1, HeaderNode As System.Xml.XmlNode, ErrMsg As String, Qry As String
        Dim tSuma As Double, tDeadline As String
        Dim VDBankRows As SAFTypeLibNET.ISAFObject
        Dim AccountName As String, ErrDesc As String
        Dim PaymentExplHC As Double, PaymReal As Double
        Dim tPaym As String
        Dim BankAccountChosen As Boolean, VDBankRowImp As Boolean
        Dim paramsBAcc As SAFParamsTypeLib.ISAFParams
        Dim OwnerBankAccID As String, tBankAccountNames() As String, BAccCount As Integer
        Dim ProcCount As Double, ProgressStep As Double
        Dim lBankID As Integer
        Dim File1 As System.IO.StreamWriter

        MESSAGES = ""
        VDBank = Nothing
        VDBankRows = Nothing
        ' Starts as a zero-length array, so the list handed to the prompt is never Nothing, even
        ' when the owner has no bank accounts.
        ReDim tBankAccountNames(-1)
        OwnerBankAccID = ""
        tDeadline = ""
        tPaym = ""
        AccountName = ""

        ' Until the file is loaded, any runtime error jumps to parserror, which writes a log entry
        ' only if ErrMsg is non-empty.
        On Error GoTo parserror

        mSAFConnect = SAFConnect

        If mSAFConnect Is Nothing Then
            Return Nothing
        End If

        PartnersHash = New HashSet(Of Integer)
        mDocName = "VDBankIn"
        mDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAdvDocType", 0, False)
        mDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAdvDocSeries", 0, False)
        mDocAccountID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAccount", 0, False)
        ' The registers flag is read for user 0, while the rows flag below is read for the current
        ' user.
        tRegistersFromSourceDoc = mSAFConnect.GetUserOption(0, "VDVoucher", "RegistersFromSourceDoc", 0, False)
        tRowsFromSourceDoc = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "RowsFromSourceDoc", 0, False)
        ' Taking rows from the source document is rejected here, before any file is read.
        If tRowsFromSourceDoc Then
            mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrRowsFromSourceDoc), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
            GoTo CleanUp
        End If
        ' These column lists are spliced into the VDVoucherRow INSERT, with the D list supplying
        ' values from SDInvoice; INSERT ... SELECT matches columns by position, so both lists must
        ' keep the same order. When the flag is off the strings are left unchanged.
        If tRegistersFromSourceDoc Then
            tINSERTRegisters = ", IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
            tSELECTRegistersD = ", D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDWorker, D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5"
            tSELECTRegistersR = ", R.IDGRProject, R.IDGRDepartment, R.IDDRStore, D.IDWorker, R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5"
        End If

        ' A missing type, series or account each produce the translated document name plus a
        ' specific message, which parserror logs to the errlog file.
        If mDocTypeID = 0 Then
            ErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safLanguageOriginal, SAFTypeLibNET.SAFLanguageEnum.safLanguageSelected) & " - " & SStr(UIStrings.safStrings.str_ErrDocTypeMissing)
            GoTo parserror
        ElseIf mDocSeriesID = 0 Then
            ErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safLanguageOriginal, SAFTypeLibNET.SAFLanguageEnum.safLanguageSelected) & " - " & SStr(UIStrings.safStrings.str_ErrDocSeriesMissing)
            GoTo parserror
        ElseIf mDocAccountID = 0 Then
            ErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safLanguageOriginal, SAFTypeLibNET.SAFLanguageEnum.safLanguageSelected) & " - " & SStr(UIStrings.safStrings.str_ErrDocAccountMissing)
            GoTo parserror
        End If

        ' ErrMsg is the label parserror reports for any unexpected error from here until the
        ' currency lookup replaces it.
        ErrMsg = SStr(UIStrings.safStrings.str_ErrOpenFile)

        aDocAdvXML = New System.Xml.XmlDocument
        ' With no resolver, no external DTDs or entities are fetched while the file loads.
        aDocAdvXML.XmlResolver = Nothing
        ' Load errors are checked inline through Err.Number instead of jumping to parserror, so a
        ' bad file gives one message and no log entry.
        On Error Resume Next
        aDocAdvXML.Load(FileName)
        If Err.Number Then
            mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrLoadingXML), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
            GoTo CleanUp
        End If
        RootNode = aDocAdvXML.DocumentElement

        ' The root must be Payment_Explanation, and each of its children a Doc_PDF; any other name
        ' aborts the whole import.
        If RootNode.Name <> "Payment_Explanation" Then
            mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
            GoTo CleanUp
        End If

        DocCount = RootNode.ChildNodes.Count
        ' An empty root shows a message and ends the import with False.
        If DocCount Then
            ProgressStep = 100 / (DocCount * 2)
            ProcCount = 2
        Else
            mCallback.MsgBox(0, SStr(UIStrings.safStrings.str_ErrNoCorrectRows), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
            GoTo CleanUp
        End If

        ' From here errors go to parserror again, labelled by whatever ErrMsg holds at that
        ' moment.
        On Error GoTo parserror

        ' RootNode is reused as the current Doc_PDF. Each document runs two passes, matching rows
        ' to invoices and then booking per partner, and PartnersHash is cleared so partners never
        ' carry over between documents.
        For Each RootNode In aDocAdvXML.DocumentElement.ChildNodes
            PartnersHash.Clear()
            If RootNode.Name <> "Doc_PDF" Then
                mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
                GoTo CleanUp
            Else
                ' A missing Header element leaves HeaderNode as Nothing, and the attribute access
                ' that follows raises an error handled by parserror.
                HeaderNode = RootNode.SelectSingleNode("Header")
                node1 = HeaderNode.Attributes.GetNamedItem("C_Crc")
                If node1 Is Nothing Then
                    mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
                    GoTo CleanUp
                Else
                    ISOCurrency = node1.InnerText
                    node1 = Nothing

                    ErrMsg = SStr(UIStrings.safStrings.str_ErrOpenGRCurrency) 'GRCurrency
                    ' The codes 1, 22 and 2 are turned into EEK, EUR and USD; any other value is
                    ' looked up as given, so C_Crc may also hold a currency code directly.
                    If ISOCurrency = "1" Then
                        ISOCurrency = "EEK"
                    ElseIf ISOCurrency = "22" Then
                        ISOCurrency = "EUR"
                    ElseIf ISOCurrency = "2" Then
                        ISOCurrency = "USD"
                    End If
                    ' Single quotes are doubled before the code goes into the SQL literal; only a
                    ' Nothing result counts as a failed lookup, and the ID is read from the
                    ' result's current record.
                    CurrencyObj = mSAFConnect.Parent.InitObject("Select ID from GRCurrency where CODE='" & Replace(ISOCurrency, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnlyRecordSet)
                    If CurrencyObj Is Nothing Then
                        mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrOpenGRCurrency), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
                        GoTo CleanUp
                    Else
                        GRCurrencyID = CurrencyObj.Field("ID")
                        CurrencyObj = Nothing
                        ' Errors from here through booking are reported under the data-error
                        ' label.
                        ErrMsg = SStr(UIStrings.safStrings.str_ErrDataError) 'Data
                    End If
                End If

                node1 = HeaderNode.Attributes.GetNamedItem("Paym_Doc_Num")
                If node1 Is Nothing Then
                    mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
                    GoTo CleanUp
                Else
                    PaymDocNr = node1.InnerText
                    node1 = Nothing
                End If
                node1 = HeaderNode.Attributes.GetNamedItem("Paym_Date")
                If node1 Is Nothing Then
                    mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
                    GoTo CleanUp
                Else
                    PaymDate = node1.InnerText
                    node1 = Nothing
                End If
            End If

            HeaderNode = Nothing
            ' A document with no Paym_Rows, or one with no children, is reported with its payment
            ' number and date and skipped; the import continues with the next Doc_PDF.
            arow = RootNode.SelectSingleNode("Paym_Rows")
            If arow Is Nothing Then
                MESSAGES = MESSAGES & SStr(UIStrings.safStrings.str_AdvanceSectionDontExist, PaymDocNr, PaymDate) & vbNewLine
                GoTo NextDoc
            End If
            If arow.ChildNodes.Count = 0 Then
                MESSAGES = MESSAGES & SStr(UIStrings.safStrings.str_AdvanceSectionDontExist, PaymDocNr, PaymDate) & vbNewLine
                GoTo NextDoc
            End If

            For Each node In arow.ChildNodes
                ' Every child of Paym_Rows must be PG_Payer_Total; inside it only Prow children
                ' are processed and any other children are ignored.
                If node.Name <> "PG_Payer_Total" Then
                    mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
                    GoTo CleanUp
                End If

                For Each prow In node.ChildNodes
                    If prow.Name = "Prow" Then
                        ' PG_Inv_Payer, PG_Inv_Num, PG_Inv_Dt and PG_Inv_Amt are all required in a
                        ' Prow; a missing one aborts the import.
                        node1 = prow.SelectSingleNode("PG_Inv_Payer")
                        If node1 Is Nothing Then
                            mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
                            GoTo CleanUp
                        Else
                            PayerName = node1.InnerText
                            node1 = Nothing
                        End If
                        node1 = prow.SelectSingleNode("PG_Inv_Num")
                        If node1 Is Nothing Then
                            mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
                            GoTo CleanUp
                        Else
                            SDNr = node1.InnerText
                            node1 = Nothing
                        End If
                        node1 = prow.SelectSingleNode("PG_Inv_Dt")
                        If node1 Is Nothing Then
                            mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
                            GoTo CleanUp
                        Else
                            SDDate = node1.InnerText
                            node1 = Nothing
                        End If
                        node1 = prow.SelectSingleNode("PG_Inv_Amt")
                        If node1 Is Nothing Then
                            mCallback.MsgBox(1, SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
                            GoTo CleanUp
                        Else
                            ' Spaces are removed and each dot is replaced by the string
                            ' Vb6Format(0, "#.") returns before CDbl parses the text under the
                            ' current culture; for example "1 234.50" becomes "1234", then that
                            ' string, then "50".
                            tSuma = CDbl(Replace(Replace(node1.InnerText, " ", ""), ".", VB6Helper.VB6Helper.Vb6Format(0, "#.")))
                            node1 = Nothing
                        End If

                        ' Rows with an empty invoice date or number are neither matched nor
                        ' reported, though their working fields are still reset below.
                        If SDDate <> "" And SDNr <> "" Then
                            ' A match needs the amount, source document number and date to agree
                            ' together, and the invoice must not be in state 'F'. CDate uses the
                            ' current culture, so an unparseable PG_Inv_Dt goes to parserror.
                            Qry = "Select ID,IDPartner,PartnerName, PartnerAddr" & _
                                " from SDINVOICE where DocState<>'F' and TotalAmountBase=" & ServFunctions.SAFServFunctions.SQLDouble(tSuma) & _
                                " and Sourcedocno='" & Replace(SDNr, "'", "''") & "' and DocDate=" & ServFunctions.SAFServFunctions.SQLDate(CDate(SDDate), False, True)

                            InvoiceObj = mSAFConnect.Parent.InitObject(Qry, "", "", "", SAFTypeLibNET.SAFRecordSetType.safReadOnlyRecordSet)
                            If InvoiceObj.EOF Then
                                ' Error=Yes marks the row as unmatched, so the booking pass skips
                                ' it.
                                node1 = aDocAdvXML.CreateNode(System.Xml.XmlNodeType.Element, "Error", "")
                                node1.InnerText = "Yes"
                                prow.AppendChild(node1)

                                ' Collects the fields for the unmatched-payment report. tPaym
                                ' holds the PG_Paym amount, normalised through CDbl.
                                node1 = prow.FirstChild
                                ' The scan reads every child from the first one on, including the
                                ' Error node just appended; unlisted names are ignored, and a
                                ' field missing from the row keeps its reset value, such as an
                                ' empty deadline.
                                Do
                                    Select Case node1.Name
                                        Case "PG_Inv_Deadline"
                                            tDeadline = node1.InnerText
                                        Case "PG_Paym"
                                            tPaym = CStr(CDbl(Replace(Replace(node1.InnerText, " ", ""), ".", VB6Helper.VB6Helper.Vb6Format(0, "#."))))
                                        Case "PG_Inv_AKT"
                                            PaymentExplHC = CDbl(Replace(Replace(node1.InnerText, " ", ""), ".", VB6Helper.VB6Helper.Vb6Format(0, "#.")))
                                        Case "PG_Paym_Real"
                                            PaymReal = CDbl(Replace(Replace(node1.InnerText, " ", ""), ".", VB6Helper.VB6Helper.Vb6Format(0, "#.")))
                                        Case "PG_Inv_Payer"
                                            PayerName = node1.InnerText
                                    End Select
                                    node1 = node1.NextSibling
                                Loop While Not node1 Is Nothing

                                ' The header line is added only once per import, the first time
                                ' any unmatched row appears, because MESSAGES accumulates across
                                ' documents.
                                If InStr(MESSAGES, SStr(UIStrings.safStrings.str_YDontExist)) = 0 Then
                                    MESSAGES = MESSAGES & vbNewLine & SStr(UIStrings.safStrings.str_YDontExist) & vbNewLine
                                End If
                                ' One semicolon-separated line per unmatched row: payment number;
                                ' payment date; invoice number; payer; invoice date; deadline;
                                ' invoice amount; payment; PG_Inv_AKT; PG_Paym_Real.
                                MESSAGES = MESSAGES & PaymDocNr & ";" & PaymDate & ";" & SDNr & ";" & PayerName & ";" & SDDate & ";" & tDeadline & ";" & CStr(tSuma) & ";" & tPaym & ";" & CStr(PaymentExplHC) & ";" & CStr(PaymReal) & vbNewLine
                            Else
                                ' Only the current record of the result is used. The appended
                                ' IDInvoice, IDPartner, PartnerName and PartnerAddr children carry
                                ' the match to the booking pass without another query.
                                node1 = aDocAdvXML.CreateNode(System.Xml.XmlNodeType.Element, "Error", "")
                                node1.InnerText = "No"
                                prow.AppendChild(node1)

                                InvoiceObj.FirstRec()
                                node1 = aDocAdvXML.CreateNode(System.Xml.XmlNodeType.Element, "IDInvoice", "")
                                node1.InnerText = InvoiceObj.Field("ID")
                                prow.AppendChild(node1)
                                node1 = aDocAdvXML.CreateNode(System.Xml.XmlNodeType.Element, "IDPartner", "")
                                node1.InnerText = InvoiceObj.Field("IDPartner")
                                prow.AppendChild(node1)
                                node1 = aDocAdvXML.CreateNode(System.Xml.XmlNodeType.Element, "PartnerName", "")
                                node1.InnerText = InvoiceObj.Field("PartnerName")
                                prow.AppendChild(node1)
                                node1 = aDocAdvXML.CreateNode(System.Xml.XmlNodeType.Element, "PartnerAddr", "")
                                node1.InnerText = InvoiceObj.Field("PartnerAddr")
                                prow.AppendChild(node1)

                                On Error Resume Next
                                ' Under Resume Next, a partner ID that cannot be added, such as
                                ' one that does not convert to Integer, is dropped instead of
                                ' aborting the import; a duplicate is simply not added again.
                                PartnersHash.Add(InvoiceObj.Field("IDPartner"))
                                ' Errors jump to parserror again from here on.
                                On Error GoTo parserror
                                InvoiceObj = Nothing
                            End If
                        End If

                        ' The per-row values are cleared so that the next Prow cannot inherit
                        ' them.
                        tPaym = ""
                        PaymentExplHC = 0
                        tSuma = 0
                        PaymReal = 0
                        SDDate = ""
                        SDNr = ""
                        tDeadline = ""
                    End If
                    ' PayerName is cleared after every child, whether it is a Prow or not.
                    PayerName = ""
                Next
            Next

            ' The owner bank account is asked for once per import. BankAccountChosen stays True
            ' for later Doc_PDF elements, which reuse OwnerBankAccID.
            If Not BankAccountChosen Then
                Dim OwnerID As String, OwnerBankAcc As SAFTypeLibNET.ISAFObject
                ' BAccCount is reset so that, after a cancelled prompt, the next document refills
                ' the list from slot 0 instead of appending to it.
                BAccCount = 0
                OwnerID = mSAFConnect.GetOption(mSAFConnect.UserID, "Owner", "GRCompany", "", False)
                ' Lists the bank accounts of the company stored in the user's Owner/GRCompany
                ' option.
                OwnerBankAcc = mSAFConnect.Parent.InitObject("SELECT ID, BANKACCNO,NAME from GRBankAccount WHERE IDGRCOMPANY=" & OwnerID, "", "", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnlyRecordSet)

                If Not OwnerBankAcc Is Nothing Then
                    If Not OwnerBankAcc.EOF Then
                        OwnerBankAcc.FirstRec()

                        Do While Not OwnerBankAcc.EOF
                            ' The account whose ID equals the configured FactAccount becomes the
                            ' default choice in the prompt.
                            If CInt(OwnerBankAcc.Field("ID")) = mDocAccountID Then
                                AccountName = OwnerBankAcc.Field("Name")
                            End If
                            ' tBankAccountNames holds the owner's bank account names for the
                            ' selection list, grown one slot at a time.
                            ReDim Preserve tBankAccountNames(BAccCount)
                            tBankAccountNames(BAccCount) = OwnerBankAcc.Field("NAME")
                            BAccCount += 1
                            OwnerBankAcc.NextRec()
                        Loop
                    End If
                End If
                paramsBAcc = mSAFConnect.Parent.newISAFParams()
                Do
                    ServFunctions.SAFServFunctions.ParamsValue(paramsBAcc, "grbankaccount") = tBankAccountNames
                    If AccountName <> "" Then
                        ServFunctions.SAFServFunctions.ParamsValue(paramsBAcc, "grbankaccount", "DefaultValue") = AccountName
                    End If
                    ' mustexist and selectonly limit the answer to a name from the list.
                    ServFunctions.SAFServFunctions.ParamsValue(paramsBAcc, "grbankaccount", "mustexist") = True
                    ServFunctions.SAFServFunctions.ParamsValue(paramsBAcc, "grbankaccount", "selectonly") = True
                    ' Cancelling skips booking for this payment document. The next Doc_PDF asks
                    ' again, because BankAccountChosen is still False.
                    If mCallback.InputBox(123, paramsBAcc, SAFTypeLibNET.SAFMsgBoxStyle.msbArrowCursor, "") Then
                        On Error GoTo parserror
                        ' The chosen name is looked up in the same record set to get its ID, with
                        ' quotes doubled for the filter; if names repeat, the first match wins.
                        OwnerBankAcc.Find("NAME='" & Replace(ServFunctions.SAFServFunctions.ParamsValue(paramsBAcc, "grbankaccount"), "'", "''") & "'", SAFTypeLibNET.SAFFindDirectionEnum.safFindFirst)
                        OwnerBankAccID = OwnerBankAcc.Field("ID")
                        OwnerBankAcc = Nothing
                        BankAccountChosen = True
                    Else
                        GoTo NextDoc
                    End If
                Loop While Not BankAccountChosen
            End If

            ' The progress maximum is one more than the partner count; a False reply from Notify
            ' aborts the import with False.
            If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.notifyMax, "", PartnersHash.Count + 1) Then
                GoTo CleanUp
            End If
            ' With 3 partners ProgressStep is 25, and the prompts read 25%, 50% and 75% as
            ' ProcCount goes 2, 3, 4; the closing prompt after all documents shows 100%.
            ProgressStep = 100 / (PartnersHash.Count + 1)
            ProcCount = 1
            For Each PartnerID As Integer In PartnersHash
                ProcCount += 1
                ' A False reply here skips the remaining partners of this document, but later
                ' documents are still processed.
                If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.notifyPrompt, SStr(UIStrings.safStrings.str_Import) & VB6Helper.VB6Helper.Vb6Format(ProgressStep * (ProcCount - 1), "###") & "%", ProcCount - 1) Then
                    GoTo NextDoc
                End If

                ' For each partner, all rows of the document are scanned again; only rows whose
                ' last Error child is No and whose last IDPartner equals this partner are booked.
                arow = RootNode.SelectSingleNode("Paym_Rows")
                For Each node In arow.ChildNodes

                    For Each prow In node.ChildNodes
                        ' [last()] picks the element appended in the first pass, even if the input
                        ' already had an Error or IDPartner child.
                        node1 = prow.SelectSingleNode("Error[last()]")
                        If node1 Is Nothing Then GoTo NextRow
                        If node1.InnerText = "No" Then
                            node1 = prow.SelectSingleNode("IDPartner[last()]")
                            If node1.InnerText = CStr(PartnerID) Then
                                ' A partner's first matching row creates its VDBank header from
                                ' that row's partner name and address; VDBankRowImp then stays
                                ' True until the partner's rows are done, so each partner gets one
                                ' document per Doc_PDF.
                                If VDBankRowImp = False Then
                                    VDBank = mSAFConnect.Parent.InitObject("VDBank", "", "", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnlyRecordSet)
                                    With VDBank
                                        ' Change logging is disabled while the header is added and
                                        ' saved, then enabled again; a single insert log entry is
                                        ' written instead when GetAudit returns 8.
                                        .Execute("DisableLogging", Nothing, 0)
                                        .AddNew()
                                        .Field("IDPartner") = CStr(PartnerID)
                                        node1 = prow.SelectSingleNode("PartnerName")
                                        .Field("PartnerName") = node1.InnerText
                                        node1 = prow.SelectSingleNode("PartnerAddr")
                                        .Field("PartnerAddr") = node1.InnerText
                                        .Field("IDGRCurrency") = GRCurrencyID
                                        .Field("DocDate") = CDate(PaymDate)
                                        .Field("DealDate") = CDate(PaymDate)
                                        .Field("IsOutGo") = False
                                        .Field("SourceDocNo") = PaymDocNr
                                        .Field("IDEREmployee") = ServFunctions.SAFServFunctions.GetEmployeeID(mSAFConnect)
                                        .Field("IDSAFUser") = mSAFConnect.UserID
                                        .Field("IDGRDocType") = mDocTypeID
                                        .Field("IDGRDocSeries") = mDocSeriesID
                                        .Field("DocName") = "VDBank"
                                        .Field("IDOwnerBAcc") = OwnerBankAccID
                                        .Update()

                                        ' The ID assigned on Update becomes IDVDVoucher for every
                                        ' row inserted below.
                                        lBankID = .Field("ID")
                                        If .IsValid Then
                                            If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                                                mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.safLogInsert, "VDBank", lBankID, "VDBank Added ID:" & lBankID & vbCrLf & _
                                                    "From: " & "Factoring", "", 0)
                                            End If

                                        Else
                                            ' An invalid document reports the object's user
                                            ' message through parserror.
                                            ErrMsg = .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safObjectAttributeUserMsg)
                                            GoTo parserror
                                        End If
                                        .Execute("EnableLogging", Nothing, 0)
                                        ' VDBankRows only serves as a check that the document
                                        ' exposes its row collection; the rows themselves are
                                        ' written by SQL.
                                        VDBankRows = VDBank.Field("VDVoucherRow")
                                        VDBankRowImp = True
                                    End With
                                End If
                                If Not VDBankRows Is Nothing Then
                                    node1 = prow.SelectSingleNode("IDInvoice[last()]")
                                    ' SDNr now carries the matched invoice's ID, not its number,
                                    ' and Val turns it into the numeric key of the query.
                                    SDNr = node1.InnerText

                                    node1 = prow.SelectSingleNode("PG_Inv_Dt")
                                    SDDate = node1.InnerText

                                    ' PG_Paym_Real becomes the row Amount and PG_Inv_AKT its
                                    ' ApproxDifference, both parsed like the invoice amount; both
                                    ' elements are required here, and a missing one raises an
                                    ' error handled by parserror.
                                    node1 = prow.SelectSingleNode("PG_Paym_Real")
                                    PaymReal = CDbl(Replace(Replace(node1.InnerText, " ", ""), ".", VB6Helper.VB6Helper.Vb6Format(0, "#.")))

                                    'Корекция на курс
                                    node1 = prow.SelectSingleNode("PG_Inv_AKT")
                                    PaymentExplHC = CDbl(Replace(Replace(node1.InnerText, " ", ""), ".", VB6Helper.VB6Helper.Vb6Format(0, "#.")))

                                    If tRowsFromSourceDoc Then
                                        GoTo CleanUp
                                    Else
                                        ' The row comes from INSERT ... SELECT on the invoice,
                                        ' taking its partner as IDGRCompany and its IDBRAccount,
                                        ' with currency NULL when GRCurrencyID converts to 0; for
                                        ' IDInvoice 57 it selects the single SDInvoice row with
                                        ' D.ID=57.
                                        mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Amount, ApproxDifference, IDGRCurrency, IDGRCompany, IDBRAccount" & tINSERTRegisters & ") SELECT " & lBankID & ", D.ID, " & ServFunctions.SAFServFunctions.SQLDouble(PaymReal) & ", " & ServFunctions.SAFServFunctions.SQLDouble(PaymentExplHC) & ", " & If(CDbl(GRCurrencyID) = 0, "NULL", GRCurrencyID) & ", D.IDPartner, D.IDBRAccount" & tSELECTRegistersD & " FROM SDInvoice D WHERE D.ID=" & Val(SDNr), SAFTypeLibNET.SQLExecuteEnum.safSQLExecuteNoLog)
                                    End If
                                End If
                            End If
                        End If
NextRow:            Next
                Next

                ' AfterUpdate is called on the partner's document only after all its rows exist,
                ' passing the document ID under ID/1.
                paramsBAcc = mSAFConnect.Parent.newISAFParams()
                ServFunctions.SAFServFunctions.ParamsValue(paramsBAcc, "ID", "1") = VDBank.Field("ID")
                VDBank.Execute("AfterUpdate", paramsBAcc, 0)

                SDNr = ""
                SDDate = ""
                PaymReal = 0
                PaymentExplHC = 0
                paramsBAcc = Nothing
                ' Clearing the flag makes the next partner start a new document.
                VDBankRowImp = False
            Next
' Both the normal end of a document and every skip arrive here and continue with the next Doc_PDF.
NextDoc: Next
        If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.notifyPrompt, SStr(UIStrings.safStrings.str_ImportOk) & VB6Helper.VB6Helper.Vb6Format(100, " ###") & "%", ProcCount + 1) Then
            GoTo CleanUp
        End If
        RetVal = True
        ' vbNewLine equals vbCrLf, so one trailing line break is dropped.
        If Right(MESSAGES, 2) = vbCrLf Then
            MESSAGES = Left(MESSAGES, Len(MESSAGES) - 2)
        End If

        ErrMsg = MESSAGES
        ' With no messages only a success box is shown; otherwise the messages are written to a
        ' file beside the input and shown in a dialog.
        If Trim(MESSAGES) = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notifyEnd, " ", Nothing)
                mCallback.MsgBox(124, SStr(UIStrings.safStrings.str_ImportOk), SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
            End If
        Else
            ' Left with Len minus 3 drops the last three characters, so pay.xml gives pay.adv.err;
            ' this file is overwritten on each run.
            File1 = New System.IO.StreamWriter(Left(FileName, Len(FileName) - 3) & "adv.err")
            File1.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & ErrMsg)
            File1.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notifyStart, "", Nothing)
                Dim fMessages As SAFCompNET.frmImpMessagesBase
                fMessages = New SAFCompNET.frmImpMessagesBase
                fMessages.Messages = MESSAGES
                fMessages.Text = SStr(UIStrings.safStrings.str_MesFormCaption) 'Import Messages
                fMessages.ShowDialog()
                fMessages.Dispose()
                fMessages = Nothing
            End If
        End If
        ' Clearing ErrMsg lets the success path fall through parserror without writing a log
        ' entry.
        ErrMsg = ""
parserror:
        ' Err.Description is captured first, because the On Error statement that follows resets
        ' Err.
        ErrDesc = Err.Description
        On Error Resume Next
        If ErrMsg <> "" Then
            ' Errors are appended, since the second argument is True, to a log such as pay.errlog
            ' for pay.xml, and then shown together with the error description.
            File1 = New System.IO.StreamWriter(Left(FileName, Len(FileName) - 3) & "errlog", True)
            File1.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & ErrMsg & vbCrLf & ErrDesc)
            File1.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.notifyEnd, " ", Nothing)
                mCallback.MsgBox(124, ErrMsg & vbCrLf & ErrDesc, SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation + SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
            End If
        End If
' Every path ends here: references are released, Err is cleared and RetVal is returned.
CleanUp:
        On Error Resume Next

        paramsBAcc = Nothing
        aDocAdvXML = Nothing
        RootNode = Nothing
        arow = Nothing
        VDBank = Nothing
        VDBankRows = Nothing
        InvoiceObj = Nothing
        PartnersHash = Nothing
        HeaderNode = Nothing
        prow = Nothing
        node = Nothing
        Err.Clear()
        ISAFImportExportNET_ImportData = RetVal
    End Function

    ''' <summary>
    ''' Export is not implemented here and always returns Nothing.
    ''' </summary>
    Public Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData
        ExportData = Nothing
    End Function

    Public Property IsNETPlugin() As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin
    Public Property Mode() As String Implements SAFPluginNET.ISAFImportExportNET.Mode

    ''' <summary>
    ''' The empty body sets no options and returns the Boolean default, False.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions

    End Function
End Class
