' Stand-in for the host's main type library (SAFTypeLibNET): the interfaces of the connection, its
' parent, data objects and the UI callback, and the enums and constants the plug-ins pass to them.
' Written from the calls in src/; each spelling the files use is a member of its enum.
Namespace Mellaria.SAF.SAFTypeLibNET

    Public Enum SAFLanguageEnum
        ' Translate's target: the language the user works in
        safLanguageSelected = 1
        slApplication = 1
        SAFLocalLanguage = 1
        saNat = 1
        safCurrentLanguage = 1
        saLocal = 1
        ' Translate's source: the structure (original) name
        safLanguageOriginal = 2
        slTable = 2
        SAFIDLanguage = 2
        saStruct = 2
        safFormName = 2
        saSource = 2
        SAFLangEN = 3
        SAFLangEE = 4
        SAFLangRU = 5
    End Enum

    Public Enum SAFMsgBoxStyle
        msbOKOnly = 0
        OkOnly = 0
        msgOkOnly = 0
        mbOK = 0
        DefaultButton1 = 0
        msbArrowCursor = 0
        OkCancel = 1
        msgOkCancel = 1
        mbOKCancel = 1
        YesNo = 4
        msgCritical = 16
        mbStop = 16
        msbExclamation = 48
        Exclamation = 48
    End Enum

    Public Enum SAFRecordSetType
        safForwardOnlyRecordSet = 0
        rtOpenForwardOnlyReadOnly = 0
        ClientFirehose = 0
        safReadOnlyRecordSet = 1
        safSQLReadOnly = 1
        saReadOnly = 1
        SAFIDNameCodeRS = 1
        saMaxCrit = 1
        ServerDataTable = 1
        safSQLRecordSet = 2
        SAFRSXML = 2
        saRecordSet = 2
        saUpdateable = 2
        rtOpenDynamic = 2
        rtOpenStatic = 2
        Server = 2
        saTable = 2
    End Enum

    Public Enum SAFServerAttributeEnum
        saServerCallbackUI = 1
        saAddingOn = 8
        saNeedLicense = 33
        safServerAttributeBuySeats = 41
        SAF_UI_CAL_Or_Client_NewLicense = 41
    End Enum

    Public Enum SQLExecuteEnum
        safSQLExecuteNoLog = 4
        safexecDBLog = 4
        saRecordSet = 4
        saSQLExecDelInsert = 4
        ExcludeFromCurrency = 4
    End Enum

    Public Enum LogActionEnum
        safLogInsert = 1
        safAdd = 1
        saAdd1 = 1
        ServerFunction = 1
        laDocAdded = 1
    End Enum

    ''' <summary>The parts of an object's error text; the plug-ins ask for their sum, 37.</summary>
    Public Enum ISAFObjectAttributeEnum
        saErrorMessage = 1
        saErrMessRow = 1
        saExtendedErrorMessage = 4
        saErrDateRow = 4
        saValidationErrorMessage = 32
        saInvMess = 32
        safObjectAttributeUserMsg = 37
        saErrorText = 37
        saHint = 37
    End Enum

    Public Enum SAFFindDirectionEnum
        safFindForward = 0
        safFindFirst = 0
        saFindFirst = 0
        saFindForward = 0
    End Enum

    Public Enum enuSAFNotifies
        ' before the messages form
        notifyStart = 0
        SAF_NT_SHOW = 0
        saNotifyMessage = 0
        safCloseGauge = 0
        saHideProgress = 0
        ' before the final message box
        notifyEnd = 1
        SAF_NT_REPLACE_VALUE = 1
        saNotifyHTML = 1
        safClear = 1
        CloseCancelOK = 1
        saMessage = 1
        ' the progress maximum
        notifyMax = 2
        sfSetRange = 2
        saNotifyProgressMax = 2
        safGauge = 2
        GotLinesCount = 2
        saTotalValue = 2
        ' the progress position and its text
        notifyPrompt = 3
        sfSetPosition = 3
        SAF_NT_SHOW_VALUE = 3
        saNotifyProgress = 3
        safAdd = 3
        ChangeSubCaption = 3
        saCurrentValue = 3
    End Enum

    ''' <summary>The host's bare constants, as some plug-ins spell them.</summary>
    Public Module SAFConstants
        Public Const SET_DEFAULT As SAFRecordSetType = SAFRecordSetType.safForwardOnlyRecordSet
        Public Const SET_IDS As SAFRecordSetType = SAFRecordSetType.saRecordSet
        Public Const SET_FIRST_REC_ONLY As SAFRecordSetType = SAFRecordSetType.safReadOnlyRecordSet
        Public Const LNG_ORIGINAL As SAFLanguageEnum = SAFLanguageEnum.safLanguageOriginal
        Public Const LNG_CURRENT As SAFLanguageEnum = SAFLanguageEnum.safLanguageSelected
        Public Const NOTIFY_START As enuSAFNotifies = enuSAFNotifies.notifyMax
        Public Const NOTIFY_PROGRESS As enuSAFNotifies = enuSAFNotifies.notifyPrompt
        Public Const ACTION_INSERT As LogActionEnum = LogActionEnum.safLogInsert
        Public Const ATTR_CAN_MODIFY_CODE As SAFServerAttributeEnum = SAFServerAttributeEnum.safServerAttributeBuySeats
        Public Const ATTR_INVALIDATE_REASON As ISAFObjectAttributeEnum = ISAFObjectAttributeEnum.safObjectAttributeUserMsg
        Public Const mbecNone As SAFMsgBoxStyle = SAFMsgBoxStyle.msbOKOnly
        Public Const mbecOk As SAFMsgBoxStyle = SAFMsgBoxStyle.msbOKOnly
        Public Const mbecYesNo As SAFMsgBoxStyle = SAFMsgBoxStyle.YesNo
        Public Const mbecCritical As SAFMsgBoxStyle = SAFMsgBoxStyle.msgCritical
    End Module

    ''' <summary>The user interface the host hands to a plug-in.</summary>
    Public Interface ISAFCallback
        Function MsgBox(ByVal ID As Integer, ByVal Prompt As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal Context As Integer) As Integer
        ''' <summary>Lets the user choose a value for each list parameter; False when cancelled.</summary>
        Function InputBox(ByVal ID As Integer, ByVal Params As SAFParamsTypeLib.ISAFParams, ByVal Style As SAFMsgBoxStyle, ByVal Caption As String) As Boolean
        ''' <summary>Progress and state notices; False when the user cancels.</summary>
        Function Notify(ByVal ID As Integer, ByVal Kind As enuSAFNotifies, ByVal Text As String, Optional ByVal Value As Object = Nothing) As Boolean
    End Interface

    ''' <summary>The host's connection to its database.</summary>
    Public Interface ISAFConnect
        ReadOnly Property UserID As Integer
        ReadOnly Property Parent As ISAFParent
        Function GetUserOption(ByVal UserID As Integer, ByVal ModuleName As String, ByVal OptionName As String, ByVal DefaultValue As Object, Optional ByVal Flag As Object = Nothing) As Object
        Function GetOption(ByVal UserID As Integer, ByVal ModuleName As String, ByVal OptionName As String, ByVal DefaultValue As Object, Optional ByVal Flag As Object = Nothing) As Object
        Function GetAudit(ByVal UserID As Integer, ByVal ModuleName As String, ByVal OptionName As String, ByVal DefaultValue As Object, Optional ByVal Flag As Object = Nothing) As Object
        Sub WriteLog(ByVal Action As LogActionEnum, ByVal TableName As String, ByVal RecordID As Object, ByVal Text As String, Optional ByVal Extra As String = "", Optional ByVal Flag As Integer = 0)
        Function ExecuteSQL(ByVal SQL As String, Optional ByVal Options As SQLExecuteEnum = SQLExecuteEnum.safSQLExecuteNoLog) As Object
        Function Execute(ByVal Name As String, ByVal Params As SAFParamsTypeLib.ISAFParams) As Object
    End Interface

    ''' <summary>The host application behind a connection.</summary>
    Public Interface ISAFParent
        Function InitObject(ByVal Source As String, Optional ByVal Criteria As String = "", Optional ByVal Filter As String = "", Optional ByVal Order As String = "", Optional ByVal RecordSetType As SAFRecordSetType = SAFRecordSetType.safForwardOnlyRecordSet) As ISAFObject
        Function Translate(ByVal Text As String, ByVal FromLanguage As SAFLanguageEnum, ByVal ToLanguage As SAFLanguageEnum) As String
        Function newISAFParams() As SAFParamsTypeLib.ISAFParams
    End Interface

    ''' <summary>A record set of a query, or a document of the host.</summary>
    Public Interface ISAFObject
        Property Field(ByVal Name As String) As Object
        ReadOnly Property EOF As Boolean
        Sub FirstRec()
        Sub NextRec()
        Function Find(ByVal Criteria As String, Optional ByVal Direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindForward) As Boolean
        Sub AddNew()
        Function Update() As Boolean
        ReadOnly Property IsValid As Boolean
        ReadOnly Property Attributes(ByVal ID As ISAFObjectAttributeEnum) As Object
        Function Execute(ByVal Name As String, ByVal Params As SAFParamsTypeLib.ISAFParams, Optional ByVal Options As Integer = 0) As Object
        ReadOnly Property SAFConnect As ISAFConnect
    End Interface

End Namespace
