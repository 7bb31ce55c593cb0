' Imports a factoring payment XML file into a single bank voucher. The Pmt header supplies the
' currency, number and date. Each Adv under LIST_ADV_BUYER is matched to an SDINVOICE row by
' number, date and amount, either exactly or within a configured tolerance. A first pass marks
' every Adv with an Error child and, when a match is found, copies the invoice's IDs, amounts and
' currency into it; after the account dialog, a second pass runs once per distinct invoice
' partner, reads those nodes back and inserts VDVoucherRow records. Unmatched invoices are written
' as semicolon lines to an adv.err file and shown in a form, errors go to an errlog file, and the
' host must set Callback first because prompts and progress all go through mCallback.
Option Compare Text

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper

''' <summary>
''' State for ImportData lives in the m fields: mCallback and mProperties come from the host, and
''' the rest are read from user options at the start of each import.
''' </summary>
Public Class SwedFactRegrImp
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Host callback for message boxes, progress notifications and the account dialog; set through
    ''' the write-only Callback property and used throughout ImportData.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Plugin parameter set, created in the constructor with a NeedLicense entry and replaceable
    ''' through Properties; ImportData reads noui, FactAccount and FactPartner from its General
    ''' section.
    ''' </summary>
    Private mProperties As ISAFParams
    ''' <summary>
    ''' Connection handed to ImportData, kept for the length of the import.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Voucher settings read from user options under the VDBankIn name, except the liability
    ''' account, which is read under Default_BRAccount; ImportData stops with a configuration error
    ''' when any of these five is 0.
    ''' </summary>
    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    Private mDocAccountID As Integer
    Private mDocLiabilityAccountID As Integer
    Private mFactPartnerID As Integer
    ''' <summary>
    ''' Option group name for the user options, and also the form name translated into the
    ''' configuration error messages.
    ''' </summary>
    Private mDocName As String
    ''' <summary>
    ''' Relative tolerance for the fallback invoice lookup, as a fraction of InvAmt_E; for example,
    ''' 0.01 allows ±1%. It keeps its previous value when the option can't be read, which is 0 on a
    ''' new instance.
    ''' </summary>
    Private mBalanceAllowedError As Double


    Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Property Mode As String Implements ISAFImportExportNET.Mode


    ''' <summary>
    ''' Write-only: the host hands in its callback here and the class never exposes it again.
    ''' </summary>
    Private WriteOnly Property ISAFImportExportNET_Callback As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    ''' <summary>
    ''' The mask comes from the string table through SStr instead of being fixed in code.
    ''' </summary>
    Private ReadOnly Property ISAFImportExportNET_ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return SStr(safStrings.strFileMask, "", "")
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh parameter set and stores a NeedLicense entry in it, with the value 41 cast to
    ''' SAFServerAttributeEnum as it stands.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mProperties = CreateParams()
        ParamsValue(mProperties, "NeedLicense") = CType(41, SAFServerAttributeEnum)
    End Sub
    ''' <summary>
    ''' Runs the initializer so that mProperties exists before the host reads or replaces it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' The host can read the NeedLicense set or swap in its own; ImportData reads its General
    ''' entries from whichever set is stored here.
    ''' </summary>
    Private Property ISAFImportExportNET_Properties As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Return mProperties
        End Get
        Set(ByVal Value As ISAFParams)
            mProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs the whole import and returns True once the rows are written and the 100% notification
    ''' is accepted, even when some invoices were not found. Configuration errors, unreadable or
    ''' incomplete XML, a user cancel, or a runtime error raised before that point leave it False.
    ''' Every exit except the missing-connection return ends in Cleanup, and errors pass through
    ''' Err_Import and Log_Error first.
    ''' </summary>
    Private Function ISAFImportExportNET_ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Dim ii As Integer
        Dim bFillApproxDifference As Boolean
        Dim cAmountToPay As Double
        Dim cTotalToPay As Double
        Dim cPartnerExchangeRate As Double
        Dim cInvoceCurrRate As Double
        Dim sInvCcy, sSourceDocCur As String
        Dim sPmtCcy As String
        Dim rsVa As ISAFObject
        Dim sSQL As String
        Dim cApproxFactoringComm As Double
        Dim cApproxFactoringComm_VAT As Double
        Dim cApproxAdvPaid As Double
        Dim cDocAmount As Double
        Dim bVoucherCreated As Boolean
        Dim sTxt As String
        Dim SDesc As String

        Dim sDate, sInvoiceNo As String
        ' Report of invoices not found; it stays empty when all of them match, and its first line
        ' is the str_DontExist header.
        Dim sNotCreatedInvoices As String = ""
        Dim oVDBankRows, oVDBank As ISAFObject
        oVDBankRows = Nothing
        oVDBank = Nothing
        ' Bank account names for the dialog; starts as an empty array and grows by one per row
        ' with ReDim Preserve.
        Dim aAccounts(-1) As String
        Dim xDoc As Xml.XmlDocument
        Dim xNode2 As Xml.XmlNode
        Dim SError As String
        Dim xNode As Xml.XmlElement
        Dim xNodeL2 As Xml.XmlNode
        Dim xSub1 As Xml.XmlNode
        Dim bNoUI As Boolean
        Dim sFactAccountName As String
        Dim sFactoringCode As String
        Dim sGRCurrencyID As String
        Dim sPmtNr As String
        Dim sPmtDate As String
        Dim rsx As ISAFObject
        Dim rs As ISAFObject
        Dim OwnerCompanyID As String
        ' IDs of the bank account and partner chosen or named after parsing, written to the
        ' voucher header.
        Dim mAccountID As String
        Dim mPartnerID As String
        Dim paraAcc As ISAFParams
        Dim bAcc As Boolean
        ' Progress position and per-step percentage; the caption shows cEach * (lCounter - 1).
        Dim lCounter As Double
        Dim cEach As Double
        Dim rsBankAC As ISAFObject
        Dim collPartner As HashSet(Of Integer)
        Dim sPartnerName As String
        ' These count entries while the dialog lists are built; lFactpartner is later reused as
        ' the For Each variable that holds a partner ID.
        Dim lAccount, lFactpartner As Integer
        ' Set after the voucher header is created and cleared after each partner's pass.
        Dim bSkip As Boolean
        ' ID of the one voucher created; every inserted row points to it.
        Dim VdocID As Integer
        ' Company codes for the factoring partner list, grown the same way as aAccounts.
        Dim aFactpartner(-1) As String
        Dim sPmtAmount As String = ""
        Dim sBatchNo As String = ""
        Dim sFileInvCcy As String = ""
        Dim sDueDate As String = ""
        Dim sAdvCalc As String = ""
        Dim sBuyerName As String = ""
        Dim sDefaultAccountName As String = ""
        Dim sDefaultFactoringCode As String = ""

        On Error GoTo Err_Import
        ' Stays False until the rows are written and the final progress notification is accepted.
        ISAFImportExportNET_ImportData = False
        mSAFConnect = SAFConnect
        If mSAFConnect Is Nothing Then
            Exit Function
        End If
        ' In the plugin properties, noui suppresses the message form for unmatched invoices, and a
        ' non-empty FactAccount or FactPartner overrides what the user picks in the account
        ' dialog.
        bNoUI = ParamsValue(mProperties, "General", "noui")
        sFactAccountName = ParamsValue(mProperties, "General", "FactAccount")
        sFactoringCode = ParamsValue(mProperties, "General", "FactPartner")
        collPartner = New HashSet(Of Integer)
        mDocName = "VDBankIn"
        ' Each option defaults to 0, which the checks below treat as not configured.
        mDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAdvDocType", 0, False)
        mDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAdvDocSeries", 0, False)
        mDocAccountID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAccount", 0, False)
        mDocLiabilityAccountID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Default_BRAccount", "FactLiability", 0, False)
        mFactPartnerID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactPartner", 0, False)
        ' A non-zero value makes the row inserts also fill ApproxDifference.
        bFillApproxDifference = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactRegrFillApproxDifference", 0, False)
        ' The tolerance is read under Resume Next, so a missing or non-numeric option doesn't
        ' abort the import. The '.' replacement, applied before the implicit conversion to Double,
        ' is the same one used for every amount read from the file.
        On Error Resume Next
        mBalanceAllowedError = Replace(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactBalanceDiff", 0, False), ".", Vb6Format(0, "#."))
        Err.Clear()
        On Error GoTo Err_Import
        ' The settings are checked in this order and only the first missing one is reported. Each
        ' message is prefixed with the translated form name, and Err_Import then writes it to the
        ' errlog.
        If mDocTypeID = 0 Then
            SError = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safFormName, SAFTypeLibNET.SAFLanguageEnum.safCurrentLanguage) & " - " & SStr(safStrings.str_ErrDocTypeMissing)
            GoTo Err_Import
        ElseIf mDocSeriesID = 0 Then
            SError = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safFormName, SAFTypeLibNET.SAFLanguageEnum.safCurrentLanguage) & " - " & SStr(safStrings.str_ErrDocSeriesMissing)
            GoTo Err_Import
        ElseIf mDocLiabilityAccountID = 0 Then
            SError = mSAFConnect.Parent.Translate("Default_BRACCOUNT", SAFTypeLibNET.SAFLanguageEnum.safFormName, SAFTypeLibNET.SAFLanguageEnum.safCurrentLanguage) & " - " & SStr(safStrings.str_ErrDocLiabilityAccountMissing)
            GoTo Err_Import
        ElseIf mFactPartnerID = 0 Then
            SError = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safFormName, SAFTypeLibNET.SAFLanguageEnum.safCurrentLanguage) & " - " & SStr(safStrings.str_ErrFactPartnerMissing)
            GoTo Err_Import
        ElseIf mDocAccountID = 0 Then
            SError = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safFormName, SAFTypeLibNET.SAFLanguageEnum.safCurrentLanguage) & " - " & SStr(safStrings.str_ErrDocAccountMissing)
            GoTo Err_Import
        End If

        ' Name of the configured factoring partner; it is replaced later by the partner chosen or
        ' named in the dialog step.
        rsx = mSAFConnect.Parent.InitObject("Select Name From GRCOMPANY where ID=" & mFactPartnerID, "", "", "", SAFRecordSetType.Server)
        If Not rsx Is Nothing Then
            If Not rsx.EOF Then sPartnerName = rsx.Field("Name")
        End If
        rsx = Nothing

        ' SError is set before each risky stage, so an error raised there is logged under a
        ' matching message.
        SError = SStr(safStrings.str_ErrOpenFile)
        xDoc = New Xml.XmlDocument
        ' With no resolver, the loader doesn't fetch external DTDs or entities that the file
        ' references.
        xDoc.XmlResolver = Nothing
        On Error Resume Next
        xDoc.Load(FileName)
        ' A file that fails to load is reported and skipped through Cleanup, so nothing is written
        ' to the error log and the result stays False.
        If Err.Number <> 0 Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrLoadingXML), (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
            GoTo Cleanup
        End If
        On Error GoTo Err_Import
        xNode = xDoc.DocumentElement

        ' Pmt must contain PmtCcy, PmtNr and PmtDate, while PmtAmt is optional and only appears in
        ' the report. A missing required element shows the XML error and leaves through Cleanup
        ' without logging.
        xNode2 = xNode.SelectSingleNode("Pmt")
        If xNode2 Is Nothing Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrXML),
                (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
            GoTo Cleanup
        Else
            xNodeL2 = xNode2.SelectSingleNode("PmtCcy")
            If xNodeL2 Is Nothing Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
                GoTo Cleanup
            Else
                sPmtCcy = xNodeL2.InnerText
                xNodeL2 = Nothing
                SError = SStr(safStrings.str_ErrOpenGRCurrency)

                ' The payment currency code is looked up with its apostrophes doubled; the
                ' resulting ID goes into the voucher header and into each row's IDGRCurrency.
                rs = mSAFConnect.Parent.InitObject("Select ID from GRCurrency where CODE='" & Replace(sPmtCcy, "'", "''") & "'", "", "", "", SAFRecordSetType.ClientFirehose)
                If rs Is Nothing Then
                    mCallback.MsgBox(1, SStr(safStrings.str_ErrOpenGRCurrency), (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
                    GoTo Cleanup
                Else
                    sGRCurrencyID = rs.Field("ID")
                    rs = Nothing
                    ' From here on, a runtime error during parsing is logged under the data error
                    ' message.
                    SError = SStr(safStrings.str_ErrDataError)
                End If
            End If

            xNodeL2 = xNode2.SelectSingleNode("PmtNr")
            If xNodeL2 Is Nothing Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
                GoTo Cleanup
            Else
                sPmtNr = xNodeL2.InnerText
                xNodeL2 = Nothing
            End If
            xNodeL2 = xNode2.SelectSingleNode("PmtDate")
            If xNodeL2 Is Nothing Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
                GoTo Cleanup
            Else
                sPmtDate = xNodeL2.InnerText
                xNodeL2 = Nothing
            End If

            xNodeL2 = xNode2.SelectSingleNode("PmtAmt")
            If Not (xNodeL2 Is Nothing) Then
                sPmtAmount = xNodeL2.InnerText
            End If
        End If
        xNode2 = Nothing
        ' Every child of every node under LIST_ADV_BUYER counts as one progress step, including
        ' buyer names and totals. For example, children counts of 3 and 2 give ii = 5,
        ' GotLinesCount 10 and cEach = 10.
        xNode2 = xNode.SelectSingleNode("LIST_ADV_BUYER")
        If xNode2 Is Nothing Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
            GoTo Cleanup
        Else
            For Each xNodeL2 In xNode2.ChildNodes
                ii += xNodeL2.ChildNodes.Count
            Next xNodeL2
            ' Zero counted children means there is nothing to import, so the user gets a message
            ' and the method leaves through Cleanup.
            If ii <> 0 Then
                cEach = 100 / (ii * 2)
                lCounter = 2
            Else
                mCallback.MsgBox(0, SStr(safStrings.str_ErrNoCorrectRows), (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
                GoTo Cleanup
            End If
            On Error GoTo Err_Import
            ' A False Notify means the user cancelled. Cleanup then leaves without creating
            ' anything and returns False.
            If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.GotLinesCount, "", ii * 2) Then
                GoTo Cleanup
            End If
            If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.ChangeSubCaption, "", 1) Then
                GoTo Cleanup
            End If

            ' Because ii > 0, LIST_ADV_BUYER has at least one child, so the Do loop starts on a
            ' real node.
            xNode2 = xNode2.FirstChild
            Do
                ' Only Adv_Buyer nodes are processed; other siblings are stepped over.
                If (xNode2.Name = "Adv_Buyer") Then

                    ' Each Adv_Buyer must name its buyer; the name goes into the report and into
                    ' the InvBuyerName node of matched rows.
                    xNodeL2 = xNode2.SelectSingleNode("InvBuyerName")
                    If xNodeL2 Is Nothing Then
                        mCallback.MsgBox(1, SStr(safStrings.str_ErrXML),
                            (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
                        GoTo Cleanup
                    Else
                        sBuyerName = xNodeL2.InnerText
                        xNodeL2 = Nothing
                    End If
                    ' Adv children are matched to invoices. The listed total and format nodes and
                    ' InvBuyerName are accepted and ignored, and every child, known or not,
                    ' advances the progress.
                    For Each xSub1 In xNode2.ChildNodes
                        If xSub1.Name = "Adv" Then

                            ' InvNo, InvDate, InvAmt and InvAmt_E are required; a missing one
                            ' stops the whole import through Cleanup, so no later Adv is
                            ' processed.
                            xNodeL2 = xSub1.SelectSingleNode("InvNo")
                            If xNodeL2 Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML),
                                (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
                                GoTo Cleanup
                            Else
                                sInvoiceNo = xNodeL2.InnerText
                                xNodeL2 = Nothing
                            End If

                            xNodeL2 = xSub1.SelectSingleNode("InvDate")
                            If xNodeL2 Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML),
                                    (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
                                GoTo Cleanup
                            Else
                                sDate = xNodeL2.InnerText
                                xNodeL2 = Nothing
                            End If

                            '   Valuta
                            If xNodeL2 Is Nothing Then
                                ' xNodeL2 was cleared after InvDate, so the currency comes from
                                ' BaseCurrencyCode, for InvDate when it parses as a date and for
                                ' today otherwise.
                                If IsDate(sDate) Then
                                    sInvCcy = SAFServFunctions.BaseCurrencyCode(mSAFConnect, CDate(sDate))
                                Else
                                    sInvCcy = SAFServFunctions.BaseCurrencyCode(mSAFConnect, Today)
                                End If
                            Else
                                sInvCcy = xNodeL2.InnerText
                                xNodeL2 = Nothing
                            End If

                            xNodeL2 = xSub1.SelectSingleNode("InvAmt")
                            If xNodeL2 Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
                                GoTo Cleanup
                            Else
                                ' InvAmt is the exact amount matched against TotalAmount, while
                                ' InvAmt_E below feeds the tolerance lookup on TotalAmountBase.
                                cAmountToPay = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))
                                xNodeL2 = Nothing
                            End If

                            xNodeL2 = xSub1.SelectSingleNode("InvAmt_E")
                            If xNodeL2 Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
                                GoTo Cleanup
                            Else
                                cTotalToPay = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))
                                xNodeL2 = Nothing
                            End If

                            ' InvNo and InvDate must both be non-empty; an Adv with either one
                            ' blank is an XML error that ends the import.
                            If sDate <> "" And sInvoiceNo <> "" Then

                                ' Exact lookup: an SDINVOICE not in DocState 'F' whose TotalAmount
                                ' equals InvAmt and whose source document number and date equal
                                ' InvNo and InvDate; CDate raises into Err_Import if InvDate isn't
                                ' a date.
                                sSQL = "Select ID,IDPartner,PartnerName, PartnerAddr,IDGRCURRENCY, " &
                                    "TotalAmountBase, TotalAmount,ExchangeRate from SDINVOICE where DocState<>'F' and TotalAmount=" &
                                    SQLDouble(cAmountToPay) & " and Sourcedocno='" & Replace(sInvoiceNo, "'", "''") & "' and docdate=" & SQLDate(CDate(sDate), False, True)

                                rsVa = mSAFConnect.Parent.InitObject(sSQL, "", "", "", SAFRecordSetType.ServerDataTable)

                                '  INOM TOLERANS
                                If rsVa.EOF Then

                                    ' Fallback with the same number and date, accepting
                                    ' TotalAmountBase strictly inside InvAmt_E ± InvAmt_E *
                                    ' mBalanceAllowedError. For example, 1000 with 0.02 accepts
                                    ' 980 < x < 1020, and a tolerance of 0 matches nothing.
                                    sSQL = "Select ID,IDPartner,PartnerName,PartnerAddr,TotalAmount, " &
                                        "TotalAmountBase, IDGRCURRENCY, ExchangeRate from SDINVOICE " &
                                        "where DocState<>'F' and TotalAmountBase<" & SQLDouble(cTotalToPay + (cTotalToPay * mBalanceAllowedError)) &
                                        " and TotalAmountBase>" & SQLDouble(cTotalToPay - (cTotalToPay * mBalanceAllowedError)) &
                                        " and Sourcedocno='" & Replace(sInvoiceNo, "'", "''") & "' and docdate=" & SQLDate(CDate(sDate), False, True)

                                    rsVa = mSAFConnect.Parent.InitObject(sSQL, "", "", "", SAFRecordSetType.ServerDataTable)
                                End If

                                ' With still no invoice, the Adv is marked Error=Yes so the second
                                ' pass leaves it out, and its optional fields are gathered for the
                                ' report.
                                If rsVa.EOF Then
                                    xNodeL2 = xDoc.CreateNode(Xml.XmlNodeType.Element, "Error", "")
                                    xNodeL2.InnerText = "Yes"
                                    xSub1.AppendChild(xNodeL2)
                                    ' The walk can start at FirstChild without a check because the
                                    ' Error node was just appended.
                                    xNodeL2 = xSub1.FirstChild
                                    Do ' read all elements of row
                                        Select Case xNodeL2.Name
                                            Case "InvBatchNo"
                                                sBatchNo = xNodeL2.InnerText
                                            Case "InvCcy"
                                                sFileInvCcy = xNodeL2.InnerText
                                            Case "InvDueDate"
                                                sDueDate = xNodeL2.InnerText
                                            Case "InvAdvCalc"
                                                sAdvCalc = xNodeL2.InnerText
                                            Case "InvComm"
                                                cApproxFactoringComm = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))
                                            Case "InvCommVat"
                                                cApproxFactoringComm_VAT = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))
                                            Case "InvAdvPaid"
                                                cApproxAdvPaid = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))
                                            Case "InvBuyerName"
                                                sBuyerName = xNodeL2.InnerText
                                        End Select
                                        xNodeL2 = xNodeL2.NextSibling
                                    Loop While Not (xNodeL2 Is Nothing)

                                    If sNotCreatedInvoices = "" Then
                                        sNotCreatedInvoices = SStr(safStrings.str_DontExist) & vbCrLf
                                    End If

                                    ' Adds one report line of 15 semicolon-separated fields:
                                    ' payment currency, number, date and amount, then the
                                    ' invoice's number, batch, currency, buyer, date, due date,
                                    ' amount, advance calculation, commission, commission VAT and
                                    ' advance paid.
                                    sNotCreatedInvoices = sNotCreatedInvoices _
                                        & sPmtCcy & ";" _
                                        & sPmtNr & ";" _
                                        & sPmtDate & ";" _
                                        & sPmtAmount & ";" _
                                        & sInvoiceNo & ";" _
                                        & sBatchNo & ";" _
                                        & sFileInvCcy & ";" _
                                        & sBuyerName & ";" _
                                        & sDate & ";" _
                                        & sDueDate & ";" _
                                        & cAmountToPay & ";" _
                                        & sAdvCalc & ";" _
                                        & cApproxFactoringComm & ";" _
                                        & cApproxFactoringComm_VAT & ";" _
                                        & cApproxAdvPaid & vbCrLf

                                Else
                                    ' For a match, Error=No plus the invoice's ID, partner,
                                    ' amounts, rate and currency are appended to this Adv, and the
                                    ' second pass reads them back from here instead of querying
                                    ' again.
                                    xNodeL2 = xDoc.CreateNode(Xml.XmlNodeType.Element, "Error", "")
                                    xNodeL2.InnerText = "No"
                                    xSub1.AppendChild(xNodeL2)

                                    ' When several invoices match, only the first row is used.
                                    rsVa.FirstRec()
                                    xNodeL2 = xDoc.CreateNode(Xml.XmlNodeType.Element, "IDInvoice", "")
                                    xNodeL2.InnerText = rsVa.Field("ID")
                                    xSub1.AppendChild(xNodeL2)
                                    xNodeL2 = xDoc.CreateNode(Xml.XmlNodeType.Element, "IDPartner", "")
                                    xNodeL2.InnerText = rsVa.Field("IDPartner")
                                    xSub1.AppendChild(xNodeL2)
                                    xNodeL2 = xDoc.CreateNode(Xml.XmlNodeType.Element, "PartnerName", "")
                                    xNodeL2.InnerText = rsVa.Field("PartnerName")
                                    xSub1.AppendChild(xNodeL2)
                                    xNodeL2 = xDoc.CreateNode(Xml.XmlNodeType.Element, "PartnerAddr", "")
                                    xNodeL2.InnerText = rsVa.Field("PartnerAddr")
                                    xSub1.AppendChild(xNodeL2)
                                    xNodeL2 = xDoc.CreateNode(Xml.XmlNodeType.Element, "InvBuyerName", "")
                                    xNodeL2.InnerText = sBuyerName
                                    xSub1.AppendChild(xNodeL2)
                                    xNodeL2 = xDoc.CreateNode(Xml.XmlNodeType.Element, "TotalAmount", "")
                                    xNodeL2.InnerText = rsVa.Field("TotalAmount")
                                    xSub1.AppendChild(xNodeL2)
                                    xNodeL2 = xDoc.CreateNode(Xml.XmlNodeType.Element, "TotalAmountBase", "")
                                    xNodeL2.InnerText = rsVa.Field("TotalAmountBase")
                                    xSub1.AppendChild(xNodeL2)
                                    xNodeL2 = xDoc.CreateNode(Xml.XmlNodeType.Element, "ExchangeRate", "")
                                    xNodeL2.InnerText = rsVa.Field("ExchangeRate")
                                    xSub1.AppendChild(xNodeL2)

                                    ' SourceDocCur holds the invoice's currency code, which is
                                    ' compared later with InvCcy to decide whether to convert.
                                    xNodeL2 = xDoc.CreateNode(Xml.XmlNodeType.Element, "SourceDocCur", "")
                                    rs = mSAFConnect.Parent.InitObject(
                                        "Select CODE from GRCurrency where ID=" & CStr(rsVa.Field("IDGRCURRENCY")),
                                        "", "", "", SAFRecordSetType.ClientFirehose)

                                    xNodeL2.InnerText = rs.Field("CODE")

                                    xSub1.AppendChild(xNodeL2)
                                    rs = Nothing

                                    On Error Resume Next
                                    ' HashSet keeps each partner ID once, so collPartner
                                    ' drives one pass per distinct invoice partner.
                                    collPartner.Add(rsVa.Field("IDPartner"))
                                    On Error GoTo Err_Import
                                    rsVa = Nothing
                                End If
                            Else
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), _
                                    (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
                                GoTo Cleanup
                            End If
                        ElseIf xSub1.Name = "CS_TOTADVINVRESCALC" Or xSub1.Name = "CS_TOTADVINVAMTE" Or xSub1.Name = "CF_FMTTOTADVINVRESCALC" Or xSub1.Name = "CF_FMTTOTADVINVAMTE" Or xSub1.Name = "InvBuyerName" Then
                        Else
                            '   skip
                        End If
                        lCounter = lCounter + 1
                        ' For example, with cEach 10 the first child moves lCounter from 2 to 3
                        ' and shows 20%.
                        If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.ChangeSubCaption, _
                            SStr(safStrings.str_ImportStructure) & Vb6Format(cEach * (lCounter - 1), "###") & "%", Nothing) Then
                            GoTo Cleanup
                        End If
                        ' Resets per child so that optional values read for one unmatched Adv
                        ' don't carry into the next report line.
                        sAdvCalc = ""
                        sBatchNo = ""
                        sFileInvCcy = ""
                        cApproxFactoringComm = 0
                        cApproxFactoringComm_VAT = 0
                        cAmountToPay = 0
                        cApproxAdvPaid = 0
                        sDate = ""
                        sInvoiceNo = ""
                        sDueDate = ""
                    Next xSub1
                End If
                xNode2 = xNode2.NextSibling
                ' The buyer name is reset per Adv_Buyer, since each one supplies its own.
                sBuyerName = ""
            Loop While Not (xNode2 Is Nothing)
        End If

        ' Bank accounts of the owner company fill the account list, and the one whose ID equals
        ' the configured FactAccount option becomes the default.
        OwnerCompanyID = mSAFConnect.GetOption(mSAFConnect.UserID, "Owner", "GRCompany", "", False)
        rsBankAC = mSAFConnect.Parent.InitObject("SELECT ID, BANKACCNO,NAME from GRBankAccount WHERE IDGRCOMPANY=" & OwnerCompanyID, "", "", "", SAFRecordSetType.ClientFirehose)
        If Not rsBankAC Is Nothing Then
            If Not rsBankAC.EOF Then
                rsBankAC.FirstRec()
                Do While Not rsBankAC.EOF

                    If CInt(rsBankAC.Field("ID")) = mDocAccountID Then sDefaultAccountName = rsBankAC.Field("NAME")

                    ReDim Preserve aAccounts(lAccount)
                    aAccounts(lAccount) = rsBankAC.Field("NAME")
                    lAccount = lAccount + 1

                    rsBankAC.NextRec()
                Loop
            End If
        End If
        '   Aktiebolag/Företag
        rsx = mSAFConnect.Parent.InitObject("Select Code,Name,ID From GRCOMPANY", "", "", "", SAFRecordSetType.Server)
        ' All companies fill the factoring partner list by code, with the configured FactPartner
        ' company as the default.
        If Not rsx Is Nothing Then
            If Not rsx.EOF Then
                rsx.FirstRec()
                Do While Not rsx.EOF

                    If CInt(rsx.Field("ID")) = mFactPartnerID Then sDefaultFactoringCode = rsx.Field("Code")
                    ReDim Preserve aFactpartner(lFactpartner)
                    aFactpartner(lFactpartner) = rsx.Field("Code")
                    lFactpartner = lFactpartner + 1

                    rsx.NextRec()
                Loop
            End If
        End If

        '   Hämta bankkonto
        paraAcc = mSAFConnect.Parent.newISAFParams()
        Do
            With paraAcc
                ' Each list is select-only, must match an existing entry, and preselects the
                ' configured default when one was found.
                ParamsValue(paraAcc, "grbankaccount") = aAccounts
                If sDefaultAccountName <> "" Then ParamsValue(paraAcc, "grbankaccount", "DefaultValue") = sDefaultAccountName
                ParamsValue(paraAcc, "grbankaccount", "mustexist") = True
                ParamsValue(paraAcc, "grbankaccount", "selectonly") = True

                ParamsValue(paraAcc, "factpartner") = aFactpartner
                If sDefaultFactoringCode <> "" Then ParamsValue(paraAcc, "factpartner", "DefaultValue") = sDefaultFactoringCode
                ParamsValue(paraAcc, "factpartner", "mustexist") = True
                ParamsValue(paraAcc, "factpartner", "selectonly") = True

                ParamsValue(paraAcc, "NoIco") = True
            End With

            ' Cancel leaves through Cleanup after parsing, with nothing created; OK sets bAcc and
            ' ends the loop.
            If mCallback.InputBox(123, paraAcc, SAFTypeLibNET.SAFMsgBoxStyle.OkCancel, "") Then
                On Error GoTo Err_Import

                ' A FactAccount property wins over the dialog choice; the bank recordset is
                ' released right after, so this lookup happens once.
                If sFactAccountName <> "" Then
                    rsBankAC.Find("NAME='" & Replace(sFactAccountName, "'", "''") & "'", SAFTypeLibNET.SAFFindDirectionEnum.safFindFirst)
                Else
                    rsBankAC.Find("NAME='" & Replace(CStr(ParamsValue(paraAcc, "grbankaccount")), "'", "''") & "'", SAFTypeLibNET.SAFFindDirectionEnum.safFindFirst)
                End If

                mAccountID = rsBankAC.Field("ID")
                rsBankAC = Nothing

                ' A FactPartner property likewise wins; the chosen company's ID and name become
                ' the voucher's partner, replacing the name read at the start.
                If sFactoringCode <> "" Then
                    rsx.Find("CODE='" & Replace(sFactoringCode, "'", "''") & "'", SAFTypeLibNET.SAFFindDirectionEnum.safFindFirst)
                Else
                    rsx.Find("CODE='" & Replace(CStr(ParamsValue(paraAcc, "factpartner")), "'", "''") & "'", SAFTypeLibNET.SAFFindDirectionEnum.safFindFirst)
                End If

                mPartnerID = rsx.Field("ID")
                sPartnerName = rsx.Field("Name")
                rsx = Nothing
                bAcc = True
            Else
                GoTo Cleanup
            End If
        Loop Until bAcc

        ' bVoucherCreated is set once and never cleared, so the voucher header is created only for the
        ' first partner. Rows for later partners go into that same voucher (VdocID), grouped
        ' by partner in collPartner order.
        For Each lFactpartner In collPartner

            ' The second pass walks the in-memory document, which now carries the Error and
            ' invoice nodes added in the first pass; the file on disk is not rewritten.
            xNode2 = xNode.SelectSingleNode("LIST_ADV_BUYER")
            xNode2 = xNode2.FirstChild
            Do
                If xNode2.Name = "Adv_Buyer" Then
                    For Each xSub1 In xNode2.ChildNodes
                        If xSub1.Name = "Adv" Then
                            ' An Adv without an Error node only advances the progress.
                            xNodeL2 = xSub1.SelectSingleNode("Error")
                            If xNodeL2 Is Nothing Then
                                GoTo skipnext
                            End If
                            If xNodeL2.InnerText = "No" Then
                                xNodeL2 = xSub1.SelectSingleNode("IDPartner")

                                ' IDPartner was written from the invoice in the first pass and is
                                ' compared as text with the current partner ID.
                                If xNodeL2.InnerText = CStr(lFactpartner) Then

                                    If Not bSkip Then
                                        If Not bVoucherCreated Then

                                            '   Lägger till doc.
                                            oVDBank = mSAFConnect.Parent.InitObject("VDBank", "", "", "", SAFRecordSetType.ClientFirehose)

                                            ' The header gets the chosen partner and bank account,
                                            ' the payment currency, PmtDate as both document and
                                            ' deal date, and the configured type and series; CDate
                                            ' raises into Err_Import if PmtDate isn't a date.
                                            With oVDBank
                                                ' Logging is off while the header is added, and it
                                                ' is turned back on after the header is saved and
                                                ' checked.
                                                .Execute("DisableLogging", Nothing, 0)

                                                .AddNew()

                                                '   Ej obligatoriska
                                                .Field("IDPartner") = mPartnerID
                                                .Field("PartnerName") = sPartnerName
                                                .Field("IDGRCurrency") = sGRCurrencyID
                                                .Field("DocDate") = CDate(sPmtDate)
                                                .Field("DealDate") = CDate(sPmtDate)
                                                .Field("IsOutGo") = False
                                                .Field("IDEREmployee") = SAFServFunctions.GetEmployeeID(mSAFConnect)

                                                '   Obligatoriska
                                                .Field("IDSAFUser") = mSAFConnect.UserID
                                                .Field("IDGRDocType") = mDocTypeID
                                                .Field("IDGRDocSeries") = mDocSeriesID
                                                .Field("DocName") = "VDBank"
                                                .Field("IDOwnerBAcc") = mAccountID

                                                .Update()
                                                ' The ID is read after Update, and every row insert
                                                ' below refers to it.
                                                VdocID = .Field("ID")

                                                ' An invalid header stops the import, with the
                                                ' object's hint as the logged message.
                                                If .IsValid Then
                                                    ' The log entry is written only when GetAudit
                                                    ' returns 8 for VDBank documents.
                                                    If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                                                        mSAFConnect.WriteLog(LogActionEnum.ServerFunction, "VDBank", VdocID, "VDBank Added ID:" & VdocID & vbCrLf & "From: Factoring", "", 0)
                                                    End If
                                                Else
                                                    SError = .Attributes(ISAFObjectAttributeEnum.saHint)
                                                    GoTo Err_Import
                                                End If
                                                .Execute("EnableLogging", Nothing, 0)
                                                ' oVDBankRows serves only as the guard that a header
                                                ' exists; the rows themselves are inserted with SQL
                                                ' against VdocID.
                                                oVDBankRows = oVDBank.Field("VDVoucherRow")
                                                bVoucherCreated = True
                                                bSkip = True
                                            End With
                                        End If
                                    End If
                                    '   Lägger till rad
                                    If Not (oVDBankRows Is Nothing) Then
                                        ' The last IDInvoice is the one appended in the first
                                        ' pass; sInvoiceNo now holds that invoice ID, which goes
                                        ' unquoted into the SQL below.
                                        xNodeL2 = xSub1.SelectSingleNode("IDInvoice[last()]")
                                        sInvoiceNo = xNodeL2.InnerText
                                        ' Paid and commission are optional, so they are reset per Adv.
                                        cApproxAdvPaid = 0 : cApproxFactoringComm = 0 : cApproxFactoringComm_VAT = 0
                                        xNodeL2 = xSub1.SelectSingleNode("InvAdvPaid")
                                        If Not xNodeL2 Is Nothing Then cApproxAdvPaid = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))
                                        xNodeL2 = xSub1.SelectSingleNode("InvComm")
                                        If Not xNodeL2 Is Nothing Then cApproxFactoringComm = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))
                                        xNodeL2 = xSub1.SelectSingleNode("InvCommVat")
                                        If Not xNodeL2 Is Nothing Then cApproxFactoringComm_VAT = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))
                                        ' The Explanation text is InvNo, InvDate, InvAmt and the
                                        ' buyer name joined by ", ", then wrapped as a quoted SQL
                                        ' literal with its apostrophes doubled.
                                        xNodeL2 = xSub1.SelectSingleNode("InvNo")
                                        sTxt = xNodeL2.InnerText
                                        xNodeL2 = xSub1.SelectSingleNode("InvDate")
                                        sTxt = sTxt & ", " & xNodeL2.InnerText
                                        xNodeL2 = xSub1.SelectSingleNode("InvAmt")
                                        sTxt = sTxt & ", " & xNodeL2.InnerText
                                        xNodeL2 = xSub1.SelectSingleNode("InvBuyerName")
                                        sTxt = sTxt & ", " & xNodeL2.InnerText
                                        sTxt = "'" & Replace(sTxt, "'", "''") & "'"
                                        xNodeL2 = xSub1.SelectSingleNode("TotalAmount")
                                        cTotalToPay = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))
                                        xNodeL2 = xSub1.SelectSingleNode("TotalAmountBase")
                                        cAmountToPay = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))

                                        ' The document amount is advance paid plus commission plus
                                        ' its VAT, for example 900 + 80 + 20 = 1000, before any
                                        ' currency conversion.
                                        cDocAmount = cApproxAdvPaid + cApproxFactoringComm + cApproxFactoringComm_VAT
                                        xNodeL2 = xSub1.SelectSingleNode("ExchangeRate")
                                        ' ExchangeRate is the matched invoice's rate and
                                        ' InvCurrRate comes from the file; a missing InvCurrRate
                                        ' raises into Err_Import here even when no conversion
                                        ' follows.
                                        cPartnerExchangeRate = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))
                                        xNodeL2 = xSub1.SelectSingleNode("InvCurrRate")
                                        cInvoceCurrRate = Replace(xNodeL2.InnerText, ".", Vb6Format(0, "#."))
                                        xNodeL2 = xSub1.SelectSingleNode("SourceDocCur")
                                        sSourceDocCur = xNodeL2.InnerText
                                        xNodeL2 = xSub1.SelectSingleNode("InvCcy")
                                        ' The same fallback as in the first pass.
                                        If xNodeL2 Is Nothing Then
                                            xNodeL2 = xSub1.SelectSingleNode("InvDate")
                                            sInvCcy = SAFServFunctions.BaseCurrencyCode(mSAFConnect, If(IsDate(xNodeL2.InnerText), CDate(xNodeL2.InnerText), Today))
                                        Else
                                            sInvCcy = xNodeL2.InnerText
                                        End If

                                        ' Converts the amount only when the file's InvCcy
                                        ' differs from the matched invoice's currency code.
                                        ' For example, InvCurrRate 10.5, amount 1000 and
                                        ' ExchangeRate 10 give 1050.00.
                                        If sInvCcy <> sSourceDocCur Then
                                            cDocAmount = Math.Round(cInvoceCurrRate * cDocAmount / cPartnerExchangeRate, 2)
                                        End If

                                        ' bFillApproxDifference (FactRegrFillApproxDifference) decides whether
                                        ' ApproxDifference is also filled, with commission
                                        ' plus VAT.
                                        If Not bFillApproxDifference Then
                                            ' INSERT ... SELECT takes IDGRCompany from the
                                            ' invoice's partner. If no SDInvoice row has that
                                            ' ID, no voucher row is inserted. DocAmount carries
                                            ' the converted amount and Amount carries the
                                            ' advance paid.
                                            mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, DocAmount, Amount, IDBRACCOUNT, IDGRCurrency, IDGRCompany" _
                                                & tINSERTRegisters _
                                                & ") SELECT " & VdocID _
                                                & ", " & sInvoiceNo _
                                                & ", " & sTxt _
                                                & ", " & SQLDouble(cDocAmount) _
                                                & "," & SQLDouble(cApproxAdvPaid) _
                                                & ", " & mDocLiabilityAccountID _
                                                & ", " & If(sGRCurrencyID = 0, "NULL", sGRCurrencyID) _
                                                & ", D.IDPartner" & tSELECTRegistersD _
                                                & " FROM SDInvoice D WHERE D.ID=" & sInvoiceNo, SQLExecuteEnum.ExcludeFromCurrency)
                                        Else
                                            ' Same insert with ApproxDifference set to commission
                                            ' plus VAT, for example 80 + 20 = 100; in both inserts
                                            ' IDGRCurrency is NULL when the payment currency ID is
                                            ' 0.
                                            mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, DocAmount, Amount, ApproxDifference, IDBRACCOUNT, IDGRCurrency, IDGRCompany" _
                                                & tINSERTRegisters _
                                                & ") SELECT " & VdocID _
                                                & ", " & sInvoiceNo _
                                                & ", " & sTxt _
                                                & ", " & SQLDouble(cDocAmount) _
                                                & "," & SQLDouble(cApproxAdvPaid) _
                                                & ", " & SQLDouble(cApproxFactoringComm + cApproxFactoringComm_VAT) _
                                                & ", " & mDocLiabilityAccountID _
                                                & ", " & If(sGRCurrencyID = 0, "NULL", sGRCurrencyID) _
                                                & ", D.IDPartner" & tSELECTRegistersD _
                                                & " FROM SDInvoice D WHERE D.ID=" & sInvoiceNo, SQLExecuteEnum.ExcludeFromCurrency)
                                        End If
                                    End If
                                End If
                            End If
                        End If
skipnext:
                        ' Each child adds 1/(partners + 1), so across n partners this pass adds
                        ' fewer than ii steps; for example, with 2 partners each child adds a
                        ' third per pass.
                        lCounter = lCounter + 1 / (collPartner.Count + 1)
                        If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.ChangeSubCaption, _
                            SStr(safStrings.str_Import) & Vb6Format(cEach * (lCounter - 1), "###") & "%", _
                            lCounter) Then
                            GoTo Cleanup
                        End If
                    Next xSub1
                End If
                xNode2 = xNode2.NextSibling
            Loop Until (xNode2 Is Nothing)

            ' After each partner's rows, the voucher's AfterUpdate runs with its ID passed under
            ' ID/1, so with two partners it runs twice on the same voucher.
            paraAcc = mSAFConnect.Parent.newISAFParams()

            ParamsValue(paraAcc, "ID", "1") = oVDBank.Field("ID")
            oVDBank.Execute("AfterUpdate", paraAcc, 0)

            ' Resets before the next partner; clearing bSkip lets the guard be checked again,
            ' while bVoucherCreated still prevents a second header.
            sInvoiceNo = ""
            sDate = ""
            cApproxAdvPaid = 0
            cApproxFactoringComm = 0
            cApproxFactoringComm_VAT = 0
            paraAcc = Nothing
            bSkip = False
        Next

        ' Sets the counter to the full 2 * ii announced in GotLinesCount, wherever the second pass
        ' left it.
        lCounter = 2 * ii

        If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.ChangeSubCaption, _
            SStr(safStrings.str_ImportOk) & Vb6Format(100, " ###") & "%", _
            lCounter) Then
            GoTo Cleanup
        End If

        ' Success is set before the report is written, so unmatched invoices don't make the result
        ' False.
        ISAFImportExportNET_ImportData = True

        ' Drops the final line break so the report doesn't end in an empty line.
        If Right(sNotCreatedInvoices, 2) = vbCrLf Then sNotCreatedInvoices = Left(sNotCreatedInvoices, Len(sNotCreatedInvoices) - 2)
        SError = sNotCreatedInvoices

        ' When all invoices matched, the gauge is closed with OK and the import is confirmed.
        If Trim(sNotCreatedInvoices) = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.CloseCancelOK, " ", Nothing)
                mCallback.MsgBox(124, SStr(safStrings.str_ImportOk), SAFTypeLibNET.SAFMsgBoxStyle.OkOnly, "", "", 0)
            End If
        Else
            Dim mFile As IO.StreamWriter
            ' The report replaces the file name's last three characters with adv.err, so pay.xml
            ' becomes pay.adv.err, and it overwrites any earlier report.
            mFile = New IO.StreamWriter(Left(FileName, Len(FileName) - 3) & "adv.err")
            mFile.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & SError)
            mFile.Close()
            If Not mCallback Is Nothing Then
                ' With noui set, the report exists only in the adv.err file.
                If Not bNoUI Then
                    mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safCloseGauge, "", Nothing)
                    Dim frmMsg As New SAFCompNET.frmImpMessagesBase
                    frmMsg.Messages = sNotCreatedInvoices
                    frmMsg.Text = SStr(safStrings.str_MesFormCaption)
                    frmMsg.ShowDialog()
                    frmMsg.Dispose()
                    frmMsg = Nothing
                End If
            End If
        End If

        ' Cleared so that falling through Err_Import on the success path writes no error log.
        SError = ""
' Reached through On Error and through the configuration GoTo jumps; SDesc keeps the runtime error
' text to log beside SError.
Err_Import:
        SDesc = Err.Description
        GoTo Log_Error
        Resume
Log_Error:
        On Error Resume Next    'FW-441
        ' Logs only when SError is non-empty, appending to the errlog beside the import file
        ' (pay.xml gives pay.errlog), then closes the gauge and shows both messages.
        If Not SError = "" Then
            Dim mFile As IO.StreamWriter
            mFile = New IO.StreamWriter(Left(FileName, Len(FileName) - 3) & "errlog", True)
            mFile.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & SError & vbCrLf & SDesc)
            mFile.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.CloseCancelOK, " ", Nothing)
                mCallback.MsgBox(124, SError & vbCrLf & SDesc, (SAFTypeLibNET.SAFMsgBoxStyle.OkOnly + SAFTypeLibNET.SAFMsgBoxStyle.Exclamation + SAFTypeLibNET.SAFMsgBoxStyle.DefaultButton1), "", "", 0)
            End If
        End If
Cleanup:
        ' References are dropped and Err is cleared so no error leaves the method, and the return
        ' value is whatever was assigned before the jump.
        On Error Resume Next
        paraAcc = Nothing
        xDoc = Nothing
        xNode = Nothing
        xNode2 = Nothing
        oVDBank = Nothing
        oVDBankRows = Nothing
        rsVa = Nothing
        collPartner = Nothing

        Err.Clear()
    End Function

    ''' <summary>
    ''' Has no body, so the export direction returns Nothing.
    ''' </summary>
    Public Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object _
Implements ISAFImportExportNET.ExportData

    End Function

    ''' <summary>
    ''' Has no body, so it returns False.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As ISAFObject, _
        ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions


    End Function

End Class 'SwedFactRegrImp
