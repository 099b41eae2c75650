' Stand-in for the maker's SAFPluginNET library: the plug-in contract between the host and a
' .NET plug-in, with only the members that the plug-in's files call.
Namespace Mellaria.SAF.SAFPluginNET

    Public Enum SAFPluginTypeEnum
        ExportPlugin
        ImportPlugin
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

    Public Interface ISAFPluginNET
        Function CreatePlugin(Name As String, Optional Language As SAFTypeLibNET.SAFLanguageEnum = SAFTypeLibNET.SAFLanguageEnum.English) As ISAFImportExportNET
        Function PluginTypes() As HashSet(Of IPluginTypeInfoNET)
    End Interface

    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As SAFTypeLibNET.ISAFCallback
        Property Properties As SAFParamsTypeLib.ISAFParams
        Function SetOptions(SAFObject As SAFTypeLibNET.ISAFObject, Selection As Object) As Boolean
        Function ExportData(SAFObject As SAFTypeLibNET.ISAFObject, Selection As Object, FileName As String) As Object
        Function ImportData(SAFConnect As SAFTypeLibNET.ISAFConnect, FileName As String) As Object
        ReadOnly Property ImportFileMask As String
        Property IsNETPlugin As Boolean
        Property Mode As String
    End Interface

End Namespace
