' Stand-in for the host's plug-in type library (SAFPluginNET): the contracts between the host and a
' plug-in DLL, written from the calls in src/.
Namespace Mellaria.SAF.SAFPluginNET

    Public Enum SAFPluginTypeEnum
        SAFExpImpPlugin = 1
    End Enum

    Public Interface IPluginTypeInfoNET
        Property ClassName As String
        Property ClassToReplace As String
        Property PluginType As SAFPluginTypeEnum
        Property SupportedSAFTypes As HashSet(Of String)
        Property Description As Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
    End Interface

    Public Class PluginTypeInfoNET
        Implements IPluginTypeInfoNET
        Public Property ClassName As String Implements IPluginTypeInfoNET.ClassName
        Public Property ClassToReplace As String Implements IPluginTypeInfoNET.ClassToReplace
        Public Property PluginType As SAFPluginTypeEnum Implements IPluginTypeInfoNET.PluginType
        Public Property SupportedSAFTypes As HashSet(Of String) Implements IPluginTypeInfoNET.SupportedSAFTypes
        Public Property Description As Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String) Implements IPluginTypeInfoNET.Description
    End Class

    ''' <summary>The class a plug-in DLL exposes to the host.</summary>
    Public Interface ISAFPluginNET
        Function CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFTypeLibNET.SAFLanguageEnum = SAFTypeLibNET.SAFLanguageEnum.SAFLangEE) As ISAFImportExportNET
        Function PluginTypes() As HashSet(Of IPluginTypeInfoNET)
    End Interface

    Public Interface ISAFPlugin
        Property IsNETPlugin As Boolean
        Property Mode As String
        Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean
    End Interface

    Public Interface ISAFImportExportNET
        Inherits ISAFPlugin
        WriteOnly Property Callback As SAFTypeLibNET.ISAFCallback
        ReadOnly Property ImportFileMask As String
        Property Properties As SAFParamsTypeLib.ISAFParams
        Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object
        Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object
    End Interface

End Namespace
