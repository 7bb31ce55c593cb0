Imports Mellaria.SAF.SAFFactoringImpNET

''' <summary>
''' PluginTypes is expected to list the six importers, each mapped to the class it replaces. xUnit
''' builds a new instance for each test, so every test gets its own DefaultPlugin.
''' </summary>
Public Class DefaultPluginTests

    Private ReadOnly Host As ISAFPluginNET = New DefaultPlugin()

    <Fact>
    Public Sub PluginTypesListsTheSixImportersWithTheirDescriptions()
        Dim types = Host.PluginTypes().ToDictionary(Function(t) t.ClassName)
        ' Each entry becomes "class=replaced class" with both namespace prefixes stripped, then
        ' sorted ordinally. One comparison therefore checks the six names and the replacement
        ' pairs together: the SEB classes replace the YL-prefixed ones and the Swed classes the
        ' unprefixed ones.
        Assert.Equal({"SEBFactImp=YLFactImp", "SEBFactRegrImp=YLFactRegrImp", "SEBResImp=YLResImp", "SwedFactImp=FactImp", "SwedFactRegrImp=FactRegrImp", "SwedResImp=ResImp"},
                     types.Values.Select(Function(t) t.ClassName.Replace("SAFFactoringImpNET.", "") & "=" & t.ClassToReplace.Replace("SAFHLFactImp.", "")).OrderBy(Function(k) k, StringComparer.Ordinal))
        Assert.All(types.Values, Sub(t) Assert.Equal({"VDBank"}, t.SupportedSAFTypes))
        Dim seb = types("SAFFactoringImpNET.SEBResImp")
        Assert.Equal(SAFPluginTypeEnum.SAFExpImpPlugin, seb.PluginType)
        Assert.Equal("SEB factoring reserves import (XML)", seb.Description(SAFLanguageEnum.SAFLangEN))
        ' The Estonian description differs from the English one. The next line expects Russian to
        ' get the same Estonian text.
        Assert.Equal("SEB faktooringu reservide import (XML)", seb.Description(SAFLanguageEnum.SAFLangEE))
        Assert.Equal("SEB faktooringu reservide import (XML)", seb.Description(SAFLanguageEnum.SAFLangRU))
    End Sub

    <Fact>
    Public Sub CreatePluginMakesEachClassByNameInAnyCaseAndLanguage()
        ' The two Sampo importers are creatable even though the six listed types leave them out.
        ' Passing lower-cased names shows that the lookup ignores case.
        For Each name In {"SEBFactImp", "SEBFactRegrImp", "SEBResImp", "SwedFactImp", "SwedFactRegrImp", "SwedResImp", "SampoResImp", "SampoFactRegrImp"}
            Assert.Equal(name, Host.CreatePlugin(name.ToLowerInvariant(), SAFLanguageEnum.SAFLangEN).GetType().Name)
        Next
        ' An unknown class name yields Nothing rather than an exception.
        Assert.Null(Host.CreatePlugin("NoSuchImp", SAFLanguageEnum.SAFLangEN))
        Assert.Equal("Avansi impordi fail (*.xml)|*.xml", Host.CreatePlugin("SEBFactImp", SAFLanguageEnum.SAFLangEE).ImportFileMask)
        Assert.Equal("Reserves import file (*.csv)|*.csv", Host.CreatePlugin("SampoResImp", SAFLanguageEnum.SAFLangEN).ImportFileMask)
        Assert.Equal("Advance import file (*.csv)|*.csv", Host.CreatePlugin("SampoFactRegrImp", SAFLanguageEnum.SAFLangEN).ImportFileMask)
    End Sub

    <Fact>
    Public Sub SStrFillsParametersAndToleratesSurplusMissingAndBadIDs()
        ' The strings must be loaded before SStr is called, and gSAFLanguage selects the language
        ' SStr answers in.
        UIStrings.LoadSAFStrings()
        UIStrings.gSAFLanguage = SAFLanguageEnum.SAFLangEN
        ' Each %s is filled in order. A missing argument leaves an empty place, and a surplus
        ' argument ("y" on the next lines) is appended straight after the text.
        Assert.Equal("Advance section dont exist. DocNo:PD-1 PaymDate:2024-03-15", UIStrings.SStr(UIStrings.safStrings.str_AdvanceSectionDontExist, "PD-1", "2024-03-15"))
        Assert.Equal("Advance section dont exist. DocNo:PD-1 PaymDate:", UIStrings.SStr(UIStrings.safStrings.str_AdvanceSectionDontExist, "PD-1"))
        Assert.Equal("Data import error: xy", UIStrings.SStr(UIStrings.safStrings.str_ErrDataError, "x", "y"))
        Assert.Equal("Advance section dont exist. DocNo:%s PaymDate:%s", UIStrings.SStr(UIStrings.safStrings.str_AdvanceSectionDontExist))
        ' The str_First and str_Last markers yield empty text, whether or not arguments are given.
        Assert.Equal("", UIStrings.SStr(UIStrings.safStrings.str_First))
        Assert.Equal("", UIStrings.SStr(UIStrings.safStrings.str_Last, "x"))
        UIStrings.gSAFLanguage = SAFLanguageEnum.SAFLangRU
        Assert.Equal("Data import finished", UIStrings.SStr(UIStrings.safStrings.str_ImportOk))
    End Sub

End Class
