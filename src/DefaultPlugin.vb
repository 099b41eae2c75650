' Exposes a plugin library to the SAF host by creating one of three import/export classes by name
' and describing them. The constructor loads the UI string table first. CreatePlugin sets the
' shared language and returns a TSDExp, MakseandmikExp or TVLImport instance. PluginTypes reports,
' for each of those classes, its plugin kind, the SAF types it handles and a description per
' language.
Option Compare Text
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Public Class DefaultPlugin
    Implements ISAFPluginNET

    Public Sub New()
        ' Loads the string table when the host builds this plugin, before any created class looks
        ' up texts; the MakseandmikExp constructor already calls UIStrings.SStr.
        Call UIStrings.LoadSAFStrings()
    End Sub

    Private Function ISAFPluginNET_CreatePlugin(Name As String, Optional Language As SAFLanguageEnum = SAFLanguageEnum.English) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin
        Dim Plugin As ISAFImportExportNET = Nothing
        ' Default is mapped to English. The value goes into SAFServFunctions.SAFLang, which is
        ' shared rather than held per instance, so each call overwrites the language left by the
        ' previous one.
        If (Language = SAFLanguageEnum.Default) Then
            SAFServFunctions.SAFLang = SAFLanguageEnum.English
        Else
            SAFServFunctions.SAFLang = Language
        End If
        ' Option Compare Text makes these matches case-insensitive, so "tsdexport" also yields a
        ' TSDExp. Any other name leaves Plugin as Nothing, and callers must check for it.
        Select Case Name
            Case "TSDExport"
                Plugin = New TSDExp
            Case "MakseandmikExp"
                Plugin = New MakseandmikExp
            Case "TVLImport"
                Plugin = New TVLImport
        End Select
        Return Plugin
    End Function

    Private Function ISAFPluginNET_PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes
        ' A new set is built on each call. Its three entries match the three names CreatePlugin
        ' accepts.
        Dim Types As New HashSet(Of IPluginTypeInfoNET)
        Dim Type As IPluginTypeInfoNET = New PluginTypeInfoNET
        With Type
            .ClassName = "SAFTSDExpNET.TSDExport"
            ' Only this entry sets ClassToReplace; the other two leave it unset.
            .ClassToReplace = "SAFImpExp.TSDExport"
            .PluginType = SAFPluginTypeEnum.ExportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("WPTSD_15")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.English, "TSD export (XML)")
            .Description.Add(SAFLanguageEnum.Estonian, "TSD eksport (XML)")
            .Description.Add(SAFLanguageEnum.Russian, "TSD export (XML)")
        End With
        Types.Add(Type)
        ' A fresh instance is needed here. Filling the old object again would change the entry
        ' already in the set.
        Type = New PluginTypeInfoNET
        With Type
            .ClassName = "SAFTSDExpNET.MakseandmikExp"
            .PluginType = SAFPluginTypeEnum.ExportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VPSettlements")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.English, "Makseandmik export (XML)")
            .Description.Add(SAFLanguageEnum.Estonian, "Makseandmiku eksport (XML)")
            .Description.Add(SAFLanguageEnum.Russian, "Makseandmik export (XML)")
        End With
        Types.Add(Type)
        Type = New PluginTypeInfoNET
        With Type
            .ClassName = "SAFTSDExpNET.TVLImport"
            .PluginType = SAFPluginTypeEnum.ImportPlugin
            .SupportedSAFTypes = New HashSet(Of String)
            ' TVL import is offered for two SAF types.
            .SupportedSAFTypes.Add("WRPersonDisability")
            .SupportedSAFTypes.Add("ERPersonDisability")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.English, "TVL import (XML)")
            .Description.Add(SAFLanguageEnum.Estonian, "Töövõimetuslehe import (XML)")
            .Description.Add(SAFLanguageEnum.Russian, "TVL import (XML)")
        End With
        Types.Add(Type)
        Type = Nothing
        Return Types
    End Function
End Class
