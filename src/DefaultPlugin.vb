Option Compare Text

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET

Public Class DefaultPlugin
    Implements ISAFPluginNET
    ' Class DefaultPlugin is the only entry point for plugin DLLs. It allows
    ' the SAF to request instances of any plugin classes implemented in this DLL and also
    ' to query the attributes of these classes.

    Private Sub Class_Initialize_Renamed()

        'load SAF strings
        UIStrings.LoadSAFStrings()

    End Sub

    ''' <summary>
    ''' Strings are loaded here, once per DefaultPlugin instance, so they are in place before
    ''' any CreatePlugin or PluginTypes call on it.
    ''' </summary>
    Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Option Compare Text makes the Select Case below case-insensitive, so "sebfactimp"
    ''' creates the same class as "SEBFactImp". An unknown name returns Nothing rather than
    ''' raising an error, so callers must check for it.
    ''' </summary>
    Private Function CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.SAFLangEE) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin

        'set SAF language
        UIStrings.gSAFLanguage = Language

        'initialise
        Dim objPlugin As ISAFImportExportNET = Nothing

        'create plugin
        Select Case Name

            ' Case labels are plain strings with no shared constant, so a typo here only shows
            ' up as a Nothing result at run time.
            Case "SwedFactImp"

                'swedbank factoring advance import
                objPlugin = New SwedFactImp

            Case "SwedResImp"

                'swedbank factoring reserve import
                objPlugin = New SwedResImp

            Case "SwedFactRegrImp"

                'swedbank factoring advance with recourse import
                objPlugin = New SwedFactRegrImp

            Case "SEBFactImp"

                'SEB factoring advance import
                objPlugin = New SEBFactImp

            Case "SEBResImp"

                'SEB factoring reserve import
                objPlugin = New SEBResImp

            Case "SEBFactRegrImp"

                'SEB factoring advance with recourse import
                objPlugin = New SEBFactRegrImp

            Case "SampoResImp"

                'Sampo factoring reserve import
                objPlugin = New SampoResImp

            Case "SampoFactRegrImp"

                'Sampo factoring with recourse import
                objPlugin = New SampoFactRegrImp

        End Select

        'set return value
        CreatePlugin = objPlugin

    End Function

    ''' <summary>
    ''' A new set of new PluginTypeInfoNET objects is built on every call, so changes a caller
    ''' makes to the result do not affect later calls. HashSet gives no defined order, so
    ''' callers should not rely on entries appearing in the order they are added.
    ''' </summary>
    Private Function PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes

        ' Every entry below is an import/export plugin that supports only the "VDBank" type. A
        ' new entry needs its own HashSet and Dictionary, because the With block assigns fresh
        ' ones each time.
        Dim plugins As New HashSet(Of IPluginTypeInfoNET)

        'Procedure: PluginTypes()
        'Purpose: enumerates all plugin classes in DLL
        'Inputs: None
        'Outputs: Collection of plugin attributes

        Dim objPluginType As IPluginTypeInfoNET

        'SwedFactImp

        'get new instance
        objPluginType = New PluginTypeInfoNET

        'populate info
        With objPluginType
            ' The part after the dot must stay equal to the Case label in CreatePlugin that
            ' creates this class. Keep the two in step when renaming.
            .ClassName = "SAFFactoringImpNET.SwedFactImp"
            ' This is the legacy importer that this class is declared to replace.
            .ClassToReplace = "SAFHLFactImp.FactImp"
            .PluginType = SAFPluginTypeEnum.SAFExpImpPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            ' Dictionary.Add throws ArgumentException on a repeated language key, so each
            ' language may be added only once per entry.
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.SAFLangEE, "Swedbank Liising faktooringu avansside import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangRU, "Swedbank Liising faktooringu avansside import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangEN, "Swedbank Liising factoring advances import (XML)")
        End With

        'add to collection
        plugins.Add(objPluginType)

        'SwedFactRegrImp

        'get new instance
        objPluginType = New PluginTypeInfoNET

        'populate info
        With objPluginType
            ' This is the recourse variant of SwedFactImp and replaces FactRegrImp. The same
            ' pairing holds for the SEB entries.
            .ClassName = "SAFFactoringImpNET.SwedFactRegrImp"
            .ClassToReplace = "SAFHLFactImp.FactRegrImp"
            .PluginType = SAFPluginTypeEnum.SAFExpImpPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.SAFLangEE, "Swedbank Liising regressi õigusega faktooringu avansside import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangRU, "Swedbank Liising regressi õigusega faktooringu avansside import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangEN, "Swedbank Liising factoring advances import with recourse (XML)")
        End With

        'add to collection
        plugins.Add(objPluginType)

        'SwedResImp

        'get new instance
        objPluginType = New PluginTypeInfoNET

        'populate info
        With objPluginType
            .ClassName = "SAFFactoringImpNET.SwedResImp"
            .ClassToReplace = "SAFHLFactImp.ResImp"
            .PluginType = SAFPluginTypeEnum.SAFExpImpPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.SAFLangEE, "Swedbank Liising faktooringu reservide, tasaarvelduste ja edasimaksete import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangRU, "Swedbank Liising faktooringu reservide, tasaarvelduste ja edasimaksete import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangEN, "Swedbank Liising factoring reserves, balances and forwardings import (XML)")
        End With

        'add to collection
        plugins.Add(objPluginType)

        'SEBFactImp

        'get new instance
        objPluginType = New PluginTypeInfoNET

        'populate info
        With objPluginType
            .ClassName = "SAFFactoringImpNET.SEBFactImp"
            .ClassToReplace = "SAFHLFactImp.YLFactImp"
            .PluginType = SAFPluginTypeEnum.SAFExpImpPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.SAFLangEE, "SEB faktooringu avansside import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangRU, "SEB faktooringu avansside import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangEN, "SEB factoring advances import (XML)")
        End With

        'add to collection
        plugins.Add(objPluginType)

        'SEBFactRegrImp

        'get new instance
        objPluginType = New PluginTypeInfoNET

        'populate info
        With objPluginType
            .ClassName = "SAFFactoringImpNET.SEBFactRegrImp"
            .ClassToReplace = "SAFHLFactImp.YLFactRegrImp"
            .PluginType = SAFPluginTypeEnum.SAFExpImpPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.SAFLangEE, "SEB regressi õigusega faktooringu avansside import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangRU, "SEB regressi õigusega faktooringu avansside import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangEN, "SEB factoring advances import with recourse (XML)")
        End With

        'add to collection
        plugins.Add(objPluginType)

        'SEBResImp

        'get new instance
        objPluginType = New PluginTypeInfoNET

        'populate info
        With objPluginType
            .ClassName = "SAFFactoringImpNET.SEBResImp"
            .ClassToReplace = "SAFHLFactImp.YLResImp"
            .PluginType = SAFPluginTypeEnum.SAFExpImpPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.SAFLangEE, "SEB faktooringu reservide import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangRU, "SEB faktooringu reservide import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLangEN, "SEB factoring reserves import (XML)")
        End With

        'add to collection
        plugins.Add(objPluginType)

        Return plugins

    End Function

End Class
