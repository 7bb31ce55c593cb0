Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFPluginNET

Imports System.Xml
Imports System.IO

''' <summary>
''' Import plugin for a factoring settlement XML file. ImportData matches each residual, forwarded
''' or set-off line to an open SDInvoice and tags the line in the in-memory XML with the result. It
''' then writes one VDBank voucher per partner, inserting the VDVoucherRow records directly with
''' SQL. ExportData and SetOptions do nothing.
''' </summary>
Public Class SwedResImp
    Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' Host callback behind every message box, progress notification, cancel check and the account
    ''' and partner dialog in ImportData. Only the closing messages test it for Nothing first; every
    ''' other call assumes it is set.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Parameter set exposed to the host through Properties. The constructor fills it with the
    ''' NeedLicense attribute, and ImportData reads General/noui, General/FactAccount and
    ''' General/FactPartner from it, so a replacement set must keep those keys for them to take
    ''' effect.
    ''' </summary>
    Private mProperties As ISAFParams
    ''' <summary>
    ''' Connection given to ImportData, kept in a field so every query, option read, log write and
    ''' helper call of that run uses the same connection. ImportData returns False at once when it
    ''' is Nothing.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' FactResDocType user option, written as IDGRDocType on residual vouchers only. A value of 0
    ''' stops the import through err_ with the missing-document-type message.
    ''' </summary>
    Private mDocTypeID As Integer 'IDGRDocType GRs
    ''' <summary>
    ''' FactResDocSeries user option, the series for residual vouchers; 0 stops the import the same
    ''' way as a missing type.
    ''' </summary>
    Private mDocSeriesID As Integer ' IDGRDocSeries GRs
    ''' <summary>
    ''' GRDocType user option, used as IDGRDocType on forwarded and set-off vouchers. Unlike the
    ''' residual type, it is not checked for 0 before vouchers are written.
    ''' </summary>
    Private mVDocTypeID As Integer 'IDGRDocType VDs
    ''' <summary>
    ''' GRDocSeries user option, paired with the type above for forwarded and set-off vouchers.
    ''' </summary>
    Private mVDocSeriesID As Integer ' IDGRDocSeries VDs
    ''' <summary>
    ''' FactAccount user option holding a GRBankAccount ID. It must be non-zero, but it only picks
    ''' the account name the dialog shows as default; the owner account on the vouchers comes from
    ''' the name finally chosen or overridden.
    ''' </summary>
    Private mDocAccountID As Integer
    ''' <summary>
    ''' Option section and object name for all VDBankIn user options; it is also the text translated
    ''' into the missing-setting messages.
    ''' </summary>
    Private mDocName As String
    ''' <summary>
    ''' FactPartner user option holding a GRCompany ID. Non-zero turns on net format and preselects
    ''' that company's code in the dialog; 0 keeps one voucher per invoice partner.
    ''' </summary>
    Private mFactPartnerID As Integer
    ''' <summary>
    ''' Reconciliation tolerance for residual lines, checked in absolute value.
    ''' </summary>
    Private Const AllowedError As Double = 0.02
    ''' <summary>
    ''' Absolute tolerance for set-off amounts against TotalAmountBase.
    ''' </summary>
    Private Const BalanceAllowedError As Double = 0.16
    ''' <summary>
    ''' Relative tolerance from the FactBalanceDiff option for invoice matching; it stays 0 unless
    ''' the option converts.
    ''' </summary>
    Private mBalanceAllowedError As Double

    ''' <summary>
    ''' ImportData calls the callback unguarded on most paths, so the host sets it before importing.
    ''' </summary>
    Private WriteOnly Property Callback() As ISAFCallback _
        Implements ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            ' Stored as given and not checked; every call site in ImportData except the final
            ' messages relies on it being set.
            mCallback = value
        End Set
    End Property

    ''' <summary>
    ''' The mask comes from the plugin's string resources with no extra arguments, so changing the
    ''' accepted file pattern means changing that resource, not this code.
    ''' </summary>
    Private ReadOnly Property ImportFileMask() As String _
        Implements ISAFImportExportNET.ImportFileMask
        Get
            ImportFileMask = SStr(safStrings.strResFileMask, "", "")
        End Get
    End Property

    ''' <summary>
    ''' Read and replaced by the host; the setter accepts any set, and ImportData reads it without a
    ''' guard.
    ''' </summary>
    Private Property Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Properties = mProperties
        End Get
        Set(ByVal value As ISAFParams)
            ' Stored as given; nothing of the previous set is kept.
            mProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Runs from the constructor so Properties is never Nothing when the host first reads it.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        ' A fresh parameter set per instance, so two plugin instances never share option values.
        mProperties = CreateParams()
        ' Two literal flags are added to saServerCallbackUI and the sum is cast back to the enum,
        ' so the host receives them as one combined attribute value.
        ParamsValue(mProperties, "NeedLicense") = CType(32 + 8 + SAFServerAttributeEnum.saServerCallbackUI, SAFServerAttributeEnum)
    End Sub

    Public Sub New()
        MyBase.New()
        ' Runs right after the base constructor, so Properties already holds the set before the
        ' host can set Callback or read Properties.
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        ' Drops only the parameter set; the callback and connection fields keep their references.
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Runs in stages. First it reads the options and the Pmt header. Next it matches every line of
    ''' LIST_RES_BUYER, or of LIST_FWD_BUYER when the residual list is absent, and tags each line
    ''' with Error=Yes/No plus the invoice data. The user then picks the bank account and factoring
    ''' partner. Vouchers are written per partner, then List_Off set-offs are matched and written
    ''' (residual files only), and finally unmatched lines are reported. Returns False on every
    ''' early exit or cancel. Returns True once the final progress notification succeeds, even when
    ''' some lines stayed unmatched. Nothing here removes vouchers already written when a later step
    ''' fails or is cancelled.
    ''' </summary>
    Private Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object _
        Implements ISAFImportExportNET.ImportData
        ' True when the FactPartner option is non-zero. It adds the partner list to the dialog,
        ' changes the partner written on residual and set-off vouchers, and lets one voucher
        ' collect rows of several partners.
        Dim tNetFormat As Boolean
        ' Outcome of the residual reconciliation check for the current line; it is set on every
        ' residual line that reaches the match queries, before the Error tag is chosen.
        Dim tReconciled As Boolean
        ' Set when any of the four FX fee elements is present on the residual line being written,
        ' which makes a fee row possible; cleared after that row is considered and after each
        ' partner.
        Dim tHasFXFee As Boolean
        ' True when the file has LIST_FWD_BUYER and no LIST_RES_BUYER. It selects the forwarded
        ' writing pass, skips the set-off stage and picks the fwd.err report name.
        Dim tForwardedFile As Boolean
        ' In net format, marks that the shared voucher exists, so later partners append rows to it
        ' instead of creating their own. Reset before the set-off stage.
        Dim tNetVoucherCreated As Boolean
        ' Set when a base-currency residual line pays a reference-currency invoice; it triggers
        ' the document-amount UPDATE for the current voucher and is cleared after either UPDATE.
        Dim tRefCurrencyPayment As Boolean
        ' Set when a fee row is written in a payment currency that is neither the file currency
        ' nor the base currency; it selects the full rate-difference UPDATE, which is checked
        ' before the reference-currency one.
        Dim tUpdateRateDiff As Boolean
        Dim tNoUI As Boolean
        ' Per-partner flag: False until the partner's first Error=No line creates its voucher,
        ' then True for the rest of that partner's lines.
        Dim tVDBankCreated As Boolean
        ' Count of child nodes under every buyer element of the chosen list. It sizes the progress
        ' range and the fractional steps of the writing passes.
        Dim tTotalRes As Integer
        ' Number of children of List_Off, or 0 when the element is missing; only residual files
        ' use it.
        Dim tPmtOffNumber As Integer
        ' ExchangeRate of the residual voucher read back after Update. It converts amounts when
        ' the payment currency differs from the invoice currency but the file currency does not.
        Dim tVDBankRate As Double
        Dim tFXFeeArticleID As Integer
        Dim tResFXFee As Double
        Dim tResFXFeeVAT As Double
        Dim tResIncFXFee As Double
        Dim tResIncFXFeeVAT As Double
        Dim tFactComm As Double
        Dim tFactCommVAT As Double
        Dim tLessPmt As Double
        ' Partner IDs of matched residual or forwarded lines; each ID gets one pass over the list
        ' and, outside net format, one voucher.
        Dim tInvoicePartners As HashSet(Of Integer)
        ' Partner IDs of matched set-off lines, kept apart so set-offs get their own vouchers
        ' after the residual ones.
        Dim tOffPartners As HashSet(Of Integer)
        Dim tInvAmount As Double
        Dim tInvAmountE As Double
        ' BalanceDifference of the current line: the invoice's TotalAmountBase minus the file
        ' amount (InvAmt_E, or the negated set-off amount). It stays 0 after an exact TotalAmount
        ' match.
        Dim tBalanceDiff As Double
        Dim tVDBankIn As ISAFObject
        Dim tVoucherRows As ISAFObject
        Dim tCurrency As String
        Dim tPmtCcy As String
        Dim tPmtCurrencyID As String
        Dim tGRCurrency As ISAFObject
        Dim tExchRate As Double
        Dim tInvExchRate As Double
        Dim tDocDate As String
        Dim tDefaultAccount As String
        Dim tDefaultFactPartner As String
        Dim tSourceDocInfo As String
        Dim tExchPaidAmount As Double
        Dim tVouDate As String
        Dim tPmtNr As String
        Dim tErrDescr As String
        Dim tFactPaidAmount As Double
        Dim tFactAccountName As String
        Dim tFactPartnerCode As String
        Dim tInvAmtText As String
        Dim tInvAmtEText As String
        Dim tInvPaidAmt As String
        Dim tFactorBatch As String
        Dim tBuyer As String
        Dim tInvCcy As String
        Dim tCreditNote As String
        Dim tInvCurrRate As String
        Dim tInvDate As String
        Dim tInvDueDate As String
        Dim tResInfo As String
        Dim tResInterest As Double
        Dim tResPaidDate As String
        Dim tLastPaidDateField As String
        Dim tInvNr As String
        Dim tResCalcAmount As Double
        Dim xNode As XmlNode
        Dim tListParams As ISAFParams
        Dim tVDBankPartnerName As String
        Dim tPmtAmount As String
        Dim tRateDiffLoss As Double
        Dim tRateDiffProfit As Double
        Dim tConfirmed As Boolean
        Dim tResPaidAmount As Double
        Dim tSDOpenInvoices As ISAFObject
        Dim tDocNumber As String
        Dim tSetOffReason As String
        Dim tSourceCurrency As String
        Dim tInvTotalAmount As Double
        Dim tInvTotalAmountBase As Double
        Dim tBankOwnerID As String
        ' Owner company's bank accounts. The dialog list is built from it, and after the dialog
        ' Find positions it on the chosen name to get IDOwnerBAcc.
        Dim tGRBankAccount As ISAFObject
        Dim tFactPartnerNet As ISAFObject
        ' Percentage per progress unit, 100 divided by the unit count; the Notify texts show tStep
        ' × (tProgress − 1).
        Dim tStep As Double
        ' Current progress unit passed to Notify. It starts at 2 because unit 1 is reported before
        ' the first line, grows by 1 per node in matching and by fractions while writing.
        Dim tProgress As Double
        Dim tFile As StreamWriter
        Dim tBankAccCount As Integer
        Dim tBankAccounts As String()
        Dim tOwnerBankAcc As String
        ' First of the three report sections. Each stays empty until its first unmatched line,
        ' which also adds a header line; they are joined at CloseFunction and written to the .err
        ' file.
        Dim tResInvoicesNotFound As String = ""
        Dim tFwdInvoicesNotFound As String = ""
        Dim tOffInvoicesNotFound As String = ""
        ' ID of the voucher currently receiving rows. Every INSERT and both rate-difference
        ' UPDATEs use it, so in net format it carries over to later partners.
        Dim tVDBankID As Integer
        Dim tFactPartnerCount As Integer
        Dim tVDBankRes As ISAFObject
        Dim tQuery As String
        Dim tPartnerID As Integer
        Dim tOffPartnerID As Integer

        ' Reference and report variables start empty so the first report line of each kind shows
        ' blanks, not leftovers, for elements its line lacks.
        tVDBankIn = Nothing
        tVoucherRows = Nothing
        tInvNr = ""
        tBankAccounts = New String() {}
        tPmtAmount = ""
        tFactorBatch = ""
        tInvCcy = ""
        tInvDueDate = ""
        tBuyer = ""
        tInvCurrRate = ""
        tInvAmtEText = ""
        tResPaidDate = ""
        tInvPaidAmt = ""
        tCreditNote = ""
        tSetOffReason = ""
        tInvDate = ""
        tInvAmtText = ""
        tResInfo = ""
        tDefaultAccount = ""
        tFactPartnerNet = Nothing
        tVDBankPartnerName = ""
        tDefaultFactPartner = ""

        Dim xmlDoc As XmlDocument
        Dim tRoot As XmlElement
        Dim tErrMsg As String
        Dim xNodeList As XmlNode
        Dim tMesForm As frmImpMessagesBase
        Dim tScheduleNode As XmlNode
        ' Company codes offered in net format; it stays empty otherwise and is passed to the
        ' dialog only when tNetFormat is set.
        Dim tFactPartners As String() = New String() {}
        ' ID of the company chosen in the dialog in net format, as text; it becomes IDPartner of
        ' the shared residual and set-off vouchers.
        Dim tNetPartnerID As String = ""

        ' Each stage sets tErrMsg before its risky calls, so an error jump to err_ logs and shows
        ' the stage it happened in.
        On Error GoTo err_

        ' Every early exit before the last progress notification keeps this False; only the
        ' success path sets True.
        ImportData = False

        mSAFConnect = SAFConnect
        If mSAFConnect Is Nothing Then Exit Function

        ' noui suppresses only the unmatched-lines dialog; the error file is still written.
        tNoUI = CBool(ParamsValue(mProperties, "General", "noui"))
        ' When this host parameter is non-empty, the bank account with that NAME is used after the
        ' dialog whatever the user picked.
        tFactAccountName = CStr(ParamsValue(mProperties, "General", "FactAccount"))
        ' Same override for the net-format partner, matched against GRCompany CODE.
        tFactPartnerCode = CStr(ParamsValue(mProperties, "General", "FactPartner"))

        ' Both sets are created per call, so partners from an earlier import never carry into this
        ' one.
        tInvoicePartners = New HashSet(Of Integer)
        tOffPartners = New HashSet(Of Integer)

        mDocName = "VDBankIn"

        ' All three use 0 as default, which is exactly what the missing-setting checks further
        ' down look for.
        mDocTypeID = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactResDocType", 0, False))
        mDocSeriesID = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactResDocSeries", 0, False))
        mDocAccountID = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAccount", 0, False))
        ' Names an SDInvoice column that receives InvLastPaidDate for residual lines. It is
        ' cleared when FieldExists reports no such column, so the UPDATE after each residual row
        ' is skipped.
        tLastPaidDateField = CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "LastPaidDateField", "", False))
        If tLastPaidDateField <> "" Then
            ' FieldExists receives the table and column through a parameter set; a False result
            ' clears the field name and so disables the per-row UPDATE.
            tListParams = mSAFConnect.Parent.newISAFParams()
            ParamsValue(tListParams, "TableName") = "SDInvoice"
            ParamsValue(tListParams, "FieldName") = tLastPaidDateField
            If Not CBool(mSAFConnect.Execute("FieldExists", tListParams)) Then
                tLastPaidDateField = ""
            End If
            tListParams = Nothing
        End If

        ' Resume Next for this one conversion only, so an unconvertible option cannot end the
        ' import.
        On Error Resume Next
        ' Vb6Format(0, "#.") yields just the local decimal separator, so a value such as "0.05"
        ' converts under comma locales too. A value that cannot be converted leaves
        ' mBalanceAllowedError unchanged.
        mBalanceAllowedError = CDbl(Replace(CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactBalanceDiff", 0, False)), ".", Vb6Format(0, "#."), , , CompareMethod.Text))
        ' Clears any conversion error so it is not taken as the description at err_.
        Err.Clear()

        ' From here an unexpected error goes to err_, but tErrMsg is still empty until the file
        ' stage, so such an error ends the import with False and writes no log and shows no
        ' message.
        On Error GoTo err_

        ' Both IDs default to 0, and a 0 skips the code lookup for that currency.
        mIDRefCurrency = CInt(mSAFConnect.GetOption(mSAFConnect.UserID, "GRCurrency", "RefCurrency", "", False))
        mIDBaseCurrency = CInt(mSAFConnect.GetOption(mSAFConnect.UserID, "GRCurrency", "BaseCurrency", "", False))

        If mIDRefCurrency <> 0 Then
            ' The codes found here are compared with the file's InvCcy and the invoice currency
            ' when residual amounts are converted.
            tGRCurrency = mSAFConnect.Parent.InitObject("Select CODE from GRCurrency where ID=" & CStr(mIDRefCurrency), "", "", "", SAFRecordSetType.saRecordSet)
            mRefCurrency = CStr(tGRCurrency.Field("CODE"))
            tGRCurrency = Nothing
        End If

        If mIDBaseCurrency <> 0 Then
            tGRCurrency = mSAFConnect.Parent.InitObject("Select CODE from GRCurrency where ID=" & CStr(mIDBaseCurrency), "", "", "", SAFRecordSetType.saRecordSet)
            mBaseCurrency = CStr(tGRCurrency.Field("CODE"))
            tGRCurrency = Nothing
        End If

        ' Unlike the residual type and series, these two are not validated before use.
        mVDocTypeID = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocType", 0, False))
        mVDocSeriesID = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocSeries", 0, False))

        ' Read for user 0, unlike the per-user RowsFromSourceDoc. When set, the register columns
        ' are copied from the invoice into every inserted row; tINSERTRegisters and
        ' tSELECTRegistersD must list the same columns in the same order.
        tRegistersFromSourceDoc = CBool(mSAFConnect.GetUserOption(0, "VDVoucher", "RegistersFromSourceDoc", 0, False))
        ' Read for the current user; when True the import stops right after a message.
        tRowsFromSourceDoc = CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "RowsFromSourceDoc", 0, False))

        mFactPartnerID = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactPartner", 0, False))

        ' Rows are inserted directly into VDVoucherRow here, so the import refuses to run with
        ' this option and returns False.
        If tRowsFromSourceDoc Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrRowsFromSourceDoc), MsgBoxStyle.Exclamation, "", "", 0)
            GoTo CloseFunctionOK
        End If

        ' A non-zero FactPartner option switches to net format. Residual and set-off lines of all
        ' partners then go onto one voucher made out to the factoring company, and SourceDocNo is
        ' left empty. Forwarded files ignore this and stay per partner.
        If mFactPartnerID <> 0 Then
            tNetFormat = True
            ' Only the company name is needed here; in net format the dialog choice later replaces
            ' both the partner ID and this name.
            tFactPartnerNet = mSAFConnect.Parent.InitObject("Select Name From GRCOMPANY where ID=" & CStr(mFactPartnerID), "", "", "", SAFRecordSetType.saTable)
            If Not tFactPartnerNet Is Nothing Then
                If Not tFactPartnerNet.EOF Then
                    tVDBankPartnerName = CStr(tFactPartnerNet.Field("Name"))
                End If
            End If
            tFactPartnerNet = Nothing
        End If

        If tRegistersFromSourceDoc Then
            ' The same columns are appended to the INSERT column list and, through
            ' tSELECTRegistersD, to its SELECT from SDInvoice D, so both strings must change
            ' together.
            tINSERTRegisters = ", IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
            tSELECTRegistersD = ", D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDWorker, D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5"
            tSELECTRegistersR = ", R.IDGRProject, R.IDGRDepartment, R.IDDRStore, D.IDWorker, R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5"
        End If

        ' The first missing setting is reported through err_, which writes the .errlog file and
        ' returns False.
        If mDocTypeID = 0 Then
            ' Only the first missing setting of the three is reported; the ones after it are not
            ' checked.
            tErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.saSource, SAFLanguageEnum.saLocal) & " - " & SStr(safStrings.str_ErrRDocTypeMissing)
            GoTo err_
        ElseIf mDocSeriesID = 0 Then
            tErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.saSource, SAFLanguageEnum.saLocal) & " - " & SStr(safStrings.str_ErrRDocSeriesMissing)
            GoTo err_
        ElseIf mDocAccountID = 0 Then
            tErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.saSource, SAFLanguageEnum.saLocal) & " - " & SStr(safStrings.str_ErrDocAccountMissing)
            GoTo err_
        End If

        ' Stays the log message until the currency stage replaces it, so unexpected failures while
        ' reading the header are logged as an open-file error.
        tErrMsg = SStr(safStrings.str_ErrOpenFile)

        xmlDoc = New XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities.
        xmlDoc.XmlResolver = Nothing

        On Error Resume Next
        ' Under Resume Next, a missing file or malformed XML is caught by the Err.Number test that
        ' follows.
        xmlDoc.Load(FileName)

        ' A load failure shows a message and returns False without writing the error log.
        If Err.Number <> 0 Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrLoadingXML), MsgBoxStyle.Exclamation, "", "", 0)
            GoTo CloseFunctionOK
        End If

        ' Back to err_ for the rest of the parsing.
        On Error GoTo err_

        tRoot = xmlDoc.DocumentElement

        ' The Pmt header supplies PmtCcy, which must exist in GRCurrency and sets the voucher
        ' currency; PmtNr, which becomes SourceDocNo; and PmtDate, which becomes DocDate and
        ' DealDate. PmtAmt is optional and only appears in the error report.
        xNodeList = tRoot.SelectSingleNode("Pmt")
        ' A missing Pmt, PmtCcy, PmtNr or PmtDate shows the XML error and returns False without a
        ' log.
        If xNodeList Is Nothing Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
            GoTo CloseFunctionOK
        Else
            tScheduleNode = xNodeList.SelectSingleNode("PmtCcy")
            If tScheduleNode Is Nothing Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                GoTo CloseFunctionOK
            Else
                tPmtCcy = tScheduleNode.InnerText
                tScheduleNode = Nothing
                tErrMsg = SStr(safStrings.str_ErrOpenGRCurrency)
                ' The code is quoted with doubled apostrophes so it stays inside the SQL literal.
                tGRCurrency = mSAFConnect.Parent.InitObject("Select ID from GRCurrency where CODE='" & Replace(tPmtCcy, "'", "''") & "'", "", "", "", SAFRecordSetType.saRecordSet)
                If tGRCurrency Is Nothing Then
                    mCallback.MsgBox(1, SStr(safStrings.str_ErrOpenGRCurrency), MsgBoxStyle.Exclamation, "", "", 0)
                    GoTo CloseFunctionOK
                Else
                    ' Kept as the ID in text form. Rows insert NULL for IDGRCurrency when it
                    ' converts to 0.
                    tPmtCurrencyID = CStr(tGRCurrency.Field("ID"))
                    tGRCurrency = Nothing
                    ' From here until the dialog, an unexpected error such as an unparsable amount
                    ' or date is logged under the data-error message.
                    tErrMsg = SStr(safStrings.str_ErrDataError)
                End If
            End If

            tScheduleNode = xNodeList.SelectSingleNode("PmtNr")
            If tScheduleNode Is Nothing Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                GoTo CloseFunctionOK
            Else
                tPmtNr = tScheduleNode.InnerText
                tScheduleNode = Nothing
            End If
            tScheduleNode = xNodeList.SelectSingleNode("PmtDate")
            If tScheduleNode Is Nothing Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                GoTo CloseFunctionOK
            Else
                ' Kept as text; it is converted with CDate only when a voucher is created.
                tVouDate = tScheduleNode.InnerText
                tScheduleNode = Nothing
            End If

            tScheduleNode = xNodeList.SelectSingleNode("PmtAmt")
            If Not tScheduleNode Is Nothing Then
                ' Left empty when missing, so the report columns keep their positions.
                tPmtAmount = tScheduleNode.InnerText
            End If
        End If

        xNodeList = Nothing
        ' A residual list takes precedence. Only when it is absent is the file treated as
        ' forwarded; tForwardedFile marks that mode, which skips set-offs and names the
        ' report .fwd.err.
        xNodeList = tRoot.SelectSingleNode("LIST_RES_BUYER")

        ' Neither list present means the file is not a settlement file, and the import stops
        ' without a log.
        If xNodeList Is Nothing Then
            xNodeList = tRoot.SelectSingleNode("LIST_FWD_BUYER")
            If xNodeList Is Nothing Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                GoTo CloseFunctionOK
            Else
                tForwardedFile = True
                For Each xNode In xNodeList.ChildNodes
                    ' Counts every child of each buyer, including InvBuyerName and total nodes, so
                    ' the progress range is an upper bound.
                    tTotalRes = tTotalRes + xNode.ChildNodes.Count
                Next

                ' A zero count would make tStep a division by zero, so an empty list stops here
                ' with the no-rows message.
                If tTotalRes <> 0 Then
                    ' The range is 2 units per child: one for matching and up to one for writing.
                    ' Example: 10 children give 20 units at 5% each.
                    tStep = CDbl(100) / (tTotalRes * 2)
                    tProgress = 2
                Else
                    mCallback.MsgBox(0, SStr(safStrings.str_ErrNoCorrectRows), MsgBoxStyle.Exclamation, "", "", 0)
                    GoTo CloseFunctionOK
                End If

                ' Notify returning False means the user cancelled, and the function leaves without
                ' a log.
                On Error GoTo err_

                ' The total sent to the host is the same unit count used for tStep.
                If Not mCallback.Notify(1, enuSAFNotifies.saTotalValue, "", tTotalRes * 2) Then GoTo CloseFunctionOK
                If Not mCallback.Notify(1, enuSAFNotifies.saCurrentValue, "", 1) Then GoTo CloseFunctionOK

                ' tTotalRes is non-zero here, so the list has at least one child and the walk
                ' starts on a real node.
                xNodeList = xNodeList.FirstChild
                Do
                    ' Siblings with any other name, such as totals, are skipped without touching
                    ' tBuyer.
                    If xNodeList.Name = "Fwd_Buyer" Then
                        tScheduleNode = xNodeList.SelectSingleNode("InvBuyerName")
                        If tScheduleNode Is Nothing Then
                            mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                            GoTo CloseFunctionOK
                        Else
                            ' Kept for every line of this buyer: it goes into the report and is
                            ' copied onto matched lines.
                            tBuyer = tScheduleNode.InnerText
                            tScheduleNode = Nothing
                        End If
                        ' Only Fwd children are matched, but every child, matched or not, advances
                        ' progress by one unit.
                        For Each xNode In xNodeList.ChildNodes
                            If xNode.Name = "Fwd" Then
                                ' A Fwd line without InvNo, InvDate, InvAmt, InvAmt_E or
                                ' InvFwdPaid stops the whole import before any voucher is written.
                                tScheduleNode = xNode.SelectSingleNode("InvNo")
                                If tScheduleNode Is Nothing Then
                                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                    GoTo CloseFunctionOK
                                Else
                                    tInvNr = tScheduleNode.InnerText
                                    tScheduleNode = Nothing
                                End If
                                tScheduleNode = xNode.SelectSingleNode("InvDate")
                                If tScheduleNode Is Nothing Then
                                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                    GoTo CloseFunctionOK
                                Else
                                    tDocDate = tScheduleNode.InnerText
                                    tScheduleNode = Nothing
                                End If
                                ' A missing InvCcy falls back to the base currency for the invoice
                                ' date, or for today when the date does not parse.
                                tScheduleNode = xNode.SelectSingleNode("InvCcy")
                                If tScheduleNode Is Nothing Then
                                    If IsDate(tDocDate) Then
                                        tCurrency = BaseCurrencyCode(mSAFConnect, CDate(tDocDate))
                                    Else
                                        tCurrency = BaseCurrencyCode(mSAFConnect, Today)
                                    End If
                                Else
                                    tCurrency = tScheduleNode.InnerText
                                    tScheduleNode = Nothing
                                End If
                                tScheduleNode = xNode.SelectSingleNode("InvAmt")
                                If tScheduleNode Is Nothing Then
                                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                    GoTo CloseFunctionOK
                                Else
                                    ' Same decimal-separator conversion as the balance option, so
                                    ' the file's point-decimal amounts convert under any locale.
                                    tInvAmount = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                    tScheduleNode = Nothing
                                End If
                                tScheduleNode = xNode.SelectSingleNode("InvAmt_E")
                                If tScheduleNode Is Nothing Then
                                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                    GoTo CloseFunctionOK
                                Else
                                    tInvAmountE = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                    tScheduleNode = Nothing
                                End If
                                tScheduleNode = xNode.SelectSingleNode("InvFwdPaid")
                                If tScheduleNode Is Nothing Then
                                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                    GoTo CloseFunctionOK
                                Else
                                    ' InvFwdPaid becomes the row's Amount in the writing pass;
                                    ' here it is only kept for the report.
                                    tFactPaidAmount = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                    tScheduleNode = Nothing
                                End If
                                ' Matching runs in two steps, both restricted to invoices with
                                ' DocState other than 'F' and the same SourceDocNo and DocDate.
                                ' The first step needs TotalAmount equal to InvAmt. The fallback
                                ' accepts TotalAmountBase strictly inside InvAmt_E ± InvAmt_E ×
                                ' mBalanceAllowedError and records BalanceDifference =
                                ' TotalAmountBase − InvAmt_E. Example: fraction 0.01 and InvAmt_E
                                ' 1000 give the window 990 to 1010; a base of 1003.50 matches with
                                ' difference 3.50. With a fraction of 0, or a negative InvAmt_E,
                                ' the lower bound is not below the upper one, so only the exact
                                ' step can match. An empty date or invoice number ends the whole
                                ' import with the XML error message.
                                If Not tDocDate = "" And Not tInvNr = "" Then
                                    ' The exact step compares TotalAmount with the file's InvAmt.
                                    ' The InvDate text is parsed with CDate for SQLDate, so a date
                                    ' that does not parse ends the import through err_.
                                    tQuery = "Select ID,IDPartner,PartnerName, PartnerAddr, IDGRCURRENCY, TotalAmount, TotalAmountBase, ExchangeRate from SDINVOICE where DocState<>'F' and TotalAmount=" & SQLDouble(tInvAmount) & " and Sourcedocno='" & Replace(tInvNr, "'", "''") & "' and docdate=" & SQLDate(CDate(tDocDate), False, True)
                                    tSDOpenInvoices = mSAFConnect.Parent.InitObject(tQuery, "", "", "", SAFRecordSetType.saMaxCrit)
                                    tBalanceDiff = 0
                                    ' No exact hit, so the relative window on the base amount is
                                    ' tried next.
                                    If tSDOpenInvoices.EOF Then
                                        tQuery = "Select ID,IDPartner,PartnerName,PartnerAddr,TotalAmount, TotalAmountBase, IDGRCURRENCY, ExchangeRate from SDINVOICE where DocState<>'F' and TotalAmountBase<" & SQLDouble(tInvAmountE + tInvAmountE * mBalanceAllowedError) & " and TotalAmountBase>" & SQLDouble(tInvAmountE - tInvAmountE * mBalanceAllowedError) & " and Sourcedocno='" & Replace(tInvNr, "'", "''") & "' and docdate=" & SQLDate(CDate(tDocDate), False, True)
                                        tSDOpenInvoices = mSAFConnect.Parent.InitObject(tQuery, "", "", "", SAFRecordSetType.saMaxCrit)
                                        If Not tSDOpenInvoices.EOF Then
                                            ' Only the first record of the window query is used;
                                            ' its base minus InvAmt_E is what the writing pass
                                            ' books as a rate difference.
                                            tBalanceDiff = CDbl(tSDOpenInvoices.Field("TotalAmountBase")) - tInvAmountE
                                        End If
                                    End If
                                    ' Unmatched forwarded line. It is tagged Error=Yes and its
                                    ' fields are collected into one semicolon-separated report
                                    ' line in a fixed column order. The less-payment column is
                                    ' always 0 for forwarded lines.
                                    If tSDOpenInvoices.EOF Then
                                        ' The Error tag is appended to the Fwd node in memory
                                        ' only; the file on disk is never changed.
                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "Error", "")
                                        tScheduleNode.InnerText = "Yes"
                                        xNode.AppendChild(tScheduleNode)
                                        ' Walks every child of the line so the report can show
                                        ' elements that matching itself does not need.
                                        tScheduleNode = xNode.FirstChild
                                        Do
                                            Select Case tScheduleNode.Name
                                                Case "InvBatchNo"
                                                    tFactorBatch = tScheduleNode.InnerText
                                                Case "InvCcy"
                                                    tInvCcy = tScheduleNode.InnerText
                                                Case "InvDateDue"
                                                    tInvDueDate = tScheduleNode.InnerText
                                                Case "InvCurrRate"
                                                    tInvCurrRate = tScheduleNode.InnerText
                                                Case "InvAmt_E"
                                                    tInvAmtEText = tScheduleNode.InnerText
                                                Case "InvFwdPaid"
                                                    tInvPaidAmt = tScheduleNode.InnerText
                                                Case "InvCreditNote"
                                                    tCreditNote = tScheduleNode.InnerText
                                                Case "InvComm"
                                                    ' Commission values are converted here, so an
                                                    ' unparsable commission ends the import through
                                                    ' err_.
                                                    tFactComm = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                                Case "InvCommVat"
                                                    tFactCommVAT = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                                Case Else
                                            End Select
                                            tScheduleNode = tScheduleNode.NextSibling
                                        Loop Until tScheduleNode Is Nothing
                                        ' The section header is added once, before the first
                                        ' unmatched forwarded line.
                                        If tFwdInvoicesNotFound = "" Then
                                            tFwdInvoicesNotFound = SStr(safStrings.str_FDontExist) & vbNewLine
                                        End If
                                        tFwdInvoicesNotFound = tFwdInvoicesNotFound & tPmtCcy & ";" & tPmtNr & ";" & tVouDate & ";" & tPmtAmount & ";" & tInvNr & ";" & tFactorBatch & ";" & tInvCcy & ";" & tBuyer & ";" & tDocDate & ";" & tInvDueDate & ";" & CStr(tInvAmount) & ";" & tInvCurrRate & ";" & tInvAmtEText & ";" & CStr(tLessPmt) & ";" & tCreditNote & ";" & CStr(tFactComm) & ";" & CStr(tFactCommVAT) & ";" & CStr(tFactPaidAmount) & vbNewLine
                                    Else
                                        ' Only the first invoice found is used. Its data is
                                        ' appended to the line so the writing pass can read it
                                        ' back without querying again. Partner IDs go into a
                                        ' HashSet so each partner gets one voucher; an ID that
                                        ' cannot be converted is skipped by Resume Next.
                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "Error", "")
                                        ' Error=No marks the line for the writing pass, which
                                        ' writes only lines tagged No.
                                        tScheduleNode.InnerText = "No"
                                        xNode.AppendChild(tScheduleNode)
                                        ' Rewinds to the first record so all copied fields come
                                        ' from the same invoice.
                                        tSDOpenInvoices.FirstRec()
                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "BalanceDifference", "")
                                        ' CStr writes the value in the current locale, which the
                                        ' writing pass reads back with the same separator
                                        ' conversion.
                                        tScheduleNode.InnerText = CStr(tBalanceDiff)
                                        xNode.AppendChild(tScheduleNode)
                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "IDInvoice", "")
                                        tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("ID"))
                                        xNode.AppendChild(tScheduleNode)
                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "IDPartner", "")
                                        tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("IDPartner"))
                                        xNode.AppendChild(tScheduleNode)
                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "PartnerName", "")
                                        tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("PartnerName"))
                                        xNode.AppendChild(tScheduleNode)
                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "PartnerAddr", "")
                                        tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("PartnerAddr"))
                                        xNode.AppendChild(tScheduleNode)
                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "TotalAmount", "")
                                        tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("TotalAmount"))
                                        xNode.AppendChild(tScheduleNode)
                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "TotalAmountBase", "")
                                        tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("TotalAmountBase"))
                                        xNode.AppendChild(tScheduleNode)
                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "ExchangeRate", "")
                                        tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("ExchangeRate"))
                                        xNode.AppendChild(tScheduleNode)

                                        ' The enclosing buyer's name is copied onto the line so
                                        ' the writing pass can build the Explanation from the line
                                        ' alone.
                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "InvBuyerName", "")
                                        tScheduleNode.InnerText = tBuyer
                                        xNode.AppendChild(tScheduleNode)

                                        tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "SourceDocCur", "")
                                        ' The invoice currency's code is stored, not its ID,
                                        ' because the writing pass compares it with the InvCcy and
                                        ' PmtCcy codes.
                                        tGRCurrency = mSAFConnect.Parent.InitObject("Select CODE from GRCurrency where ID=" & CStr(tSDOpenInvoices.Field("IDGRCURRENCY")), "", "", "", SAFRecordSetType.saRecordSet)
                                        tScheduleNode.InnerText = CStr(tGRCurrency.Field("CODE"))
                                        xNode.AppendChild(tScheduleNode)
                                        tGRCurrency = Nothing

                                        On Error Resume Next

                                        tInvoicePartners.Add(CInt(tSDOpenInvoices.Field("IDPartner")))

                                        On Error GoTo err_

                                        tSDOpenInvoices = Nothing
                                    End If
                                Else
                                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                    GoTo CloseFunctionOK
                                End If
                            Else
                                If Not xNode.Name = "CS_TOTFWDINVAMTE" And Not xNode.Name = "CS_TOTRESINVAMTE" And Not xNode.Name = "CF_FMTTOTRESINVAMTE" And Not xNode.Name = "CF_FMTTOTFWDINVAMTE" And Not xNode.Name = "CS_TOTEXCHRATEDIFF" And Not xNode.Name = "TotalExchRateDiff" And Not xNode.Name = "InvBuyerName" Then
                                End If
                            End If
                            ' Every child of a buyer counts here, whatever its name, matching how
                            ' tTotalRes was counted.
                            tProgress = tProgress + 1
                            If Not mCallback.Notify(1, enuSAFNotifies.saCurrentValue, SStr(safStrings.str_ImportStructure) & Vb6Format(tStep * (tProgress - 1), "###") & "%", tProgress) Then GoTo CloseFunctionOK

                            ' Per-line values are reset so a field missing from the next line does
                            ' not inherit this line's value in its report.
                            tResCalcAmount = 0
                            tFactorBatch = ""
                            tInvCcy = ""
                            tFactComm = 0
                            tFactCommVAT = 0
                            tInvAmount = 0
                            tFactPaidAmount = 0
                            tDocDate = ""
                            tInvNr = ""
                            tInvDueDate = ""
                            tCreditNote = ""
                            tInvAmtEText = ""
                            tInvPaidAmt = ""
                            tInvCurrRate = ""
                            tResInterest = 0
                            tResPaidDate = ""
                            tLessPmt = 0
                            tResInfo = ""
                            tBalanceDiff = 0
                            tInvAmountE = 0
                        Next
                    End If

                    ' The buyer name is cleared so a following buyer starts without it.
                    xNodeList = xNodeList.NextSibling
                    tBuyer = ""
                Loop Until xNodeList Is Nothing
            End If
        Else
            ' Counts children of every residual buyer; nodes of other names count too.
            For Each xNode In xNodeList.ChildNodes
                tTotalRes = tTotalRes + xNode.ChildNodes.Count
            Next
            xNodeList = tRoot.SelectSingleNode("List_Off")
            ' A missing List_Off leaves the set-off count at 0.
            If xNodeList Is Nothing Then
            Else
                tPmtOffNumber = xNodeList.ChildNodes.Count
            End If
            ' Reselected because the set-off count reused the variable.
            xNodeList = tRoot.SelectSingleNode("LIST_RES_BUYER")

            If tTotalRes + tPmtOffNumber <> 0 Then
                ' The range is 2 units per residual child plus 2 per set-off. Example: 8 residual
                ' children and 2 set-offs give 20 units at 5% each. If both are 0, the import
                ' stops with the no-rows message.
                tStep = CDbl(100) / (tTotalRes * 2 + tPmtOffNumber * 2)
                tProgress = 2
            Else
                mCallback.MsgBox(0, SStr(safStrings.str_ErrNoCorrectRows), MsgBoxStyle.Exclamation, "", "", 0)
                GoTo CloseFunctionOK
            End If

            ' Same error mode and cancel rule as in the forwarded branch.
            On Error GoTo err_

            If Not mCallback.Notify(1, enuSAFNotifies.saTotalValue, "", tTotalRes * 2 + tPmtOffNumber * 2) Then GoTo CloseFunctionOK
            If Not mCallback.Notify(1, enuSAFNotifies.saCurrentValue, "", 1) Then GoTo CloseFunctionOK

            ' Children are walked with FirstChild and NextSibling, and the loop ends when
            ' NextSibling returns Nothing after the last one.
            xNodeList = xNodeList.FirstChild
            Do
                ' Siblings other than Res_Buyer are skipped without touching tBuyer.
                If xNodeList.Name = "Res_Buyer" Then
                    tScheduleNode = xNodeList.SelectSingleNode("InvBuyerName")
                    If tScheduleNode Is Nothing Then
                        mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                        GoTo CloseFunctionOK
                    Else
                        tBuyer = tScheduleNode.InnerText
                        tScheduleNode = Nothing
                    End If

                    For Each xNode In xNodeList.ChildNodes
                        ' Only Res children are matched; other children still count one progress
                        ' unit.
                        If xNode.Name = "Res" Then
                            tScheduleNode = xNode.SelectSingleNode("InvNo")
                            If tScheduleNode Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                GoTo CloseFunctionOK
                            Else
                                tInvNr = tScheduleNode.InnerText
                                tScheduleNode = Nothing
                            End If

                            tScheduleNode = xNode.SelectSingleNode("InvCcy")
                            tScheduleNode = xNode.SelectSingleNode("InvDate")
                            If tScheduleNode Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                GoTo CloseFunctionOK
                            Else
                                ' Kept as text and parsed with CDate only inside the match query,
                                ' so a bad date ends the import through err_.
                                tDocDate = tScheduleNode.InnerText
                                tScheduleNode = Nothing
                            End If

                            If tScheduleNode Is Nothing Then
                                If IsDate(tDocDate) Then
                                    tCurrency = BaseCurrencyCode(mSAFConnect, CDate(tDocDate))
                                Else
                                    tCurrency = BaseCurrencyCode(mSAFConnect, Today)
                                End If
                            Else
                                tCurrency = tScheduleNode.InnerText
                                tScheduleNode = Nothing
                            End If
                            tScheduleNode = xNode.SelectSingleNode("InvAmt")
                            If tScheduleNode Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                GoTo CloseFunctionOK
                            Else
                                tInvAmount = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                tScheduleNode = Nothing
                            End If

                            tScheduleNode = xNode.SelectSingleNode("InvAmt_E")
                            If tScheduleNode Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                GoTo CloseFunctionOK
                            Else
                                tInvAmountE = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                tScheduleNode = Nothing
                            End If
                            ' InvInterest is required, but it is used only for reconciliation and
                            ' the report; the writing pass recomputes the difference itself.
                            tScheduleNode = xNode.SelectSingleNode("InvInterest")
                            If tScheduleNode Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                GoTo CloseFunctionOK
                            Else
                                tResInterest = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                tScheduleNode = Nothing
                            End If

                            tScheduleNode = xNode.SelectSingleNode("InvResPaid")
                            If tScheduleNode Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                GoTo CloseFunctionOK
                            Else
                                ' InvResPaid is the amount received for the invoice and the basis
                                ' of the row's Amount.
                                tResPaidAmount = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                tScheduleNode = Nothing
                            End If

                            tScheduleNode = xNode.SelectSingleNode("InvResCalc")
                            If tScheduleNode Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                GoTo CloseFunctionOK
                            Else
                                ' InvResCalc is the starting amount of the reconciliation; all
                                ' other amounts are subtracted from it.
                                tResCalcAmount = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                tScheduleNode = Nothing
                            End If

                            ' ResInvInfo is preferred and InvInfo is the fallback; one of them is
                            ' required. The trimmed text decides whether InvLessPmt takes part in
                            ' reconciliation.
                            tScheduleNode = xNode.SelectSingleNode("ResInvInfo")
                            If tScheduleNode Is Nothing Then
                                tScheduleNode = xNode.SelectSingleNode("InvInfo")
                                If tScheduleNode Is Nothing Then
                                    mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                    GoTo CloseFunctionOK
                                Else
                                    tResInfo = Trim(tScheduleNode.InnerText)
                                    tScheduleNode = Nothing
                                End If
                            Else
                                tResInfo = Trim(tScheduleNode.InnerText)
                                tScheduleNode = Nothing
                            End If

                            ' Required even when the info text leaves it out of reconciliation.
                            tScheduleNode = xNode.SelectSingleNode("InvLessPmt")
                            If tScheduleNode Is Nothing Then
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                GoTo CloseFunctionOK
                            Else
                                tLessPmt = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                tScheduleNode = Nothing
                            End If

                            ' The four FX fee elements are optional; a missing one stays 0 from
                            ' the per-line reset.
                            tScheduleNode = xNode.SelectSingleNode("InvResFXFee")
                            If tScheduleNode Is Nothing Then
                            Else
                                ' Each present fee is converted and kept; it is subtracted in
                                ' reconciliation and, in the writing pass, may add a fee row.
                                tResFXFee = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                            End If

                            tScheduleNode = xNode.SelectSingleNode("InvResFXFeeVAT")
                            If tScheduleNode Is Nothing Then
                            Else
                                tResFXFeeVAT = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                            End If

                            tScheduleNode = xNode.SelectSingleNode("InvResIncFXFee")
                            If tScheduleNode Is Nothing Then
                            Else
                                tResIncFXFee = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                            End If

                            tScheduleNode = xNode.SelectSingleNode("InvResIncFXFeeVAT")
                            If tScheduleNode Is Nothing Then
                            Else
                                tResIncFXFeeVAT = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                            End If

                            If Not tDocDate = "" And Not tInvNr = "" Then
                                ' Same two-step match as for forwarded lines: exact TotalAmount
                                ' first, then TotalAmountBase inside the relative
                                ' mBalanceAllowedError window with BalanceDifference recorded.
                                tQuery = "Select ID,IDPartner,PartnerName, PartnerAddr, IDGRCURRENCY, TotalAmount, TotalAmountBase, ExchangeRate from SDINVOICE where DocState<>'F' and TotalAmount=" & SQLDouble(tInvAmount) & " and Sourcedocno='" & Replace(tInvNr, "'", "''") & "' and docdate=" & SQLDate(CDate(tDocDate), False, True)
                                tSDOpenInvoices = mSAFConnect.Parent.InitObject(tQuery, "", "", "", SAFRecordSetType.saMaxCrit)

                                tBalanceDiff = 0

                                ' The window uses InvAmt_E rather than InvAmt, so it compares
                                ' base-currency amounts.
                                If tSDOpenInvoices.EOF Then
                                    tQuery = "Select ID,IDPartner,PartnerName,PartnerAddr,TotalAmount, TotalAmountBase, IDGRCURRENCY, ExchangeRate from SDINVOICE where DocState<>'F' and TotalAmountBase<" & SQLDouble(tInvAmountE + tInvAmountE * mBalanceAllowedError) & " and TotalAmountBase>" & SQLDouble(tInvAmountE - tInvAmountE * mBalanceAllowedError) & " and Sourcedocno='" & Replace(tInvNr, "'", "''") & "' and docdate=" & SQLDate(CDate(tDocDate), False, True)
                                    tSDOpenInvoices = mSAFConnect.Parent.InitObject(tQuery, "", "", "", SAFRecordSetType.saMaxCrit)
                                    If Not tSDOpenInvoices.EOF Then
                                        tBalanceDiff = CDbl(tSDOpenInvoices.Field("TotalAmountBase")) - tInvAmountE
                                    End If
                                End If

                                ' A residual line must also reconcile within AllowedError.
                                ' InvResCalc − InvResPaid − InvInterest − the four FX fee amounts
                                ' must be under 0.02 in absolute value, and InvLessPmt is
                                ' subtracted too unless the info is empty or starts with "CN:".
                                ' Option Compare Text makes that prefix test case-insensitive.
                                ' Example: calc 1000, paid 900, interest 40, less payment 50, fees
                                ' 10 give 0, so the line passes. A remainder of 0.02 fails and the
                                ' line is reported as unmatched.
                                If Not Len(tResInfo) = 0 And Not Left(tResInfo, 3) = "CN:" Then
                                    ' Strict less-than: a remainder of exactly 0.02 fails.
                                    If Math.Abs(tResCalcAmount - tResPaidAmount - tResInterest - tLessPmt - tResFXFee - tResFXFeeVAT - tResIncFXFee - tResIncFXFeeVAT) < AllowedError Then
                                        tReconciled = True
                                    Else
                                        tReconciled = False
                                    End If
                                Else
                                    If Math.Abs(tResCalcAmount - tResPaidAmount - tResInterest - tResFXFee - tResFXFeeVAT - tResIncFXFee - tResIncFXFeeVAT) < AllowedError Then
                                        tReconciled = True
                                    Else
                                        tReconciled = False
                                    End If
                                End If

                                ' Unmatched or non-reconciling residual line. It is tagged
                                ' Error=Yes and its report line is built. Forwarded and residual
                                ' lists use different element names for due date and paid amount.
                                If tSDOpenInvoices.EOF Or Not tReconciled Then
                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "Error", "")
                                    tScheduleNode.InnerText = "Yes"
                                    xNode.AppendChild(tScheduleNode)
                                    ' Residual lines read InvDueDate, InvLastPaidDate and
                                    ' InvAmtPaid, where forwarded lines read InvDateDue and
                                    ' InvFwdPaid.
                                    tScheduleNode = xNode.FirstChild
                                    Do
                                        Select Case tScheduleNode.Name
                                            Case "InvBatchNo"
                                                tFactorBatch = tScheduleNode.InnerText
                                            Case "InvCcy"
                                                tInvCcy = tScheduleNode.InnerText
                                            Case "InvDueDate"
                                                tInvDueDate = tScheduleNode.InnerText
                                            Case "InvCurrRate"
                                                tInvCurrRate = tScheduleNode.InnerText
                                            Case "InvAmt_E"
                                                tInvAmtEText = tScheduleNode.InnerText
                                            Case "InvLastPaidDate"
                                                tResPaidDate = tScheduleNode.InnerText
                                            Case "InvAmtPaid"
                                                tInvPaidAmt = tScheduleNode.InnerText
                                            Case "InvCreditNote"
                                                tCreditNote = tScheduleNode.InnerText
                                            Case "InvComm"
                                                tFactComm = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            Case "InvCommVat"
                                                tFactCommVAT = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            Case Else
                                        End Select
                                        tScheduleNode = tScheduleNode.NextSibling
                                    Loop Until tScheduleNode Is Nothing
                                    If tResInvoicesNotFound = "" Then
                                        tResInvoicesNotFound = SStr(safStrings.str_RDontExist) & vbNewLine
                                    End If
                                    ' Semicolons are stripped from the info text so the report
                                    ' columns stay aligned.
                                    tResInvoicesNotFound = tResInvoicesNotFound & tPmtCcy & ";" & tPmtNr & ";" & tVouDate & ";" & tPmtAmount & ";" & tInvNr & ";" & tFactorBatch & ";" & Replace(tResInfo, ";", "") & ";" & tInvCcy & ";" & tBuyer & ";" & tDocDate & ";" & tInvDueDate & ";" & CStr(tInvAmount) & ";" & tInvCurrRate & ";" & tInvAmtEText & ";" & tResPaidDate & ";" & tInvPaidAmt & ";" & CStr(tResCalcAmount) & ";" & CStr(tLessPmt) & ";" & tCreditNote & ";" & CStr(tFactComm) & ";" & CStr(tFactCommVAT) & ";" & CStr(tResInterest) & ";" & CStr(tResPaidAmount) & vbNewLine
                                Else
                                    ' Same annotation as for forwarded lines. Appended elements
                                    ' come after any the file already has, which is why the
                                    ' writing pass reads IDInvoice[last()].
                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "Error", "")
                                    tScheduleNode.InnerText = "No"
                                    xNode.AppendChild(tScheduleNode)
                                    tSDOpenInvoices.FirstRec()
                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "BalanceDifference", "")
                                    tScheduleNode.InnerText = CStr(tBalanceDiff)
                                    xNode.AppendChild(tScheduleNode)
                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "IDInvoice", "")
                                    tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("ID"))
                                    xNode.AppendChild(tScheduleNode)
                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "IDPartner", "")
                                    tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("IDPartner"))
                                    xNode.AppendChild(tScheduleNode)
                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "PartnerName", "")
                                    tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("PartnerName"))
                                    xNode.AppendChild(tScheduleNode)
                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "PartnerAddr", "")
                                    tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("PartnerAddr"))
                                    xNode.AppendChild(tScheduleNode)
                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "TotalAmount", "")
                                    tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("TotalAmount"))
                                    xNode.AppendChild(tScheduleNode)
                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "TotalAmountBase", "")
                                    tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("TotalAmountBase"))
                                    xNode.AppendChild(tScheduleNode)
                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "ExchangeRate", "")
                                    tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("ExchangeRate"))
                                    xNode.AppendChild(tScheduleNode)

                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "InvBuyerName", "")
                                    tScheduleNode.InnerText = tBuyer
                                    xNode.AppendChild(tScheduleNode)

                                    tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "SourceDocCur", "")
                                    tGRCurrency = mSAFConnect.Parent.InitObject("Select CODE from GRCurrency where ID=" & CStr(tSDOpenInvoices.Field("IDGRCURRENCY")), "", "", "", SAFRecordSetType.saRecordSet)
                                    tScheduleNode.InnerText = CStr(tGRCurrency.Field("CODE"))
                                    xNode.AppendChild(tScheduleNode)
                                    tGRCurrency = Nothing

                                    On Error Resume Next

                                    ' Adding an ID already present leaves the set unchanged, so a
                                    ' partner with several lines still gets one pass.
                                    tInvoicePartners.Add(CInt(tSDOpenInvoices.Field("IDPartner")))

                                    On Error GoTo err_

                                    tSDOpenInvoices = Nothing
                                End If
                            Else
                                mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                                GoTo CloseFunctionOK
                            End If
                        Else
                            If Not xNode.Name = "CS_TOTRESINVAMTE" And Not xNode.Name = "CF_FMTTOTRESINVAMTE" And Not xNode.Name = "CS_TOTEXCHRATEDIFF" And Not xNode.Name = "TotalExchRateDiff" And Not xNode.Name = "InvBuyerName" Then
                            End If
                        End If
                        ' One progress unit per child, as in the forwarded branch.
                        tProgress = tProgress + 1
                        If Not mCallback.Notify(1, enuSAFNotifies.saCurrentValue, SStr(safStrings.str_ImportStructure) & Vb6Format(tStep * (tProgress - 1), "###") & "%", tProgress) Then GoTo CloseFunctionOK

                        ' Per-line values, including the optional FX fees, are reset so a later
                        ' line without those elements reads 0.
                        tResCalcAmount = 0
                        tFactorBatch = ""
                        tInvCcy = ""
                        tFactComm = 0
                        tFactCommVAT = 0
                        tInvAmount = 0
                        tResPaidAmount = 0
                        tDocDate = ""
                        tInvNr = ""
                        tInvDueDate = ""
                        tCreditNote = ""
                        tInvAmtEText = ""
                        tInvPaidAmt = ""
                        tInvCurrRate = ""
                        tResInterest = 0
                        tResPaidDate = ""
                        tLessPmt = 0
                        tResInfo = ""
                        tBalanceDiff = 0
                        tResFXFee = 0
                        tResFXFeeVAT = 0
                        tResIncFXFee = 0
                        tResIncFXFeeVAT = 0
                        tInvAmountE = 0
                    Next
                End If
                ' Moves to the next buyer; the loop ends after the last child of LIST_RES_BUYER.
                xNodeList = xNodeList.NextSibling
                tBuyer = ""
            Loop Until xNodeList Is Nothing
        End If

        ' Lists the owner company's bank accounts by name. The configured FactAccount becomes the
        ' default, and the chosen name is later looked up with saFindFirst, so duplicate names
        ' resolve to the first record found.
        tBankOwnerID = CStr(mSAFConnect.GetOption(mSAFConnect.UserID, "Owner", "GRCompany", "", False))
        tGRBankAccount = mSAFConnect.Parent.InitObject("SELECT ID, BANKACCNO,NAME from GRBankAccount WHERE IDGRCOMPANY=" & tBankOwnerID, "", "", "", SAFRecordSetType.saRecordSet)
        If Not tGRBankAccount Is Nothing Then
            If Not tGRBankAccount.EOF Then
                tGRBankAccount.FirstRec()
                Do While Not tGRBankAccount.EOF
                    ' The configured account becomes the default only if it belongs to the owner
                    ' company.
                    If CInt(tGRBankAccount.Field("ID")) = mDocAccountID Then
                        tDefaultAccount = CStr(tGRBankAccount.Field("NAME"))
                    End If
                    ' The array grows by one per account, so its length equals the account count.
                    ReDim Preserve tBankAccounts(tBankAccCount)
                    tBankAccounts(tBankAccCount) = CStr(tGRBankAccount.Field("NAME"))
                    tBankAccCount += 1
                    tGRBankAccount.NextRec()
                Loop
            End If
        End If

        If tNetFormat Then
            ' All companies are offered, not only factoring companies.
            tFactPartnerNet = mSAFConnect.Parent.InitObject("Select Code,Name,ID From GRCOMPANY", "", "", "", SAFRecordSetType.saTable)
            If Not tFactPartnerNet Is Nothing Then
                If Not tFactPartnerNet.EOF Then
                    tFactPartnerNet.FirstRec()
                    Do While Not tFactPartnerNet.EOF
                        ' If no company has the configured ID, the dialog shows no default
                        ' partner.
                        If CInt(tFactPartnerNet.Field("ID")) = mFactPartnerID Then
                            tDefaultFactPartner = CStr(tFactPartnerNet.Field("Code"))
                        End If
                        ReDim Preserve tFactPartners(tFactPartnerCount)
                        tFactPartners(tFactPartnerCount) = CStr(tFactPartnerNet.Field("Code"))
                        tFactPartnerCount += 1
                        tFactPartnerNet.NextRec()
                    Loop
                End If
            End If
        End If

        ' Cancel ends the import before anything is written; OK always ends the loop.
        tListParams = mSAFConnect.Parent.newISAFParams()
        Do
            ' The values are set on each pass, though OK sets tConfirmed and Cancel leaves, so the
            ' body runs once.
            ParamsValue(tListParams, "grbankaccount") = tBankAccounts
            If tDefaultAccount <> "" Then
                ParamsValue(tListParams, "grbankaccount", "DefaultValue") = tDefaultAccount
            End If
            ' mustexist and selectonly keep the choice to names from the list.
            ParamsValue(tListParams, "grbankaccount", "mustexist") = True
            ParamsValue(tListParams, "grbankaccount", "selectonly") = True
            If tNetFormat Then
                ParamsValue(tListParams, "factpartner") = tFactPartners
                If tDefaultFactPartner <> "" Then
                    ParamsValue(tListParams, "factpartner", "DefaultValue") = tDefaultFactPartner
                End If
                ParamsValue(tListParams, "factpartner", "mustexist") = True
                ParamsValue(tListParams, "factpartner", "selectonly") = True
                ParamsValue(tListParams, "NoIco") = True
            End If

            ' True means OK; False means Cancel and ends the import before any voucher is written.
            If mCallback.InputBox(123, tListParams, MsgBoxStyle.OkCancel, "") Then
                ' Resume Next stays in force through both voucher-writing passes until set-off
                ' matching switches back to err_. An error there skips only the failing statement,
                ' which is why invoice IDs are cleared before conversion and invalid vouchers jump
                ' to err_ explicitly.
                On Error Resume Next
                ' Host-supplied FactAccount and FactPartner take precedence over the user's choice
                ' and are matched by bank account NAME and company CODE.
                If tFactAccountName <> "" Then
                    ' Find with saFindFirst moves the record set to the first account whose NAME
                    ' matches.
                    tGRBankAccount.Find("NAME='" & Replace(tFactAccountName, "'", "''") & "'", SAFFindDirectionEnum.saFindFirst)
                Else
                    tGRBankAccount.Find("NAME='" & Replace(CStr(ParamsValue(tListParams, "grbankaccount")), "'", "''") & "'", SAFFindDirectionEnum.saFindFirst)
                End If
                ' Read from the record Find positioned on; it becomes IDOwnerBAcc of every voucher
                ' in this import.
                tOwnerBankAcc = CStr(tGRBankAccount.Field("ID"))
                ' Released once the ID is taken; the account record set is not used again.
                tGRBankAccount = Nothing
                If tNetFormat Then
                    If tFactPartnerCode <> "" Then
                        tFactPartnerNet.Find("CODE='" & Replace(tFactPartnerCode, "'", "''") & "'", SAFFindDirectionEnum.saFindFirst)
                    Else
                        tFactPartnerNet.Find("CODE='" & Replace(CStr(ParamsValue(tListParams, "factpartner")), "'", "''") & "'", SAFFindDirectionEnum.saFindFirst)
                    End If
                    ' The chosen company's ID and name replace those read from the FactPartner
                    ' option.
                    tNetPartnerID = CStr(tFactPartnerNet.Field("ID"))
                    tVDBankPartnerName = CStr(tFactPartnerNet.Field("Name"))
                    tFactPartnerNet = Nothing
                End If
                tConfirmed = True
            Else
                GoTo CloseFunctionOK
            End If
        Loop Until tConfirmed

        ' One pass over the whole list per partner; only that partner's Error=No lines are written
        ' in the pass.
        For Each tPartnerID In tInvoicePartners
            If tForwardedFile Then
                ' Each partner restarts from the first buyer, since the previous pass ended past
                ' the last one.
                xNodeList = tRoot.SelectSingleNode("LIST_FWD_BUYER")
                xNodeList = xNodeList.FirstChild
                Do
                    If xNodeList.Name = "Fwd_Buyer" Then
                        For Each xNode In xNodeList.ChildNodes
                            If xNode.Name = "Fwd" Then
                                tScheduleNode = xNode.SelectSingleNode("Error")
                                If tScheduleNode Is Nothing Then
                                    ' A Fwd line without an Error tag skips the rest of this
                                    ' buyer's lines.
                                    GoTo NextFwdBuyer
                                End If
                                ' Only Error=No lines are written; Yes lines are already in the
                                ' report.
                                If tScheduleNode.InnerText = "No" Then
                                    tScheduleNode = xNode.SelectSingleNode("IDPartner")
                                    ' Compared as text because IDPartner was stored in the XML
                                    ' with CStr.
                                    If tScheduleNode.InnerText = CStr(tPartnerID) Then
                                        If Not tVDBankCreated Then
                                            ' Created on the partner's first matching line;
                                            ' tVDBankCreated keeps the partner's remaining lines
                                            ' on it. Forwarded vouchers use the
                                            ' GRDocType/GRDocSeries options, while residual
                                            ' vouchers use FactResDocType/FactResDocSeries.
                                            tVDBankIn = mSAFConnect.Parent.InitObject("VDBank", "", "", "", SAFRecordSetType.saRecordSet)
                                            tVDBankRes = tVDBankIn
                                            tVDBankRes.Execute("DisableLogging", Nothing, 0)
                                            tVDBankRes.AddNew()
                                            ' Forwarded vouchers always carry the invoice partner,
                                            ' even in net format.
                                            tVDBankRes.Field("IDPartner") = CStr(tPartnerID)
                                            tScheduleNode = xNode.SelectSingleNode("PartnerName")
                                            tVDBankRes.Field("PartnerName") = tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("PartnerAddr")
                                            tVDBankRes.Field("PartnerAddr") = tScheduleNode.InnerText
                                            tVDBankRes.Field("IDGRCurrency") = tPmtCurrencyID
                                            ' Both dates come from the payment header, so every
                                            ' voucher of the import shares them.
                                            tVDBankRes.Field("DocDate") = CDate(tVouDate)
                                            tVDBankRes.Field("DealDate") = CDate(tVouDate)
                                            tVDBankRes.Field("IsOutGo") = False
                                            ' PmtNr identifies the payment on forwarded vouchers
                                            ' whatever the format.
                                            tVDBankRes.Field("SourceDocNo") = tPmtNr
                                            ' The employee is the one GetEmployeeID gives for this
                                            ' connection.
                                            tVDBankRes.Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                                            tVDBankRes.Field("IDSAFUser") = mSAFConnect.UserID
                                            tVDBankRes.Field("IDGRDocType") = mVDocTypeID
                                            tVDBankRes.Field("IDGRDocSeries") = mVDocSeriesID
                                            tVDBankRes.Field("DocName") = "VDBank"
                                            ' The same owner account goes on every voucher of the
                                            ' import.
                                            tVDBankRes.Field("IDOwnerBAcc") = tOwnerBankAcc
                                            ' Update saves the header so it gets its ID; the rows
                                            ' inserted afterwards refer to it.
                                            tVDBankRes.Update()
                                            ' Read after Update because the rows' IDVDVoucher
                                            ' needs the saved ID.
                                            tVDBankID = CInt(tVDBankRes.Field("ID"))
                                            If tVDBankRes.IsValid Then
                                                If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                                                    mSAFConnect.WriteLog(LogActionEnum.laDocAdded, "VDBank", tVDBankID, "VDBank Added ID:" & CStr(tVDBankID) & vbNewLine & "From: Factoring", "", 0)
                                                End If
                                            Else
                                                ' An invalid voucher ends the import through err_
                                                ' with the object's own message; vouchers of earlier
                                                ' partners remain.
                                                tErrMsg = CStr(tVDBankRes.Attributes(ISAFObjectAttributeEnum.saInvMess + ISAFObjectAttributeEnum.saErrDateRow + ISAFObjectAttributeEnum.saErrMessRow))
                                                GoTo err_
                                            End If
                                            ' The object's logging is off while the header is
                                            ' inserted. The one laDocAdded entry above is written
                                            ' instead, and only when GetAudit returns 8.
                                            tVDBankRes.Execute("EnableLogging", Nothing, 0)
                                            ' Only tested for Nothing afterwards, as a gate; the
                                            ' rows themselves go in through SQL, not through this
                                            ' object.
                                            tVoucherRows = CType(tVDBankIn.Field("VDVoucherRow"), ISAFObject)
                                            tVDBankCreated = True
                                            tVDBankRes = Nothing
                                        End If

                                        ' Rows are written only when the voucher object exposed
                                        ' its VDVoucherRow collection.
                                        If Not tVoucherRows Is Nothing Then
                                            ' The [last()] picks the IDInvoice appended during
                                            ' matching, even if the file line carries an element
                                            ' of the same name.
                                            tScheduleNode = xNode.SelectSingleNode("IDInvoice[last()]")
                                            ' Cleared first so a failed conversion leaves the ID
                                            ' empty instead of carrying the previous invoice's ID
                                            ' into the insert.
                                            tInvNr = ""
                                            ' CLng turns the stored text into a whole number
                                            ' before it goes unquoted into the SQL.
                                            tInvNr = CStr(CLng(tScheduleNode.InnerText))

                                            tScheduleNode = xNode.SelectSingleNode("InvDate")
                                            tDocDate = tScheduleNode.InnerText

                                            ' Read again from the line, because the matching-time
                                            ' values were reset after each line.
                                            tScheduleNode = xNode.SelectSingleNode("InvFwdPaid")
                                            tFactPaidAmount = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))

                                            tScheduleNode = xNode.SelectSingleNode("TotalAmount")
                                            tInvTotalAmount = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            tScheduleNode = xNode.SelectSingleNode("TotalAmountBase")
                                            tInvTotalAmountBase = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            ' Starts as the paid amount; conversion may change it
                                            ' before it becomes DocAmount.
                                            tExchPaidAmount = tFactPaidAmount
                                            tScheduleNode = xNode.SelectSingleNode("ExchangeRate")
                                            ' The invoice's ExchangeRate copied during matching;
                                            ' it is the divisor in conversion.
                                            tExchRate = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            tScheduleNode = xNode.SelectSingleNode("InvCurrRate")
                                            ' The file's own rate for the line; it is the
                                            ' multiplier in conversion.
                                            tInvExchRate = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            tScheduleNode = xNode.SelectSingleNode("SourceDocCur")
                                            tSourceCurrency = tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("InvCcy")
                                            ' The file's InvCcy is compared with the invoice
                                            ' currency code to decide whether to convert.
                                            tCurrency = tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("InvNo")
                                            tSourceDocInfo = tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("InvDate")
                                            tSourceDocInfo = tSourceDocInfo & ", " & tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("InvAmt")
                                            tSourceDocInfo = tSourceDocInfo & ", " & tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("InvBuyerName")
                                            tSourceDocInfo = tSourceDocInfo & ", " & tScheduleNode.InnerText
                                            ' Apostrophes are doubled and the text wrapped in
                                            ' quotes, so it enters the INSERT as one SQL string
                                            ' literal.
                                            tSourceDocInfo = "'" & Replace(tSourceDocInfo, "'", "''") & "'"
                                            tScheduleNode = xNode.SelectSingleNode("BalanceDifference")
                                            ' The difference recorded at matching, read back with
                                            ' the same separator conversion it was written for.
                                            tBalanceDiff = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            ' A positive difference means the invoice's base
                                            ' amount exceeds the file's, which is booked as a
                                            ' loss; a negative one is booked as a profit. Example:
                                            ' base 1003.50 against InvAmt_E 1000 gives
                                            ' RateDiffLoss 3.50.
                                            If tBalanceDiff > 0 Then
                                                tRateDiffLoss = tBalanceDiff
                                                tRateDiffProfit = 0
                                            ElseIf tBalanceDiff < 0 Then
                                                tRateDiffLoss = 0
                                                tRateDiffProfit = Math.Abs(tBalanceDiff)
                                            Else
                                                tRateDiffLoss = 0
                                                tRateDiffProfit = 0
                                            End If
                                            ' When the file currency differs from the invoice
                                            ' currency, DocAmount becomes round(InvCurrRate × paid
                                            ' ÷ invoice ExchangeRate, 2). Example: 11.20 × 100 ÷
                                            ' 10.00 = 112.00. Outside the base currency,
                                            ' BalanceDifference is folded into DocAmount and the
                                            ' rate-difference columns are zeroed.
                                            If tCurrency <> tSourceCurrency Then
                                                ' Rounded to two decimals before insertion.
                                                tExchPaidAmount = Math.Round(tInvExchRate * tExchPaidAmount / tExchRate, 2)
                                                If tCurrency <> BaseCurrencyCode(mSAFConnect, #12/30/1899#) Then
                                                    tExchPaidAmount += tBalanceDiff
                                                    tRateDiffLoss = 0
                                                    tRateDiffProfit = 0
                                                End If
                                            End If

                                            If tRowsFromSourceDoc Then
                                                GoTo CloseFunctionOK
                                            Else
                                                ' The INSERT selects from the invoice itself, so
                                                ' partner and BR account come from SDInvoice, and
                                                ' IDFactInvoice and IDSourceDoc hold the same
                                                ' invoice ID.
                                                mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, IDSourceDoc, DocAmount, Amount, RateDiffLoss, RateDiffProfit , IDGRCurrency, IDGRCompany, IDBRAccount" & tINSERTRegisters & ") SELECT " & CStr(tVDBankID) & ", " & tInvNr & ", " & tSourceDocInfo & " , D.ID, " & SQLDouble(tExchPaidAmount) & "," & SQLDouble(tFactPaidAmount) & "," & SQLDouble(tRateDiffLoss) & "," & SQLDouble(tRateDiffProfit) & ", " & If(CDbl(tPmtCurrencyID) = 0, "NULL", tPmtCurrencyID) & ", D.IDPartner, D.IDBRAccount" & tSELECTRegistersD & " FROM SDInvoice D WHERE D.ID=" & tInvNr, SQLExecuteEnum.saRecordSet)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Each partner rescans every line and adds 1/(tTotalRes+1). There are
                            ' never more partners than lines, so this pass stays inside its
                            ' tTotalRes units. Example: 3 partners over 9 children add 27 × 0.1 =
                            ' 2.7.
                            tProgress = tProgress + 1 / (tTotalRes + 1)
                            If Not mCallback.Notify(1, enuSAFNotifies.saCurrentValue, SStr(safStrings.str_Import) & Vb6Format(tStep * (tProgress - 1), "###") & "%", tProgress) Then GoTo CloseFunctionOK
                        Next
                    End If
' Also the target when a line has no Error tag, which skips the rest of that buyer.
NextFwdBuyer:
                    xNodeList = xNodeList.NextSibling
                Loop Until xNodeList Is Nothing

                ' Rows were inserted with SQL behind the object, so AfterUpdate runs once for the
                ' voucher after all its rows exist.
                tListParams = mSAFConnect.Parent.newISAFParams()
                ' The voucher ID is passed as the first entry of ID.
                ParamsValue(tListParams, "ID", "1") = tVDBankIn.Field("ID")
                ' Called once per forwarded partner voucher, after its last row.
                tVDBankIn.Execute("AfterUpdate", tListParams, 0)

                ' Cleared between partners so nothing from the last line reaches the next
                ' partner's first row.
                tInvNr = ""
                tDocDate = ""
                tFactPaidAmount = 0
                tResInterest = 0
                tResCalcAmount = 0
                tLessPmt = 0
                tResInfo = ""
                tBalanceDiff = 0
                ' The next partner creates its own voucher; forwarded files never share one.
                tVDBankCreated = False
            Else
                ' Same rescan per partner as in the forwarded pass.
                xNodeList = tRoot.SelectSingleNode("LIST_RES_BUYER")
                xNodeList = xNodeList.FirstChild
                Do
                    If xNodeList.Name = "Res_Buyer" Then
                        For Each xNode In xNodeList.ChildNodes
                            If xNode.Name = "Res" Then
                                tScheduleNode = xNode.SelectSingleNode("Error")
                                If tScheduleNode Is Nothing Then
                                    GoTo NextBuyer
                                End If
                                If tScheduleNode.InnerText = "No" Then
                                    tScheduleNode = xNode.SelectSingleNode("IDPartner")
                                    If tScheduleNode.InnerText = CStr(tPartnerID) Then
                                        If Not tVDBankCreated Then
                                            ' In net format only the first partner creates a
                                            ' voucher. Later partners keep tVDBankID and
                                            ' tVoucherRows, so their rows land on that same
                                            ' voucher.
                                            If Not tNetVoucherCreated Then
                                                ' Reached for every partner outside net format and
                                                ' only for the first partner in net format.
                                                tVDBankIn = mSAFConnect.Parent.InitObject("VDBank", "", "", "", SAFRecordSetType.saRecordSet)
                                                tVDBankRes = tVDBankIn
                                                tVDBankRes.Execute("DisableLogging", Nothing, 0)
                                                tVDBankRes.AddNew()
                                                If tNetFormat Then
                                                    ' Net vouchers carry the company chosen in the
                                                    ' dialog and no address.
                                                    tVDBankRes.Field("IDPartner") = tNetPartnerID
                                                    tVDBankRes.Field("PartnerName") = tVDBankPartnerName
                                                Else
                                                    tVDBankRes.Field("IDPartner") = CStr(tPartnerID)
                                                    tScheduleNode = xNode.SelectSingleNode("PartnerName")
                                                    tVDBankRes.Field("PartnerName") = tScheduleNode.InnerText
                                                    tScheduleNode = xNode.SelectSingleNode("PartnerAddr")
                                                    tVDBankRes.Field("PartnerAddr") = tScheduleNode.InnerText
                                                End If
                                                ' The payment currency from PmtCcy; rows get the
                                                ' same ID, or NULL when it is 0.
                                                tVDBankRes.Field("IDGRCurrency") = tPmtCurrencyID
                                                tVDBankRes.Field("DocDate") = CDate(tVouDate)
                                                tVDBankRes.Field("DealDate") = CDate(tVouDate)
                                                tVDBankRes.Field("IsOutGo") = False
                                                If Not tNetFormat Then
                                                    tVDBankRes.Field("SourceDocNo") = tPmtNr
                                                End If
                                                tVDBankRes.Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                                                tVDBankRes.Field("IDSAFUser") = mSAFConnect.UserID
                                                ' Residual vouchers use the FactRes type and series
                                                ' that were checked at start.
                                                tVDBankRes.Field("IDGRDocType") = mDocTypeID
                                                tVDBankRes.Field("IDGRDocSeries") = mDocSeriesID
                                                tVDBankRes.Field("DocName") = "VDBank"
                                                tVDBankRes.Field("IDOwnerBAcc") = tOwnerBankAcc
                                                tVDBankRes.Update()
                                                tVDBankID = CInt(tVDBankRes.Field("ID"))
                                                ' Read back after Update. This rate converts amounts
                                                ' whenever the payment currency differs from the
                                                ' invoice currency.
                                                tVDBankRate = CDbl(tVDBankRes.Field("ExchangeRate"))
                                                If tVDBankRes.IsValid Then
                                                    If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                                                        mSAFConnect.WriteLog(LogActionEnum.laDocAdded, "VDBank", tVDBankID, "VDBank Added ID:" & CStr(tVDBankID) & vbNewLine & "From: Factoring", "", 0)
                                                    End If
                                                Else
                                                    tErrMsg = CStr(tVDBankRes.Attributes(ISAFObjectAttributeEnum.saInvMess + ISAFObjectAttributeEnum.saErrDateRow + ISAFObjectAttributeEnum.saErrMessRow))
                                                    GoTo err_
                                                End If
                                                tVDBankRes.Execute("EnableLogging", Nothing, 0)
                                                ' Same gate as in the forwarded pass.
                                                tVoucherRows = CType(tVDBankIn.Field("VDVoucherRow"), ISAFObject)

                                                If tNetFormat Then
                                                    ' In net format, later partners skip creation and
                                                    ' write to this voucher.
                                                    tNetVoucherCreated = True
                                                End If

                                                tVDBankCreated = True

                                                tVDBankRes = Nothing
                                            End If
                                        End If

                                        If Not tVoucherRows Is Nothing Then
                                            tScheduleNode = xNode.SelectSingleNode("IDInvoice[last()]")
                                            ' Cleared first so a failed conversion cannot reuse
                                            ' the previous invoice's ID.
                                            tInvNr = ""
                                            tInvNr = CStr(CLng(tScheduleNode.InnerText))

                                            tScheduleNode = xNode.SelectSingleNode("InvDate")
                                            tDocDate = tScheduleNode.InnerText

                                            ' Reread because the per-line values were reset after
                                            ' matching.
                                            tScheduleNode = xNode.SelectSingleNode("InvResPaid")
                                            tResPaidAmount = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))

                                            tScheduleNode = xNode.SelectSingleNode("InvResCalc")
                                            tResCalcAmount = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))

                                            ' Cleared per line so a fee from the previous line
                                            ' never produces a fee row for this one.
                                            tResFXFee = 0
                                            tResFXFeeVAT = 0
                                            tResIncFXFee = 0
                                            tResIncFXFeeVAT = 0

                                            ' Presence alone sets the flag, even with a value of
                                            ' 0.
                                            tScheduleNode = xNode.SelectSingleNode("InvResFXFee")
                                            If tScheduleNode Is Nothing Then
                                            Else
                                                tResFXFee = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                                tHasFXFee = True
                                            End If
                                            tScheduleNode = xNode.SelectSingleNode("InvResFXFeeVAT")
                                            If tScheduleNode Is Nothing Then
                                            Else
                                                tResFXFeeVAT = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                                tHasFXFee = True
                                            End If
                                            tScheduleNode = xNode.SelectSingleNode("InvResIncFXFee")
                                            If tScheduleNode Is Nothing Then
                                            Else
                                                tResIncFXFee = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                                tHasFXFee = True
                                            End If
                                            tScheduleNode = xNode.SelectSingleNode("InvResIncFXFeeVAT")
                                            If tScheduleNode Is Nothing Then
                                            Else
                                                tResIncFXFeeVAT = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                                tHasFXFee = True
                                            End If

                                            tScheduleNode = xNode.SelectSingleNode("ResInvInfo")
                                            If tScheduleNode Is Nothing Then
                                                tScheduleNode = xNode.SelectSingleNode("InvInfo")
                                            End If
                                            ' The same info text as in reconciliation decides how
                                            ' the less payment is booked.
                                            tResInfo = Trim(tScheduleNode.InnerText)
                                            ' InvInterest from the file is not used here; the
                                            ' approximate difference is recomputed as the
                                            ' remainder. Outside credit-note info, the less
                                            ' payment is also moved into the paid amount. Example:
                                            ' calc 1000, paid 900, less 50, fees 10 give
                                            ' ApproxDifference 40 and Amount 950. With "CN:" info
                                            ' the same numbers give 90 and 900. Either way the
                                            ' DocAmount before conversion is InvResCalc minus the
                                            ' four fees, 990 here.
                                            If Len(tResInfo) > 0 And Not Left(tResInfo, 3) = "CN:" Then
                                                tScheduleNode = xNode.SelectSingleNode("InvLessPmt")
                                                tLessPmt = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                                ' This remainder becomes ApproxDifference of the
                                                ' main row.
                                                tResInterest = tResCalcAmount - tResPaidAmount - tLessPmt - tResFXFee - tResFXFeeVAT - tResIncFXFee - tResIncFXFeeVAT
                                                ' The less payment is added to the paid amount, so
                                                ' Amount includes it.
                                                tResPaidAmount = tLessPmt + tResPaidAmount
                                            Else
                                                tResInterest = tResCalcAmount - tResPaidAmount - tResFXFee - tResFXFeeVAT - tResIncFXFee - tResIncFXFeeVAT
                                            End If

                                            tScheduleNode = xNode.SelectSingleNode("TotalAmount")
                                            tInvTotalAmount = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            tScheduleNode = xNode.SelectSingleNode("TotalAmountBase")
                                            tInvTotalAmountBase = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            ' Paid plus difference, which equals InvResCalc minus
                                            ' the four fees in both branches.
                                            tExchPaidAmount = tResPaidAmount + tResInterest
                                            tScheduleNode = xNode.SelectSingleNode("ExchangeRate")
                                            tExchRate = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            tScheduleNode = xNode.SelectSingleNode("InvCurrRate")
                                            tInvExchRate = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            tScheduleNode = xNode.SelectSingleNode("InvLastPaidDate")
                                            ' Used only by the last-paid-date UPDATE after the
                                            ' rows.
                                            tResPaidDate = tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("InvNo")
                                            tSourceDocInfo = tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("InvDate")
                                            tSourceDocInfo = tSourceDocInfo & ", " & tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("InvAmt")
                                            tSourceDocInfo = tSourceDocInfo & ", " & tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("InvBuyerName")
                                            tSourceDocInfo = tSourceDocInfo & ", " & tScheduleNode.InnerText
                                            tSourceDocInfo = "'" & Replace(tSourceDocInfo, "'", "''") & "'"
                                            tScheduleNode = xNode.SelectSingleNode("SourceDocCur")
                                            tSourceCurrency = tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("InvCcy")
                                            tCurrency = tScheduleNode.InnerText
                                            tScheduleNode = xNode.SelectSingleNode("BalanceDifference")
                                            ' The value stored at matching, reread with the same
                                            ' separator conversion.
                                            tBalanceDiff = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                                            ' Same sign rule as for forwarded lines: invoice base
                                            ' above the file amount is a loss, below it is a
                                            ' profit.
                                            If tBalanceDiff > 0 Then
                                                tRateDiffLoss = tBalanceDiff
                                                tRateDiffProfit = 0
                                            ElseIf tBalanceDiff < 0 Then
                                                tRateDiffLoss = 0
                                                tRateDiffProfit = Math.Abs(tBalanceDiff)
                                            Else
                                                tRateDiffLoss = 0
                                                tRateDiffProfit = 0
                                            End If
                                            ' Conversion depends on which currencies differ. When
                                            ' the file's InvCcy differs from the invoice currency,
                                            ' the amount becomes round(InvCurrRate × amount ÷
                                            ' invoice ExchangeRate, 2); for example 11.20 × 100 ÷
                                            ' 10.00 = 112.00. A base-currency line against a
                                            ' reference-currency invoice marks tRefCurrencyPayment
                                            ' and leaves rate differences for the UPDATE after the
                                            ' buyer loop. Any other InvCcy that is not the base
                                            ' currency folds BalanceDifference into DocAmount
                                            ' instead of the rate-difference columns. Currency
                                            ' comparisons are case-insensitive under Option
                                            ' Compare Text.
                                            If tCurrency <> tSourceCurrency Then
                                                tExchPaidAmount = Math.Round(tInvExchRate * tExchPaidAmount / tExchRate, 2)
                                                If tCurrency = mBaseCurrency And tSourceCurrency = mRefCurrency Then
                                                    tRefCurrencyPayment = True
                                                    tRateDiffLoss = 0
                                                    tRateDiffProfit = 0
                                                Else
                                                    If tCurrency <> BaseCurrencyCode(mSAFConnect, #12/30/1899#) Then
                                                        tExchPaidAmount += tBalanceDiff
                                                        tRateDiffLoss = 0
                                                        tRateDiffProfit = 0
                                                    End If
                                                End If
                                            ElseIf tPmtCcy <> tSourceCurrency Then
                                                ' Invoice and file currency agree but the payment
                                                ' currency differs, so the voucher's own rate is
                                                ' used. Example: 10.00 × 990 ÷ 11.00 = 900.00.
                                                tExchPaidAmount = Round(tVDBankRate * (tResPaidAmount + tResInterest) / tExchRate, 2)
                                            End If

                                            If tRowsFromSourceDoc Then
                                                GoTo CloseFunctionOK
                                            Else
                                                ' Main residual row: Amount is the paid amount
                                                ' including any less payment, ApproxDifference the
                                                ' recomputed remainder, and DocAmount the possibly
                                                ' converted total.
                                                mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, IDSourceDoc, DocAmount, Amount, ApproxDifference, RateDiffLoss, RateDiffProfit , IDGRCurrency, IDGRCompany, IDBRAccount" & tINSERTRegisters & ") SELECT " & CStr(tVDBankID) & ", " & tInvNr & ", " & tSourceDocInfo & ", D.ID, " & SQLDouble(tExchPaidAmount) & "," & SQLDouble(tResPaidAmount) & ", " & SQLDouble(tResInterest) & "," & SQLDouble(tRateDiffLoss) & "," & SQLDouble(tRateDiffProfit) & ", " & If(CDbl(tPmtCurrencyID) = 0, "NULL", tPmtCurrencyID) & ", D.IDPartner, D.IDBRAccount" & tSELECTRegistersD & " FROM SDInvoice D WHERE D.ID=" & tInvNr, SQLExecuteEnum.saRecordSet)
                                                ' Presence of any FX fee element adds a second row
                                                ' for the same invoice. That row has Amount 0, the
                                                ' fee total in ApproxDifference, and a DocAmount
                                                ' converted the same way as the main row. The row is
                                                ' skipped when the converted total rounds to 0. The
                                                ' flag is cleared for each invoice.
                                                If tHasFXFee Then
                                                    If tCurrency <> tSourceCurrency Then
                                                        tExchPaidAmount = Round(tInvExchRate * (tResFXFee + tResFXFeeVAT + tResIncFXFee + tResIncFXFeeVAT) / tExchRate, 2)
                                                    ElseIf tPmtCcy <> tSourceCurrency Then
                                                        tExchPaidAmount = Round(tVDBankRate * (tResFXFee + tResFXFeeVAT + tResIncFXFee + tResIncFXFeeVAT) / tExchRate, 2)
                                                    Else
                                                        ' Same currency everywhere, so the fee total is not
                                                        ' converted, like the main row.
                                                        tExchPaidAmount = Math.Round(tResFXFee + tResFXFeeVAT + tResIncFXFee + tResIncFXFeeVAT, 2)
                                                    End If
                                                    ' A fee total that rounds to 0 adds no fee row.
                                                    If tExchPaidAmount <> 0 Then
                                                        mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, IDSourceDoc, DocAmount, Amount, ApproxDifference , IDGRCurrency, IDGRCompany, IDGRArticle, IDBRAccount" & tINSERTRegisters & ") SELECT " & CStr(tVDBankID) & ", " & tInvNr & ", " & tSourceDocInfo & ", D.ID, " & SQLDouble(tExchPaidAmount) & "," & SQLDouble(0) & ", " & SQLDouble(tResFXFee + tResFXFeeVAT + tResIncFXFee + tResIncFXFeeVAT) & ", " & If(CDbl(tPmtCurrencyID) = 0, "NULL", tPmtCurrencyID) & ", D.IDPartner, " & If(tFXFeeArticleID = 0, "NULL", CStr(tFXFeeArticleID)) & ",  D.IDBRAccount " & tSELECTRegistersD & " FROM SDInvoice D WHERE D.ID=" & tInvNr, SQLExecuteEnum.saRecordSet)
                                                        ' Fees paid in a currency that is neither the file
                                                        ' currency nor the base currency trigger the
                                                        ' rate-difference UPDATE after all buyers are
                                                        ' written.
                                                        If Not tPmtCcy = tCurrency And Not tPmtCcy = BaseCurrencyCode(mSAFConnect, #12/30/1899#) Then
                                                            tUpdateRateDiff = True
                                                        End If
                                                    End If
                                                    ' Cleared so the next line adds a fee row only if it
                                                    ' has fee elements itself.
                                                    tHasFXFee = False
                                                End If
                                            End If

                                            ' Written per residual row with that row's
                                            ' InvLastPaidDate.
                                            If tLastPaidDateField <> "" Then
                                                ' tResPaidDate goes to SQLDate as read from the
                                                ' file.
                                                mSAFConnect.ExecuteSQL("update sdinvoice set " & tLastPaidDateField & "=" & SQLDate(tResPaidDate, False, True) & " where id=" & tInvNr, SQLExecuteEnum.saRecordSet)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Fractional step per child and partner, like the forwarded pass.
                            tProgress = tProgress + 1 / (tTotalRes + 1)
                            If Not mCallback.Notify(1, enuSAFNotifies.saCurrentValue, SStr(safStrings.str_Import) & Vb6Format(tStep * (tProgress - 1), "###") & "%", tProgress) Then GoTo CloseFunctionOK
                        Next
                    End If
NextBuyer:
                    xNodeList = xNodeList.NextSibling
                Loop Until xNodeList Is Nothing

                ' Runs once per partner voucher, after its rows exist, and touches only the first
                ' row per invoice (MIN(ID)). It targets invoices that Q_Payment shows as fully
                ' paid in document currency but not in base or reference amounts, and only rows
                ' without any rate difference yet. The shortfall becomes RateDiffLoss and the
                ' excess RateDiffProfit. Example: TotalAmountBase 1000 with Q_Payment AmountBase
                ' 995 gives RateDiffLoss 5.
                If tUpdateRateDiff Then
                    ' Rows are joined to SDInvoice and Q_Payment on IDSourceDoc, and only incoming
                    ' rows of this voucher change. DocAmount also absorbs the gap between
                    ' TotalAmount and the Q_Payment Amount, which the WHERE clause requires to be
                    ' 0.
                    mSAFConnect.ExecuteSQL("UPDATE R SET DocAmount=(R.DocAmount+D.TotalAmount-ISNULL(q.amount,0)), RateDiffProfit=case when D.TotalAmountBase-ISNULL(q.amountbase,0)<0 then ISNULL(q.amountbase,0)-D.TotalAmountBase else 0 end, RateDiffLoss=case when D.TotalAmountBase-ISNULL(q.amountbase,0)<0 then 0 else D.TotalAmountBase-ISNULL(q.amountbase,0) end, RateDiffProfitRef=case when D.TotalAmountRef-ISNULL(Q.AmountRef,0)<0 then ISNULL(Q.AmountRef,0)-D.TotalAmountRef else 0 end, RateDiffLossRef=case when D.TotalAmountRef-ISNULL(Q.AmountRef,0)<0 then 0 else D.TotalAmountRef-ISNULL(Q.AmountRef,0) end from VDVoucherRow R, SDInvoice D, Q_Payment Q WHERE D.ID=R.IDSourceDoc AND R.IDSourceDoc=Q.IDSourceDoc AND R.IDVDVoucher=" & CStr(tVDBankID) & " AND R.IsOutgo=0 AND D.TotalAmount=Q.Amount AND (D.TotalAmountBase<>Q.AmountBase OR D.TotalAmountRef<>Q.AmountRef) AND R.RateDiffProfit=0 AND R.RateDiffLoss=0 AND R.RateDiffProfitRef=0 AND R.RateDiffLossRef=0 AND R.ID IN(SELECT MIN(X.ID) FROM VDVoucherRow X WHERE R.IDVDVoucher=X.IDVDVoucher AND D.ID=X.IDSourceDoc)", SQLExecuteEnum.saRecordSet)
                    ' Both flags clear so the next partner starts without a pending UPDATE.
                    tUpdateRateDiff = False
                    tRefCurrencyPayment = False
                ElseIf tRefCurrencyPayment Then
                    ' Reference-currency variant. It accepts a document-amount gap under 0.15 and
                    ' only moves DocAmount by that gap. Example: TotalAmount 500.00 and Q_Payment
                    ' Amount 499.90 raise DocAmount by 0.10.
                    mSAFConnect.ExecuteSQL("UPDATE R  SET DocAmount=(R.DocAmount+D.TotalAmount-ISNULL(q.amount,0)) from VDVoucherRow R, SDInvoice D, Q_Payment Q WHERE D.ID=R.IDSourceDoc AND R.IDSourceDoc=Q.IDSourceDoc AND R.IDVDVoucher=" & CStr(tVDBankID) & " AND R.IsOutgo=0 AND abs(D.TotalAmount-Q.Amount)<0.15 AND (D.TotalAmountBase<>Q.AmountBase OR D.TotalAmountRef<>Q.AmountRef) AND R.ID IN(SELECT MIN(X.ID) FROM VDVoucherRow X WHERE R.IDVDVoucher=X.IDVDVoucher AND D.ID=X.IDSourceDoc)", SQLExecuteEnum.saRecordSet)
                    tRefCurrencyPayment = False
                    tUpdateRateDiff = False
                End If

                ' In net format this runs after every partner on the shared voucher, so
                ' AfterUpdate sees that voucher several times.
                tListParams = mSAFConnect.Parent.newISAFParams()
                ParamsValue(tListParams, "ID", "1") = tVDBankIn.Field("ID")
                ' Only residual vouchers pass NoCheckApproxDifference; forwarded and set-off
                ' vouchers run AfterUpdate without it.
                ParamsValue(tListParams, "NoCheckApproxDifference") = True
                ' Runs after the UPDATEs so AfterUpdate sees the final row amounts.
                tVDBankIn.Execute("AfterUpdate", tListParams, 0)

                tInvNr = ""
                tDocDate = ""
                tResPaidAmount = 0
                tResInterest = 0
                tResCalcAmount = 0
                tLessPmt = 0
                tResInfo = ""
                tBalanceDiff = 0
                tResFXFee = 0
                tResFXFeeVAT = 0
                tResIncFXFee = 0
                tResIncFXFeeVAT = 0
                ' Cleared after the partner, so no fee row carries across partners.
                tHasFXFee = False
                ' Outside net format the next partner creates a new voucher.
                tVDBankCreated = False
            End If
        Next

        ' Forwarded files have no set-off stage.
        If tForwardedFile Then
            GoTo CloseFunction
        End If

        ' Jumps progress to the end of the residual range before set-off matching starts.
        tProgress = tTotalRes * 2

        ' Reports the jumped percentage before set-off matching starts.
        If Not mCallback.Notify(1, enuSAFNotifies.saCurrentValue, SStr(safStrings.str_Import) & Vb6Format(tStep * (tProgress - 1), "###") & "%", tProgress) Then GoTo CloseFunctionOK

        ' Reset so that, in net format, set-offs get a voucher of their own rather than joining
        ' the residual one.
        tNetVoucherCreated = False

        xNodeList = Nothing
        ' A file without List_Off skips set-off matching, and tOffPartners stays empty.
        xNodeList = tRoot.SelectSingleNode("List_Off")
        If xNodeList Is Nothing Then
        Else
            xNodeList = xNodeList.FirstChild
            Do
                ' Children other than Off only advance the progress.
                If xNodeList.Name = "Off" Then
                    tScheduleNode = xNodeList.SelectSingleNode("SetOffInvNo")
                    If tScheduleNode Is Nothing Then
                        mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                        GoTo CloseFunctionOK
                    Else
                        ' SetOffInvNo is matched against SourceDocNo, like InvNo for residual
                        ' lines.
                        tDocNumber = tScheduleNode.InnerText
                        tScheduleNode = Nothing
                    End If
                    tScheduleNode = xNodeList.SelectSingleNode("SetOffInvDate")
                    If tScheduleNode Is Nothing Then
                        mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                        GoTo CloseFunctionOK
                    Else
                        tDocDate = tScheduleNode.InnerText
                        tScheduleNode = Nothing
                    End If

                    tScheduleNode = xNodeList.SelectSingleNode("SetOffInvAmt")
                    If tScheduleNode Is Nothing Then
                        mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                        GoTo CloseFunctionOK
                    Else
                        ' Negated because a set-off reduces the receipt; invoice bases are
                        ' compared against the negative value.
                        tInvAmount = -CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))
                        tScheduleNode = Nothing
                    End If

                    If Not tDocDate = "" And Not tDocNumber = "" Then
                        ' Set-offs use the fixed absolute tolerance BalanceAllowedError, not the
                        ' relative user option. Example: SetOffInvAmt 250.00 becomes −250, matches
                        ' a base strictly between −250.16 and −249.84, and a base of −250.10 gives
                        ' BalanceDifference −0.10.
                        tQuery = "Select ID,IDPartner,PartnerName,PartnerAddr,TotalAmountBase from SDINVOICE where DocState<>'F' and TotalAmountBase<" & SQLDouble(tInvAmount + BalanceAllowedError) & " and TotalAmountBase>" & SQLDouble(tInvAmount - BalanceAllowedError) & " and Sourcedocno='" & Replace(tDocNumber, "'", "''") & "' and docdate=" & SQLDate(CDate(tDocDate), False, True)
                        tSDOpenInvoices = mSAFConnect.Parent.InitObject(tQuery, "", "", "", SAFRecordSetType.saMaxCrit)
                        ' No invoice inside the window: the set-off is tagged Error=Yes and
                        ' reported.
                        If tSDOpenInvoices.EOF Then
                            tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "Error", "")
                            tScheduleNode.InnerText = "Yes"
                            xNodeList.AppendChild(tScheduleNode)
                            ' The walk collects InvNo, InvDate, InvAmt and the other report
                            ' elements, next to the set-off number and date read above.
                            tScheduleNode = xNodeList.FirstChild
                            Do
                                Select Case tScheduleNode.Name
                                    Case "InvBatchNo"
                                        tFactorBatch = tScheduleNode.InnerText
                                    Case "InvNo"
                                        tInvNr = tScheduleNode.InnerText
                                    Case "InvCcy"
                                        tInvCcy = tScheduleNode.InnerText
                                    Case "InvDueDate"
                                        tInvDueDate = tScheduleNode.InnerText
                                    Case "InvBuyerName"
                                        tBuyer = tScheduleNode.InnerText
                                    Case "SetOffReason"
                                        tSetOffReason = tScheduleNode.InnerText
                                    Case "InvDate"
                                        tInvDate = tScheduleNode.InnerText
                                    Case "InvAmt"
                                        tInvAmtText = tScheduleNode.InnerText
                                    Case Else
                                End Select
                                tScheduleNode = tScheduleNode.NextSibling
                            Loop Until tScheduleNode Is Nothing

                            If tOffInvoicesNotFound = "" Then
                                tOffInvoicesNotFound = SStr(safStrings.str_ODontExist) & vbNewLine
                            End If
                            ' The last column is the negated set-off amount, not the text from the
                            ' file.
                            tOffInvoicesNotFound = tOffInvoicesNotFound & tPmtCcy & ";" & tPmtNr & ";" & tVouDate & ";" & tPmtAmount & ";" & tFactorBatch & ";" & tInvNr & ";" & tBuyer & ";" & tInvCcy & ";" & tDocNumber & ";" & tSetOffReason & ";" & tInvDate & ";" & tInvAmtText & ";" & tInvDueDate & ";" & tDocDate & ";" & CStr(tInvAmount) & vbNewLine
                        Else
                            tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "Error", "")
                            tScheduleNode.InnerText = "No"
                            xNodeList.AppendChild(tScheduleNode)
                            tSDOpenInvoices.FirstRec()
                            tBalanceDiff = CDbl(tSDOpenInvoices.Field("TotalAmountBase")) - tInvAmount
                            tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "BalanceDifference", "")
                            tScheduleNode.InnerText = CStr(tBalanceDiff)
                            xNodeList.AppendChild(tScheduleNode)
                            tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "IDInvoice", "")
                            tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("ID"))
                            xNodeList.AppendChild(tScheduleNode)
                            tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "IDPartner", "")
                            tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("IDPartner"))
                            xNodeList.AppendChild(tScheduleNode)
                            tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "PartnerName", "")
                            tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("PartnerName"))
                            xNodeList.AppendChild(tScheduleNode)
                            tScheduleNode = xmlDoc.CreateNode(XmlNodeType.Element, "PartnerAddr", "")
                            tScheduleNode.InnerText = CStr(tSDOpenInvoices.Field("PartnerAddr"))
                            xNodeList.AppendChild(tScheduleNode)

                            On Error Resume Next

                            ' Same duplicate-free collection as for residual partners.
                            tOffPartners.Add(CInt(tSDOpenInvoices.Field("IDPartner")))

                            ' Unexpected errors go to err_ again for the rest of set-off matching
                            ' and all of set-off writing.
                            On Error GoTo err_

                            tSDOpenInvoices = Nothing
                        End If
                    Else
                        mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), MsgBoxStyle.Exclamation, "", "", 0)
                        GoTo CloseFunctionOK
                    End If
                Else
                End If
                ' Moves to the next sibling before the progress step, so a cancel here never
                ' processes another set-off.
                xNodeList = xNodeList.NextSibling
                tProgress = tProgress + 1
                If Not mCallback.Notify(1, enuSAFNotifies.saCurrentValue, SStr(safStrings.str_ImportStructure) & Vb6Format(tStep * (tProgress - 1), "###") & "%", tProgress) Then GoTo CloseFunctionOK

                ' Reset per set-off so the next report line starts blank.
                tFactorBatch = ""
                tBuyer = ""
                tInvCcy = ""
                tInvAmount = 0
                tDocDate = ""
                tInvNr = ""
                tInvDueDate = ""
                tDocNumber = ""
                tSetOffReason = ""
                tInvAmtText = ""
                tInvDate = ""
                tBalanceDiff = 0
            Loop Until xNodeList Is Nothing
        End If

        ' Cleared so AfterUpdate after the set-off loop is skipped until a set-off voucher has
        ' been created.
        tVDBankIn = Nothing

        ' Loops over the partners collected during set-off matching. A set-off line is written
        ' only when its IDPartner is one of them and its Error tag is No.
        For Each tOffPartnerID In tOffPartners
            ' Each set-off partner starts without a voucher; in net format tNetVoucherCreated
            ' still keeps them all on one.
            tVDBankCreated = False
            ' Restarts from the first set-off for every partner.
            xNodeList = tRoot.SelectSingleNode("List_Off")
            xNodeList = xNodeList.FirstChild
            Do
                tScheduleNode = xNodeList.SelectSingleNode("Error")
                If tScheduleNode Is Nothing Then
                    ' Children without an Error tag, such as nodes that are not Off, are skipped.
                    GoTo NextOff
                End If
                If tScheduleNode.InnerText = "No" Then
                    tScheduleNode = xNodeList.SelectSingleNode("IDPartner")
                    ' Compared as text, like the residual pass.
                    If tScheduleNode.InnerText = CStr(tOffPartnerID) Then
                        If Not tVDBankCreated Then
                            If Not tNetVoucherCreated Then
                                tVDBankIn = mSAFConnect.Parent.InitObject("VDBank", "", "", "", SAFRecordSetType.saRecordSet)
                                tVDBankRes = tVDBankIn
                                tVDBankRes.Execute("DisableLogging", Nothing, 0)
                                tVDBankRes.AddNew()
                                If tNetFormat Then
                                    tVDBankRes.Field("IDPartner") = tNetPartnerID
                                    tVDBankRes.Field("PartnerName") = tVDBankPartnerName
                                Else
                                    ' Outside net format the set-off voucher carries the invoice
                                    ' partner and address.
                                    tVDBankRes.Field("IDPartner") = CStr(tOffPartnerID)
                                    tScheduleNode = xNodeList.SelectSingleNode("PartnerName")
                                    tVDBankRes.Field("PartnerName") = tScheduleNode.InnerText
                                    tScheduleNode = xNodeList.SelectSingleNode("PartnerAddr")
                                    tVDBankRes.Field("PartnerAddr") = tScheduleNode.InnerText
                                End If
                                tVDBankRes.Field("IDGRCurrency") = tPmtCurrencyID
                                tVDBankRes.Field("DocDate") = CDate(tVouDate)
                                tVDBankRes.Field("DealDate") = CDate(tVouDate)
                                tVDBankRes.Field("IsOutGo") = False
                                If Not tNetFormat Then
                                    tVDBankRes.Field("SourceDocNo") = tPmtNr
                                End If
                                tVDBankRes.Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                                tVDBankRes.Field("IDSAFUser") = mSAFConnect.UserID
                                ' Set-off vouchers use the GRDocType and GRDocSeries options, like
                                ' forwarded ones.
                                tVDBankRes.Field("IDGRDocType") = mVDocTypeID
                                tVDBankRes.Field("IDGRDocSeries") = mVDocSeriesID
                                tVDBankRes.Field("DocName") = "VDBank"
                                tVDBankRes.Field("IDOwnerBAcc") = tOwnerBankAcc
                                tVDBankRes.Update()
                                tVDBankID = CInt(tVDBankRes.Field("ID"))
                                If tVDBankRes.IsValid Then
                                    If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                                        mSAFConnect.WriteLog(LogActionEnum.laDocAdded, "VDBank", tVDBankID, "VDBank Added ID:" & CStr(tVDBankID) & vbNewLine & "From: Factoring", "", 0)
                                    End If
                                Else
                                    tErrMsg = CStr(tVDBankRes.Attributes(ISAFObjectAttributeEnum.saInvMess + ISAFObjectAttributeEnum.saErrDateRow + ISAFObjectAttributeEnum.saErrMessRow))
                                    GoTo err_
                                End If
                                tVDBankRes.Execute("EnableLogging", Nothing, 0)
                                tVoucherRows = CType(tVDBankIn.Field("VDVoucherRow"), ISAFObject)

                                If tNetFormat Then
                                    tNetVoucherCreated = True
                                End If

                                tVDBankCreated = True

                                tVDBankRes = Nothing
                            End If
                        End If

                        If Not tVoucherRows Is Nothing Then
                            tScheduleNode = xNodeList.SelectSingleNode("IDInvoice[last()]")
                            ' Cleared first so a failed conversion cannot reuse the previous
                            ' invoice's ID.
                            tInvNr = ""
                            ' Same whole-number conversion as in the other passes.
                            tInvNr = CStr(CLng(tScheduleNode.InnerText))
                            tScheduleNode = xNodeList.SelectSingleNode("SetOffInvDate")
                            tDocDate = tScheduleNode.InnerText

                            tScheduleNode = xNodeList.SelectSingleNode("SetOffInvAmt")
                            ' Negated again, so a positive SetOffInvAmt gives a negative Amount on
                            ' the row.
                            tInvAmount = -CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))

                            tScheduleNode = xNodeList.SelectSingleNode("BalanceDifference")
                            tBalanceDiff = CDbl(Replace(tScheduleNode.InnerText, ".", Vb6Format(0, "#."), , , CompareMethod.Text))

                            tScheduleNode = xNodeList.SelectSingleNode("SetOffInvNo")
                            ' Explanation from set-off number, date, amount and buyer, quoted like
                            ' the other rows.
                            tSourceDocInfo = tScheduleNode.InnerText
                            tScheduleNode = xNodeList.SelectSingleNode("SetOffInvDate")
                            tSourceDocInfo = tSourceDocInfo & ", " & tScheduleNode.InnerText
                            tScheduleNode = xNodeList.SelectSingleNode("SetOffInvAmt")
                            tSourceDocInfo = tSourceDocInfo & ", " & tScheduleNode.InnerText
                            tScheduleNode = xNodeList.SelectSingleNode("InvBuyerName")
                            tSourceDocInfo = tSourceDocInfo & ", " & tScheduleNode.InnerText
                            tSourceDocInfo = "'" & Replace(tSourceDocInfo, "'", "''") & "'"

                            If tRowsFromSourceDoc Then
                                GoTo CloseFunctionOK
                            Else
                                ' Set-off rows carry the negated file amount in Amount and the
                                ' base mismatch in ApproxDifference; DocAmount and the
                                ' rate-difference columns are not set.
                                mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, IDSourceDoc, Amount, ApproxDifference, IDGRCurrency, IDGRCompany, IDBRAccount" & tINSERTRegisters & ") SELECT " & CStr(tVDBankID) & ", " & tInvNr & ", " & tSourceDocInfo & ", D.ID, " & SQLDouble(tInvAmount) & ", " & SQLDouble(tBalanceDiff) & ", " & If(CDbl(tPmtCurrencyID) = 0, "NULL", tPmtCurrencyID) & ", D.IDPartner, D.IDBRAccount" & tSELECTRegistersD & " FROM SDInvoice D WHERE D.ID=" & tInvNr, SQLExecuteEnum.saRecordSet)
                            End If
                        End If
                    End If
                End If
NextOff:
                xNodeList = xNodeList.NextSibling
                ' Same fractional step as the residual pass, scaled by the set-off count.
                tProgress = tProgress + 1 / (tPmtOffNumber + 1)
                If Not mCallback.Notify(1, enuSAFNotifies.saCurrentValue, SStr(safStrings.str_Import) & Vb6Format(tStep * (tProgress - 1), "###") & "%", tProgress) Then GoTo CloseFunctionOK
            Loop Until xNodeList Is Nothing
            ' In net format this runs after each partner on the shared voucher; otherwise on the
            ' partner's own voucher.
            If Not tVDBankIn Is Nothing Then
                tListParams = mSAFConnect.Parent.newISAFParams()
                ParamsValue(tListParams, "ID", "1") = tVDBankIn.Field("ID")
                tVDBankIn.Execute("AfterUpdate", tListParams, 0)
            End If
            ' Reset between set-off partners.
            tInvNr = ""
            tDocDate = ""
            tInvAmount = 0
            tBalanceDiff = 0
        Next

        ' Puts progress at the end of the full range for the final notification.
        tProgress = 2 * tTotalRes + 2 * tPmtOffNumber
' Forwarded imports jump here straight after their writing pass.
CloseFunction:

        ' Sections are joined as residual, forwarded, set-off; each starts with its header line
        ' only when it has entries.
        tResInvoicesNotFound = tResInvoicesNotFound & vbNewLine & tFwdInvoicesNotFound & vbNewLine & tOffInvoicesNotFound
        ' Cancelling this last notification returns False even though all vouchers are already
        ' written.
        If Not mCallback.Notify(1, enuSAFNotifies.saCurrentValue, SStr(safStrings.str_ImportOk) & Vb6Format(100, " ###") & "%", tProgress) Then GoTo CloseFunctionOK
        ' From here on the import counts as succeeded, with or without unmatched lines.
        ImportData = True

        ' Trailing line breaks from empty sections are stripped so an import with no unmatched
        ' lines is reported as a success.
        Do While Right(tResInvoicesNotFound, 2) = vbNewLine
            If Right(tResInvoicesNotFound, 2) = vbNewLine Then
                tResInvoicesNotFound = Left(tResInvoicesNotFound, Len(tResInvoicesNotFound) - 2)
            Else
                Exit Do
            End If
        Loop

        ' Kept empty so nothing before err_ can trigger the error log.
        tErrMsg = ""
        ' Only the report text decides between the success message and the error file.
        If Trim(tResInvoicesNotFound) = "" Then
            If Not mCallback Is Nothing Then
                ' A message notification with a blank text is sent before the success box.
                mCallback.Notify(124, enuSAFNotifies.saMessage, " ", Nothing)
                mCallback.MsgBox(124, SStr(safStrings.str_ImportOk), MsgBoxStyle.OkOnly, "", "", 0)
            End If
        Else
            If tForwardedFile Then
                ' Replaces the last three characters of the file name. For example, pay.xml
                ' becomes pay.fwd.err or pay.res.err. An existing file of that name is
                ' overwritten.
                tFile = New StreamWriter(Left(FileName, Len(FileName) - 3) & "fwd.err")
            Else
                ' Residual files, whether their entries are residual or set-off, use the res.err
                ' name.
                tFile = New StreamWriter(Left(FileName, Len(FileName) - 3) & "res.err")
            End If

            ' The file starts with a timestamp line followed by the report text.
            tFile.WriteLine("****** Errors " & CStr(Today) & " " & CStr(TimeOfDay) & " ******" & vbNewLine & tResInvoicesNotFound)
            tFile.Close()
            ' The dialog runs only with a callback and without noui; the file is written in either
            ' case.
            If Not mCallback Is Nothing Then
                If Not tNoUI Then
                    ' Progress is hidden before the modal list appears.
                    mCallback.Notify(124, enuSAFNotifies.saHideProgress, "", Nothing)
                    ' The report lines are shown in a modal form; ShowDialog blocks until it is
                    ' closed, then the form is disposed.
                    tMesForm = New frmImpMessagesBase
                    tMesForm.Messages = tResInvoicesNotFound
                    tMesForm.Text = SStr(safStrings.str_MesFormCaption)
                    tMesForm.ShowDialog()
                    tMesForm.Dispose()
                    tMesForm = Nothing
                End If
            End If
        End If
        ' Cleared so the success path falls through err_ without writing a log.
        tErrMsg = ""
' Reached by an error jump, by a GoTo after a validation message, or by fall-through on success.
' Only a non-empty tErrMsg produces the appended pay.errlog entry and the message box.
err_:
        ' Taken before the handler changes, so the log shows the error that caused the jump; it is
        ' empty on the success path and after validation messages.
        tErrDescr = Err.Description
        ' Errors while writing the log or showing the message are ignored.
        On Error Resume Next
        GoTo WriteErrLog
        Resume
WriteErrLog:
        If tErrMsg <> "" Then
            ' Opened for appending, so entries from earlier runs stay in the .errlog file.
            tFile = New StreamWriter(Left(FileName, Len(FileName) - 3) & "errlog", True)
            tFile.WriteLine("****** Errors " & CStr(Today) & " " & CStr(TimeOfDay) & " ******" & vbNewLine & tErrMsg & vbNewLine & tErrDescr)
            tFile.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.saMessage, " ", Nothing)
                ' The message repeats the stage text and the error description.
                mCallback.MsgBox(124, tErrMsg & vbNewLine & tErrDescr, MsgBoxStyle.Exclamation, "", "", 0)
            End If
        End If
' Every exit ends here; Resume Next keeps cleanup from raising.
CloseFunctionOK:
        ' Every exit ends here; nothing below changes the return value.
        On Error Resume Next

        tListParams = Nothing
        xmlDoc = Nothing
        tRoot = Nothing
        xNodeList = Nothing
        tVDBankIn = Nothing
        tVoucherRows = Nothing
        tSDOpenInvoices = Nothing
        tInvoicePartners = Nothing
        tOffPartners = Nothing
        ' Leaves no error pending for the host.
        Err.Clear()
    End Function

    ''' <summary>
    ''' Export is not supported; always returns Nothing.
    ''' </summary>
    Public Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object _
        Implements ISAFImportExportNET.ExportData
        ' No export is performed; the object, selection and file name are ignored.
        ExportData = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Auto-implemented and not read anywhere in this class; it is set and read only by the host.
    ''' </summary>
    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    ''' <summary>
    ''' Auto-implemented like IsNETPlugin and not read in this class.
    ''' </summary>
    Public Property Mode As String Implements ISAFImportExportNET.Mode

    ''' <summary>
    ''' Has no body, so it returns False.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean _
        Implements ISAFImportExportNET.SetOptions

    End Function
End Class
