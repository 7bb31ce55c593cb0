' Imports a semicolon-separated text file of invoice payments into bank vouchers. Each data line
' is matched to an unfinished sales invoice by document number, date and total, and each match
' becomes a voucher row inserted by SQL. Unmatched lines are collected as text, written beside the
' input file and shown in a form. The host sets Callback and then calls ImportData with a
' connection and a file name, and the option values read at the start of that call are kept in the
' fields. Option Compare Text makes every string comparison here, including InStr and Left tests,
' ignore case.
Option Compare Text
Imports System.IO

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.ServFunctions

Public Class SampoResImp
    Implements ISAFImportExportNET
    ''' <summary>
    ''' Host callback used for message boxes, progress, the input dialog and notifications;
    ''' ImportData uses it without a Nothing check at several points, so it must be set before
    ''' importing.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Plugin attribute bag created in the constructor and exposed through Properties.
    ''' </summary>
    Private mProperties As ISAFParams
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Option values read from the "VDBankIn" user settings at the start of every ImportData call;
    ''' a value of 0 means the option is not set.
    ''' </summary>
    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    Private mVDocTypeID As Integer
    Private mVDocSeriesID As Integer
    Private mDocAccountID As Integer
    Private mDocName As String
    Private mFactPartnerID As Integer

    ''' <summary>
    ''' Write-only, and the only way mCallback gets a value.
    ''' </summary>
    Private WriteOnly Property ISAFImportExportNET_Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal Value As ISAFCallback)
            mCallback = Value
        End Set
    End Property
    ''' <summary>
    ''' File dialog mask, taken from the localized string table.
    ''' </summary>
    Private ReadOnly Property ISAFImportExportNET_ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ISAFImportExportNET_ImportFileMask = SStr(safStrings.strSampoResFileMask, "", "")
        End Get
    End Property
    Private Property ISAFImportExportNET_Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
        Set(ByVal Value As ISAFParams)
            mProperties = Value
        End Set
    End Property
    ''' <summary>
    ''' Creates the property bag and marks the plugin as needing a license.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()

        mProperties = CreateParams()
        ParamsValue(mProperties, "NeedLicense") = SAFServerAttributeEnum.saNeedLicense
    End Sub
    ''' <summary>
    ''' The constructor runs the initializer, so Properties is never Nothing after construction.
    ''' </summary>
    Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()

        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Reads the settlement file, matches each line to an open sales invoice and adds bank voucher
    ''' rows. Unmatched lines are shown to the user and written to an error file. All exits pass
    ''' through L_Exit.
    ''' </summary>
    Private Function ISAFImportExportNET_ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData

        Dim tSQL As String
        Dim tPartnerVoucherExists As Boolean
        Dim tVoucherAdded As Boolean
        Dim tImportSucceeded As Boolean
        Dim tRowNum As Integer
        Dim tRowCount As Integer
        Dim tRC As ISAFObject
        Dim tRS As ISAFObject
        Dim tRS1 As ISAFObject
        Dim tRS2 As ISAFObject
        Dim tBuyerName As String
        Dim tPartnerName As String
        Dim tPartnerAddr As String
        Dim tInvoiceID As Integer
        Dim tRowAmount As Double
        Dim tExplanation As String
        Dim tCurrSign As String
        Dim tCurrencyID As String
        Dim tParam As ISAFParams
        Dim tSourceDocNo As String
        Dim tIDPartner As Integer
        Dim tAmount As Double
        Dim tInvDate As String
        Dim tProgStep As Double
        Dim tProgPos As Double
        Dim tRSCurrency As ISAFObject
        Dim tDocAccN() As String
        Dim tOwnerCompanyID As String
        Dim tCurrDate As String
        Dim tFactPartnerName As String
        Dim tUseFactPartner As Boolean
        Dim tID As Integer

        Dim tStreamRd As StreamReader
        Dim tStreamWr As StreamWriter
        Dim tText() As String
        Dim tFileText As String
        Dim i As Integer
        Dim tDocAccount As String
        Dim tRSFP As ISAFObject
        Dim tArr() As String
        Dim tOwnerBAccID As String
        Dim tFPCount As Integer
        Dim tFPCode As String

        Dim tErrText As String
        tErrText = ""
        tRS = Nothing
        tRC = Nothing
        tDocAccN = New String() {}
        tDocAccount = ""
        tRSFP = Nothing
        tFPCode = ""
        Dim tErrMsg As String
        Dim tOpenForm As frmImpMessagesBase
        Dim tMsg As String
        Dim tFPArr1() As String = New String() {}
        Dim tFactPartnerID As String = ""
        On Error GoTo M_Err

        ' The connection is kept in a field for the whole import; with none, the function returns
        ' Nothing instead of a Boolean.
        mSAFConnect = SAFConnect
        If mSAFConnect Is Nothing Then Exit Function

        mDocName = "VDBankIn"
        ' Each option falls back to 0 when unset, and the checks below treat 0 as missing.
        mDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactResDocType", 0, False)
        mDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactResDocSeries", 0, False)
        mDocAccountID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAccount", 0, False)

        mVDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocType", 0, False)
        mVDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "GRDocSeries", 0, False)
        ' This option is read for user 0, while the other options use the current user.
        tRegistersFromSourceDoc = mSAFConnect.GetUserOption(0, "VDVoucher", "RegistersFromSourceDoc", 0, False)
        tRowsFromSourceDoc = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "RowsFromSourceDoc", 0, False)
        mFactPartnerID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactPartner", 0, False)

        ' Any import is refused while the RowsFromSourceDoc option is on, because rows here are
        ' built by this code's own insert.
        If tRowsFromSourceDoc Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrRowsFromSourceDoc), mbecOk + mbecCritical, "", "", 0)
            GoTo L_Exit
        End If

        ' When a factoring partner is configured, every matched invoice goes to that partner's
        ' single voucher instead of the invoice's own partner.
        If mFactPartnerID <> 0 Then
            tUseFactPartner = True
            tRSFP = mSAFConnect.Parent.InitObject("Select Name From GRCOMPANY where ID=" & mFactPartnerID, "", "", "", SAFRecordSetType.saReadOnly)
            If tRSFP IsNot Nothing Then
                If Not tRSFP.EOF Then
                    tFactPartnerName = tRSFP.Field("Name")
                End If
            End If
            tRSFP = Nothing
        End If

        ' With RegistersFromSourceDoc on, these column lists are appended to the row INSERT so the
        ' project, department, store, worker and register columns are copied from the invoice.
        If tRegistersFromSourceDoc Then
            tINSERTRegisters = ", IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
            tSELECTRegistersD = ", D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDWorker, D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5"
            tSELECTRegistersR = ", R.IDGRProject, R.IDGRDepartment, R.IDDRStore, D.IDWorker, R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5"
        End If

        ' A missing type, series or account goes to M_Err with a message, which logs to the errlog
        ' file and returns False.
        If mDocTypeID = 0 Then
            tErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.saStruct, SAFLanguageEnum.saNat) & " - " & SStr(safStrings.str_ErrRDocTypeMissing)
            GoTo M_Err

        ElseIf mDocSeriesID = 0 Then
            tErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.saStruct, SAFLanguageEnum.saNat) & " - " & SStr(safStrings.str_ErrRDocSeriesMissing)
            GoTo M_Err

        ElseIf mDocAccountID = 0 Then
            tErrMsg = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.saStruct, SAFLanguageEnum.saNat) & " - " & SStr(safStrings.str_ErrDocAccountMissing)
            GoTo M_Err
        End If

        ' tErrMsg is set before each risky step so that a runtime error jumping to M_Err reports
        ' what was being done.
        tErrMsg = SStr(safStrings.str_ErrOpenFile)
        ' The True argument lets the reader pick the encoding from a byte order mark.
        tStreamRd = New StreamReader(FileName, True)
        tFileText = tStreamRd.ReadToEnd()

        ' Only CRLF line breaks separate lines, so a file using bare LF stays one element and
        ' fails the header check.
        tText = Split(tFileText, vbCrLf)
        tStreamRd.Close()
        ' The header text only has to appear somewhere in the first line, in any letter case.
        If InStr(tText(0), "ostja;arve nr.;arve summa;valuuta") = 0 Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrInvalidFile), mbecOk + mbecCritical, "", "", 0)
            GoTo L_Exit
        End If

        ' The data rows end at the first blank line or at a line starting with "Faktooringarvete".
        ' For example, a header at 0, data at 1 to 3 and a blank at 4 give tRowCount = 3. If no
        ' terminator is found, every line after the header is a data row.
        tRowCount = UBound(tText)
        For tRowNum = 1 To UBound(tText)
            If Trim(tText(tRowNum)) = "" Or Left(tText(tRowNum), 16) = "Faktooringarvete" Then
                tRowCount = tRowNum - 1
                Exit For
            End If

        Next


        ' A nonzero count is true. For example, 4 rows give a progress step of 25, and 0 rows,
        ' such as a blank second line or a header-only file, stop with a message.
        If tRowCount Then
            tProgStep = 100 / tRowCount
            tProgPos = 1
        Else
            mCallback.MsgBox(0, SStr(safStrings.str_ErrNoCorrectRows), mbecCritical, "", "", 0)
            GoTo L_Exit
        End If
        ' Errors are ignored from here until the handler is restored after the dialog, so a failed
        ' lookup leaves values empty instead of aborting.
        On Error Resume Next
        ' A False reply from either notification ends the import without success.
        If Not mCallback.Notify(1, enuSAFNotifies.saNotifyProgressMax, "", tRowCount) Then GoTo L_Exit
        If Not mCallback.Notify(1, enuSAFNotifies.saNotifyProgress, "", 1) Then GoTo L_Exit


        tOwnerCompanyID = CStr(mSAFConnect.GetOption(mSAFConnect.UserID, "Owner", "GRCompany", "", False))
        ' Loads the owner company's bank accounts, which the dialog offers by name.
        tRS2 = mSAFConnect.Parent.InitObject("SELECT ID, BANKACCNO,NAME from GRBankAccount WHERE IDGRCOMPANY=" & tOwnerCompanyID, "", "", "", SAFRecordSetType.saReadOnly)
        If tRS2 IsNot Nothing Then
            If Not tRS2.EOF Then
                tRS2.FirstRec()
                While Not tRS2.EOF
                    ' The configured account's name becomes the dialog's default choice.
                    If CInt(tRS2.Field("ID")) = mDocAccountID Then
                        tDocAccount = tRS2.Field("Name")

                    End If
                    ' The array grows by one element per record, so tDocAccN ends with every
                    ' account name in recordset order.
                    ReDim Preserve tDocAccN(i)
                    tDocAccN(i) = tRS2.Field("NAME")
                    i += 1
                    tRS2.NextRec()
                End While
            End If
        End If

        If tUseFactPartner Then
            ' All companies are loaded so the user can choose any code; the recordset is kept for
            ' the lookup after the dialog.
            tRSFP = mSAFConnect.Parent.InitObject("Select Code,Name,ID From GRCOMPANY", "", "", "", SAFRecordSetType.saReadOnly)
            If tRSFP IsNot Nothing Then
                If Not tRSFP.EOF Then
                    tRSFP.FirstRec()
                    While Not tRSFP.EOF
                        ' The configured factoring partner's code becomes the default choice.
                        If CInt(tRSFP.Field("ID")) = mFactPartnerID Then tFPCode = tRSFP.Field("Code")
                        ReDim Preserve tFPArr1(tFPCount)
                        tFPArr1(tFPCount) = tRSFP.Field("Code")
                        tFPCount += 1
                        tRSFP.NextRec()
                    End While
                End If
            End If

        End If
        ' Both lists are select-only and must-exist, so the dialog can only return a name or code
        ' taken from them.
        tParam = mSAFConnect.Parent.newISAFParams()
        With tParam
            ParamsValue(tParam, "grbankaccount") = tDocAccN
            If tDocAccount <> "" Then
                ParamsValue(tParam, "grbankaccount", "DefaultValue") = tDocAccount
            End If
            ParamsValue(tParam, "grbankaccount", "mustexist") = True
            ParamsValue(tParam, "grbankaccount", "selectonly") = True


            If tUseFactPartner Then
                ParamsValue(tParam, "factpartner") = tFPArr1
                If tFPCode <> "" Then
                    ParamsValue(tParam, "factpartner", "DefaultValue") = tFPCode
                End If
                ParamsValue(tParam, "factpartner", "mustexist") = True
                ParamsValue(tParam, "factpartner", "selectonly") = True
                ParamsValue(tParam, "NoIco") = True

            End If
        End With

        ' Dialog 123 asks for the bank account and, if used, the factoring partner; a negative
        ' answer ends the import.
        If mCallback.InputBox(123, tParam, mbecYesNo, "") Then
            On Error Resume Next
            ' Quotes are doubled for the find expression, and the first account with the chosen
            ' name supplies IDOwnerBAcc for every voucher.
            tRS2.Find("NAME='" & Replace(CStr(ParamsValue(tParam, "grbankaccount")), "'", "''") & "'", SAFFindDirectionEnum.saFindForward)
            tOwnerBAccID = tRS2.Field("ID")
            tRS2 = Nothing
            If tUseFactPartner Then
                ' The chosen code selects the partner whose ID and name replace the configured
                ' factoring partner for this import.
                tRSFP.Find("CODE='" & Replace(CStr(ParamsValue(tParam, "factpartner")), "'", "''") & "'", SAFFindDirectionEnum.saFindForward)
                tFactPartnerID = tRSFP.Field("ID")
                tFactPartnerName = tRSFP.Field("Name")
                tRSFP = Nothing
            End If
        Else
            GoTo L_Exit
        End If
        On Error GoTo M_Err
        ' Columns used: 0 buyer, 1 document number, 2 invoice total, 3 currency code, 4 invoice
        ' date and 9 paid amount. A line with fewer than ten fields raises an error that ends the
        ' import through M_Err.
        For tRowNum = 1 To tRowCount
            tArr = Split(tText(tRowNum), ";")
            tCurrDate = Today
            tBuyerName = Trim(tArr(0))
            tSourceDocNo = Trim(tArr(1))
            tInvDate = Trim(tArr(4))
            ' Lines with no document number or date are skipped silently and are not reported as
            ' errors.
            If tSourceDocNo = "" Or tInvDate = "" Then GoTo L_Next

            ' Commas are stripped as thousands separators, so "1,234.50" becomes "1234.50".
            tArr(2) = Replace(tArr(2), ",", "")

            ' The dot is then replaced by whatever Vb6Format(0, "#.") yields before CDbl parses
            ' the text.
            tAmount = CDbl(Replace(Trim(tArr(2)), ".", Vb6Format(0, "#.")))
            tCurrSign = Trim(tArr(3))
            tArr(9) = Replace(tArr(9), ",", "")
            ' Column 9 is parsed the same way; it becomes the row amount, while column 2 is only
            ' used to find the invoice.
            tRowAmount = CDbl(Replace(Trim(tArr(9)), ".", Vb6Format(0, "#.")))

            tProgPos = tProgPos + 1

            ' tProgPos starts at 1 and is raised first, so with a step of 25 the first row shows
            ' 25%. A False reply skips only this row.
            If Not mCallback.Notify(1, enuSAFNotifies.saNotifyProgress, SStr(safStrings.str_Import) & Vb6Format(tProgStep * (tProgPos - 1), "###") & "%", Nothing) Then GoTo L_Next


            tErrMsg = SStr(safStrings.str_ErrOpenGRCurrency)
            ' With no currency recordset the whole import stops; a code with no match is not
            ' checked here.
            tRSCurrency = mSAFConnect.Parent.InitObject("Select ID from GRCurrency where CODE='" & Replace(tCurrSign, "'", "''") & "'", "", "", "", SAFRecordSetType.saReadOnly)
            If tRSCurrency Is Nothing Then
                mCallback.MsgBox(1, SStr(safStrings.str_ErrOpenGRCurrency), mbecOk + mbecCritical, "", "", 0)
                GoTo L_Exit
            Else
                tCurrencyID = tRSCurrency.Field("ID")
                tRSCurrency = Nothing
                tErrMsg = SStr(safStrings.str_ErrDataError)
            End If

            ' Invoices in state 'F' are excluded, and the total, document number and date must all
            ' match.
            If tInvDate <> "" And tSourceDocNo <> "" Then
                tSQL = "Select ID,IDPartner,PartnerName, PartnerAddr " &
                       "from SDINVOICE " &
                       "where DocState<>'F' " &
                       "and TotalAmount=" & SQLDouble(tAmount) &
                       " and Sourcedocno='" & Replace(tSourceDocNo, "'", "''") &
                       "' and DocDate=" & SQLDate(CDate(tInvDate), False, True)
                tRS1 = mSAFConnect.Parent.InitObject(tSQL, "", "", "", SAFRecordSetType.saReadOnly)
                ' An unmatched line is only reported; nothing is written to the database for it.
                If tRS1.EOF Then
                    ' The heading is added only once, and each unmatched line follows it as
                    ' "docno;date;amount;buyer".
                    If InStr(tErrText, SStr(safStrings.str_SampoDontExist)) = 0 Then
                        tErrText = tErrText & vbCrLf & SStr(safStrings.str_SampoDontExist) & vbCrLf
                    End If

                    tErrText = tErrText & tSourceDocNo & ";" & tInvDate & ";" & CStr(tAmount) & ";" & tBuyerName & vbCrLf
                Else
                    ' If several invoices match, only the first one is used.
                    tRS1.FirstRec()

                    tInvoiceID = CInt(CStr(tRS1.Field("ID")))

                    tIDPartner = tRS1.Field("IDPartner")

                    tPartnerName = tRS1.Field("PartnerName")
                    tPartnerAddr = tRS1.Field("PartnerAddr")
                    ' A new voucher is created only when this row has none and no
                    ' factoring-partner voucher exists yet.
                    If Not tVoucherAdded Then
                        If Not tPartnerVoucherExists Then

                            ' The "1=0" filter opens an empty updateable set, used only to add the
                            ' new voucher.
                            tRS = mSAFConnect.Parent.InitObject("VDBank", "", "1=0", "", SAFRecordSetType.saUpdateable)
                            With tRS
                                ' Logging is suspended while the header is saved, and the add is
                                ' logged explicitly below when auditing for "VDBank" returns 8.
                                .Execute("DisableLogging", Nothing, 0)
                                .AddNew()
                                If tUseFactPartner Then

                                    ' With a factoring partner, the voucher carries that partner
                                    ' instead of the invoice's partner, and no address is set.
                                    .Field("IDPartner") = tFactPartnerID
                                    .Field("PartnerName") = tFactPartnerName
                                Else

                                    .Field("IDPartner") = tIDPartner
                                    .Field("PartnerName") = tPartnerName
                                    .Field("PartnerAddr") = tPartnerAddr
                                End If
                                .Field("IDGRCurrency") = tCurrencyID
                                .Field("DocDate") = CDate(tCurrDate)
                                .Field("DealDate") = CDate(tCurrDate)
                                .Field("IsOutGo") = False

                                .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                                .Field("IDSAFUser") = mSAFConnect.UserID
                                .Field("IDGRDocType") = mDocTypeID
                                .Field("IDGRDocSeries") = mDocSeriesID
                                .Field("DocName") = "VDBank"
                                ' The bank account chosen in the dialog; under Resume Next it
                                ' stays empty if the find failed.
                                .Field("IDOwnerBAcc") = tOwnerBAccID

                                .Update()
                                ' The saved voucher's ID links every row inserted below; if
                                ' validation fails, the error text goes to M_Err.
                                tID = .Field("ID")
                                If .IsValid Then
                                    If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                                        mSAFConnect.WriteLog(LogActionEnum.saAdd1, "VDBank", tID, "VDBank Added ID:" & CStr(tID) & vbCrLf & "From: " & "Factoring", "", 0)
                                    End If
                                Else
                                    tErrMsg = CStr(.Attributes(ISAFObjectAttributeEnum.saErrorText))
                                    GoTo M_Err
                                End If
                                .Execute("EnableLogging", Nothing, 0)

                                ' tRC is only tested for Nothing; it gates the row insert below so
                                ' rows are added only after a voucher exists.
                                tRC = tRS.Field("VDVoucherRow")
                                If tUseFactPartner Then
                                    tPartnerVoucherExists = True
                                End If
                                tVoucherAdded = True
                            End With
                        End If
                    End If
                    ' Explanation reads "docno, date, amount, buyer"; for example "A17,
                    ' 01.02.2020, 150, Buyer".
                    If Not tRC Is Nothing Then
                        tExplanation = tSourceDocNo & ", " &
                                    tInvDate & ", " &
                                    tAmount & ", " &
                                    tBuyerName

                        ' It is wrapped as an SQL string literal with embedded quotes doubled.
                        tExplanation = "'" & Replace(tExplanation, "'", "''") & "'"

                        If tRowsFromSourceDoc Then
                            GoTo L_Exit
                        Else
                            ' One row per matched invoice is copied from SDInvoice: the invoice
                            ' becomes IDSourceDoc, and its partner and account fill IDGRCompany
                            ' and IDBRAccount. A currency ID of 0 is stored as NULL.
                            mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, IDSourceDoc, Amount, IDGRCurrency, IDGRCompany, IDBRAccount" &
                                tINSERTRegisters & ") SELECT " &
                                CStr(tID) & ", " &
                                CStr(tInvoiceID) & ", " &
                                tExplanation & ", " &
                                "D.ID, " &
                                SQLDouble(tRowAmount) & ", " &
                                If(tCurrencyID = 0, "NULL", tCurrencyID) & ", " &
                                "D.IDPartner, D.IDBRAccount" &
                                tSELECTRegistersD &
                                " FROM SDInvoice D" &
                                " WHERE D.ID=" & CStr(tInvoiceID), SQLExecuteEnum.saSQLExecDelInsert)

                        End If
                    End If
                End If
                ' The flag is cleared after every row, so without a factoring partner each matched
                ' line gets its own bank voucher. With a partner, tPartnerVoucherExists stays True after the
                ' first voucher, so all matched lines go into that one voucher.
                tVoucherAdded = False
                On Error GoTo M_Err
                tRS1 = Nothing
            Else
                mCallback.MsgBox(1, SStr(safStrings.str_ErrInvalidFile), mbecOk + mbecCritical, "", "", 0)
                GoTo L_Exit
            End If
            tPartnerName = ""
            tAmount = 0
            tInvDate = ""
            tSourceDocNo = ""
            tBuyerName = ""
            tRowAmount = 0
            tInvoiceID = 0

            ' Without a factoring partner, AfterUpdate runs after each row on the latest voucher,
            ' once any voucher exists, including rows that did not match.
            If Not tUseFactPartner Then
                If Not tRS Is Nothing Then

                    tParam = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(tParam, "ID", "1") = tRS.Field("ID")
                    tRS.Execute("AfterUpdate", tParam, 0)
                    tParam = Nothing

                End If
            End If
L_Next:
        Next

        ' With a factoring partner, the single voucher gets AfterUpdate once, after all rows have
        ' been added.
        If tUseFactPartner Then
            If Not tRS Is Nothing Then
                tParam = mSAFConnect.Parent.newISAFParams()
                ParamsValue(tParam, "ID", "1") = tRS.Field("ID")
                tRS.Execute("AfterUpdate", tParam, 0)
                tParam = Nothing

            End If
        End If
        ' Forces the progress bar to its maximum before the final 100% message.
        tProgPos = tRowCount
        If Not mCallback.Notify(1, enuSAFNotifies.saNotifyProgress, SStr(safStrings.str_ImportOk) & Vb6Format(100, " ###") & "%", tProgPos) Then GoTo L_Exit

        ' Success is marked before the error report, so unmatched lines do not make the import
        ' fail.
        tImportSucceeded = True

        ' Drops the last CRLF so the report does not end with an empty line.
        If Right(tErrText, 2) = vbCrLf Then
            tErrText = Left(tErrText, Len(tErrText) - 2)
        End If
        tErrMsg = tErrText
        If Trim(tErrText) = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.saNotifyHTML, " ", Nothing)
                mCallback.MsgBox(124, SStr(safStrings.str_ImportOk), mbecNone, "", "", 0)
            End If
        Else
            ' For "pay.csv" the report goes to "pay.res.err", replacing any earlier report.
            tStreamWr = New StreamWriter(Left(FileName, Len(FileName) - 3) & "res.err")
            tStreamWr.WriteLine("****** " & "Errors" & " " & Today & " " & TimeOfDay & " ******" & vbCrLf & tErrMsg)
            tStreamWr.Close()

            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.saNotifyMessage, "", Nothing)
                ' The unmatched lines are also shown in a modal form, which is disposed after it
                ' closes.
                tOpenForm = New frmImpMessagesBase()
                tOpenForm.Messages = tErrText
                tOpenForm.Text = SStr(safStrings.str_MesFormCaption)
                tOpenForm.ShowDialog()
                tOpenForm.Dispose()
                tOpenForm = Nothing
            End If
        End If

        ' Clearing tErrMsg lets normal completion fall through M_Err without logging anything.
        tErrMsg = ""
' This is also reached by GoTo without a runtime error, in which case tMsg is empty and only
' tErrMsg is reported.
M_Err:
        ' When reached by GoTo without an error, Err.Description is empty.
        tMsg = Err.Description

        On Error Resume Next
        If tErrMsg <> "" Then
            ' For "pay.csv" errors are appended to "pay.errlog", so earlier runs are kept.
            tStreamWr = New StreamWriter(Left(FileName, Len(FileName) - 3) & "errlog", True)
            tStreamWr.WriteLine("****** " & "Errors" & " " & Today & " " & TimeOfDay & " ******" & vbCrLf & tErrMsg & vbCrLf & tMsg)
            tStreamWr.Close()

            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.saNotifyHTML, " ", Nothing)
                mCallback.MsgBox(124, tErrMsg & vbCrLf & tMsg, mbecOk + mbecCritical, "", "", 0)
            End If
        End If
L_Exit:
        ' Errors are ignored during cleanup, and the error state is cleared so it does not reach
        ' the caller.
        On Error Resume Next
        tParam = Nothing
        tRS = Nothing
        tRC = Nothing
        tRS1 = Nothing
        Err.Clear()
        ' Returns True only when the row loop and the final progress notification completed.
        ISAFImportExportNET_ImportData = tImportSucceeded
    End Function

    ''' <summary>
    ''' No export is done; it always returns Nothing.
    ''' </summary>
    Public Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Return Nothing
    End Function

    ''' <summary>
    ''' Auto-implemented plugin properties with no logic behind them.
    ''' </summary>
    Public Property IsNETPlugin() As Boolean Implements ISAFPlugin.IsNETPlugin
    Public Property Mode() As String Implements ISAFPlugin.Mode

    ''' <summary>
    ''' The empty body returns the Boolean default, False.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFPlugin.SetOptions

    End Function
End Class
