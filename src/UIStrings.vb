' Keeps a table of user-interface texts indexed by string ID and language, filled by
' LoadSAFStrings and read through SStr. LoadSAFStrings must run before any SStr call with a valid
' ID, since the table stays Nothing until then. SStr picks the column named by gSAFLanguage and
' falls back to the English column when that entry is empty or the language is out of range. It
' then splices its arguments into the %s placeholders in order. Map_Str writes one row and copies
' English into any language left empty, so every loaded ID has text in all three columns.
Option Compare Text
Option Strict Off
Option Explicit On

Module UIStrings

    ' This is the list of the language aware strings
    Public Enum safStrings
        ''' <summary>
        ''' str_First and str_Last are bounds rather than texts: SStr returns an empty string for
        ''' IDs at or below 0 and at or above str_Last, so new IDs must go between them.
        ''' </summary>
        str_First = 0
        ''' <summary>
        ''' Later members number on from 1, and rows are addressed by name in LoadSAFStrings, so
        ''' inserting a member shifts values without breaking the mapping.
        ''' </summary>
        str_ImportOk = 1
        strFileMask
        strResFileMask
        strYResFileMask
        strSampoFactFileMask
        strSampoResFileMask
        str_MesFormCaption
        str_ImportBank
        str_Import
        str_Date
        
        'Error strings
        str_ImportStructure
        str_ErrDataError
        str_ErrExportCodesNotFound
        str_ErrInvalidTableFormat
        str_ErrInsertRecord
        str_ErrInvalidFile
        str_ErrNoCorrectRows
        str_ErrTaxPercent
        str_ErrDocDate
        str_ErrPartnerCode
        str_ErrArticleCode
        str_ErrAmountIsEmpty
        str_ErrQuantityIsEmpty
        str_ErrRefNoEmpty
        str_ErrDocNoEmpty
        str_ErrAdd
        str_ErrTaxMissing
        str_ErrCurrencyMissing
        str_ErrSameDocNo
        str_ErrDocTypeMissing
        str_ErrDocSeriesMissing
        str_ErrDocLiabilityAccountMissing
        str_ErrDocAccountMissing
        str_ErrFactPartnerMissing
        str_ErrRDocTypeMissing
        str_ErrRDocSeriesMissing
        str_ErrLoadingXML
        str_ErrXML
        str_DontExist
        str_SampoDontExist
        str_YDontExist
        str_RYDontExist
        str_RDontExist
        str_ODontExist
        str_FDontExist
        str_ErrOpenGRCurrency
        str_ErrNotLicensed
        str_ErrRowsFromSourceDoc
		str_AdvanceSectionDontExist
		str_ReserveSectionDontExist
		str_ErrOpenFile
        ''' <summary>
        ''' Also sizes the first dimension of the table; its row is allocated but never filled.
        ''' </summary>
        str_Last
    End Enum
    
    ''' <summary>
    ''' Read on every SStr call, so changing it switches language at once without reloading; values
    ''' outside SAFLangEN to SAFLangRU read the English column.
    ''' </summary>
    Public gSAFLanguage As SAFTypeLibNET.SAFLanguageEnum
    
    ''' <summary>
    ''' First index is the safStrings value and second the language enum value; Nothing until
    ''' LoadSAFStrings runs.
    ''' </summary>
    Private strArray(,) As String
    
    Public Sub LoadSAFStrings()
        ' This procedure loads language aware strings into
        ' array. This is a reference to different languages
        ReDim strArray(safStrings.str_Last, SAFTypeLibNET.SAFLanguageEnum.SAFLangRU)
        ' No Russian text is given for any entry here, so Map_Str fills the Russian column with
        ' the English text.
        Map_Str(safStrings.str_ImportOk, "Data import finished", "Andmete import lõpetatud")
        ' Each %s takes the next SStr argument in turn, so a mask with two placeholders needs two
        ' arguments; with only "abc" the result is "Advance import file (*abc.xml)|*.xml".
        Map_Str(safStrings.strFileMask, "Advance import file (*%s.xml)|*%s.xml", "Avansi impordi fail (*%s.xml)|*%s.xml")
        Map_Str(safStrings.strResFileMask, "Reserves, balances and forwardings import file (*%s.xml)|*%s.xml", "Reservide, tasarvelduste ja edasimaksete impordi fail (*%s.xml)|*%s.xml")
        Map_Str(safStrings.strYResFileMask, "Reserves import file (*%s.xml)|*%s.xml", "Reservide impordi fail (*%s.xml)|*%s.xml")
        Map_Str(safStrings.strSampoFactFileMask, "Advance import file (*%s.csv)|*%s.csv", "Avansi impordi fail (*%s.csv)|*%s.csv")
        Map_Str(safStrings.strSampoResFileMask, "Reserves import file (*%s.csv)|*%s.csv", "Reservide impordi fail (*%s.csv)|*%s.csv")
        Map_Str(safStrings.str_ImportBank, "Import Bank Documents...", "Pangadokumentide import...")
        Map_Str(safStrings.str_Date, "Date", "Kuupäev")
        Map_Str(safStrings.str_ImportStructure, "Loading file structure...", "Faili struktuuri lugemine...")
        Map_Str(safStrings.str_Import, "Import data...", "Andmete import...")

        ' Ends in ": " so the detail text can be appended directly.
        Map_Str(safStrings.str_ErrDataError, "Data import error: ", "Viga andmete impordil: ")
        Map_Str(safStrings.str_ErrExportCodesNotFound, "Export codes for %s not found", "Puuduvad %s koodid")
        Map_Str(safStrings.str_ErrInvalidTableFormat, "Import table in wrong format", "Imporditavad andmed on vale struktuuriga")
        Map_Str(safStrings.str_ErrInsertRecord, "Error on inserting record!", "Viga kirje lisamisel!")
        Map_Str(safStrings.str_ErrNoCorrectRows, "Import file does not contain correct records!", "Imporditav fail ei sisalda õigeid kirjeid!")
        Map_Str(safStrings.str_ErrRefNoEmpty, "Reference number is empty!", "Viitenumber on tühi!")
        Map_Str(safStrings.str_ErrDocNoEmpty, "Document number is empty!", "Dokumendi number on tühi!")
        Map_Str(safStrings.str_ErrDocDate, "Document date is missing or represented in wrong format!", "Dokumendi kuupäev on vigane või puudub!")
        Map_Str(safStrings.str_ErrPartnerCode, "Customer code is empty!", "Kliendi kood on tühi!")
        Map_Str(safStrings.str_ErrArticleCode, "Article code is empty!", "Artikli kood on tühi!")
        Map_Str(safStrings.str_ErrAmountIsEmpty, "Amount is empty!", "Summa on täitmata!")
        Map_Str(safStrings.str_ErrQuantityIsEmpty, "Quantity is empty!", "Kogus on täitmata!")
        Map_Str(safStrings.str_ErrTaxPercent, "Tax percent is empty!", "Maksuprotsent on täitmata!")
        ' The English text ends with a space and the Estonian begins with one; neither has a %s
        ' placeholder, so any object name must be joined outside SStr.
        Map_Str(safStrings.str_ErrAdd, "Can not add ", " lisamine ebaõnnestus!")
        Map_Str(safStrings.str_ErrTaxMissing, "There is not current tax percent in SAF - ", "SAFis ei ole kasutusel maksu protsendiga ")
        Map_Str(safStrings.str_ErrCurrencyMissing, "Document currency is missing!", "Dokumendi valuuta puudub!")
        Map_Str(safStrings.str_ErrSameDocNo, "There is already same document number!", "Eksisteerib juba sama numbriga dokument!")
        Map_Str(safStrings.str_ErrDocTypeMissing, "Advance document type is missing!", "Avansi dokumendi tüüp puudub!")
        Map_Str(safStrings.str_ErrDocSeriesMissing, "Advance document serie is missing!", "Avansi dokumendi seeria puudub!")
        Map_Str(safStrings.str_ErrDocLiabilityAccountMissing, "Liability account is missing!", "Faktooringu kohustuse konto puudub!")
        Map_Str(safStrings.str_ErrFactPartnerMissing, "Factoring default partner is missing!", "Faktooringu vaikimisi partner puudub!")
        Map_Str(safStrings.str_ErrDocAccountMissing, "Factoring account is missing!", "Faktooringu arveldusarve puudub!")
        Map_Str(safStrings.str_ErrRDocTypeMissing, "Reserve document type is missing!", "Reservi dokumendi tüüp puudub!")
        Map_Str(safStrings.str_ErrRDocSeriesMissing, "Reserve document serie is missing!", "Reservi dokumendi seeria puudub!")

        Map_Str(safStrings.str_ErrLoadingXML, "Invalid XML file. Cannot load.", "Vigane XML fail")
        Map_Str(safStrings.str_ErrInvalidFile, "Invalid file structure", "Vigane faili struktuur")
        Map_Str(safStrings.str_ErrXML, "Invalid XML structure", "Vigane XMLi struktuur")

        ' These headers give the column order of rejected records and have no placeholders, so
        ' SStr returns them unchanged when called without arguments.
        Map_Str(safStrings.str_SampoDontExist, "Not imported records(Docno,Docdate,Amount,Payer):", "Ei leidu vastavaid dokumente(Dok nr, Kuupäev, Summa, Ostja):")
        Map_Str(safStrings.str_DontExist, "Not imported advance records(PmtCcy,PmtNr,PmtDate,PmtAmt,InvNo,InvBatchNo,InvCcy,InvBuyerName,InvDate,InvDueDate,InvAmt,InvAdvCalc,InvComm,InvCommVat,InvAdvPaid):", "Ei leidu vastavaid dokumente(PmtCcy,PmtNr,PmtDate,PmtAmt,InvNo,InvBatchNo,InvCcy,InvBuyerName,InvDate,InvDueDate,InvAmt,InvAdvCalc,InvComm,InvCommVat,InvAdvPaid):")
        Map_Str(safStrings.str_YDontExist, "Not imported advance records(Paym_Doc_Num,Paym_Date,PG_Inv_Num,PG_Inv_Payer,PG_Inv_Dt,Pg_Inv_Deadline,PG_Inv_Amt,PG_Paym,PG_Inv_AKT,PG_Paym_Real):", "Ei leidu vastavaid dokumente(Paym_Doc_Num,Paym_Date,PG_Inv_Num,PG_Inv_Payer,PG_Inv_Dt,Pg_Inv_Deadline,PG_Inv_Amt,PG_Paym,PG_Inv_AKT,PG_Paym_Real):")
        Map_Str(safStrings.str_RYDontExist, "Not imported reserve records(Paym_Doc_Num,Paym_Date,RG_Inv_Num,RG_Inv_Payer,RG_Inv_Dt,RG_Inv_Deadline,RG_Inv_Amt,RG_Paym,RG_Inv_AKT,RG_Paym_Real, RG_Rest_Real, RG_Rest):", "Ei leidu vastavaid dokumente(Paym_Doc_Num,Paym_Date,RG_Inv_Num,RG_Inv_Payer,RG_Inv_Dt,RG_Inv_Deadline,RG_Inv_Amt,RG_Paym,RG_Inv_AKT,RG_Paym_Real, RG_Rest_Real, RG_Rest):")
        Map_Str(safStrings.str_ErrOpenGRCurrency, "Cannot find corresponding currency", "Ei leidu vastavat valuutat")
        Map_Str(safStrings.str_RDontExist, "Not imported reserve records(PmtCcy,PmtNr,PmtDate,PmtAmt,InvNo,InvBatchNo,ResInvInfo,InvCcy,InvBuyerName,InvDate,InvDueDate,InvAmt,InvCurrRate,InvAmt_E,InvLastPaidDate,InvAmtPaid,InvResCalc,InvLessPmt,InvCreditNote,InvComm,InvCommVat,InvInterest,InvResPaid):", "Ei leidu vastavaid dokumente(PmtCcy,PmtNr,PmtDate,PmtAmt,InvNo,InvBatchNo,ResInvInfo,InvCcy,InvBuyerName,InvDate,InvDueDate,InvAmt,InvCurrRate,InvAmt_E,InvLastPaidDate,InvAmtPaid,InvResCalc,InvLessPmt,InvCreditNote,InvComm,InvCommVat,InvInterest,InvResPaid):")
        Map_Str(safStrings.str_ODontExist, "Not imported offset records(PmtCcy,PmtNr,PmtDate,PmtAmt,InvBatchNo,InvNo,InvBuyerName,InvCcy,SetOffInvNo,SetOffReason,InvDate,InvAmt,InvDueDate,SetOffInvDate,SetOffInvAmt):", "Ei leidu vastavaid dokumente(PmtCcy,PmtNr,PmtDate,PmtAmt,InvBatchNo,InvNo,InvBuyerName,InvCcy,SetOffInvNo,SetOffReason,InvDate,InvAmt,InvDueDate,SetOffInvDate,SetOffInvAmt):")
        Map_Str(safStrings.str_FDontExist, "Not imported forwardings records(PmtCcy,PmtNr,PmtDate,PmtAmt,InvNo,InvBatchNo,InvCcy,InvBuyerName,InvDate,InvDateDue,InvAmt,InvCurrRate,InvAmt_E,InvLessPmt,InvCreditNote,InvComm,InvCommVat,InvFwdPaid):", "Ei leidu vastavaid dokumente(PmtCcy,PmtNr,PmtDate,PmtAmt,InvNo,InvBatchNo,InvCcy,InvBuyerName,InvDate,InvDateDue,InvAmt,InvCurrRate,InvAmt_E,InvLessPmt,InvCreditNote,InvComm,InvCommVat,InvFwdPaid):")
        ' Two placeholders: with arguments "A1" and "B2" SStr yields "Advance section dont exist.
        ' DocNo:A1 PaymDate:B2".
        Map_Str(safStrings.str_AdvanceSectionDontExist, "Advance section dont exist. DocNo:%s PaymDate:%s", "Avansside sektsioon ei eksiteeri. DocNo:%s PaymDate:%s")
        Map_Str(safStrings.str_ReserveSectionDontExist, "Reserve section dont exist. DocNo:%s PaymDate:%s", "Reservide sektsioon ei eksiteeri. DocNo:%s PaymDate:%s")

        Map_Str(safStrings.str_ErrOpenFile, "Error on opening import file!", "Viga importfaili avamisel!")
        Map_Str(safStrings.str_ErrNotLicensed, "Factoring import is not licensed", "Faktooringu import ei ole litsentseeritud")
        Map_Str(safStrings.str_ErrRowsFromSourceDoc, "If 'RowsFromSourceDocument' option is enabled, then Factoring import can not be used", "Kui valik 'Read algdokumendilt' võrdub 'Jah' siis faktooringu impordi ei saa teostada")

        ' The same text is given for both languages; Map_Str still stores it in every column.
        Map_Str(safStrings.str_MesFormCaption, "SAF import log", "SAF import log")
    End Sub

    ' This function return language aware string with string ID sID
    ' and parameters Params parts (%s)
    Public Function SStr(ByVal sID As safStrings, ParamArray ByVal Params() As Object) As String
        ' Stays empty for IDs outside the range.
        SStr = ""
        ' The strict bounds exclude the str_First and str_Last sentinels.
        If sID > 0 And sID < safStrings.str_Last Then
            If gSAFLanguage >= SAFTypeLibNET.SAFLanguageEnum.SAFLangEN And gSAFLanguage <= SAFTypeLibNET.SAFLanguageEnum.SAFLangRU Then
                SStr = strArray(sID, gSAFLanguage)
            End If
            ' Empty means the language column had no text or gSAFLanguage was out of range; the
            ' English column is then used.
            If Len(SStr) = 0 Then
                SStr = strArray(sID, SAFTypeLibNET.SAFLanguageEnum.SAFLangEN)
            End If
            ' A call without arguments gives an empty ParamArray with UBound -1, so the text comes
            ' back with any %s left as it is.
            If UBound(Params) >= 0 Then
                Dim sArr() As String
                ' n placeholders give n + 1 pieces; a placeholder at the start or end gives an
                ' empty piece.
                sArr = Split(SStr, "%s")
                SStr = ""
                Dim sCount As Integer
                sCount = UBound(Params)
                ' Looping to the larger of the two last indexes keeps every piece and every
                ' argument. For "Export codes for %s not found" with "VAT", pieces run 0 to 1 and
                ' arguments 0 to 0, so the loop runs to 1 and yields "Export codes for VAT not
                ' found".
                If UBound(sArr) > sCount Then
                    sCount = UBound(sArr)
                End If
                Dim i As Integer
                For i = 0 To sCount
                    If i <= UBound(sArr) Then
                        SStr = SStr & sArr(i)
                    End If
                    ' Arguments beyond the placeholders are appended after the last piece, and a
                    ' placeholder without an argument simply disappears.
                    If i <= UBound(Params) Then
                        SStr = SStr & Params(i)
                    End If
                Next i
            End If
        Else
            SStr = ""
        End If
    End Function
    
    ''' <summary>
    ''' Literals passed ByRef are copied to temporaries, so the caller's values never change.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")
        strArray(sID, SAFTypeLibNET.SAFLanguageEnum.SAFLangEN) = s_Eng
        ' IIf falls back to English for an empty Estonian text; both branches are evaluated, but
        ' both are plain strings.
        strArray(sID, SAFTypeLibNET.SAFLanguageEnum.SAFLangEE) = IIf(Len(s_Est) > 0, s_Est, s_Eng)
        ' s_Rus defaults to empty, so rows loaded with two texts get English in the Russian
        ' column.
        strArray(sID, SAFTypeLibNET.SAFLanguageEnum.SAFLangRU) = IIf(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub

End Module
