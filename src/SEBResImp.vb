' Imports an XML payment-explanation file into bank-in documents for a host that drives this class
' through ISAFImportExportNET. The host assigns Callback (and may read or replace Properties),
' then calls ImportData with a connection and a file path. ImportData reads its document settings
' from user options and checks the XML shape. A first pass matches each RRow to an SDINVOICE
' record and writes the result back into the in-memory XML as extra child nodes. A second pass
' reads those nodes to create VDBank headers and insert voucher rows by SQL. Option Compare Text
' makes every string comparison here, including the XML name checks and InStr, case-insensitive.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFPluginNET


Public Class SEBResImp
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Set by the host through Callback. Most calls on it in ImportData have no Nothing check, so
    ''' it must be assigned before ImportData runs.
    ''' </summary>
    Private mCallback As ISAFCallback
    Private mProperties As SAFParamsTypeLib.ISAFParams
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Read from the "VDBankIn" user options at the start of every ImportData call, with 0 meaning
    ''' not configured. A zero type, series or account ID stops the import before the file is
    ''' opened.
    ''' </summary>
    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    Private mVDocTypeID As Integer
    Private mVDocSeriesID As Integer
    Private mDocAccountID As Integer
    Private mDocName As String
    ''' <summary>
    ''' A nonzero value turns on factoring mode. All matched rows then go onto a single header for
    ''' the chosen factoring partner instead of one header per invoice partner.
    ''' </summary>
    Private mFactPartnerID As Integer
    Private WriteOnly Property Callback As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    ''' <summary>
    ''' The mask comes from the localized string table through SStr rather than from a literal.
    ''' </summary>
    Private ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ImportFileMask = SStr(safStrings.strYResFileMask, "", "")
        End Get
    End Property

    Private Property Properties() As SAFParamsTypeLib.ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Properties = mProperties
        End Get
        Set(ByVal Value As SAFParamsTypeLib.ISAFParams)
            mProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' Creates a fresh params object for the host and sets its NeedLicense entry; New calls this,
    ''' so every instance starts with these properties.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mProperties = CreateParams
        ParamsValue(mProperties, "NeedLicense") = ATTR_CAN_MODIFY_CODE
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Runs the whole import. Configuration errors go through WriteErrLog, and aborts go through
    ''' CleanUp.
    ''' </summary>
    Private Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        ' Set once from mFactPartnerID. It decides the header's partner, whether SourceDocNo is
        ' filled, whether the partner dialog field is shown, and whether later partners reuse the
        ' first header.
        Dim tFactoringMode As Boolean
        ' Only set in factoring mode, after the first header is created. It then blocks any
        ' further header for the rest of the import, so every later row is added to that header.
        Dim tInsert As Boolean
        ' Becomes the return value. It is set True only after the final 100% progress notification
        ' succeeds, so every abort path returns False.
        Dim tOne As Boolean
        ' Reset to False after each partner, so in non-factoring mode each partner of each
        ' document gets its own header.
        Dim tImported As Boolean
        ' Once True, the bank account dialog is skipped for all later documents, and its choice is
        ' reused.
        Dim tBankAccountChosen As Boolean
        Dim tCurrCode As String
        Dim tCurrencyID As String
        Dim tVDBankID As Integer
        Dim tVDBank As ISAFObject = Nothing
        Dim tVDBankRow As ISAFObject = Nothing
        Dim tInvoice As ISAFObject
        Dim tOwnerCompanyID As String
        Dim tBankAccounts() As String = {}
        Dim tBankAccountsCnt As Int32
        Dim tInvAmount As Double
        Dim tBankAccountID As String = ""
        Dim tBankAccountName As String = ""
        Dim tMessages As String = ""
        Dim tPaymNr As String
        Dim tParams As SAFParamsTypeLib.ISAFParams
        Dim tInvoiceNo As String
        Dim tInvoiceDate As String
        Dim tPaymDate As String
        Dim tInvoicePayer As String
        Dim tRestReal As Double
        Dim tRest As Double
        Dim tInvDiff As Double
        Dim tAmount As Double
        Dim tApproxDifference As Double
        Dim tRowAmount As Double
        Dim tDesc As String
        Dim tErrMsg As String
        Dim tErrDescription As String
        Dim tFactoringPartner As ISAFObject = Nothing
        Dim tFactoringPartnerName As String = ""
        Dim tInvoiceDeadLine As String = ""
        Dim tPaym As String = ""
        Dim tFactoringPartnerCode As String = ""
        Dim tFactPartnerList() As String = {}
        Dim tFPCnt As Int32
        Dim tFactoringPartnerID As String = ""

        ' Any runtime error from here on jumps to WriteErrLog. That label logs whatever step text
        ' tErrMsg holds at that moment.
        On Error GoTo WriteErrLog
        mSAFConnect = SAFConnect
        If mSAFConnect Is Nothing Then Exit Function
        ' Holds the distinct partner IDs matched in the current document. HashSet.Add returns
        ' False for a repeated ID instead of raising an error, so a partner appears once however
        ' many of its invoices match.
        Dim tInvoicePartners As New HashSet(Of Integer)

        mDocName = "VDBankIn"

        mDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactResDocType", 0, False)
        mDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactResDocSeries", 0, False)
        mDocAccountID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAccount", 0, False)
        mVDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocType", 0, False)
        mVDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocSeries", 0, False)
        ' Unlike the other options, this one is read with user ID 0 instead of the current user's
        ' ID.
        tRegistersFromSourceDoc = mSAFConnect.GetUserOption(0, "VDVoucher", "RegistersFromSourceDoc", 0, False)
        tRowsFromSourceDoc = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "RowsFromSourceDoc", 0, False)

        mFactPartnerID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactPartner", 0, False)

        ' The import refuses to run at all when rows are to come from the source document, and
        ' says so in a message box instead of the error log.
        If tRowsFromSourceDoc Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrRowsFromSourceDoc), vbOKOnly + vbExclamation, "", "", 0)
            GoTo CleanUp
        End If

        ' The name is looked up here only as a starting value. If the company is not found it
        ' stays empty, and the dialog choice later replaces it anyway.
        If mFactPartnerID <> 0 Then
            tFactoringMode = True
            tFactoringPartner = mSAFConnect.Parent.InitObject("Select Name From GRCOMPANY where ID=" & mFactPartnerID, "", "", "", SET_DEFAULT)
            If tFactoringPartner IsNot Nothing Then
                If Not tFactoringPartner.EOF Then
                    tFactoringPartnerName = tFactoringPartner.Field("Name")
                End If
            End If
            tFactoringPartner = Nothing

        End If

        ' The INSERT list and the D-prefixed SELECT list must name the same columns in the same
        ' order. The voucher-row INSERT...SELECT copies these register values column by column
        ' from the matched invoice.
        If tRegistersFromSourceDoc Then
            tINSERTRegisters = ", IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
            tSELECTRegistersD = ", D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDWorker, D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5"
            tSELECTRegistersR = ", R.IDGRProject, R.IDGRDepartment, R.IDDRStore, D.IDWorker, R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5"
        End If

        ' The settings are checked in this order, and only the first missing one is reported.
        ' Err.Description is empty on these paths, so the log holds only the translated document
        ' name and the message.
        If mDocTypeID = 0 Then
            tErrMsg = mSAFConnect.Parent.Translate(mDocName, LNG_ORIGINAL, LNG_CURRENT) & " - " & SStr(safStrings.str_ErrRDocTypeMissing)
            GoTo WriteErrLog
        ElseIf mDocSeriesID = 0 Then
            tErrMsg = mSAFConnect.Parent.Translate(mDocName, LNG_ORIGINAL, LNG_CURRENT) & " - " & SStr(safStrings.str_ErrRDocSeriesMissing)
            GoTo WriteErrLog
        ElseIf mDocAccountID = 0 Then
            tErrMsg = mSAFConnect.Parent.Translate(mDocName, LNG_ORIGINAL, LNG_CURRENT) & " - " & SStr(safStrings.str_ErrDocAccountMissing)
            GoTo WriteErrLog
        End If

        ' tErrMsg names the current step. If an error jumps to WriteErrLog, this text goes to the
        ' errlog file and the message box. It is cleared before WriteErrLog on success so that
        ' nothing is logged.
        tErrMsg = SStr(safStrings.str_ErrOpenFile)

        Dim tXMLfile As New Xml.XmlDocument
        Dim tElement As Xml.XmlElement
        Dim tNode As Xml.XmlNode
        Dim tRowsNode As Xml.XmlNode
        Dim tRowNode As Xml.XmlNode
        Dim subNode As Xml.XmlNode
        Dim tAttNode As Xml.XmlNode

        ' Errors are not trapped here so that a file that cannot be loaded gives a plain message
        ' box and ends through CleanUp, without writing an errlog file.
        On Error Resume Next

        tXMLfile.Load(FileName)
        If Err.Number <> 0 Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrLoadingXML), vbOKOnly + vbExclamation, "", "", 0)
            GoTo CleanUp
        End If

        On Error GoTo WriteErrLog
        tElement = tXMLfile.DocumentElement
        ' Any other root element name ends the import with no log file and no documents created.
        If tElement.Name <> "Payment_Explanation" Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation, "", "", 0)
            GoTo CleanUp
        End If

        ' Each child of the root counts as two progress steps, and tProgress is the percentage for
        ' one step. For example, 4 children give NOTIFY_START a total of 8 and tProgress of 12.5.
        ' The first document then shows 12.5 × (3 − 1) = 25%.
        Dim tDocCount As Int32 = tElement.ChildNodes.Count
        Dim tProgress As Double
        Dim tRec As Double

        If tDocCount <> 0 Then
            tProgress = 100 / (tDocCount * 2)
            tRec = 2
        Else
            mCallback.MsgBox(0, SStr(safStrings.str_ErrNoCorrectRows), vbOKOnly + vbExclamation, "", "", 0)
            GoTo CleanUp
        End If

        On Error GoTo WriteErrLog

        ' A False return from Notify before the loop ends the whole import. Inside the loop, it
        ' only skips the current document.
        If Not mCallback.Notify(1, NOTIFY_START, "", tDocCount * 2) Then GoTo CleanUp
        If Not mCallback.Notify(1, NOTIFY_PROGRESS, "", 1) Then GoTo CleanUp

        For Each tElement In tXMLfile.DocumentElement.ChildNodes
            ' Partners are collected per document, so the second pass below only builds headers
            ' for partners matched in this element.
            tInvoicePartners.Clear()
            tRec += 1
            If Not mCallback.Notify(1, NOTIFY_PROGRESS, SStr(safStrings.str_ImportStructure) & Vb6Format(tProgress * (tRec - 1), "###") & "%", Nothing) Then GoTo NextDoc
            ' One wrong child name stops the whole file through CleanUp. Documents already created
            ' for earlier elements are kept.
            If tElement.Name <> "Doc_PDF" Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation, "", "", 0)
                GoTo CleanUp
            Else
                ' The Header element must carry C_Crc, Paym_Doc_Num and Paym_Date; a missing
                ' attribute ends the import. A missing Header element makes tNode Nothing, and the
                ' resulting error goes to WriteErrLog.
                tNode = tElement.SelectSingleNode("Header")
                tAttNode = tNode.Attributes.GetNamedItem("C_Crc")
                If tAttNode Is Nothing Then
                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation, "", "", 0)
                    GoTo CleanUp
                Else
                    tCurrCode = tAttNode.InnerText
                    tAttNode = Nothing
                    tErrMsg = SStr(safStrings.str_ErrOpenGRCurrency)
                    ' Only the values "1", "22" and "2" are translated to a currency code. Any
                    ' other value is used as it is, so a file that already holds "EUR" still
                    ' matches.
                    If tCurrCode = "1" Then
                        tCurrCode = "EEK"
                    ElseIf tCurrCode = "22" Then
                        tCurrCode = "EUR"
                    ElseIf tCurrCode = "2" Then
                        tCurrCode = "USD"
                    End If
                    ' Apostrophes are doubled so the code stays one SQL string literal.
                    Dim tGRCurrency As ISAFObject = mSAFConnect.Parent.InitObject("Select ID from GRCurrency where CODE='" & Replace(tCurrCode, "'", "''") & "'", "", "", "", SET_IDS)
                    If tGRCurrency Is Nothing Then
                        mCallback.MsgBox(1, SStr(safStrings.str_ErrOpenGRCurrency), vbOKOnly + vbExclamation, "", "", 0)
                        GoTo CleanUp
                    Else
                        tCurrencyID = tGRCurrency.Field("ID")
                        tGRCurrency = Nothing
                        ' From here on, any unexpected error is logged under the general
                        ' data-error text.
                        tErrMsg = SStr(safStrings.str_ErrDataError)
                    End If
                End If
                tAttNode = tNode.Attributes.GetNamedItem("Paym_Doc_Num")
                If tAttNode Is Nothing Then
                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation, "", "", 0)
                    GoTo CleanUp
                Else
                    tPaymNr = tAttNode.InnerText
                    tAttNode = Nothing
                End If

                tAttNode = tNode.Attributes.GetNamedItem("Paym_Date")
                If tAttNode Is Nothing Then
                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation, "", "", 0)
                    GoTo CleanUp
                Else
                    tPaymDate = tAttNode.InnerText
                    tAttNode = Nothing
                End If

            End If

            tNode = Nothing
            tRowsNode = tElement.SelectSingleNode("Rest_Rows")

            ' A document without rest rows, or with an empty rest-rows section, is reported in the
            ' messages and skipped. This happens before the bank account dialog, so that dialog
            ' can first appear on a later document.
            If tRowsNode Is Nothing Then
                tMessages = tMessages & SStr(safStrings.str_ReserveSectionDontExist, tPaymNr, tPaymDate) & vbNewLine
                GoTo NextDoc
            End If

            If tRowsNode.ChildNodes.Count = 0 Then
                tMessages = tMessages & SStr(safStrings.str_ReserveSectionDontExist, tPaymNr, tPaymDate) & vbNewLine
                GoTo NextDoc
            End If

            ' Every child of Rest_Rows must be RG_Payer_Total. Inside it, only RRow children are
            ' processed, and any other child is ignored.
            For Each subNode In tRowsNode.ChildNodes
                If subNode.Name <> "RG_Payer_Total" Then
                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation, "", "", 0)
                    GoTo CleanUp
                End If

                For Each tRowNode In subNode.ChildNodes

                    If tRowNode.Name = "RRow" Then
                        ' RG_Inv_Payer, RG_Inv_Num, RG_Inv_Dt and RG_Inv_Amt are required in every
                        ' RRow. The amount and rest elements are only read when present in this
                        ' pass.
                        tAttNode = tRowNode.SelectSingleNode("RG_Inv_Payer")
                        If tAttNode Is Nothing Then
                            mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation, "", "", 0)
                            GoTo CleanUp
                        Else
                            tInvoicePayer = tAttNode.InnerText
                            tAttNode = Nothing
                        End If
                        tAttNode = tRowNode.SelectSingleNode("RG_Inv_Num")
                        If tAttNode Is Nothing Then
                            mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation, "", "", 0)
                            GoTo CleanUp
                        Else
                            tInvoiceNo = tAttNode.InnerText
                            tAttNode = Nothing
                        End If
                        tAttNode = tRowNode.SelectSingleNode("RG_Inv_Dt")
                        If tAttNode Is Nothing Then
                            mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation, "", "", 0)
                            GoTo CleanUp
                        Else
                            tInvoiceDate = tAttNode.InnerText
                            tAttNode = Nothing
                        End If
                        tAttNode = tRowNode.SelectSingleNode("RG_Inv_Amt")
                        If tAttNode Is Nothing Then
                            mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), vbOKOnly + vbExclamation, "", "", 0)
                            GoTo CleanUp
                        Else
                            ' Spaces are removed first, so "1 234.50" becomes "1234.50". The dot
                            ' is then replaced by whatever Vb6Format returns for zero with the
                            ' "#." pattern, and the result is converted to Double on assignment.
                            tInvAmount = Replace(Replace(tAttNode.InnerText, " ", ""), ".", Vb6Format(0, "#."))
                            tAttNode = Nothing
                        End If
                        ' A row with an empty invoice number or date is not looked up and gets no
                        ' Error node. The second pass skips such rows because its Error[last()]
                        ' lookup finds nothing.
                        If tInvoiceDate <> "" And tInvoiceNo <> "" Then
                            ' An invoice matches only if it is not in state 'F' and has the same
                            ' base total, source number and date. CDate parses the file's date
                            ' text, and a value it cannot read ends the import through
                            ' WriteErrLog.
                            Dim tQ As String = "Select ID,IDPartner,PartnerName, PartnerAddr from SDINVOICE where DocState<>'F' and TotalAmountBase=" & SQLDouble(tInvAmount) & " and Sourcedocno='" & Replace(tInvoiceNo, "'", "''") & "' and DocDate=" & SQLDate(CDate(tInvoiceDate), False, True)
                            tInvoice = mSAFConnect.Parent.InitObject(tQ, "", "", "", SET_FIRST_REC_ONLY)
                            ' An unmatched row is marked Error=Yes. Then every child is walked to
                            ' build one semicolon-separated report line; RG_* values missing from
                            ' the row keep the values reset after the previous row.
                            If tInvoice.EOF Then
                                tAttNode = tXMLfile.CreateNode(Xml.XmlNodeType.Element, "Error", "")
                                tAttNode.InnerText = "Yes"
                                tRowNode.AppendChild(tAttNode)
                                tAttNode = tRowNode.FirstChild
                                Do
                                    Select Case tAttNode.Name
                                        Case "RG_Inv_Deadline"
                                            tInvoiceDeadLine = tAttNode.InnerText
                                        Case "RG_Paym"
                                            tPaym = CDbl(Replace(Replace(tAttNode.InnerText, " ", ""), ".", Vb6Format(0, "#.")))
                                        Case "RG_Inv_AKT"
                                            tInvDiff = Replace(Replace(tAttNode.InnerText, " ", ""), ".", Vb6Format(0, "#."))
                                        Case "RG_Paym_Real"
                                            tAmount = Replace(Replace(tAttNode.InnerText, " ", ""), ".", Vb6Format(0, "#."))
                                        Case "RG_Inv_Payer"
                                            tInvoicePayer = tAttNode.InnerText
                                        Case "RG_Rest_Real"
                                            tRestReal = Replace(Replace(tAttNode.InnerText, " ", ""), ".", Vb6Format(0, "#."))
                                        Case "RG_Rest"
                                            tRest = Replace(Replace(tAttNode.InnerText, " ", ""), ".", Vb6Format(0, "#."))
                                    End Select
                                    tAttNode = tAttNode.NextSibling
                                Loop While Not tAttNode Is Nothing

                                ' The heading for unmatched invoices is added only once, before
                                ' the first such line. InStr checks whether the message text
                                ' already contains it.
                                If InStr(tMessages, SStr(safStrings.str_RYDontExist)) = 0 Then
                                    tMessages = tMessages & vbNewLine & SStr(safStrings.str_RYDontExist) & vbNewLine
                                End If
                                tMessages = tMessages & tPaymNr & ";" & tPaymDate & ";" & tInvoiceNo & ";" & tInvoicePayer & ";" & tInvoiceDate & ";" & tInvoiceDeadLine & ";" & tInvAmount & ";" & tPaym & ";" & tInvDiff & ";" & tAmount & ";" & tRestReal & ";" & tRest & vbNewLine
                            Else
                                ' A matched row is marked Error=No and given IDInvoice, IDPartner,
                                ' PartnerName and PartnerAddr child nodes. The second pass reads
                                ' these back from the XML instead of querying the invoice again.
                                tAttNode = tXMLfile.CreateNode(Xml.XmlNodeType.Element, "Error", "")
                                tAttNode.InnerText = "No"
                                tRowNode.AppendChild(tAttNode)
                                tInvoice.FirstRec()
                                tAttNode = tXMLfile.CreateNode(Xml.XmlNodeType.Element, "IDInvoice", "")
                                tAttNode.InnerText = tInvoice.Field("ID")
                                tRowNode.AppendChild(tAttNode)
                                tAttNode = tXMLfile.CreateNode(Xml.XmlNodeType.Element, "IDPartner", "")
                                tAttNode.InnerText = tInvoice.Field("IDPartner")
                                tRowNode.AppendChild(tAttNode)
                                tAttNode = tXMLfile.CreateNode(Xml.XmlNodeType.Element, "PartnerName", "")
                                tAttNode.InnerText = tInvoice.Field("PartnerName")
                                tRowNode.AppendChild(tAttNode)
                                tAttNode = tXMLfile.CreateNode(Xml.XmlNodeType.Element, "PartnerAddr", "")
                                tAttNode.InnerText = tInvoice.Field("PartnerAddr")
                                tRowNode.AppendChild(tAttNode)
                                On Error Resume Next
                                ' Errors here are ignored, so a partner field that cannot become
                                ' an Integer skips the row's partner instead of ending the import.
                                tInvoicePartners.Add(tInvoice.Field("IDPartner"))
                                On Error GoTo WriteErrLog
                                tInvoice = Nothing
                            End If
                        End If
                        ' These are cleared after each row so that values picked up in one row's
                        ' child walk do not appear in a later row's report line.
                        tPaym = ""
                        tInvDiff = 0
                        tInvAmount = 0
                        tAmount = 0
                        tRest = 0
                        tRestReal = 0
                        tInvoiceDate = ""
                        tInvoiceNo = ""
                        tInvoiceDeadLine = ""

                    End If
                    tInvoicePayer = ""
                Next tRowNode
            Next subNode
            ' The dialog appears on the first document that reaches this point. If the user
            ' cancels, that document is skipped and the flag stays False, so the next document
            ' asks again.
            If Not tBankAccountChosen Then
                tBankAccountsCnt = 0 : tFPCnt = 0
                ' Every bank account of the owner company is offered by name. The one whose ID
                ' equals the configured account becomes the default selection.
                tOwnerCompanyID = mSAFConnect.GetOption(mSAFConnect.UserID, "Owner", "GRCompany", "", False)
                Dim tOwnerBAcc As ISAFObject = mSAFConnect.Parent.InitObject("SELECT ID, BANKACCNO,NAME from GRBankAccount WHERE IDGRCOMPANY=" & tOwnerCompanyID, "", "", "", SET_IDS)
                If tOwnerBAcc IsNot Nothing Then
                    If Not tOwnerBAcc.EOF Then
                        tOwnerBAcc.FirstRec()
                        While Not tOwnerBAcc.EOF
                            If CInt(tOwnerBAcc.Field("ID")) = mDocAccountID Then
                                tBankAccountName = tOwnerBAcc.Field("Name")
                            End If
                            ReDim Preserve tBankAccounts(tBankAccountsCnt)
                            tBankAccounts(tBankAccountsCnt) = tOwnerBAcc.Field("NAME")
                            tBankAccountsCnt += 1
                            tOwnerBAcc.NextRec()
                        End While
                    End If
                End If
                If tFactoringMode Then
                    ' In factoring mode every company is listed by code. The configured factoring
                    ' partner's code becomes the default.
                    tFactoringPartner = mSAFConnect.Parent.InitObject("Select Code,Name,ID From GRCOMPANY", "", "", "", SET_DEFAULT)
                    If tFactoringPartner IsNot Nothing Then
                        If Not tFactoringPartner.EOF Then
                            tFactoringPartner.FirstRec()
                            While Not tFactoringPartner.EOF
                                If CInt(tFactoringPartner.Field("ID")) = mFactPartnerID Then
                                    tFactoringPartnerCode = tFactoringPartner.Field("Code")
                                End If
                                ReDim Preserve tFactPartnerList(tFPCnt)
                                tFactPartnerList(tFPCnt) = tFactoringPartner.Field("Code")
                                tFPCnt += 1
                                tFactoringPartner.NextRec()
                            End While
                        End If
                    End If
                End If

                tParams = mSAFConnect.Parent.newISAFParams
                ' The loop body runs once: OK sets the flag and ends the loop, and Cancel jumps to
                ' NextDoc.
                Do
                    With tParams
                        ParamsValue(tParams, "grbankaccount") = tBankAccounts
                        If tBankAccountName <> "" Then
                            ParamsValue(tParams, "grbankaccount", "DefaultValue") = tBankAccountName
                        End If
                        ParamsValue(tParams, "grbankaccount", "mustexist") = True
                        ParamsValue(tParams, "grbankaccount", "selectonly") = True
                        If tFactoringMode Then
                            ParamsValue(tParams, "factpartner") = tFactPartnerList
                            If tFactoringPartnerCode <> "" Then
                                ParamsValue(tParams, "factpartner", "DefaultValue") = tFactoringPartnerCode
                            End If
                            ParamsValue(tParams, "factpartner", "mustexist") = True
                            ParamsValue(tParams, "factpartner", "selectonly") = True
                            ParamsValue(tParams, "NoIco") = True
                        End If
                    End With
                    If mCallback.InputBox(123, tParams, vbOKCancel, "") Then
                        On Error GoTo WriteErrLog
                        ' The chosen name and code are mapped back to IDs by finding them in the
                        ' record sets built for the lists, with apostrophes doubled.
                        tOwnerBAcc.Find("NAME='" & Replace(CStr(ParamsValue(tParams, "grbankaccount")), "'", "''") & "'", SAFFindDirectionEnum.safFindFirst)
                        tBankAccountID = tOwnerBAcc.Field("ID")
                        tOwnerBAcc = Nothing
                        If tFactoringMode Then
                            tFactoringPartner.Find("CODE='" & Replace(CStr(ParamsValue(tParams, "factpartner")), "'", "''") & "'", SAFFindDirectionEnum.safFindFirst)
                            tFactoringPartnerID = tFactoringPartner.Field("ID")
                            tFactoringPartnerName = tFactoringPartner.Field("Name")
                            tFactoringPartner = Nothing
                        End If
                        tBankAccountChosen = True
                    Else
                        GoTo NextDoc
                    End If
                Loop Until tBankAccountChosen
            End If
            ' A document advances progress by 1 / (partners + 1). For example, 3 matched partners
            ' add 0.25.
            tRec += (1 / (tInvoicePartners.Count + 1))
            If Not mCallback.Notify(1, NOTIFY_PROGRESS, SStr(safStrings.str_Import) & Vb6Format(tProgress * (tRec - 1), "###") & "%", tRec) Then GoTo NextDoc
            ' For each partner, all rows are scanned again. Only rows whose last Error node is
            ' "No" and whose last IDPartner equals this partner are used.
            For Each tPartner As Integer In tInvoicePartners
                tRowsNode = tElement.SelectSingleNode("Rest_Rows")
                For Each subNode In tRowsNode.ChildNodes
                    For Each tRowNode In subNode.ChildNodes
                        tAttNode = tRowNode.SelectSingleNode("Error[last()]")
                        If tAttNode Is Nothing Then
                            Continue For
                        End If
                        If tAttNode.InnerText = "No" Then
                            tAttNode = tRowNode.SelectSingleNode("IDPartner[last()]")
                            If tAttNode.InnerText = CStr(tPartner) Then
                                If Not tImported Then
                                    If Not tInsert Then
                                        tVDBank = mSAFConnect.Parent.InitObject("VDBank", "", "", "", SET_IDS)
                                        With tVDBank
                                            ' Logging is switched off while the header is added
                                            ' and saved, then switched back on once the header is
                                            ' valid.
                                            .Execute("DisableLogging", Nothing, 0)
                                            .AddNew()
                                            If tFactoringMode Then
                                                .Field("IDPartner") = tFactoringPartnerID
                                                .Field("PartnerName") = tFactoringPartnerName
                                            Else
                                                .Field("IDPartner") = CStr(tPartner)
                                                ' In non-factoring mode, the partner name and
                                                ' address come from the first row found for that
                                                ' partner, as filled in by the first pass.
                                                tAttNode = tRowNode.SelectSingleNode("PartnerName")
                                                .Field("PartnerName") = tAttNode.InnerText
                                                tAttNode = tRowNode.SelectSingleNode("PartnerAddr")
                                                .Field("PartnerAddr") = tAttNode.InnerText
                                            End If
                                            .Field("IDGRCurrency") = tCurrencyID
                                            .Field("DocDate") = CDate(tPaymDate)
                                            .Field("DealDate") = CDate(tPaymDate)
                                            .Field("IsOutGo") = False
                                            If Not tFactoringMode Then
                                                .Field("SourceDocNo") = tPaymNr
                                            End If
                                            .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                                            .Field("IDSAFUser") = mSAFConnect.UserID
                                            .Field("IDGRDocType") = mDocTypeID
                                            .Field("IDGRDocSeries") = mDocSeriesID
                                            .Field("DocName") = "VDBank"
                                            .Field("IDOwnerBAcc") = tBankAccountID
                                            .Update()
                                            ' The ID is read after Update, and both the audit
                                            ' entry and every voucher-row INSERT for this header
                                            ' use it.
                                            tVDBankID = .Field("ID")
                                            If .IsValid Then
                                                ' An audit entry is written only when the audit
                                                ' level returned for VDBank documents equals 8.
                                                If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                                                    mSAFConnect.WriteLog(ACTION_INSERT, "VDBank", tVDBankID, "VDBank Added ID:" & tVDBankID & vbNewLine & "From: Factoring", "", 0)
                                                End If
                                            Else
                                                ' An invalid header ends the import through
                                                ' WriteErrLog with the reason it gives.
                                                tErrMsg = .Attributes(ATTR_INVALIDATE_REASON)
                                                GoTo WriteErrLog
                                            End If
                                            .Execute("EnableLogging", Nothing, 0)
                                            ' This row object is only checked for Nothing before
                                            ' inserting. The rows themselves are written by SQL,
                                            ' not through it.
                                            tVDBankRow = tVDBank.Field("VDVoucherRow")
                                            If tFactoringMode Then
                                                tInsert = True
                                            End If
                                            tImported = True
                                        End With
                                    End If
                                End If
                                If Not tVDBankRow Is Nothing Then
                                    ' tInvoiceNo is reused here to hold the matched invoice's ID,
                                    ' not the invoice number. The INSERT uses it both as
                                    ' IDFactInvoice and in the WHERE clause.
                                    tAttNode = tRowNode.SelectSingleNode("IDInvoice[last()]")
                                    tInvoiceNo = tAttNode.InnerText
                                    tAttNode = tRowNode.SelectSingleNode("RG_Inv_Dt")
                                    tInvoiceDate = tAttNode.InnerText
                                    ' These elements were not required in the first pass, so a
                                    ' matched row lacking one of them ends the import through
                                    ' WriteErrLog.
                                    tAttNode = tRowNode.SelectSingleNode("RG_Paym_Real")
                                    tAmount = Replace(Replace(tAttNode.InnerText, " ", ""), ".", Vb6Format(0, "#."))
                                    tAttNode = tRowNode.SelectSingleNode("RG_Inv_AKT")
                                    tInvDiff = Replace(Replace(tAttNode.InnerText, " ", ""), ".", Vb6Format(0, "#."))
                                    tAttNode = tRowNode.SelectSingleNode("RG_Rest_Real")
                                    tRestReal = Replace(Replace(tAttNode.InnerText, " ", ""), ".", Vb6Format(0, "#."))
                                    tAttNode = tRowNode.SelectSingleNode("RG_Rest")
                                    tRest = Replace(Replace(tAttNode.InnerText, " ", ""), ".", Vb6Format(0, "#."))
                                    ' The voucher row gets the real rest as its amount and the gap
                                    ' to the nominal rest as ApproxDifference. For example,
                                    ' RG_Rest 100.00 and RG_Rest_Real 98.50 give an amount of
                                    ' 98.50 and a difference of 1.50.
                                    tApproxDifference = tRest - tRestReal
                                    tRowAmount = tRestReal
                                    tAttNode = tRowNode.SelectSingleNode("RG_Inv_Num")
                                    tDesc = tAttNode.InnerText
                                    tAttNode = tRowNode.SelectSingleNode("RG_Inv_Dt")
                                    tDesc = tDesc & ", " & tAttNode.InnerText
                                    tAttNode = tRowNode.SelectSingleNode("RG_Inv_Amt")
                                    tDesc = tDesc & ", " & tAttNode.InnerText
                                    tAttNode = tRowNode.SelectSingleNode("RG_Inv_Payer")
                                    tDesc = tDesc & ", " & tAttNode.InnerText
                                    ' The explanation joins invoice number, date, amount and payer
                                    ' with ", ". It then becomes one SQL literal, with any
                                    ' apostrophe doubled.
                                    tDesc = "'" & Replace(tDesc, "'", "''") & "'"
                                    If tRowsFromSourceDoc Then
                                        GoTo CleanUp
                                    Else
                                        ' Selecting from SDInvoice D makes the invoice row supply
                                        ' IDSourceDoc, IDGRCompany, IDBRAccount and the register
                                        ' columns. A currency ID of 0 is written as NULL.
                                        mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, IDSourceDoc, Amount, ApproxDifference, IDGRCurrency, IDGRCompany, IDBRAccount" & tINSERTRegisters & ") SELECT " & tVDBankID & ", " & tInvoiceNo & ", " & tDesc & ", D.ID, " & SQLDouble(tRowAmount) & ", " & SQLDouble(tApproxDifference) & ", " & If(tCurrencyID = 0, "NULL", tCurrencyID) & ", D.IDPartner, D.IDBRAccount" & tSELECTRegistersD & " FROM SDInvoice D WHERE D.ID=" & tInvoiceNo, SET_IDS)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                ' Once all rows for this partner are inserted, the header's document state is
                ' cleared by SQL. AfterUpdate then runs on the header, with its ID passed in a
                ' params object.
                tVDBank.SAFConnect.ExecuteSQL("update gdocument set docstate='' where id=" & CStr(tVDBank.Field("id")), SET_IDS)
                tParams = mSAFConnect.Parent.newISAFParams
                ParamsValue(tParams, "ID", "1") = tVDBank.Field("ID")
                tVDBank.Execute("AfterUpdate", tParams, 0)
                tInvoiceNo = ""
                tInvoiceDate = ""
                tAmount = 0
                tInvDiff = 0
                tRest = 0
                tRestReal = 0
                tApproxDifference = 0
                tRowAmount = 0
                tParams = Nothing
                ' Clearing tImported lets the next partner create its own header, unless factoring
                ' mode has set tInsert.
                tImported = False
            Next tPartner
' Any skip inside the loop jumps here and continues with the next child of the root.
NextDoc:
        Next tElement
        tRec = 2 * tDocCount
        If Not mCallback.Notify(1, NOTIFY_PROGRESS, SStr(safStrings.str_ImportOk) & Vb6Format(100, " ###") & "%", tRec) Then GoTo CleanUp
        tOne = True
        ' One trailing newline is dropped, because every report line ends with one.
        If Right(tMessages, 2) = vbNewLine Then
            tMessages = Left(tMessages, Len(tMessages) - 2)
        End If
        ' Until tErrMsg is cleared below, it holds the report text. An error while writing the
        ' report file would therefore log that text through WriteErrLog.
        tErrMsg = tMessages
        ' With no messages the user just sees the success box. Otherwise the report goes to a file
        ' and a message form.
        If Trim(tMessages) = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.notifyEnd, " ", Nothing)
                mCallback.MsgBox(124, SStr(safStrings.str_ImportOk), vbOKOnly, "", "", 0)
            End If
        Else
            Dim FileNum As Integer
            FileNum = FreeFile()
            ' The file name is the input name minus its last three characters plus "adv.err", so
            ' "pay.xml" gives "pay.adv.err". Output mode replaces any earlier report.
            FileOpen(FileNum, Left(FileName, Len(FileName) - 3) & "adv.err", OpenMode.Output, OpenAccess.Write, OpenShare.Default, -1)
            PrintLine(FileNum, "****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & tErrMsg)
            FileClose(FileNum)
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.notifyStart, "", Nothing)
                Dim frmImpMessages As New frmImpMessagesBase
                frmImpMessages.Messages = tMessages
                frmImpMessages.Text = SStr(safStrings.str_MesFormCaption)
                frmImpMessages.ShowDialog()
                frmImpMessages.Dispose()
                frmImpMessages = Nothing
            End If
        End If
        ' Cleared so that a normal run falls through WriteErrLog without writing anything.
        tErrMsg = ""
WriteErrLog:
        ' The description is taken before On Error Resume Next, because any On Error statement
        ' resets the Err object.
        tErrDescription = Err.Description
        On Error Resume Next
        If tErrMsg <> "" Then
            Dim FileNum As Integer
            FileNum = FreeFile()
            ' The log name is built like the report name, so "pay.xml" gives "pay.errlog". Writing
            ' in Binary mode at LOF + 1 appends each run's entry to the end of the file.
            FileOpen(FileNum, Left(FileName, Len(FileName) - 3) & "errlog", OpenMode.Binary, OpenAccess.Write, OpenShare.Default, -1)
            FilePut(FileNum, vbNewLine & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & tErrMsg & vbNewLine & tErrDescription, LOF(FileNum) + 1, False)
            FileClose(FileNum)
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.notifyEnd, " ", Nothing)
                mCallback.MsgBox(124, tErrMsg & vbNewLine & tErrDescription, vbOKOnly + vbExclamation, "", "", 0)
            End If
        End If
' Every path reaches here. Object references are released and the error state is cleared before
' tOne is returned.
CleanUp:
        On Error Resume Next
        tParams = Nothing
        tXMLfile = Nothing
        tElement = Nothing
        tRowsNode = Nothing
        tVDBank = Nothing
        tVDBankRow = Nothing
        tInvoice = Nothing
        tInvoicePartners = Nothing
        tNode = Nothing
        tRowNode = Nothing
        subNode = Nothing
        Err.Clear()
        ImportData = tOne
    End Function


    ''' <summary>
    ''' Export is not supported; the call always returns Nothing.
    ''' </summary>
    Public Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Return Nothing

    End Function

    Public Property IsNETPlugin() As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode() As String Implements ISAFImportExportNET.Mode

    ''' <summary>
    ''' The body is empty, so the call returns False.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions

    End Function

End Class
