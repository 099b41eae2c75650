' The start: does the host program's part for one plug-in job, over the host stand-in.
' Usage: DATABASE LANGUAGE PLUGIN FILE [SELECTION]
Imports Mellaria.SAF.Host
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTSDExpNET

Module Program

    ''' <summary>
    ''' Returns 2 when fewer than four arguments are given, 1 when the plug-in name fits no plug-in,
    ''' and 0 after the import or export call returns. The arguments are, in order: database file,
    ''' language, plug-in name, file, and an optional selection.
    ''' </summary>
    Function Main(Args() As String) As Integer
        If Args.Length < 4 Then
            Console.Error.WriteLine("Usage: Example.exe DATABASE LANGUAGE PLUGIN FILE [SELECTION]")
            Return 2
        End If
        ' Enum.Parse ignores case here, so "estonian" works too. A name that is not in
        ' SAFLanguageEnum throws ArgumentException.
        Dim Language As SAFLanguageEnum = [Enum].Parse(GetType(SAFLanguageEnum), Args(1), True)
        Dim Host As ISAFPluginNET = New DefaultPlugin
        Dim Types As HashSet(Of IPluginTypeInfoNET) = Host.PluginTypes()
        For Each Type As IPluginTypeInfoNET In Types
            ' Default is listed in English. The Description indexer throws KeyNotFoundException
            ' for a language that has no entry.
            Console.WriteLine(Type.ClassName & " (" & Type.PluginType.ToString() & "): " &
                              Type.Description(If(Language = SAFLanguageEnum.Default, SAFLanguageEnum.English, Language)))
        Next
        Dim Plugin As ISAFImportExportNET = Host.CreatePlugin(Args(2), Language)
        ' The class name is matched on its last dotted part, ignoring case, so "tsdexport" finds
        ' "SAFTSDExpNET.TSDExport".
        Dim Info As IPluginTypeInfoNET = Types.FirstOrDefault(Function(T) T.ClassName.EndsWith("." & Args(2), StringComparison.OrdinalIgnoreCase))
        If Plugin Is Nothing OrElse Info Is Nothing Then
            Console.Error.WriteLine("Unknown plug-in: " & Args(2))
            Return 1
        End If
        Dim Import As Boolean = Info.PluginType = SAFPluginTypeEnum.ImportPlugin
        ' An import plug-in gives its mask through ImportFileMask. An export plug-in keeps it in
        ' Properties under "FileMask".
        Console.WriteLine("File mask: " & If(Import, Plugin.ImportFileMask, ParamsValue(Plugin.Properties, "FileMask")))
        Plugin.Callback = New ConsoleCallback
        ' Using disposes the connection once the job ends, even if the plug-in throws.
        Using Connect As New SAFConnect(Args(0))
            Dim Document As New SAFObject(Connect)
            Dim Selection As Object = Nothing
            ' A comma turns the selection into a string array, so "1,2" becomes {"1", "2"}.
            ' Otherwise the single string is passed on. In both cases the values stay text.
            If Args.Length > 4 Then Selection = If(Args(4).Contains(","), Args(4).Split(","c), Args(4))
            Plugin.SetOptions(Document, Selection)
            If Import Then
                Plugin.ImportData(Connect, Args(3))
            Else
                Plugin.ExportData(Document, Selection, Args(3))
            End If
        End Using
        Return 0
    End Function

    ''' <summary>Prints what the plug-in tells the host; a Yes/No question is answered from standard input.</summary>
    Private Class ConsoleCallback
        Implements ISAFCallback

        Public Sub Notify(ID As Integer, Notify As enuSAFNotifies, Optional Text As String = "", Optional Value As Object = Nothing) Implements ISAFCallback.Notify
            ' Convert.ToString turns a Nothing value into an empty string, so the line still
            ' prints.
            Console.WriteLine("Notify " & ID & " " & Notify.ToString() & " " & Text & " " & Convert.ToString(Value))
        End Sub

        Public Function MsgBox(ID As Integer, Prompt As String, Optional Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly,
                               Optional Title As String = "", Optional HelpFile As String = "", Optional Context As Integer = 0) As MsgBoxResult Implements ISAFCallback.MsgBox
            Console.WriteLine("MsgBox " & ID & ": " & Prompt)
            ' This is a bit test, so a style with more flags still asks the question. For example,
            ' vbYesNo Or vbExclamation is 52, and 52 And 4 gives 4.
            If (Buttons And SAFMsgBoxStyle.vbYesNo) = SAFMsgBoxStyle.vbYesNo Then
                Console.Write("(y/n) ")
                ' Only "y", in any case and with surrounding spaces, answers Yes. Any other text
                ' answers No, and so does the end of input, because Trim of Nothing gives an empty
                ' string.
                Return If(LCase(Trim(Console.ReadLine())) = "y", MsgBoxResult.Yes, MsgBoxResult.No)
            End If
            ' Every other style is answered with Ok at once, without reading input.
            Return MsgBoxResult.Ok
        End Function
    End Class

End Module
