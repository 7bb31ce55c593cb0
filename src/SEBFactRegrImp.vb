' Imports a factoring payment-explanation XML file as an incoming VDBank document, after reading
' and checking the user's document options. For each Doc_PDF element, a first pass matches every
' Prow row to an SDINVOICE record and appends Error, IDInvoice and IDPartner markers to the
' in-memory XML. Unmatched rows are collected into an error text, and matched partner IDs go into
' a set. After a dialog asks once for the owner bank account and factoring partner, a second pass
' goes partner by partner: it creates the VDBank header on the first matched row, inserts one
' VDVoucherRow per matched row by SQL, and runs AfterUpdate. Failures go to the MyError label,
' which logs and shows sError, and the return value is True only when the loop over all documents
' finishes.
Option Compare Text
Imports System.IO
Imports System.Xml
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper

''' <summary>
''' Plugin class that the host drives through ISAFImportExportNET; only ImportData does real work,
''' and ExportData and SetOptions return defaults.
''' </summary>
Public Class SEBFactRegrImp
  Implements ISAFImportExportNET
  ''' <summary>
  ''' Host callback used for message boxes, the bank-account and partner dialog, and progress
  ''' notifications. It is used without a Nothing check in most places, so it must be set before
  ''' ImportData runs.
  ''' </summary>
  Private mCallback As ISAFCallback
  ''' <summary>
  ''' Plugin property bag created in the constructor; the host can read or replace it through
  ''' Properties.
  ''' </summary>
  Private mProperties As ISAFParams
  ''' <summary>
  ''' Connection passed to ImportData, kept in a field so that option and object calls in the method
  ''' share it.
  ''' </summary>
  Private mSAFConnect As ISAFConnect

  ''' <summary>
  ''' Settings read from user options at the start of each ImportData call. ImportData validates
  ''' every ID except mBalanceAllowedError to be nonzero before any file is read.
  ''' </summary>
  Private mDocTypeID As Integer, mDocSeriesID As Integer, mDocAccountID As Integer, mDocLiabilityAccountID As Integer, _
      mFactPartnerID As Integer, mDocName As String, mBalanceAllowedError As Double

  ''' <summary>
  ''' Write-only entry point through which the host hands over the callback.
  ''' </summary>
  Private WriteOnly Property Callback() As SAFTypeLibNET.ISAFCallback Implements ISAFImportExportNET.Callback
    Set(ByVal Value As ISAFCallback)
      mCallback = Value
    End Set
  End Property

  ''' <summary>
  ''' Returns the localized file mask string for the host's file picker.
  ''' </summary>
  Private ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
    Get
      ImportFileMask = SStr(safStrings.strFileMask, "", "")
    End Get
  End Property

  Private Property Properties() As SAFParamsTypeLib.ISAFParams Implements ISAFImportExportNET.Properties
    Get
      Properties = mProperties
    End Get
    Set(ByVal Value As ISAFParams)
      mProperties = Value
    End Set
  End Property

  ''' <summary>
  ''' Called only from the constructor, so each new instance starts with a fresh params object that
  ''' carries the license flags.
  ''' </summary>
  Private Sub Class_Initialize_Renamed()
    mProperties = VB6Helper.CreateParams
    ' The NeedLicense value is the sum of two server attribute flags, so the host sees both the
    ' license requirement and the adding-on attribute.
    ParamsValue(mProperties, "NeedLicense") = SAFServerAttributeEnum.saNeedLicense + SAFServerAttributeEnum.saAddingOn
  End Sub

  ''' <summary>
  ''' Runs the base constructor first, then sets up mProperties.
  ''' </summary>
  Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
  End Sub

  Private Sub Class_Terminate_Renamed()
    mProperties = Nothing
  End Sub

  ''' <summary>
  ''' Returns a Boolean typed as Object: False on any early exit or error, and True once every
  ''' Doc_PDF element has been processed and the final progress notification was accepted.
  ''' </summary>
  Private Function ISAFImportExportNET_ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
    Dim bPrePayImported As Boolean, blPosted As Boolean, bAccountSet As Boolean, FillApproxDifference As Boolean, bAllCorrect As Boolean
    Dim VDBank As ISAFObject = Nothing, VDBankRows As ISAFObject = Nothing, CurrObj As ISAFObject, Inv As ISAFObject
    Dim Company As ISAFObject, Account As ISAFObject
    Dim CurrencyCode As String, CurrencyID As String, PaymDate As String, SourceDocNo As String, RowExplanation As String
    Dim sError As String, ErrString As String, OwnerCompanyID As String, strSQL As String
    Dim strPaym As String = ""
    Dim AccountDefault As String = "", CompanyCode As String = "", CompanyName As String = "", OwnerBankAccID As String = "", CompanyID As String = ""
    Dim RowsRec As XmlElement, objAttrib As XmlNode, HeaderRec As XmlNode
    Dim RowsCol As XmlNode, Node As XmlNode, RowsRecSub As XmlNode
    Dim Parameters As ISAFParams, i As Integer, CountId As Integer, ItemCount As Integer, VDBankID As Integer, PartnerID As Integer
    Dim PayDeadline As String = "", PayPayer As String, PayNumDate As String, PayNum As String
    Dim PayAmount As Double, PayInvAKT As Double, PaymentValue As Double, ProgressStep As Double, ProgressPos As Double
    Dim strImpErrMes As String = ""
    Dim XMLControl As XmlDocument
    Dim strWrite As StreamWriter
    Dim PartnersID As HashSet(Of Integer)
    Dim AccountNames() As String = New String(-1) {}
    Dim partcodes() As String = New String(-1) {}

    ' Until the import finishes, any runtime error jumps to MyError, which logs the current sError
    ' together with Err.Description.
    On Error GoTo MyError

    mSAFConnect = SAFConnect
    ' Without a connection, the method returns the default Nothing, and no message is shown.
    If mSAFConnect Is Nothing Then
      Exit Function
    End If

    ' The set lives for the whole import and is never cleared, so partners found in earlier
    ' Doc_PDF elements are looped over again for later ones. Rows are still matched only within
    ' the current element.
    PartnersID = New HashSet(Of Integer)

    mDocName = "VDBankIn"
    ' Each option defaults to 0 when it is not set, and the checks further down treat 0 as
    ' missing.
    mDocTypeID = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAdvDocType", 0, False))
    mDocSeriesID = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAdvDocSeries", 0, False))
    mDocAccountID = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactAccount", 0, False))
    mDocLiabilityAccountID = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Default_BRAccount", "FactLiability", 0, False))
    mFactPartnerID = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactPartner", 0, False))
    ' This flag decides which of the two INSERT statements is used, that is, whether
    ' ApproxDifference gets PG_Inv_AKT.
    FillApproxDifference = mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactRegrFillApproxDifference", 0, False)
    ' If the stored difference is not numeric, CDbl's error is ignored and mBalanceAllowedError
    ' keeps its previous value.
    On Error Resume Next
    mBalanceAllowedError = CDbl(Replace(CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, mDocName, "FactBalanceDiff", 0, False)), ".", Vb6Format(0, "#."), 1, -1, CompareMethod.Text))
    Err.Clear()
    On Error GoTo MyError

    ' RegistersFromSourceDoc is read with user ID 0, while RowsFromSourceDoc uses the current
    ' user.
    tRegistersFromSourceDoc = CBool(mSAFConnect.GetUserOption(0, "VDVoucher", "RegistersFromSourceDoc", 0, False))
    tRowsFromSourceDoc = CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "RowsFromSourceDoc", 0, False))
    ' When rows are to be taken from the source document, the import is refused outright and
    ' returns False.
    If tRowsFromSourceDoc Then
      mCallback.MsgBox(1, SStr(safStrings.str_ErrRowsFromSourceDoc), SAFMsgBoxStyle.mbStop, "", "", 0)
      GoTo MyExit_
    End If

    ' When this option is on, the three strings hold column lists that are appended to the
    ' VDVoucherRow INSERT and its SELECT from SDInvoice. Otherwise they are used as they already
    ' are.
    If tRegistersFromSourceDoc Then
     tINSERTRegisters = ", IDGRProject, IDGRDepartment, IDDRStore, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
     tSELECTRegistersD = ", D.IDGRProject, D.IDGRDepartment, D.IDDRStore, D.IDWorker, D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5"
     tSELECTRegistersR = ", R.IDGRProject, R.IDGRDepartment, R.IDDRStore, D.IDWorker, R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5"
    End If

    ' The checks run in a fixed order, so only the first missing setting is reported. Each one
    ' jumps to MyError, which writes the .errlog file next to the input and shows the message.
    If mDocTypeID = 0 Then
      sError = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.slTable, SAFLanguageEnum.slApplication) & " - " & SStr(safStrings.str_ErrDocTypeMissing)
      GoTo MyError
    ElseIf mDocSeriesID = 0 Then
      sError = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.slTable, SAFLanguageEnum.slApplication) & " - " & SStr(safStrings.str_ErrDocSeriesMissing)
      GoTo MyError
    ElseIf mDocLiabilityAccountID = 0 Then
      sError = mSAFConnect.Parent.Translate("Default_BRACCOUNT", SAFLanguageEnum.slTable, SAFLanguageEnum.slApplication) & " - " & SStr(safStrings.str_ErrDocLiabilityAccountMissing)
      GoTo MyError
    ElseIf mFactPartnerID = 0 Then
      sError = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.slTable, SAFLanguageEnum.slApplication) & " - " & SStr(safStrings.str_ErrFactPartnerMissing)
      GoTo MyError
    ElseIf mDocAccountID = 0 Then
      sError = mSAFConnect.Parent.Translate(mDocName, SAFLanguageEnum.slTable, SAFLanguageEnum.slApplication) & " - " & SStr(safStrings.str_ErrDocAccountMissing)
      GoTo MyError
    End If

    ' Preloads the FactPartner's name; it stays empty if that ID has no GRCOMPANY row.
    Company = mSAFConnect.Parent.InitObject("Select Name From GRCOMPANY where ID=" & mFactPartnerID, "", "", "", SAFRecordSetType.rtOpenStatic)
    If Not Company Is Nothing Then
      If Not Company.EOF Then
        CompanyName = CStr(Company.Field("Name"))
      End If
    End If
    Company = Nothing

    ' sError serves as the context message if a later step jumps to MyError. It is updated as the
    ' parsing moves on.
    sError = SStr(safStrings.str_ErrOpenFile)

    XMLControl = New XmlDocument
    ' With no resolver, Load does not fetch any external DTDs or entities that the file refers to.
    XMLControl.XmlResolver = Nothing
    On Error Resume Next
    XMLControl.Load(FileName)
    ' A missing file or malformed XML stops the import here with a message, and the result is
    ' False.
    If Err.Number <> 0 Then
      mCallback.MsgBox(1, SStr(safStrings.str_ErrLoadingXML), SAFMsgBoxStyle.mbStop, "", "", 0)
      GoTo MyExit_
    End If
    RowsRec = XMLControl.DocumentElement
    ' The root must be Payment_Explanation. Each child counts as one progress item; an empty root
    ' is reported as having no correct rows.
    If RowsRec.Name <> "Payment_Explanation" Then
      mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), SAFMsgBoxStyle.mbStop, "", "", 0)
      GoTo MyExit_
    End If
    ItemCount = RowsRec.ChildNodes.Count
    If ItemCount Then
      ProgressStep = 100 / (ItemCount * 2)
      ProgressPos = 2
    Else
      mCallback.MsgBox(0, SStr(safStrings.str_ErrNoCorrectRows), SAFMsgBoxStyle.mbStop, "", "", 0)
      GoTo MyExit_
    End If

    On Error GoTo MyError

    ' Any child of the root that is not a Doc_PDF element stops the whole import, including
    ' documents not yet processed.
    For Each RowsRec In XMLControl.DocumentElement.ChildNodes
      If RowsRec.Name <> "Doc_PDF" Then
        mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), SAFMsgBoxStyle.mbStop, "", "", 0)
        GoTo MyExit_
      Else
        ' If Header is absent, the attribute lookup raises an error, and MyError reports whichever
        ' sError is current at that point.
        HeaderRec = RowsRec.SelectSingleNode("Header")
        objAttrib = HeaderRec.Attributes.GetNamedItem("C_Crc")
        If objAttrib Is Nothing Then
          mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), SAFMsgBoxStyle.mbStop, "", "", 0)
          GoTo MyExit_
        Else
          CurrencyCode = objAttrib.InnerText
          objAttrib = Nothing
          sError = SStr(safStrings.str_ErrOpenGRCurrency)
          ' A few numeric currency codes are turned into the letter codes shown; any other value
          ' is looked up in GRCurrency as given.
          If CurrencyCode = "1" Then
            CurrencyCode = "EEK"
          ElseIf CurrencyCode = "22" Then
            CurrencyCode = "EUR"
          ElseIf CurrencyCode = "2" Then
            CurrencyCode = "USD"
          End If
          CurrObj = mSAFConnect.Parent.InitObject("Select ID from GRCurrency where CODE='" & Replace(CurrencyCode, "'", "''") & "'", "", "", "", SAFRecordSetType.rtOpenDynamic)
          If CurrObj Is Nothing Then
            mCallback.MsgBox(1, SStr(safStrings.str_ErrOpenGRCurrency), SAFMsgBoxStyle.mbStop, "", "", 0)
            GoTo MyExit_
          Else
            CurrencyID = CStr(CurrObj.Field("ID"))
            CurrObj = Nothing
            sError = SStr(safStrings.str_ErrDataError)
          End If
        End If

        ' Paym_Doc_Num and Paym_Date are required header attributes. They become SourceDocNo and
        ' the DocDate/DealDate of the VDBank header.
        objAttrib = HeaderRec.Attributes.GetNamedItem("Paym_Doc_Num")
        If objAttrib Is Nothing Then
          mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), SAFMsgBoxStyle.mbStop, "", "", 0)
          GoTo MyExit_
        Else
          SourceDocNo = objAttrib.InnerText
          objAttrib = Nothing
        End If
        objAttrib = HeaderRec.Attributes.GetNamedItem("Paym_Date")
        If objAttrib Is Nothing Then
          mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), SAFMsgBoxStyle.mbStop, "", "", 0)
          GoTo MyExit_
        Else
          PaymDate = objAttrib.InnerText
          objAttrib = Nothing
        End If
      End If

      HeaderRec = Nothing

      RowsCol = RowsRec.SelectSingleNode("Paym_Rows")
      ' A Doc_PDF element without Paym_Rows, or with an empty one, is only noted in the error text
      ' and skipped. This also skips the dialog and partner pass for that element.
      If RowsCol Is Nothing Then
        strImpErrMes = strImpErrMes & SStr(safStrings.str_AdvanceSectionDontExist, SourceDocNo, PaymDate) & vbNewLine
        GoTo NextDoc
      End If

      If RowsCol.ChildNodes.Count = 0 Then
        strImpErrMes = strImpErrMes & SStr(safStrings.str_AdvanceSectionDontExist, SourceDocNo, PaymDate) & vbNewLine
        GoTo NextDoc
      End If

      For Each Node In RowsCol.ChildNodes
        ' Every child of Paym_Rows must be PG_Payer_Total, otherwise the import stops.
        If Node.Name <> "PG_Payer_Total" Then
          mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), SAFMsgBoxStyle.mbStop, "", "", 0)
          GoTo MyExit_
        End If

        For Each RowsRecSub In Node.ChildNodes
          ' Only Prow children are processed. PayPayer is still cleared for every child.
          If RowsRecSub.Name = "Prow" Then
            objAttrib = RowsRecSub.SelectSingleNode("PG_Inv_Payer")
            If objAttrib Is Nothing Then
              mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), SAFMsgBoxStyle.mbStop, "", "", 0)
              GoTo MyExit_
            Else
              PayPayer = objAttrib.InnerText
              objAttrib = Nothing
            End If
            objAttrib = RowsRecSub.SelectSingleNode("PG_Inv_Num")
            If objAttrib Is Nothing Then
              mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), SAFMsgBoxStyle.mbStop, "", "", 0)
              GoTo MyExit_
            Else
              PayNum = objAttrib.InnerText
              objAttrib = Nothing
            End If
            objAttrib = RowsRecSub.SelectSingleNode("PG_Inv_Dt")
            If objAttrib Is Nothing Then
              mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), SAFMsgBoxStyle.mbStop, "", "", 0)
              GoTo MyExit_
            Else
              PayNumDate = objAttrib.InnerText
              objAttrib = Nothing
            End If
            ' Spaces are removed and each dot is replaced with Vb6Format's output for 0 with mask
            ' "#." before CDbl, so "1 234.50" is parsed from "1234" plus that separator plus "50".
            objAttrib = RowsRecSub.SelectSingleNode("PG_Inv_Amt")
            If objAttrib Is Nothing Then
              mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), SAFMsgBoxStyle.mbStop, "", "", 0)
              GoTo MyExit_
            Else
              PayAmount = CDbl(Replace(Replace(objAttrib.InnerText, " ", "", 1, -1, CompareMethod.Text), ".", Vb6Format(0, "#."), 1, -1, CompareMethod.Text))
              objAttrib = Nothing
            End If

            ' A Prow with an empty invoice date or number is treated as malformed XML, and the
            ' import stops.
            If PayNumDate <> "" AndAlso PayNum <> "" Then
              ' An invoice matches only when its total amount, source document number and document
              ' date all equal the row's values and its DocState is not 'F'. CDate parses
              ' PG_Inv_Dt using the current culture.
              strSQL = "Select ID,IDPartner,PartnerName, PartnerAddr from SDINVOICE where DocState<>'F' and TotalAmount=" & SQLDouble(PayAmount) & _
                        " and Sourcedocno='" & Replace(PayNum, "'", "''") & "' and DocDate=" & SQLDate(CDate(PayNumDate), False, True)
              Inv = mSAFConnect.Parent.InitObject(strSQL, "", "", "", SAFRecordSetType.rtOpenForwardOnlyReadOnly)
              ' An unmatched Prow gets an Error=Yes child and a matched one gets Error=No. The
              ' partner pass below reads these markers back, so rows without a marker are never
              ' imported.
              If Inv.EOF Then
                objAttrib = XMLControl.CreateNode(XmlNodeType.Element, "Error", "")
                objAttrib.InnerText = "Yes"
                RowsRecSub.AppendChild(objAttrib)
                ' The walk over the Prow's children also passes the Error node just added, which
                ' matches no case. PayPayer is read again from the same node.
                objAttrib = RowsRecSub.FirstChild
                Do
                  Select Case objAttrib.Name
                    Case "PG_Inv_Deadline" : PayDeadline = objAttrib.InnerText
                    ' strPaym is a String, so the parsed number is turned back into text in the
                    ' current locale.
                    Case "PG_Paym" : strPaym = CDbl(Replace(Replace(objAttrib.InnerText, " ", "", 1, -1, CompareMethod.Text), ".", Vb6Format(0, "#."), 1, -1, CompareMethod.Text))
                    Case "PG_Inv_AKT" : PayInvAKT = CDbl(Replace(Replace(objAttrib.InnerText, " ", "", 1, -1, CompareMethod.Text), ".", Vb6Format(0, "#."), 1, -1, CompareMethod.Text))
                    Case "PG_Paym_Real" : PaymentValue = CDbl(Replace(Replace(objAttrib.InnerText, " ", "", 1, -1, CompareMethod.Text), ".", Vb6Format(0, "#."), 1, -1, CompareMethod.Text))
                    Case "PG_Inv_Payer" : PayPayer = objAttrib.InnerText
                  End Select
                  objAttrib = objAttrib.NextSibling
                Loop Until objAttrib Is Nothing

                ' The "does not exist" heading is added to the error text only once, before the
                ' first unmatched row. Each row then gets one semicolon-separated line.
                If InStr(strImpErrMes, SStr(safStrings.str_YDontExist)) = 0 Then
                  strImpErrMes = strImpErrMes & vbNewLine & SStr(safStrings.str_YDontExist) & vbNewLine
                End If
                strImpErrMes = strImpErrMes & SourceDocNo & ";" & PaymDate & ";" & PayNum & ";" & PayPayer & ";" & PayNumDate & ";" & PayDeadline & ";" & PayAmount & ";" & strPaym & ";" & PayInvAKT & ";" & PaymentValue & vbNewLine
              Else
                objAttrib = XMLControl.CreateNode(XmlNodeType.Element, "Error", "")
                objAttrib.InnerText = "No"
                RowsRecSub.AppendChild(objAttrib)
                ' If several invoices match, only the first record is used for IDInvoice and
                ' IDPartner.
                Inv.FirstRec()
                objAttrib = XMLControl.CreateNode(XmlNodeType.Element, "IDInvoice", "")
                objAttrib.InnerText = CStr(Inv.Field("ID"))
                RowsRecSub.AppendChild(objAttrib)
                objAttrib = XMLControl.CreateNode(XmlNodeType.Element, "IDPartner", "")
                objAttrib.InnerText = CStr(Inv.Field("IDPartner"))
                RowsRecSub.AppendChild(objAttrib)
                objAttrib = XMLControl.CreateNode(XmlNodeType.Element, "PartnerName", "")
                objAttrib.InnerText = CStr(Inv.Field("PartnerName"))
                RowsRecSub.AppendChild(objAttrib)
                objAttrib = XMLControl.CreateNode(XmlNodeType.Element, "PartnerAddr", "")
                objAttrib.InnerText = CStr(Inv.Field("PartnerAddr"))
                RowsRecSub.AppendChild(objAttrib)
                ' HashSet.Add ignores a partner that is already present. Resume Next also skips an
                ' IDPartner that CInt cannot convert, so that row still carries Error=No but its
                ' partner never gets a pass of its own.
                On Error Resume Next
                PartnersID.Add(CInt(Inv.Field("IDPartner")))
                On Error GoTo MyError

                Inv = Nothing
              End If
            Else
              mCallback.MsgBox(1, SStr(safStrings.str_ErrXML), SAFMsgBoxStyle.mbStop, "", "", 0)
              GoTo MyExit_
            End If
            ' The values are reset after each Prow so that one row's fields cannot leak into the
            ' next error line.
            strPaym = ""
            PayInvAKT = 0.0#
            PayAmount = 0.0#
            PaymentValue = 0.0#
            PayNumDate = ""
            PayNum = ""
            PayDeadline = ""
          End If
          PayPayer = ""
        Next RowsRecSub
      Next Node

      ' The dialog is shown only until the user confirms it once. The chosen account and partner
      ' are then reused for every later Doc_PDF element.
      If Not bAccountSet Then
        i = 0 : CountId = 0
        ' The owner company ID comes from an option and limits the bank account list to that
        ' company's accounts.
        OwnerCompanyID = CStr(mSAFConnect.GetOption(mSAFConnect.UserID, "Owner", "GRCompany", "", False))
        Account = mSAFConnect.Parent.InitObject("SELECT ID, BANKACCNO,NAME from GRBankAccount WHERE IDGRCOMPANY=" & OwnerCompanyID, "", "", "", SAFRecordSetType.rtOpenDynamic)
        If Not Account Is Nothing Then
          If Not Account.EOF Then
            Account.FirstRec()
            While Not Account.EOF
              ' The account whose ID equals the FactAccount option gives the dialog's default
              ' account name.
              If CInt(Account.Field("ID")) = mDocAccountID Then
                AccountDefault = CStr(Account.Field("Name"))
              End If
              ' The array grows by one per record. With no accounts, it stays the empty array it
              ' was declared as.
              ReDim Preserve AccountNames(i)
              AccountNames(i) = CStr(Account.Field("NAME"))
              i = i + 1
              Account.NextRec()
            End While
          End If
        End If
        Company = mSAFConnect.Parent.InitObject("Select Code,Name,ID From GRCOMPANY", "", "", "", SAFRecordSetType.rtOpenStatic)
        If Not Company Is Nothing Then
          If Not Company.EOF Then
            Company.FirstRec()
            While Not Company.EOF
              ' The GRCOMPANY code of the FactPartner becomes the dialog's default partner, and
              ' every company code is offered as a choice.
              If CInt(Company.Field("ID")) = mFactPartnerID Then
                CompanyCode = CStr(Company.Field("Code"))
              End If
              ReDim Preserve partcodes(CountId)
              partcodes(CountId) = CStr(Company.Field("Code"))
              CountId = CountId + 1
              Company.NextRec()
            End While
          End If
        End If

        Parameters = mSAFConnect.Parent.newISAFParams

        ' OK sets bAccountSet, which ends the loop after one pass. Cancel skips this Doc_PDF
        ' element, so the dialog appears again for the next one.
        Do
          With Parameters
            ParamsValue(Parameters, "grbankaccount") = AccountNames
            If AccountDefault <> "" Then ParamsValue(Parameters, "grbankaccount", "DefaultValue") = AccountDefault
            ParamsValue(Parameters, "grbankaccount", "mustexist") = True
            ParamsValue(Parameters, "grbankaccount", "selectonly") = True

            ParamsValue(Parameters, "factpartner") = partcodes
            If CompanyCode <> "" Then ParamsValue(Parameters, "factpartner", "DefaultValue") = CompanyCode
            ParamsValue(Parameters, "factpartner", "mustexist") = True
            ParamsValue(Parameters, "factpartner", "selectonly") = True

            ParamsValue(Parameters, "NoIco") = True
          End With

          If mCallback.InputBox(123, Parameters, SAFMsgBoxStyle.mbOKCancel, "") Then
            On Error GoTo MyError
            ' Find uses the first account with the chosen name.
            Account.Find("NAME='" & Replace(CStr(ParamsValue(Parameters, "grbankaccount")), "'", "''") & "'", SAFFindDirectionEnum.safFindFirst)
            OwnerBankAccID = CStr(Account.Field("ID"))
            Account = Nothing

            ' The chosen code is searched among all companies loaded above, and the first match
            ' supplies CompanyID for the header's IDPartner.
            Company.Find("CODE='" & Replace(CStr(ParamsValue(Parameters, "factpartner")), "'", "''") & "'", SAFFindDirectionEnum.safFindFirst)
            CompanyID = CStr(Company.Field("ID"))
            ' The name of the partner picked in the dialog replaces the one read for FactPartner and
            ' becomes the document's PartnerName.
            CompanyName = CStr(Company.Field("Name"))
            Company = Nothing

            bAccountSet = True
          Else
            GoTo NextDoc
          End If
        Loop While Not bAccountSet
      End If

      ' The range is the number of partners collected so far plus one. If the callback returns
      ' False, the import ends without success.
      If Not mCallback.Notify(1, enuSAFNotifies.sfSetRange, "", PartnersID.Count + 1) Then
        GoTo MyExit_
      End If

      ' With 3 partners, ProgressStep = 25 and ProgressPos starts at 1.25, which shows "6%".
      ' Each partner then adds 1, giving 31%, 56% and 81%.
      ProgressStep = 100 / (PartnersID.Count + 1)
      ProgressPos = 1
      ProgressPos += 1 / (PartnersID.Count + 1)
      ' If the user cancels a progress update, only the current Doc_PDF element is abandoned and
      ' the loop moves to the next one.
      If Not mCallback.Notify(1, enuSAFNotifies.sfSetPosition, SStr(safStrings.str_Import) & Vb6Format(ProgressStep * (ProgressPos - 1), "###") & "%", ProgressPos) Then
        GoTo NextDoc
      End If

      For Each PartnerID In PartnersID
        ProgressPos += 1
        If Not mCallback.Notify(1, enuSAFNotifies.sfSetPosition, SStr(safStrings.str_Import) & Vb6Format(ProgressStep * (ProgressPos - 1), "###") & "%", ProgressPos - 1) Then
          GoTo NextDoc
        End If
        ' Paym_Rows is selected again because RowsCol may have been left pointing at the previous
        ' structure; the second pass reads the markers added by the first.
        RowsCol = RowsRec.SelectSingleNode("Paym_Rows")
        For Each Node In RowsCol.ChildNodes
          For Each RowsRecSub In Node.ChildNodes
            ' last() makes the appended marker win over any Error, IDPartner or IDInvoice element
            ' that already came in the file.
            objAttrib = RowsRecSub.SelectSingleNode("Error[last()]")
            If objAttrib Is Nothing Then
              GoTo NextRow
            End If
            If objAttrib.InnerText = "No" Then
              objAttrib = RowsRecSub.SelectSingleNode("IDPartner[last()]")
              ' Only rows whose matched invoice belongs to the current partner are posted during
              ' this partner's pass.
              If objAttrib.InnerText = CStr(PartnerID) Then
                If Not blPosted Then
                  ' bPrePayImported is set once and never cleared, so only the first partner to
                  ' reach here creates a VDBank document. Rows of later partners and later Doc_PDF
                  ' elements are inserted under the same VDBankID.
                  If Not bPrePayImported Then
                    VDBank = mSAFConnect.Parent.InitObject("VDBank", "", "", "", SAFRecordSetType.rtOpenDynamic)
                    With VDBank
                      'disable logging
                      .Execute("DisableLogging", Nothing, 0)
                      .AddNew()
                      ' The header's partner is the factoring partner picked in the dialog, not
                      ' the invoice's partner, which each row takes from SDInvoice.
                      .Field("IDPartner") = CompanyID
                      .Field("PartnerName") = CompanyName
                      .Field("IDGRCurrency") = CurrencyID
                      .Field("DocDate") = CDate(PaymDate)
                      .Field("DealDate") = CDate(PaymDate)
                      .Field("IsOutGo") = False
                      .Field("SourceDocNo") = SourceDocNo
                      .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                      .Field("IDSAFUser") = mSAFConnect.UserID
                      .Field("IDGRDocType") = mDocTypeID
                      .Field("IDGRDocSeries") = mDocSeriesID
                      .Field("DocName") = "VDBank"
                      .Field("IDOwnerBAcc") = OwnerBankAccID
                      .Update()
                      ' The ID is read right after Update, so it is available for the action log
                      ' and for every later INSERT.
                      VDBankID = CInt(.Field("ID"))
                      If .IsValid Then
                        'write actionlog
                        If mSAFConnect.GetAudit(0, "Document", "VDBank", 0, 8) = 8 Then
                          mSAFConnect.WriteLog(LogActionEnum.safLogInsert, "VDBank", VDBankID, "VDBank Added ID:" & CStr(VDBankID) & vbNewLine & "From: Factoring", "", 0)
                        End If
                      Else
                        ' The three error attributes are combined into one message, which MyError
                        ' shows and logs.
                        sError = CStr(.Attributes(ISAFObjectAttributeEnum.saErrorMessage + ISAFObjectAttributeEnum.saExtendedErrorMessage + ISAFObjectAttributeEnum.saValidationErrorMessage))
                        GoTo MyError
                      End If
                      .Execute("EnableLogging", Nothing, 0)
                      ' VDBankRows is only tested for Nothing. The voucher rows themselves are
                      ' written by direct SQL below.
                      VDBankRows = VDBank.Field("VDVoucherRow")
                      bPrePayImported = True
                      blPosted = True
                    End With
                  End If
                End If
                If Not VDBankRows Is Nothing Then
                  objAttrib = RowsRecSub.SelectSingleNode("IDInvoice[last()]")
                  ' From here PayNum holds the invoice ID taken from the IDInvoice appended by the
                  ' first pass, not the invoice number. It is spliced unquoted into the INSERT.
                  PayNum = objAttrib.InnerText
                  objAttrib = RowsRecSub.SelectSingleNode("PG_Inv_Dt")
                  PayNumDate = objAttrib.InnerText
                  objAttrib = RowsRecSub.SelectSingleNode("PG_Paym_Real")
                  PaymentValue = CDbl(Replace(Replace(objAttrib.InnerText, " ", "", 1, -1, CompareMethod.Text), ".", Vb6Format(0, "#."), 1, -1, CompareMethod.Text))
                  objAttrib = RowsRecSub.SelectSingleNode("PG_Inv_AKT")
                  PayInvAKT = CDbl(Replace(Replace(objAttrib.InnerText, " ", "", 1, -1, CompareMethod.Text), ".", Vb6Format(0, "#."), 1, -1, CompareMethod.Text))
                  objAttrib = RowsRecSub.SelectSingleNode("PG_Inv_Num")
                  RowExplanation = objAttrib.InnerText
                  objAttrib = RowsRecSub.SelectSingleNode("PG_Inv_Dt")
                  RowExplanation = RowExplanation & ", " & objAttrib.InnerText
                  objAttrib = RowsRecSub.SelectSingleNode("PG_Inv_Amt")
                  RowExplanation = RowExplanation & ", " & objAttrib.InnerText
                  objAttrib = RowsRecSub.SelectSingleNode("PG_Inv_Payer")
                  RowExplanation = RowExplanation & ", " & objAttrib.InnerText
                  RowExplanation = "'" & Replace(RowExplanation, "'", "''") & "'"
                  ' The option read into FillApproxDifference picks the INSERT: without it, the
                  ' row has no ApproxDifference; with it, PG_Inv_AKT is stored there.
                  If Not FillApproxDifference Then
                    ' IDGRCompany and the register columns come from the invoice row selected by
                    ' ID. If that ID has no invoice, nothing is inserted. A CurrencyID of 0 is
                    ' stored as NULL.
                    mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, Amount,  IDBRAccount , IDGRCurrency, IDGRCompany " & tINSERTRegisters & ") SELECT " & VDBankID & ", " & PayNum & ", " & RowExplanation & ", " & SQLDouble(PaymentValue) & ", " & mDocLiabilityAccountID & ", " & If(CDbl(CurrencyID) = 0.0#, "NULL", CurrencyID) & ", D.IDPartner " & tSELECTRegistersD & " FROM SDInvoice D WHERE D.ID=" & PayNum, SQLExecuteEnum.safSQLExecuteNoLog)
                  Else
                    mSAFConnect.ExecuteSQL("INSERT INTO VDVoucherRow (IDVDVoucher, IDFactInvoice, Explanation, Amount, ApproxDifference, IDBRAccount , IDGRCurrency, IDGRCompany " & tINSERTRegisters & ") SELECT " & VDBankID & ", " & PayNum & ", " & RowExplanation & ", " & SQLDouble(PaymentValue) & ", " & SQLDouble(PayInvAKT) & ", " & mDocLiabilityAccountID & ", " & If(CDbl(CurrencyID) = 0.0#, "NULL", CurrencyID) & ", D.IDPartner " & tSELECTRegistersD & " FROM SDInvoice D WHERE D.ID=" & PayNum, SQLExecuteEnum.safSQLExecuteNoLog)
                  End If
                End If
              End If
            End If
NextRow:
          Next RowsRecSub
        Next Node
        ' After this partner's rows are inserted, AfterUpdate runs on the VDBank header with its
        ' ID passed as parameter "ID". This happens once per partner, even when that partner had
        ' no rows in this Doc_PDF element.
        Parameters = mSAFConnect.Parent.newISAFParams
        ParamsValue(Parameters, "ID", "1") = VDBank.Field("ID")
        VDBank.Execute("AfterUpdate", Parameters, 0)
        PayNum = ""
        PayNumDate = ""
        PaymentValue = 0.0#
        PayInvAKT = 0.0#
        Parameters = Nothing
        ' blPosted is cleared for each partner, but bPrePayImported still prevents a second header
        ' from being created.
        blPosted = False
      Next PartnerID
NextDoc:
    Next RowsRec

    ' The final position is one step past the last partner. If the callback refuses, the import
    ' returns False even though all rows were written.
    If Not mCallback.Notify(1, enuSAFNotifies.sfSetPosition, SStr(safStrings.str_ImportOk) & Vb6Format(100, " ###") & "%", ProgressPos + 1) Then
      GoTo MyExit_
    End If

    ' This is the only place the result is set to True. Any exit before it returns False.
    bAllCorrect = True

    ' Drops the trailing newline left by the last error line, so the file and the form do not end
    ' with a blank line.
    If Right(strImpErrMes, 2) = vbNewLine Then
      strImpErrMes = Left(strImpErrMes, Len(strImpErrMes) - 2)
    End If

    sError = strImpErrMes
    ' If nothing was collected, the user sees the success message. Otherwise the unmatched rows
    ' are written to a file and shown in a form.
    If Trim(strImpErrMes) = "" Then
      If Not mCallback Is Nothing Then
        mCallback.Notify(124, enuSAFNotifies.notifyEnd, " ", Nothing)
        mCallback.MsgBox(124, SStr(safStrings.str_ImportOk), SAFMsgBoxStyle.mbOK, "", "", 0)
      End If
    Else
      ' The last three characters of the file name are replaced, so "pay.xml" gives "pay.adv.err".
      ' This file is overwritten on each import, while the .errlog below is appended to.
      strWrite = New StreamWriter(Left(FileName, Len(FileName) - 3) & "adv.err")
      strWrite.WriteLine("****** Errors " & Today() & " " & TimeOfDay() & " ******" & vbNewLine & sError)
      strWrite.Close()
      If Not mCallback Is Nothing Then
        mCallback.Notify(124, enuSAFNotifies.notifyStart, "", Nothing)
        Dim impForm As New frmImpMessagesBase
        impForm.Messages = strImpErrMes
        impForm.Text = SStr(safStrings.str_MesFormCaption)
        impForm.ShowDialog()
        impForm.Dispose()
        impForm = Nothing
      End If
    End If
    ' Clearing sError lets a normal run fall through MyError without writing a log or showing a
    ' message.
    sError = ""

MyError:
    ' Err.Description is read before the On Error statement, which resets Err.
    ErrString = Err.Description
    On Error Resume Next
    ' An empty sError means the import either finished normally or exited with nothing to report.
    ' Otherwise the context text and the runtime error text are appended to "<name>.errlog" and
    ' shown to the user.
    If sError <> "" Then
      strWrite = New StreamWriter(Left(FileName, Len(FileName) - 3) & "errlog", True)
      strWrite.WriteLine("****** Errors " & Today() & " " & TimeOfDay() & " ******" & vbNewLine & sError & vbNewLine & ErrString)
      strWrite.Close()
      If Not mCallback Is Nothing Then
        mCallback.Notify(124, enuSAFNotifies.notifyEnd, " ", Nothing)
        mCallback.MsgBox(124, sError & vbNewLine & ErrString, SAFMsgBoxStyle.mbStop, "", "", 0)
      End If
    End If

' Every exit path ends here. Resume Next stops cleanup from raising, and Err.Clear leaves no
' pending error for the host.
MyExit_:
    On Error Resume Next
    Parameters = Nothing
    XMLControl = Nothing
    RowsRec = Nothing
    RowsCol = Nothing
    VDBank = Nothing
    VDBankRows = Nothing
    Inv = Nothing
    PartnersID = Nothing
    HeaderRec = Nothing
    RowsRecSub = Nothing
    Node = Nothing
    Err.Clear()
    ISAFImportExportNET_ImportData = bAllCorrect
  End Function

  ''' <summary>
  ''' Export is not done by this class; it returns Nothing and does not touch its arguments.
  ''' </summary>
  Public Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
    Return Nothing
  End Function

  Property IsNETPlugin() As Boolean Implements ISAFImportExportNET.IsNETPlugin

  Property Mode() As String Implements ISAFImportExportNET.Mode

  ''' <summary>
  ''' Has no body, so it always returns the default False.
  ''' </summary>
  Public Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions

  End Function
End Class
