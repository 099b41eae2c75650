Imports Xunit
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTSDExpNET

Public Class DiscoveryTests

    <Fact>
    Public Sub PluginTypesDescribeTheThreePlugins()
        Dim Host As ISAFPluginNET = New DefaultPlugin
        ' Keyed by class name, so two types with the same ClassName would make ToDictionary throw.
        Dim Types As Dictionary(Of String, IPluginTypeInfoNET) = Host.PluginTypes().ToDictionary(Function(T) T.ClassName)
        ' Assert.Equal compares the sequences in order, so the types must come out of PluginTypes
        ' in this order.
        Assert.Equal({"SAFTSDExpNET.TSDExport", "SAFTSDExpNET.MakseandmikExp", "SAFTSDExpNET.TVLImport"}, Types.Keys)
        Dim TSD = Types("SAFTSDExpNET.TSDExport"), Makse = Types("SAFTSDExpNET.MakseandmikExp"), TVL = Types("SAFTSDExpNET.TVLImport")
        ' Only the TSD export names a class it replaces; the other two leave ClassToReplace
        ' Nothing.
        Assert.Equal("SAFImpExp.TSDExport", TSD.ClassToReplace)
        Assert.Null(Makse.ClassToReplace)
        Assert.Null(TVL.ClassToReplace)
        Assert.Equal({SAFPluginTypeEnum.ExportPlugin, SAFPluginTypeEnum.ExportPlugin, SAFPluginTypeEnum.ImportPlugin}, {TSD.PluginType, Makse.PluginType, TVL.PluginType})
        Assert.Equal({"WPTSD_15"}, TSD.SupportedSAFTypes)
        Assert.Equal({"VPSettlements"}, Makse.SupportedSAFTypes)
        Assert.Equal({"WRPersonDisability", "ERPersonDisability"}, TVL.SupportedSAFTypes)
        Assert.Equal("TSD export (XML)", TSD.Description(SAFLanguageEnum.English))
        Assert.Equal("Makseandmiku eksport (XML)", Makse.Description(SAFLanguageEnum.Estonian))
        ' The Russian entry holds the English text.
        Assert.Equal("TVL import (XML)", TVL.Description(SAFLanguageEnum.Russian))
    End Sub

    <Fact>
    Public Sub CreatePluginMakesEachByNameWithItsMaskInTheLanguageAsked()
        Dim Host As ISAFPluginNET = New DefaultPlugin
        ' The plug-in name is found regardless of case.
        Dim TSD As ISAFImportExportNET = Host.CreatePlugin("tsdexport", SAFLanguageEnum.Estonian)
        Assert.IsType(Of TSDExp)(TSD)
        Assert.Equal("TSD aruanne (*.xml)|*.xml", ParamsValue(TSD.Properties, "FileMask"))
        Dim Makse As ISAFImportExportNET = Host.CreatePlugin("MAKSEANDMIKEXP", SAFLanguageEnum.Default)
        Assert.IsType(Of MakseandmikExp)(Makse)
        Assert.Equal("Makseandmik (*.xml)|*.xml", ParamsValue(Makse.Properties, "FileMask"))
        ' Russian has no texts of its own, so it gives English.
        Dim TVL As ISAFImportExportNET = Host.CreatePlugin("TVLImport", SAFLanguageEnum.Russian)
        Assert.IsType(Of TVLImport)(TVL)
        ' The import plug-in reports its mask through ImportFileMask, while the export plug-ins
        ' keep theirs in Properties.
        Assert.Equal("TVL (*.xml)|*.xml", TVL.ImportFileMask)
        ' A name that fits no plug-in gives Nothing rather than an exception. The language is left
        ' at the interface default, English.
        Assert.Null(Host.CreatePlugin("TSDImport"))
    End Sub

End Class
