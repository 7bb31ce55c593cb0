' Imports a factoring advance list from an XML file and books matched advances as bank-in vouchers
' with rows. ImportData first reads the user options and the Pmt header. A first pass over each
' Adv_Buyer/Adv node looks up the invoice in SDINVOICE and writes the result back into the
' in-memory XML, adding an Error flag and the invoice fields to each node. It also collects the
' matched partner IDs. After the user picks a bank account, a second pass creates one VDBank
' document per partner and inserts voucher rows with SQL, reading the data that the first pass
' stored on the nodes. Unmatched advances go into a semicolon-separated report; runtime errors go
' through fMyEnd to a log; every exit after the connection check passes through Cleanup, which
' returns ImportOk. Option Compare Text makes every string comparison here case-insensitive,
' including node names, "Yes"/"No" flags and currency codes.
Option Compare Text

Imports System.Xml
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper.VB6Helper

''' <summary>
''' ImportData calls mCallback.MsgBox and Notify without a null check on most paths, so Callback
''' must be assigned before ImportData runs.
''' </summary>
Public Class SwedFactImp
    Implements SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' The only channel to the user: message boxes, gauge and progress notifications through
    ''' Notify, and the bank-account InputBox dialog.
    ''' </summary>
    Private mCallback As SAFTypeLibNET.ISAFCallback
    ''' <summary>
    ''' Created in the constructor, which adds the NeedLicense entry, so the entry is already
    ''' present when Properties is first read.
    ''' </summary>
    Private mProperties As SAFParamsTypeLib.ISAFParams

    ''' <summary>
    ''' Holds the connection passed to ImportData for the length of the run; all option reads,
    ''' queries and SQL inserts go through it.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect

    ''' <summary>
    ''' Together with mDocSeriesID and mDocAccountID, read from the user options stored under
    ''' mDocName; a value of 0 means unset and stops the import before the file is opened.
    ''' </summary>
    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer
    Private mDocAccountID As Integer
    Private mDocName As String
    ''' <summary>
    ''' A fraction used as a relative tolerance on TotalAmountBase when the exact invoice match
    ''' fails. Example: 0.01 with InvAmt_E 1000 searches strictly between 990 and 1010.
    ''' </summary>
    Private mBalanceAllowedError As Double


    ''' <summary>
    ''' Write-only: the plugin keeps the callback but never gives it back out.
    ''' </summary>
    Private WriteOnly Property _Callback As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal value As SAFTypeLibNET.ISAFCallback)
            mCallback = value
        End Set
    End Property

    ''' <summary>
    ''' The mask comes from the UI string table, so it follows the current language resources.
    ''' </summary>
    Private ReadOnly Property _ImportFileMask As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            _ImportFileMask = UIStrings.SStr(UIStrings.safStrings.strFileMask, "", "")
        End Get
    End Property

    Private Property _Properties As SAFParamsTypeLib.ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
        Get
            _Properties = mProperties
        End Get
        Set(ByVal value As SAFParamsTypeLib.ISAFParams)
            mProperties = value
        End Set
    End Property

''' <summary>
''' Runs once from New, so mProperties exists before the host can read Properties.
''' </summary>
Private Sub Class_Initialize_Renamed()
    mProperties = CreateParams()

    SAFServFunctions.ParamsValue(mProperties, "NeedLicense") = 41
End Sub
''' <summary>
''' Delegates all setup to Class_Initialize_Renamed.
''' </summary>
Public Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
End Sub
Private Sub Class_Terminate_Renamed()
    mProperties = Nothing
End Sub
    ''' <summary>
    ''' Returns ImportOk as an Object: True only when both passes finish and the final progress
    ''' notification is accepted. User cancellation, bad XML and runtime errors all return False. A
    ''' missing connection returns Nothing because it exits before Cleanup. The XML file itself is
    ''' only read; the Error and invoice nodes added to it live in memory and are dropped at
    ''' Cleanup.
    ''' </summary>
    Private Function SAFPluginNET_ISAFImportExportNET_ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData

        Dim I As Integer
        Dim VoucherCreated As Boolean
        Dim AccountChosen As Boolean
        Dim aVdBID As Integer

        Dim PercentPerStep As Double, ProgressPos As Double
        Dim ExchRate As Double, fRate As Double

        Dim Message As String
        Dim strNotFound As String = ""

        Dim objBuyerName As String = ""
        Dim objPmtAmt As String = ""

        Dim fMyXML As XmlDocument
        Dim RootNode As XmlElement, FirstNode As XmlElement
        Dim ChildNod As XmlElement, NodListChild As XmlElement
        Dim Pam As SAFParamsTypeLib.ISAFParams
        Dim objTmpSAFObjectC As SAFTypeLibNET.ISAFObject

        Dim strAccountName As String = ""
        Dim RS1 As SAFTypeLibNET.ISAFObject
        Dim objRS2 As SAFTypeLibNET.ISAFObject

        Dim objGRCompany As String
        Dim objNrRowsB As Integer
        Dim strBankAccountNames(-1) As String

        Dim objAdvNo As String, objAdvCurr As String = "", valFXFee As Double
        Dim objInvDate As String, objPmtDate As String, objBatchNo As String = "", objPmtNr As String
        Dim objInvDueDate As String = "", objAdvCalc As String = ""
        Dim objAdvComm As Double, objAdvCommVat As Double, objAdvPaid As Double, objTotalAdv As Double
        Dim valFXFeeVat As Double, objCurrRate As Double, objSourceDocCur As String
        Dim objAmtTotalC As Double, objInvAmtE As Double, strInvCcy As String, strPmtCcy As String
        Dim objAmtTotalD As Double, objAmtTotalBase As Double
        Dim strCurrencyID As String
        Dim valFXFeeFound As Boolean
        Dim FeeArticleID As Integer

        Dim hshPartner As HashSet(Of Integer)

        Dim oDBank As SAFTypeLibNET.ISAFObject = Nothing
        Dim oDbankR As SAFTypeLibNET.ISAFObject = Nothing
        Dim objExtraLogger As System.IO.StreamWriter
        Dim ImportOk As Boolean
        Dim strBankAccountID As String
        Dim PartnerID As Integer

        Dim fMyErr As String
        ' Any unhandled runtime error jumps to fMyEnd, which logs and shows the current Message
        ' plus the error text. For that reason Message is set to a step-specific text before each
        ' risky step.
        On Error GoTo fMyEnd

        ' Stored in the field rather than used as a local, so the rest of the plugin works on the
        ' same connection.
        mSAFConnect = SAFConnect

        If mSAFConnect Is Nothing Then Exit Function

        hshPartner = New HashSet(Of Integer)
        ' The name serves both as the option key for the lookups below and as the form name
        ' translated into the error message prefixes.
        mDocName = "VDBankIn"
        'get import options
        mDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAdvDocType", 0, False)
        ' FactAdvDocSeries and FactAccount are read per user. FactAccount only sets which bank
        ' account is offered as the default in the dialog.
        mDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAdvDocSeries", 0, False)
        mDocAccountID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAccount", 0, False)

        On Error Resume Next
        ' Replacing "." with the locale decimal separator (what formatting 0 with "#." yields)
        ' lets a value like "0.02" convert on a comma locale. Under Resume Next, a failed
        ' conversion is swallowed and the field keeps its current value: 0 on a fresh instance, or
        ' the value from the previous run.
        mBalanceAllowedError = Replace(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactBalanceDiff", 0, False), ".", Vb6Format(0, "#."))
        Err.Clear()
        On Error GoTo fMyEnd

        ' RegistersFromSourceDoc is read as a global option (user 0), while RowsFromSourceDoc is
        ' read per user.
        tRegistersFromSourceDoc = mSAFConnect.GetUserOption(0, "VDVoucher", "RegistersFromSourceDoc", 0, False)
        tRowsFromSourceDoc = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "RowsFromSourceDoc", 0, False)
        ' With RowsFromSourceDoc enabled, the import refuses to run and exits through Cleanup
        ' before the file is touched.
        If tRowsFromSourceDoc = True Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrRowsFromSourceDoc), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
            GoTo Cleanup
        End If
        ' When enabled, the register column lists are appended to the INSERT column list, and the
        ' D-prefixed list to the SELECT. Each voucher row then copies the project, department,
        ' store, worker and register values from the matched invoice. Both lists must stay in the
        ' same column order.
        If tRegistersFromSourceDoc = True Then
            tINSERTRegisters = ", IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
            tSELECTRegistersD = ", D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDWorker, D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5"
            tSELECTRegistersR = ", R.IDGRProject, R.IDGRDepartment, R.IDDRStore, D.IDWorker, R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5"
        End If

        'verify import options
        If mDocTypeID = 0 Then
            ' Only the first missing option is reported; jumping to fMyEnd writes it to the errlog
            ' file and shows it.
            Message = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safFormName, SAFTypeLibNET.SAFLanguageEnum.safCurrentLanguage) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrDocTypeMissing)
            GoTo fMyEnd
        ElseIf mDocSeriesID = 0 Then
            Message = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safFormName, SAFTypeLibNET.SAFLanguageEnum.safCurrentLanguage) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrDocSeriesMissing)
            GoTo fMyEnd
        ElseIf mDocAccountID = 0 Then
            Message = mSAFConnect.Parent.Translate(mDocName, SAFTypeLibNET.SAFLanguageEnum.safFormName, SAFTypeLibNET.SAFLanguageEnum.safCurrentLanguage) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrDocAccountMissing)
            GoTo fMyEnd
        End If

        'get the media file
        Message = UIStrings.SStr(UIStrings.safStrings.str_ErrOpenFile)

        ' Message already holds the open-file text, so a failure here is reported as a file
        ' problem.
        fMyXML = New XmlDocument

        On Error Resume Next
        ' Resume Next is active only for the load, so a missing file or malformed XML shows a load
        ' message instead of going to fMyEnd.
        fMyXML.Load(FileName)

        If Err.Number <> 0 Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrLoadingXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
            GoTo Cleanup
        End If
        On Error GoTo fMyEnd

        ' The root element's name is not checked; only its Pmt and LIST_ADV_BUYER children are
        ' looked up.
        RootNode = fMyXML.DocumentElement

        ' loop the XML file & validate the codes
        FirstNode = RootNode.SelectSingleNode("Pmt")

        ' The Pmt header needs PmtCcy, PmtNr and PmtDate. PmtAmt is optional and only appears in
        ' the not-found report.
        If FirstNode Is Nothing Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
            GoTo Cleanup
        Else
            ChildNod = FirstNode.SelectSingleNode("PmtCcy")

            If ChildNod Is Nothing Then
                mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
                GoTo Cleanup

            Else
                strPmtCcy = ChildNod.InnerText
                ChildNod = Nothing
                Message = UIStrings.SStr(UIStrings.safStrings.str_ErrOpenGRCurrency)

                ' The payment currency code is looked up in GRCurrency with apostrophes doubled.
                ' Its ID becomes IDGRCurrency on every voucher and voucher row.
                objTmpSAFObjectC = mSAFConnect.Parent.InitObject("Select ID from GRCurrency where CODE='" & Replace(strPmtCcy, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSQLRecordSet)

                If objTmpSAFObjectC Is Nothing Then
                    mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrOpenGRCurrency), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
                    GoTo Cleanup
                Else
                    strCurrencyID = objTmpSAFObjectC.Field("ID")
                    objTmpSAFObjectC = Nothing

                    ' From here on, unexpected errors are reported as a data error.
                    Message = UIStrings.SStr(UIStrings.safStrings.str_ErrDataError)
                End If

            End If
            ChildNod = FirstNode.SelectSingleNode("PmtNr")

            If ChildNod Is Nothing Then
                mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
                GoTo Cleanup
            Else
                ' PmtNr becomes SourceDocNo of each created voucher.
                objPmtNr = ChildNod.InnerText
                ChildNod = Nothing
            End If

            ChildNod = FirstNode.SelectSingleNode("PmtDate")

            If ChildNod Is Nothing Then
                mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
                GoTo Cleanup
            Else
                ' Kept as text and converted with CDate only when a voucher is created, so it must
                ' parse in the current culture.
                objPmtDate = ChildNod.InnerText
                ChildNod = Nothing
            End If
            ' Without PmtAmt the report field stays empty.
            ChildNod = FirstNode.SelectSingleNode("PmtAmt")

            If Not ChildNod Is Nothing Then
                objPmtAmt = ChildNod.InnerText
            End If
        End If

        FirstNode = Nothing

        ' loop the XML file & validate the codes
        FirstNode = RootNode.SelectSingleNode("LIST_ADV_BUYER")

        ' The advance list is required; without it no progress gauge is started.
        If FirstNode Is Nothing Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
            GoTo Cleanup
        Else

            ' loop FirstNode until all occurences have been countered
            For Each ChildNod In FirstNode.ChildNodes
                I = I + ChildNod.ChildNodes.Count
            Next

            If I <> 0 Then
                ' The gauge is sized for two passes over the same nodes, hence I * 2.
                PercentPerStep = 100 / (I * 2)
                ' ProgressPos starts at 2 because one gauge step is added just below. The shown percent is
                ' PercentPerStep * (ProgressPos - 1).
                ProgressPos = 2
            Else
                ' An empty list, or buyers without children, ends the import with a message and no
                ' voucher.
                mCallback.MsgBox(0, UIStrings.SStr(UIStrings.safStrings.str_ErrNoCorrectRows), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
                GoTo Cleanup
            End If


            On Error GoTo fMyEnd
            ' Notify returns False when the user cancels, which exits through Cleanup without a
            ' message.
            If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.safGauge, "", I * 2) Then GoTo Cleanup
            If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.safAdd, "", 1) Then GoTo Cleanup

            FirstNode = FirstNode.FirstChild

            Do

                ' Siblings with other names are skipped without advancing the progress.
                If FirstNode.Name = "Adv_Buyer" Then

                    ' InvBuyerName is required on every buyer even though it only feeds the
                    ' report.
                    ChildNod = FirstNode.SelectSingleNode("InvBuyerName")

                    If ChildNod Is Nothing Then
                        mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
                        GoTo Cleanup
                    Else
                        objBuyerName = ChildNod.InnerText
                        ChildNod = Nothing
                    End If


                    ' Each child must be an element: a comment or other non-element child cannot
                    ' be assigned to NodListChild and ends in fMyEnd.
                    For Each NodListChild In FirstNode.ChildNodes

                        If NodListChild.Name = "Adv" Then


                            ' InvNo is matched against SDINVOICE.SourceDocNo.
                            ChildNod = NodListChild.SelectSingleNode("InvNo")

                            If ChildNod Is Nothing Then
                                mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
                                GoTo Cleanup
                            Else
                                objAdvNo = ChildNod.InnerText
                                ChildNod = Nothing
                            End If

                            ' Kept as text; it must parse as a date for the SQL lookup below.
                            ChildNod = NodListChild.SelectSingleNode("InvDate")

                            If ChildNod Is Nothing Then
                                mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
                                GoTo Cleanup
                            Else
                                objInvDate = ChildNod.InnerText
                                ChildNod = Nothing
                            End If


                            ' With no InvCcy, the base currency in force on the invoice date is
                            ' used, or today's if the date does not parse.
                            ChildNod = NodListChild.SelectSingleNode("InvCcy")
                            If ChildNod Is Nothing Then
                                If IsDate(objInvDate) Then
                                    strInvCcy = SAFServFunctions.BaseCurrencyCode(mSAFConnect, CDate(objInvDate))
                                Else
                                    strInvCcy = SAFServFunctions.BaseCurrencyCode(mSAFConnect, Today)
                                End If
                            Else
                                strInvCcy = ChildNod.InnerText
                                ChildNod = Nothing
                            End If

                            ChildNod = NodListChild.SelectSingleNode("InvAmt")

                            If ChildNod Is Nothing Then
                                mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
                                GoTo Cleanup
                            Else
                                ' InvAmt is the amount in invoice currency, used for the exact
                                ' match on TotalAmount.
                                objAmtTotalC = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))
                                ChildNod = Nothing
                            End If

                            ChildNod = NodListChild.SelectSingleNode("InvAmt_E")

                            If ChildNod Is Nothing Then
                                mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
                                GoTo Cleanup
                            Else
                                ' InvAmt_E is the base-currency amount, used only by the tolerance
                                ' match.
                                objInvAmtE = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))
                                ChildNod = Nothing
                            End If


                            ' Blank InvDate or InvNo stops the whole import rather than skipping
                            ' the single advance.
                            If objInvDate <> "" And objAdvNo <> "" Then

                                ' The first lookup needs an exact TotalAmount, the same source
                                ' document number and the same document date. Invoices with
                                ' DocState 'F' are excluded.
                                RS1 = mSAFConnect.Parent.InitObject("Select ID,IDPartner,PartnerName, PartnerAddr, IDGRCURRENCY, TotalAmount, TotalAmountBase, ExchangeRate from SDINVOICE where DocState<>'F' and TotalAmount=" & SAFServFunctions.SQLDouble(objAmtTotalC) & " and Sourcedocno='" & Replace(objAdvNo, "'", "''") & "' and docdate=" & SAFServFunctions.SQLDate(CDate(objInvDate), False, True), "", "", "", SAFTypeLibNET.SAFRecordSetType.safSQLReadOnly)

                                If RS1.EOF Then
                                    ' The fallback drops the exact amount and accepts a
                                    ' TotalAmountBase strictly inside InvAmt_E ± InvAmt_E ×
                                    ' tolerance. With a tolerance of 0 the bounds coincide, so
                                    ' this lookup finds nothing.
                                    RS1 = mSAFConnect.Parent.InitObject("Select ID,IDPartner,PartnerName,PartnerAddr,TotalAmount, TotalAmountBase, IDGRCURRENCY, ExchangeRate from SDINVOICE where DocState<>'F' and TotalAmountBase<" & SAFServFunctions.SQLDouble((objInvAmtE + (objInvAmtE * mBalanceAllowedError))) & " and TotalAmountBase>" & SAFServFunctions.SQLDouble((objInvAmtE - (objInvAmtE * mBalanceAllowedError))) & " and Sourcedocno='" & Replace(objAdvNo, "'", "''") & "' and docdate=" & SAFServFunctions.SQLDate(CDate(objInvDate), False, True), "", "", "", SAFTypeLibNET.SAFRecordSetType.safSQLReadOnly)
                                End If

                                ' Unmatched: Error=Yes is appended to the node so the second pass
                                ' skips it. The node's children are then walked to gather the
                                ' optional fields for the report.
                                If RS1.EOF Then

                                    ChildNod = fMyXML.CreateNode(XmlNodeType.Element, "Error", "")

                                    ChildNod.InnerText = "Yes"
                                    NodListChild.AppendChild(ChildNod)
                                    ' Every child of the Adv node is visited in document order. A
                                    ' repeated element name leaves the last value in the report.
                                    ChildNod = NodListChild.FirstChild

                                    Do
                                        Select Case ChildNod.Name
                                            Case "InvBatchNo" : objBatchNo = ChildNod.InnerText
                                            Case "InvCcy" : objAdvCurr = ChildNod.InnerText
                                            Case "InvDueDate" : objInvDueDate = ChildNod.InnerText
                                            Case "InvAdvCalc" : objAdvCalc = ChildNod.InnerText
                                            Case "InvComm" : objAdvComm = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))
                                            Case "InvCommVat" : objAdvCommVat = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))
                                            Case "InvAdvPaid" : objAdvPaid = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))
                                            Case "InvBuyerName" : objBuyerName = ChildNod.InnerText

                                        End Select
                                        ChildNod = ChildNod.NextSibling

                                    Loop Until ChildNod Is Nothing

                                    ' The header text is added only before the first unmatched
                                    ' line.
                                    If strNotFound = "" Then strNotFound = UIStrings.SStr(UIStrings.safStrings.str_DontExist) & vbCrLf
                                    ' Each unmatched advance adds one line of 15
                                    ' semicolon-separated fields: payment header, advance and
                                    ' buyer data, then amounts. Numeric amounts print in the
                                    ' current locale, so a comma locale shows 1000,5.
                                    strNotFound = strNotFound & strPmtCcy & ";" & objPmtNr & ";" & objPmtDate & ";" & objPmtAmt & ";" & objAdvNo & ";" & objBatchNo & ";" & objAdvCurr & ";" & objBuyerName & ";" & objInvDate & ";" & objInvDueDate & ";" & objAmtTotalC & ";" & objAdvCalc & ";" & objAdvComm & ";" & objAdvCommVat & ";" & objAdvPaid & vbCrLf

                                Else

                                    ' Matched: Error=No plus the invoice fields are appended. The
                                    ' second pass reads IDInvoice, IDPartner, names, totals,
                                    ' ExchangeRate and SourceDocCur from these nodes instead of
                                    ' querying again.
                                    ChildNod = fMyXML.CreateNode(XmlNodeType.Element, "Error", "")

                                    ChildNod.InnerText = "No"
                                    NodListChild.AppendChild(ChildNod)

                                    ' If both the exact and the fallback lookup return several
                                    ' invoices, the first record wins.
                                    RS1.FirstRec()
                                    ChildNod = fMyXML.CreateNode(XmlNodeType.Element, "IDInvoice", "")

                                    ChildNod.InnerText = RS1.Field("ID")
                                    NodListChild.AppendChild(ChildNod)
                                    ChildNod = fMyXML.CreateNode(XmlNodeType.Element, "IDPartner", "")

                                    ChildNod.InnerText = RS1.Field("IDPartner")
                                    NodListChild.AppendChild(ChildNod)
                                    ChildNod = fMyXML.CreateNode(XmlNodeType.Element, "PartnerName", "")
                                    ChildNod.InnerText = RS1.Field("PartnerName")
                                    NodListChild.AppendChild(ChildNod)

                                    ChildNod = fMyXML.CreateNode(XmlNodeType.Element, "PartnerAddr", "")
                                    ChildNod.InnerText = RS1.Field("PartnerAddr")
                                    NodListChild.AppendChild(ChildNod)

                                    ChildNod = fMyXML.CreateNode(XmlNodeType.Element, "TotalAmount", "")
                                    ChildNod.InnerText = RS1.Field("TotalAmount")
                                    NodListChild.AppendChild(ChildNod)

                                    ChildNod = fMyXML.CreateNode(XmlNodeType.Element, "TotalAmountBase", "")
                                    ChildNod.InnerText = RS1.Field("TotalAmountBase")
                                    NodListChild.AppendChild(ChildNod)

                                    ChildNod = fMyXML.CreateNode(XmlNodeType.Element, "ExchangeRate", "")
                                    ChildNod.InnerText = RS1.Field("ExchangeRate")
                                    NodListChild.AppendChild(ChildNod)

                                    ChildNod = fMyXML.CreateNode(XmlNodeType.Element, "SourceDocCur", "")
                                    ' The invoice currency code is stored as SourceDocCur, so the
                                    ' second pass can compare codes with InvCcy and PmtCcy without
                                    ' another lookup.
                                    objTmpSAFObjectC = mSAFConnect.Parent.InitObject("Select CODE from GRCurrency where ID=" & CStr(RS1.Field("IDGRCURRENCY")), "", "", "", SAFTypeLibNET.SAFRecordSetType.safSQLRecordSet)
                                    ChildNod.InnerText = objTmpSAFObjectC.Field("CODE")
                                    NodListChild.AppendChild(ChildNod)
                                    objTmpSAFObjectC = Nothing

                                    On Error Resume Next

                                    ' The set keeps each partner once, so each partner gets
                                    ' exactly one voucher however many of its advances match.
                                    hshPartner.Add(RS1.Field("IDPartner"))
                                    On Error GoTo fMyEnd
                                    RS1 = Nothing

                                End If
                            Else
                                ' Reached when InvDate or InvNo is present but empty.
                                mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.str_ErrXML), SAFTypeLibNET.SAFMsgBoxStyle.msgCritical, "", "", 0)
                                GoTo Cleanup
                            End If
                        End If
                        ' ProgressPos advances once per child of a buyer, Adv or not, so this first pass
                        ' fills about half the gauge.
                        ProgressPos = ProgressPos + 1
                        If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.safAdd, UIStrings.SStr(UIStrings.safStrings.str_ImportStructure) & Vb6Format(PercentPerStep * (ProgressPos - 1), "###") & "%", Nothing) Then GoTo Cleanup

                        ' Clearing these per child keeps optional fields such as InvComm from one
                        ' advance out of the next report line. objBuyerName is kept because it
                        ' belongs to the buyer.
                        objAdvCalc = "" : objBatchNo = "" : objAdvCurr = "" : objAdvComm = 0 : objAdvCommVat = 0 : objAmtTotalC = 0 : objAdvPaid = 0 : objInvDate = "" : objAdvNo = "" : objInvDueDate = ""
                    Next

                End If

                FirstNode = FirstNode.NextSibling
                ' Cleared per buyer; the next buyer's required InvBuyerName sets it again.
                objBuyerName = ""

            Loop Until FirstNode Is Nothing

        End If


        ' The owner company ID is concatenated unquoted into the bank account query, so the option
        ' must be numeric.
        objGRCompany = mSAFConnect.GetOption(mSAFConnect.UserID, "Owner", "GRCompany", "", False)

        ' objRS2 stays open after the loop: the dialog's answer is located in this same recordset
        ' by name.
        objRS2 = mSAFConnect.Parent.InitObject("SELECT ID, BANKACCNO,NAME from GRBankAccount WHERE IDGRCOMPANY=" & objGRCompany, "", "", "", SAFTypeLibNET.SAFRecordSetType.safSQLRecordSet)

        If Not objRS2 Is Nothing Then
            If Not objRS2.EOF Then
                objRS2.FirstRec()
                Do Until objRS2.EOF
                    ' The configured FactAccount becomes the dialog default. strBankAccountNames grows by one
                    ' name per bank account of the company.
                    If CInt(objRS2.Field("ID")) = mDocAccountID Then
                        strAccountName = objRS2.Field("Name")
                    End If
                    ' The array grows one slot per row; it starts with no elements from the (-1)
                    ' declaration.
                    ReDim Preserve strBankAccountNames(objNrRowsB)
                    strBankAccountNames(objNrRowsB) = objRS2.Field("NAME")
                    objNrRowsB = objNrRowsB + 1
                    objRS2.NextRec()
                Loop

            End If
        End If


        Pam = mSAFConnect.Parent.newISAFParams
        Do
            With Pam
                ' The account names become the dialog's choices. mustexist and selectonly limit
                ' the answer to one of them.
                SAFServFunctions.ParamsValue(Pam, "grbankaccount") = strBankAccountNames


                ' The default is set only when FactAccount matched a company bank account.
                If strAccountName <> "" Then SAFServFunctions.ParamsValue(Pam, "grbankaccount", "DefaultValue") = strAccountName


                SAFServFunctions.ParamsValue(Pam, "grbankaccount", "mustexist") = True
                SAFServFunctions.ParamsValue(Pam, "grbankaccount", "selectonly") = True
            End With

            ' Cancel leaves through Cleanup with ImportOk False, before any voucher exists; OK
            ' ends the loop.
            If mCallback.InputBox(123, Pam, SAFTypeLibNET.SAFMsgBoxStyle.msgOkCancel, "") Then
                On Error GoTo fMyEnd
                ' Accounts are identified by name here, so if two share a name, the first one
                ' found is used. If the account query returned Nothing, this call raises and ends
                ' in fMyEnd.
                objRS2.Find("NAME='" & Replace(CStr(SAFServFunctions.ParamsValue(Pam, "grbankaccount")), "'", "''") & "'", SAFTypeLibNET.SAFFindDirectionEnum.safFindFirst)
                ' The chosen GRBankAccount ID is written to IDOwnerBAcc.
                strBankAccountID = objRS2.Field("ID")

                objRS2 = Nothing
                AccountChosen = True
            Else
                GoTo Cleanup
            End If

        Loop Until AccountChosen

        ' Second pass: for each partner, scan all Adv nodes again. The first matching node creates
        ' the voucher (VoucherCreated) and every matching node adds rows to it.
        For Each PartnerID In hshPartner
            ' For each partner the whole list is scanned again, so the work grows with the number
            ' of partners times the number of nodes.
            FirstNode = RootNode.SelectSingleNode("LIST_ADV_BUYER")

            FirstNode = FirstNode.FirstChild

            Do

                If FirstNode.Name = "Adv_Buyer" Then
                    For Each NodListChild In FirstNode.ChildNodes
                        If NodListChild.Name = "Adv" Then
                            ' The first pass gave every Adv node an Error child, unless it
                            ' aborted; the jump only moves on to the progress update.
                            ChildNod = NodListChild.SelectSingleNode("Error")

                            If ChildNod Is Nothing Then
                                GoTo NextChild 'goto next loop
                            Else

                                ' Error=No nodes are the matched ones and carry the appended
                                ' invoice fields.
                                If ChildNod.InnerText = "No" Then

                                    ChildNod = NodListChild.SelectSingleNode("IDPartner")

                                    ' Partner IDs are compared as text: the node holds the
                                    ' database value and PartnerID is formatted with CStr.
                                    If ChildNod.InnerText = CStr(PartnerID) Then

                                        ' VoucherCreated is reset after each partner so the next partner gets
                                        ' a new voucher.
                                        If VoucherCreated = False Then
                                            ' One VDBank object per partner, created from the
                                            ' first matching advance; later advances of that
                                            ' partner only add rows to it.
                                            oDBank = mSAFConnect.Parent.InitObject("VDBank", "", "", "", SAFTypeLibNET.SAFRecordSetType.safSQLRecordSet)

                                            With oDBank
                                                ' Logging is turned off while the header is created
                                                ' and back on afterwards. The add itself is logged
                                                ' below, subject to the audit setting.
                                                .Execute("DisableLogging", Nothing, 0)
                                                .AddNew()

                                                ' The partner name and address come from the matched
                                                ' invoice, not from the XML buyer name.
                                                .Field("IDPartner") = CStr(PartnerID)

                                                ChildNod = NodListChild.SelectSingleNode("PartnerName")
                                                .Field("PartnerName") = ChildNod.InnerText

                                                ChildNod = NodListChild.SelectSingleNode("PartnerAddr")

                                                .Field("PartnerAddr") = ChildNod.InnerText
                                                .Field("IDGRCurrency") = strCurrencyID
                                                ' DocDate and DealDate both take the payment date
                                                ' from the Pmt header.
                                                .Field("DocDate") = CDate(objPmtDate)
                                                .Field("DealDate") = CDate(objPmtDate)
                                                ' False marks this as an incoming bank document.
                                                .Field("IsOutGo") = False
                                                .Field("SourceDocNo") = objPmtNr

                                                .Field("IDEREmployee") = SAFServFunctions.GetEmployeeID(mSAFConnect)
                                                .Field("IDSAFUser") = mSAFConnect.UserID

                                                .Field("IDGRDocType") = mDocTypeID
                                                .Field("IDGRDocSeries") = mDocSeriesID
                                                .Field("DocName") = "VDBank"
                                                .Field("IDOwnerBAcc") = strBankAccountID

                                                ' fRate and aVdBID are read after Update because the
                                                ' saved object supplies its exchange rate and new
                                                ' ID. aVdBID is the IDVDVoucher of every row
                                                ' inserted for this partner.
                                                .Update()
                                                fRate = .Field("ExchangeRate")

                                                aVdBID = .Field("ID")

                                                ' An invalid header stops the import. Its hint
                                                ' becomes Message, so fMyEnd logs and shows it.
                                                If .IsValid Then


                                                    ' The add is written to the log only when GetAudit
                                                    ' returns the same value passed as its last
                                                    ' argument.
                                                    If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                                                        mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.safAdd, "VDBank", aVdBID, "VDBank Added ID:" & aVdBID & vbCrLf & "From: Factoring", "", 0)
                                                    End If

                                                Else

                                                    Message = .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.saHint)
                                                    GoTo fMyEnd
                                                End If
                                                .Execute("EnableLogging", Nothing, 0)

                                                ' The row collection is only checked for Nothing
                                                ' below; rows are inserted with direct SQL, not
                                                ' through this object.
                                                oDbankR = oDBank.Field("VDVoucherRow")

                                                VoucherCreated = True
                                            End With
                                        End If

                                        If Not oDbankR Is Nothing Then
                                            ' Paid, commission and the FX fee are optional, so they are reset per Adv.
                                            objAdvPaid = 0 : objAdvComm = 0 : objAdvCommVat = 0 : valFXFee = 0 : valFXFeeVat = 0
                                            ' XPath last() selects the IDInvoice child appended in
                                            ' the first pass, so objAdvNo now holds the invoice
                                            ' ID, not the InvNo text.
                                            ChildNod = NodListChild.SelectSingleNode("IDInvoice[last()]")
                                            objAdvNo = ChildNod.InnerText

                                            ChildNod = NodListChild.SelectSingleNode("InvDate")
                                            objInvDate = ChildNod.InnerText


                                            ' Paid, commission and commission VAT are optional;
                                            ' each missing one counts as 0 in the total.
                                            ChildNod = NodListChild.SelectSingleNode("InvAdvPaid")
                                            If Not ChildNod Is Nothing Then objAdvPaid = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))

                                            ChildNod = NodListChild.SelectSingleNode("InvComm")
                                            If Not ChildNod Is Nothing Then objAdvComm = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))

                                            ChildNod = NodListChild.SelectSingleNode("InvCommVat")
                                            If Not ChildNod Is Nothing Then objAdvCommVat = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))

                                            ' TotalAmount and TotalAmountBase were added by the
                                            ' first pass and are read here, but no later step uses
                                            ' them.
                                            ChildNod = NodListChild.SelectSingleNode("TotalAmount")

                                            objAmtTotalD = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))

                                            ChildNod = NodListChild.SelectSingleNode("TotalAmountBase")

                                            objAmtTotalBase = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))

                                            ' The row amount in invoice currency before
                                            ' conversion. Example: paid 900 + commission 80 + VAT
                                            ' 20 = 1000.
                                            objTotalAdv = objAdvPaid + objAdvComm + objAdvCommVat
                                            ChildNod = NodListChild.SelectSingleNode("ExchangeRate")
                                            ' ExchangeRate is the matched invoice's rate and
                                            ' divides the converted amounts below.
                                            ExchRate = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))

                                            ChildNod = NodListChild.SelectSingleNode("InvCurrRate")
                                            ' InvCurrRate is not checked in the first pass. If it
                                            ' is missing, reading InnerText raises and the import
                                            ' ends in fMyEnd with the data-error message.
                                            objCurrRate = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))

                                            ChildNod = NodListChild.SelectSingleNode("SourceDocCur")
                                            ' SourceDocCur is the invoice's own currency code, set
                                            ' in the first pass.
                                            objSourceDocCur = ChildNod.InnerText
                                            ChildNod = NodListChild.SelectSingleNode("InvCcy")
                                            ' The same fallback as in the first pass.
                                            If ChildNod Is Nothing Then
                                                strInvCcy = SAFServFunctions.BaseCurrencyCode(mSAFConnect, If(IsDate(objInvDate), CDate(objInvDate), Today))
                                            Else
                                                strInvCcy = ChildNod.InnerText
                                            End If

                                            ' Read per advance; the values were reset to 0 above.
                                            ChildNod = NodListChild.SelectSingleNode("InvAdvFXFee")

                                            ' The FX fee and its VAT are optional, and
                                            ' valFXFeeFound records that at least one is present.
                                            ' The fee row is skipped when the converted amount is
                                            ' 0.
                                            If ChildNod Is Nothing Then
                                            Else
                                                valFXFee = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))
                                                valFXFeeFound = True
                                            End If
                                            ChildNod = NodListChild.SelectSingleNode("InvAdvFXFeeVAT")
                                            If ChildNod Is Nothing Then
                                            Else
                                                valFXFeeVat = Replace(ChildNod.InnerText, ".", Vb6Format(0, "#."))
                                                valFXFeeFound = True
                                            End If

                                            ' When InvCcy differs from the invoice's currency, the
                                            ' total is converted with the XML rate: InvCurrRate 10
                                            ' × 1000 / ExchangeRate 1 = 10000. When only the
                                            ' payment currency differs, the voucher's fRate is
                                            ' used instead: 1 × 1000 / 10 = 100. When all three
                                            ' codes agree, the sum stays unconverted.
                                            If strInvCcy <> objSourceDocCur Then
                                                objTotalAdv = Math.Round(objCurrRate * (objTotalAdv) / ExchRate, 2)
                                            Else
                                                If strPmtCcy <> objSourceDocCur Then
                                                    objTotalAdv = SAFServFunctions.Round(fRate * (objAdvPaid + objAdvComm + objAdvCommVat) / ExchRate, 2)
                                                End If
                                            End If

                                            If tRowsFromSourceDoc Then
                                                GoTo Cleanup
                                            Else
                                                ' INSERT ... SELECT copies the partner, account and
                                                ' register columns from the matched invoice.
                                                ' objAdvNo now holds the IDInvoice value, and a
                                                ' strCurrencyID of 0 is written as NULL.
                                                mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, DocAmount, Amount, ApproxDifference, IDGRCurrency, IDGRCompany, IDBRAccount" & tINSERTRegisters & ") SELECT " & aVdBID & ", D.ID, " & SAFServFunctions.SQLDouble(objTotalAdv) & "," & SAFServFunctions.SQLDouble(objAdvPaid) & ", " & SAFServFunctions.SQLDouble(objAdvComm + objAdvCommVat) & ", " & If(strCurrencyID = 0, "NULL", strCurrencyID) & ", D.IDPartner, D.IDBRAccount" & tSELECTRegistersD & " FROM SDInvoice D WHERE D.ID=" & Val(objAdvNo), SAFTypeLibNET.SQLExecuteEnum.safexecDBLog)

                                                ' The fee row follows the same currency rules as the
                                                ' main row, applied to the fee plus its VAT.
                                                If valFXFeeFound Then
                                                    If strInvCcy <> objSourceDocCur Then
                                                        objTotalAdv = Math.Round(objCurrRate * (valFXFee + valFXFeeVat) / ExchRate, 2)
                                                    ElseIf strPmtCcy <> objSourceDocCur Then
                                                        objTotalAdv = SAFServFunctions.Round(fRate * (valFXFee + valFXFeeVat) / ExchRate, 2)
                                                    Else
                                                        ' When all three currencies agree, the fee is not
                                                        ' converted, like the main row. Example: fee 10 plus
                                                        ' VAT 2 gives 12.
                                                        objTotalAdv = Math.Round(valFXFee + valFXFeeVat, 2)
                                                    End If

                                                    If objTotalAdv <> 0 Then
                                                        ' The fee row has Amount 0 and carries the
                                                        ' unconverted fee plus VAT in ApproxDifference. It
                                                        ' points at the same invoice as the main row.
                                                        mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, DocAmount, Amount, ApproxDifference, IDGRCurrency, IDGRCompany, IDGRArticle, IDBRAccount" & tINSERTRegisters & ") SELECT " & aVdBID & ", D.ID, " & SAFServFunctions.SQLDouble(objTotalAdv) & "," & SAFServFunctions.SQLDouble(0) & ", " & SAFServFunctions.SQLDouble(valFXFee + valFXFeeVat) & ", " & If(strCurrencyID = 0, "NULL", strCurrencyID) & ", D.IDPartner, " & If(FeeArticleID = 0, "NULL", CStr(FeeArticleID)) & ",  D.IDBRAccount " & tSELECTRegistersD & " FROM SDInvoice D WHERE D.ID=" & Val(objAdvNo), SAFTypeLibNET.SQLExecuteEnum.safexecDBLog)
                                                    End If

                                                    ' Reset here so an advance without a fee does not
                                                    ' insert a fee row from the previous advance.
                                                    valFXFeeFound = False
                                                End If
                                            End If

                                        End If

                                    End If

                                End If
                            End If

                        End If
' Every child of every buyer, matched or not, passes this label and advances the gauge.
NextChild:
                        ' Each partner pass adds 1/(partners + 1) per child, so the passes
                        ' together stay under one step per child. Example: 2 partners add 1/3 per
                        ' child per pass, 2/3 in total.
                        ProgressPos = ProgressPos + (1 / (hshPartner.Count + 1))
                        If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.safAdd, UIStrings.SStr(UIStrings.safStrings.str_Import) & Vb6Format(PercentPerStep * (ProgressPos - 1), "###") & "%", ProgressPos) Then GoTo Cleanup
                    Next

                End If

                FirstNode = FirstNode.NextSibling

            Loop Until FirstNode Is Nothing

            Pam = mSAFConnect.Parent.newISAFParams

            ' Every partner in the set came from a matched node, so oDBank here is the voucher
            ' created for this partner.
            SAFServFunctions.ParamsValue(Pam, "ID", "1") = oDBank.Field("ID")

            ' AfterUpdate runs once per voucher, after all its rows exist, with the voucher ID
            ' passed as parameter ID.
            oDBank.Execute("AfterUpdate", Pam, 0)


            objAdvNo = ""
            objInvDate = ""
            objAdvPaid = 0
            objAdvComm = 0
            objAdvCommVat = 0
            valFXFee = 0
            valFXFeeVat = 0
            Pam = Nothing

            ' Cleared so the next partner's first matching advance creates a new voucher.
            VoucherCreated = False
        Next

        ' The gauge is forced to full, since the fractional steps above do not add up to 2 × I.
        ProgressPos = 2 * I
        If Not mCallback.Notify(1, SAFTypeLibNET.enuSAFNotifies.safAdd, UIStrings.SStr(UIStrings.safStrings.str_ImportOk) & Vb6Format(100, " ###") & "%", ProgressPos) Then GoTo Cleanup
        ' Set only after the last progress notification succeeds; a cancel there still returns
        ' False, even though the vouchers are saved.
        ImportOk = True
        ' The trailing line break from the last report line is removed before display and logging.
        If Right(strNotFound, 2) = vbCrLf Then strNotFound = Left(strNotFound, Len(strNotFound) - 2)

        Message = strNotFound


        ' Punerea conditiilor de iesire din import

        If Trim(strNotFound) = "" Then
            ' With every advance matched, the gauge is cleared and a success box is shown.
            If mCallback IsNot Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safClear, " ", Nothing)
                mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.str_ImportOk), SAFTypeLibNET.SAFMsgBoxStyle.msgOkOnly, "", "", 0)
            End If
        Else

            ' The report replaces any earlier one. Its name is FileName minus its last three
            ' characters plus "adv.err", so "pay.xml" gives "pay.adv.err".
            objExtraLogger = New IO.StreamWriter(Left(FileName, Len(FileName) - 3) & "adv.err")
            objExtraLogger.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & Message)
            objExtraLogger.Close()

            If mCallback IsNot Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safCloseGauge, "", Nothing)
                ' The modal dialog lists the unmatched advances; the import has already succeeded
                ' at this point.
                With New SAFCompNET.frmImpMessagesBase
                    .Messages = strNotFound
                    .Text = UIStrings.SStr(UIStrings.safStrings.str_MesFormCaption)
                    .ShowDialog()
                    .Dispose()
                End With
            End If
        End If

        ' Emptying Message lets the normal path fall into fMyEnd without logging anything.
        Message = ""

fMyEnd:

        ' The description is captured first because the next On Error statement resets Err.
        fMyErr = Err.Description

        On Error Resume Next

        If Message <> "" Then
            ' The log is appended, not replaced; "pay.xml" gives "pay.errlog". It records the step
            ' message and the runtime error text.
            objExtraLogger = New IO.StreamWriter(Left(FileName, Len(FileName) - 3) & "errlog", True)
            objExtraLogger.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbCrLf & Message & vbCrLf & fMyErr)
            objExtraLogger.Close()

            If mCallback IsNot Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safClear, " ", Nothing)
                ' Both the step message and the raw error text are shown, so the user sees where
                ' the import failed.
                mCallback.MsgBox(124, Message & vbCrLf & fMyErr, SAFTypeLibNET.SAFMsgBoxStyle.msgCritical Or SAFTypeLibNET.SAFMsgBoxStyle.msgOkOnly, "", "", 0)
            End If
        End If

Cleanup:
        ' Errors are ignored from here on, so releasing references cannot hide the result.
        On Error Resume Next

        Pam = Nothing
        fMyXML = Nothing
        RootNode = Nothing
        FirstNode = Nothing
        oDBank = Nothing
        oDbankR = Nothing
        RS1 = Nothing
        hshPartner = Nothing
        Err.Clear()
        ' ImportOk is still False on every early GoTo Cleanup and on the fMyEnd path.
        SAFPluginNET_ISAFImportExportNET_ImportData = ImportOk
    End Function

    Public Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData

    End Function

    Public Property IsNETPlugin As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements SAFPluginNET.ISAFImportExportNET.Mode

    Public Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions

    End Function

End Class
