' Imports a semicolon-separated factoring report and turns it into one incoming bank document
' whose rows settle the matching sales invoices. ImportData reads the user options and stops early
' if any required ID is zero. It then checks the file header and lets the user pick the owner bank
' account and the factoring partner. For each data row it looks up the currency and the invoice,
' creates the bank header on the first match, and inserts one voucher row per matched invoice with
' SQL. Unmatched rows are gathered into a report written beside the import file, errors are
' appended to a log there, and every exit passes through one cleanup label.
Option Compare Text

Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFFactoringImpNET.UIStrings
Imports Mellaria.SAF.SAFFactoringImpNET.UIStrings.safStrings
Imports System.Windows.Forms

Public Class SampoFactRegrImp
    Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET
    
    Private mCallback As Mellaria.SAF.SAFTypeLibNET.ISAFCallback
    Private mProperties As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' This and the next four IDs are loaded from user options at the start of each ImportData; a
    ''' zero means the option is unset and ends the import before the file is opened.
    ''' </summary>
    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    Private mDocAccountID As Integer
    Private mDocLiabilityAccountID As Integer
    Private mFactPartnerID As Integer
    ''' <summary>
    ''' Set to "VDBankIn" in ImportData, where it serves both as the option section name and as the
    ''' text translated into the missing-option messages.
    ''' </summary>
    Private mDocName As String
    ''' <summary>
    ''' Filled from the FactBalanceDiff option with its decimal point localized; if the conversion
    ''' fails the error is skipped and the previous value stays.
    ''' </summary>
    Private mBalanceAllowedError As Double
    ''' <summary>
    ''' ImportData calls mCallback without a null check on its early message paths and on the
    ''' selection dialog, so the host must set this before importing.
    ''' </summary>
    Private WriteOnly Property Callback() As Mellaria.SAF.SAFTypeLibNET.ISAFCallback Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFCallback)
            mCallback = Value
        End Set
    End Property
    Private ReadOnly Property ImportFileMask() As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            ImportFileMask = SStr(strSampoFactFileMask, "", "")
        End Get
    End Property
    Private Property Properties() As Mellaria.SAF.SAFParamsTypeLib.ISAFParams Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Properties
        Get
            Properties = mProperties
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFParamsTypeLib.ISAFParams)
            mProperties = Value
        End Set
    End Property
    ''' <summary>
    ''' Runs from the constructor, so the NeedLicense flag is already in the parameter set when the
    ''' host first reads Properties.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mProperties = VB6Helper.CreateParams()
        ParamsValue(mProperties, "NeedLicense") = Mellaria.SAF.SAFTypeLibNET.SAFServerAttributeEnum.SAF_UI_CAL_Or_Client_NewLicense
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub
    ''' <summary>
    ''' Returns True only once the row loop and the final progress notifications have passed; a
    ''' cancel, a rejected file or an error returns False, and a missing connection returns Nothing.
    ''' </summary>
    Private Function ImportData(ByVal SAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportData
        Dim ErrMsg As String
        Dim vrAdditionalText As String = ""
        Dim vDBankIn As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim obVoucherRows As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        vDBankIn = Nothing
        obVoucherRows = Nothing
        Dim arrKontoName(-1) As String
        Dim acc_short_name As String, idPartnerKood As String
        acc_short_name = ""
        idPartnerKood = ""

        Dim ErrText As String
        Dim dbrGrCompany As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim dbrBankAccount As Mellaria.SAF.SAFTypeLibNET.ISAFObject

        Dim ownerCompanyID As String
        Dim importSucceeded As Boolean
        Dim adv() As String
        Dim n_rows As Integer
        Dim summa As Double
        Dim currencyCode As String, invPartnerAddr As String, buyerName As String, voucherDate As String
        Dim rcurrency As String
        Dim dbrCurrency As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim invoiceID As Integer, invPartnerName As String
        Dim dbrInvoice As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim idBankAcc As String
        Dim idPartner As Integer
        Dim addedVD As Boolean
        Dim bankInDocExists As Boolean
        Dim ihead_id As Integer
        Dim invoiceSQL As String
        Dim progressScale As Double

        Dim Lines() As String, invoiceNo As String, kpv As String
        Dim approxDiff As Double

        Dim rParamC As Mellaria.SAF.SAFParamsTypeLib.ISAFParams

        Dim fillApproxDiff As Boolean
        
        Dim idPartnerNr As String
        Dim namePartner As String

        Dim selExplanation As String
        Dim paymAmount As Double
        
        Dim arrPartnerCode(-1) As String
        Dim ir As Integer
        Dim iKp As Integer
        Dim procDone As Double

        Dim stmWriter As System.IO.StreamWriter
    
        ' Until the dialog, any runtime error jumps to ex, which logs whatever stage message
        ' ErrMsg holds at that moment.
        On Error GoTo ex

        mSAFConnect = SAFConnect
        If mSAFConnect Is Nothing Then Exit Function

        mDocName = "VDBankIn"
        ' Each option defaults to 0 when unset, and the chain of checks below turns a zero into a
        ' named error.
        mDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAdvDocType", 0)
        mDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAdvDocSeries", 0)
        mDocAccountID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAccount", 0)
        mDocLiabilityAccountID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Default_BRAccount", "FactLiability", 0)
        mFactPartnerID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactPartner", 0)

        fillApproxDiff = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactRegrFillApproxDifference", 0)

        On Error Resume Next
        ' The stored value's dot is swapped for the locale decimal separator that Vb6Format(0,
        ' "#.") produces, so the implicit conversion to Double reads it correctly.
        mBalanceAllowedError = Replace(CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactBalanceDiff", 0)), ".", Vb6Format(0, "#."))
        Err.Clear()
        On Error GoTo ex

        tRegistersFromSourceDoc = mSAFConnect.GetUserOption(0, "VDVoucher", "RegistersFromSourceDoc", 0)
        tRowsFromSourceDoc = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "RowsFromSourceDoc", 0)
        ' With this option on the import is refused outright; it goes straight to cleanup, so
        ' nothing is logged and False is returned.
        If tRowsFromSourceDoc Then
            mCallback.MsgBox(1, SStr(str_ErrRowsFromSourceDoc), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation, "", "", 0)
            GoTo ext_f
        End If
        
        If tRegistersFromSourceDoc Then
            ' When on, register columns are copied from the invoice into each voucher row; the
            ' INSERT list and tSELECTRegistersD are matched by position and must stay in the same
            ' order.
            tINSERTRegisters = ", IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, " & _
            "IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"

            tSELECTRegistersD = ", D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDWorker, D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, " & _
                "D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5"

            tSELECTRegistersR = ", R.IDGRProject, R.IDGRDepartment, R.IDDRStore, D.IDWorker, R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, " & _
                "R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5"

        End If
        
        If mDocTypeID = 0 Then
            ErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.SAFIDLanguage, SAFTypeLibNET.SAFLanguageEnum.SAFLocalLanguage) & " - " & SStr(str_ErrDocTypeMissing)
            GoTo ex
        ElseIf mDocSeriesID = 0 Then
            ErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.SAFIDLanguage, SAFTypeLibNET.SAFLanguageEnum.SAFLocalLanguage) & " - " & SStr(str_ErrDocSeriesMissing)
            GoTo ex
        ElseIf mDocLiabilityAccountID = 0 Then
            ErrMsg = mSAFConnect.Parent.Translate("Default_BRACCOUNT", SAFTypeLibNET.SAFLanguageEnum.SAFIDLanguage, SAFTypeLibNET.SAFLanguageEnum.SAFLocalLanguage) & " - " & SStr(str_ErrDocLiabilityAccountMissing)
            GoTo ex
        ElseIf mFactPartnerID = 0 Then
            ErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.SAFIDLanguage, SAFTypeLibNET.SAFLanguageEnum.SAFLocalLanguage) & " - " & SStr(str_ErrFactPartnerMissing)
            GoTo ex

        ElseIf mDocAccountID = 0 Then
            ErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.SAFIDLanguage, SAFTypeLibNET.SAFLanguageEnum.SAFLocalLanguage) & " - " & SStr(str_ErrDocAccountMissing)
            GoTo ex
        End If
        
        
        ' Preloads the default partner's name; it is replaced by the name of whichever partner the
        ' user picks in the dialog.
        dbrGrCompany = mSAFConnect.Parent.InitObject("Select Name From GRCOMPANY where ID=" & mFactPartnerID, , , , SAFTypeLibNET.SAFRecordSetType.SAFIDNameCodeRS)
        If Not dbrGrCompany Is Nothing Then
            If Not dbrGrCompany.EOF Then
                namePartner = dbrGrCompany.Field("Name")
            End If
        End If
        dbrGrCompany = Nothing

        ' Set before opening so that a failure to open or read the file is reported as an
        ' open-file error.
        ErrMsg = SStr(str_ErrOpenFile)
        Dim fReader As New System.IO.StreamReader(FileName, True)
        Dim bText As String = fReader.ReadToEnd()
        ' Only CRLF splits lines, so a file with bare LF endings becomes a single element, which
        ' leaves n_rows at 0 and ends in the no-rows message.
        Lines = Split(bText, vbCrLf)

        fReader.Close()
        ' The match is case-insensitive and only needs the text to appear somewhere in the first
        ' line, so extra header columns are allowed.
        If InStr(Lines(0), "ostja;arve nr.;summa;valuuta", CompareMethod.Text) = 0 Then
            mCallback.MsgBox(1, SStr(str_ErrInvalidFile), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation, "", "", 0)
            GoTo ext_f
        End If

        ' Data rows run until the first blank line or a line starting with "Faktooritud". If
        ' neither appears, every line after the header is a data row.
        n_rows = UBound(Lines)
        For i = 1 To UBound(Lines)
            If Trim(Lines(i)) = "" Or Left(Lines(i), 11) = "Faktooritud" Then
                n_rows = i - 1
                Exit For
            End If
        Next
        ' n_rows is 0 when the file has only a header or the line after it is blank or starts with
        ' "Faktooritud".
        If n_rows <> 0 Then
            progressScale = 100
            procDone = 1
        Else
            mCallback.MsgBox(0, SStr(str_ErrNoCorrectRows), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation, "", "", 0)
            GoTo ext_f
        End If
        ' From here until the dialog, errors are skipped, so a failed lookup leaves the variable
        ' empty rather than stopping the import.
        On Error Resume Next
        ' The bank accounts offered are those of the owner company from this option; a failed
        ' lookup simply leaves the list empty.
        ownerCompanyID = mSAFConnect.GetOption(mSAFConnect.UserID, "Owner", "GRCompany", "")


        dbrBankAccount = mSAFConnect.Parent.InitObject("SELECT ID, BANKACCNO,NAME from GRBankAccount WHERE IDGRCOMPANY=" & ownerCompanyID, , , , SAFTypeLibNET.SAFRecordSetType.SAFRSXML)
        If Not dbrBankAccount Is Nothing Then
            If Not dbrBankAccount.EOF Then
                dbrBankAccount.FirstRec()
                While dbrBankAccount.EOF = False
                    ' The account whose ID equals the FactAccount option becomes the preselected
                    ' choice.
                    If CInt(dbrBankAccount.Field("ID")) = mDocAccountID Then
                        acc_short_name = dbrBankAccount.Field("Name")
                    End If
                    ' The array grows by one slot per record, with ir starting at 0.
                    ReDim Preserve arrKontoName(ir)
                    arrKontoName(ir) = dbrBankAccount.Field("NAME")
                    ir = ir + 1
                    dbrBankAccount.NextRec()
                End While
            End If
        End If

        ' All companies are offered, not only factoring partners; the one matching the FactPartner
        ' option is preselected by its code.
        dbrGrCompany = mSAFConnect.Parent.InitObject("Select Code,Name,ID From GRCOMPANY", , , , SAFTypeLibNET.SAFRecordSetType.SAFIDNameCodeRS)
        If Not dbrGrCompany Is Nothing Then
            If Not dbrGrCompany.EOF Then
                dbrGrCompany.FirstRec()
                While dbrGrCompany.EOF = False
                    If CInt(dbrGrCompany.Field("ID")) = mFactPartnerID Then
                        idPartnerKood = dbrGrCompany.Field("Code")
                    End If
                    ReDim Preserve arrPartnerCode(iKp)
                    arrPartnerCode(iKp) = dbrGrCompany.Field("Code")
                    iKp = iKp + 1
                    dbrGrCompany.NextRec()
                End While
            End If
        End If

        rParamC = mSAFConnect.Parent.newISAFParams()

        With rParamC
            ParamsValue(rParamC, "grbankaccount") = arrKontoName
            If acc_short_name <> "" Then
                ParamsValue(rParamC, "grbankaccount", "DefaultValue") = acc_short_name
            End If
            ' mustexist and selectonly keep the answer to a listed name or code, which the Find
            ' calls after the dialog rely on to land on a record.
            ParamsValue(rParamC, "grbankaccount", "mustexist") = True
            ParamsValue(rParamC, "grbankaccount", "selectonly") = True

            ParamsValue(rParamC, "factpartner") = arrPartnerCode
            If idPartnerKood <> "" Then
                ParamsValue(rParamC, "factpartner", "DefaultValue") = idPartnerKood
            End If
            ParamsValue(rParamC, "factpartner", "mustexist") = True
            ParamsValue(rParamC, "factpartner", "selectonly") = True
            ParamsValue(rParamC, "NoIco") = True
        End With
        ' Cancelling the dialog leaves by the cleanup label with nothing written.
        If Not mCallback.InputBox(123, rParamC, SAFTypeLibNET.SAFMsgBoxStyle.OkCancel, "") Then GoTo ext_f

        ' From here an error in mapping the choices back or in any row ends the whole import
        ' through ex.
        On Error GoTo ex
        ' The chosen name is mapped back to its ID.
        dbrBankAccount.Find("NAME='" & Replace(CStr(ParamsValue(rParamC, "grbankaccount")), "'", "''") & "'")
        idBankAcc = dbrBankAccount.Field("ID")
        dbrBankAccount = Nothing

        dbrGrCompany.Find("CODE='" & Replace(CStr(ParamsValue(rParamC, "factpartner")), "'", "''") & "'")
        idPartnerNr = dbrGrCompany.Field("ID")
        ' This name, not the invoice buyer, goes onto the bank header together with idPartnerNr.
        namePartner = dbrGrCompany.Field("Name")

        dbrGrCompany = Nothing
            
        For i = 1 To n_rows
            ' A row with fewer than ten fields raises an index error at adv(4) or adv(9), which
            ' stops the whole import through ex rather than skipping that row.
            adv = Split(Lines(i), ";")
            ' The header's document and deal dates are the day of the import, not any date from
            ' the file.
            voucherDate = Today
            ' Field map: 0 buyer, 1 invoice number, 2 invoice total, 3 currency code, 4 invoice
            ' date, 6 paid amount, 9 approximate difference; fields 5, 7 and 8 are not read.
            buyerName = Trim(adv(0))
            invoiceNo = Trim(adv(1))
            kpv = Trim(adv(4))

            ' Rows lacking an invoice number or date are skipped silently and never appear in the
            ' report.
            If invoiceNo = "" Or kpv = "" Then Continue For
            ' Commas are taken as thousands separators and the dot as the decimal point, so
            ' "1,234.50" becomes "1234.50", then uses the locale separator, and converts to
            ' 1234.5.
            adv(2) = Replace(adv(2), ",", "")
            summa = Replace(Trim(adv(2)), ".", Vb6Format(0, "#."))
            
            currencyCode = Trim(adv(3))

            adv(6) = Replace(adv(6), ",", "")
            paymAmount = Replace(Trim(adv(6)), ".", Vb6Format(0, "#."))
            
            adv(9) = Replace(adv(9), ",", "")
            approxDiff = Replace(Trim(adv(9)), ".", Vb6Format(0, "#."))

            ErrMsg = SStr(str_ErrOpenGRCurrency)
            ' The currency is looked up per row; the bank header takes the currency of the first
            ' matched row.
            dbrCurrency = mSAFConnect.Parent.InitObject("Select ID from GRCurrency where CODE='" & Replace(currencyCode, "'", "''") & "'", , , , SAFTypeLibNET.SAFRecordSetType.SAFRSXML)
            If dbrCurrency Is Nothing Then
                mCallback.MsgBox(1, SStr(str_ErrOpenGRCurrency), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation, "", "", 0)
                GoTo ext_f
            Else
                rcurrency = dbrCurrency.Field("ID")
                dbrCurrency = Nothing
                ErrMsg = SStr(str_ErrDataError)
            End If
            
            If kpv <> "" And invoiceNo <> "" Then
                ' An invoice matches only if it is not in state 'F' and its total, source document
                ' number and document date all equal the row's values.
                invoiceSQL = "Select ID,IDPartner,PartnerName, PartnerAddr from SDINVOICE where DocState<>'F' and " & _
                    "TotalAmount=" & SQLDouble(summa) & " and Sourcedocno='" & Replace(invoiceNo, "'", "''") & "' and DocDate=" & SQLDate(CDate(kpv))
                dbrInvoice = mSAFConnect.Parent.InitObject(invoiceSQL, , , , SAFTypeLibNET.SAFRecordSetType.SAFIDNameCodeRS)
                
                ' The heading is added once, before the first unmatched row, and each unmatched
                ' row then adds one line of number, date, amount and buyer.
                If dbrInvoice.EOF Then
                    If InStr(vrAdditionalText, SStr(str_SampoDontExist), CompareMethod.Text) = 0 Then
                    
                        vrAdditionalText = vrAdditionalText & vbCrLf & SStr(str_SampoDontExist) & vbCrLf
                        
                    End If
                    vrAdditionalText = vrAdditionalText & invoiceNo & ";" & kpv & ";" & summa & ";" & buyerName & vbCrLf
                Else
                    dbrInvoice.FirstRec()
                    invoiceID = CStr(dbrInvoice.Field("ID"))
                    idPartner = CInt(dbrInvoice.Field("IDPartner"))
                    invPartnerName = dbrInvoice.Field("PartnerName")
                    invPartnerAddr = dbrInvoice.Field("PartnerAddr")

                    ' bankInDocExists stays True once the header is created, so only one bank
                    ' document is made per import even though addedVD is reset after every row.
                    If addedVD = False Then
                        'add new vd
                        If bankInDocExists = False Then
                            vDBankIn = mSAFConnect.Parent.InitObject("VDBank", , "1=0", , SAFTypeLibNET.SAFRecordSetType.SAFRSXML)
                            With vDBankIn
                                ' Logging is off while the header is added and updated; the
                                ' invalid path jumps to ex before EnableLogging runs.
                                .Execute("DisableLogging", Nothing)
                                .AddNew()
                                .Field("IDPartner") = idPartnerNr
                                .Field("PartnerName") = namePartner
                                .Field("IDGRCurrency") = rcurrency
                                .Field("DocDate") = CDate(voucherDate)
                                .Field("DealDate") = CDate(voucherDate)
                                .Field("IsOutGo") = False
                                .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                                .Field("IDSAFUser") = mSAFConnect.UserID
                                .Field("IDGRDocType") = mDocTypeID
                                .Field("IDGRDocSeries") = mDocSeriesID
                                .Field("DocName") = "VDBank"
                                .Field("IDOwnerBAcc") = idBankAcc
                                .Update()
                                ihead_id = .Field("ID")
                                If .IsValid = True Then
                                    ' The insert is written to the audit log only when GetAudit
                                    ' for VDBank documents returns 8.
                                    If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                                        mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.safLogInsert, "VDBank", ihead_id, "VDBank Added ID:" & ihead_id & vbCrLf & "From: Factoring")
                                    End If
                                Else
                                    ' The object's own validation text becomes the message shown
                                    ' and logged by ex.
                                    ErrMsg = .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saErrorText)
                                    GoTo ex
                                End If
                                .Execute("EnableLogging", Nothing)
                                ' obVoucherRows only serves as a check that the header exists; rows are
                                ' written with SQL.
                                obVoucherRows = vDBankIn.Field("VDVoucherRow")
                                bankInDocExists = True
                                addedVD = True
                            End With
                        End If
                    End If
                    'add new vd'row
                    If Not obVoucherRows Is Nothing Then
                        ' The explanation joins invoice number, date, total and buyer with commas,
                        ' then is quoted with embedded quotes doubled for the SQL literal.
                        selExplanation = invoiceNo & ", " & kpv & ", " & summa & ", " & buyerName
                        selExplanation = "'" & Replace(selExplanation, "'", "''") & "'"
                        If fillApproxDiff = False Then
                            ' INSERT ... SELECT from the invoice row sets IDGRCompany to the
                            ' invoice's own partner, while Amount is the paid amount from field 6,
                            ' the account is the liability account, and a currency ID of 0 is
                            ' stored as NULL.
                            mSAFConnect.ExecuteSQL( _
                            "INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, Amount,  IDBRAccount , IDGRCurrency, " & _
                            "IDGRCompany " & tINSERTRegisters & ") SELECT " & ihead_id & ", " & invoiceID & ", " & selExplanation & ", " & SQLDouble(paymAmount) & ", " & _
                            mDocLiabilityAccountID & ", " & If(CDbl(rcurrency) = 0, "NULL", rcurrency) & ", D.IDPartner " & tSELECTRegistersD & _
                            " FROM SDInvoice D WHERE D.ID=" & invoiceID, SAFTypeLibNET.SQLExecuteEnum.safSQLExecuteNoLog)
                        Else
                            ' Same insert, plus ApproxDifference taken from field 9 when the
                            ' FactRegrFillApproxDifference option is on.
                            mSAFConnect.ExecuteSQL( _
                            "INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, Amount, ApproxDifference, IDBRAccount , IDGRCurrency, " & _
                            "IDGRCompany " & tINSERTRegisters & ") SELECT " & ihead_id & ", " & invoiceID & ", " & selExplanation & ", " & SQLDouble(paymAmount) & ", " & SQLDouble(approxDiff) & ", " & _
                            mDocLiabilityAccountID & ", " & If(CDbl(rcurrency) = 0, "NULL", rcurrency) & ", D.IDPartner " & tSELECTRegistersD & _
                            " FROM SDInvoice D WHERE D.ID=" & invoiceID, SAFTypeLibNET.SQLExecuteEnum.safSQLExecuteNoLog)
                        End If
                    End If
                End If
                addedVD = False
                On Error GoTo ex
                dbrInvoice = Nothing
            Else
                mCallback.MsgBox(1, SStr(str_ErrInvalidFile), SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation, "", "", 0)
                GoTo ext_f
            End If

            ' Resetting keeps a value from this row from carrying over into the next one.
            summa = 0
            kpv = ""
            invoiceNo = ""
            buyerName = ""
            paymAmount = 0
            approxDiff = 0
            invoiceID = 0
            
            ' Progress percent is progressScale * (procDone - 1). With 4 rows, progressScale is 100 and
            ' each row adds 0.2, so the first row shows 20% and the step after the loop 100%.
            procDone = procDone + (1 / (n_rows + 1))

            ' A False answer from Notify is treated as a cancel and ends the import; this method
            ' does not remove the rows inserted so far.
            If mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.SAF_NT_SHOW_VALUE, _
                        SStr(str_Import) & Vb6Format(progressScale * (procDone - 1), "###") & "%", procDone) = False Then
                GoTo ext_f
            End If
        Next

        'lykka vd-loju
        If Not vDBankIn Is Nothing Then 'last
            ' AfterUpdate runs once, after every row has been inserted by SQL, and is passed the
            ' header ID.
            rParamC = mSAFConnect.Parent.newISAFParams()
            ParamsValue(rParamC, "ID", "1") = vDBankIn.Field("ID")
            vDBankIn.Execute("AfterUpdate", rParamC)
            rParamC = Nothing
        End If

        ' This extra step brings the percentage to 100; with 4 rows procDone reaches 2.0 and the
        ' display shows 100 * (2.0 - 1).
        procDone = procDone + (1 / (n_rows + 1))

        If mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.SAF_NT_SHOW_VALUE, _
                            SStr(str_Import) & Vb6Format(progressScale * (procDone - 1), "###") & "%", procDone - 1) = False Then
            GoTo ext_f
        End If

        If mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.SAF_NT_SHOW_VALUE, _
                            SStr(str_ImportOk) & Vb6Format(100, " ###") & "%", procDone + 1) = False Then
            GoTo ext_f
        End If

        ' From here the result is True even if writing or showing the report fails, since ex
        ' leaves importSucceeded unchanged.
        importSucceeded = True
        ' Drops the CRLF that follows the last unmatched row so the report ends cleanly.
        If Right(vrAdditionalText, 2) = vbCrLf Then vrAdditionalText = Left(vrAdditionalText, Len(vrAdditionalText) - 2)

        ErrMsg = vrAdditionalText
        If Trim(vrAdditionalText) = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.SAF_NT_REPLACE_VALUE, " ")
                mCallback.MsgBox(124, SStr(str_ImportOk), SAFTypeLibNET.SAFMsgBoxStyle.msbOKOnly, "", "", 0)
            End If
        Else
            ' The last three characters of the import file's name are replaced, so "fact.csv"
            ' becomes "fact.adv.err"; the file is overwritten on each import.
            stmWriter = New System.IO.StreamWriter(Left(FileName, Len(FileName) - 3) & "adv.err")
            stmWriter.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & ErrMsg)
            stmWriter.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.SAF_NT_SHOW, "")
                Dim frm As New Mellaria.SAF.SAFCompNET.frmImpMessagesBase
                frm.Messages = vrAdditionalText
                frm.Text = SStr(str_MesFormCaption)
                frm.ShowDialog()
                frm.Dispose()
                frm = Nothing
            End If
        End If

        ' Clearing ErrMsg keeps the normal path, which falls through into ex, from being logged as
        ' an error.
        ErrMsg = ""
' Reached both by an error jump and by normal fall-through; ErrMsg holds the stage message set
' last before the failure.
ex:
        ErrText = Err.Description

        On Error Resume Next
        If ErrMsg <> "" Then
            ' Appends to a log built from the import file's name, so "fact.csv" gives
            ' "fact.errlog", with the stage message and the runtime error text.
            stmWriter = New System.IO.StreamWriter(Left(FileName, Len(FileName) - 3) & "errlog", True)
            stmWriter.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & ErrMsg & vbCrLf & ErrText)
            stmWriter.Close()
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.SAF_NT_REPLACE_VALUE, " ")
                mCallback.MsgBox(124, ErrMsg & vbCrLf & ErrText, SAFTypeLibNET.SAFMsgBoxStyle.msbExclamation, "", "", 0)
            End If
        End If
' Every exit path ends here, dropping the object references and returning the success flag.
ext_f:
        On Error Resume Next
        rParamC = Nothing
        vDBankIn = Nothing
        obVoucherRows = Nothing
        dbrInvoice = Nothing
        Err.Clear()
        ImportData = importSucceeded
    End Function
    Public Function ExportData(ByVal SAFObject As Mellaria.SAF.SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ExportData

    End Function

    Public Property IsNETPlugin As Boolean Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Mode

    Public Function SetOptions(ByVal SAFObject As Mellaria.SAF.SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.SetOptions

    End Function
End Class
