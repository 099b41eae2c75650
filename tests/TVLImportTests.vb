Imports System.IO
Imports Xunit
Imports Mellaria.SAF.ServFunctions

Public Class TVLImportTests

    ' The host's procedure: keeps the file's text and refuses one that is not a TVL document.
    Private Const Procedure As String =
        "create table if not exists TVLData (Body text); insert into TVLData values (@p2); " &
        "select case when @p2 like '%<TVL%' then '' else 'Not a TVL file' end"

    <Fact>
    Public Sub ImportHandsTheFileToTheProcedure()
        Using Host As New TestHost
            ' The procedure is stored under the name the TVLImport plug-in runs, so the TVLData
            ' assertion below passes only if the plug-in ran it with the file's text.
            Host.AddProcedure("WRPersonDisability_TVLImport", Procedure)
            File.WriteAllText(Host.FileIn("tvl.xml"), "<TVL><Isik>Mari</Isik></TVL>")
            Host.Plugin("TVLImport").ImportData(Host.Connect, Host.FileIn("tvl.xml"))
            ' The procedure returned an empty string for a TVL document, and the plug-in then
            ' reports success through the callback.
            Assert.Equal({"Data exported successfully"}, Host.Messages)
            Assert.Equal("<TVL><Isik>Mari</Isik></TVL>", Host.Scalar("select Body from TVLData"))
        End Using
    End Sub

    <Fact>
    Public Sub ProcedureErrorAndOtherFileAreReportedAndNoConnectionReportsNothing()
        Using Host As New TestHost
            Host.AddProcedure("WRPersonDisability_TVLImport", Procedure)
            File.WriteAllText(Host.FileIn("other.xml"), "<Other/>")
            Host.Plugin("TVLImport").ImportData(Host.Connect, Host.FileIn("other.xml"))
            ' When the procedure returns text, the plug-in passes it on as the message with a line
            ' break appended.
            Assert.Equal({"Not a TVL file" & vbCrLf}, Host.Messages)

            ' The procedure would accept this content, so the failure below comes from the file
            ' name alone.
            File.WriteAllText(Host.FileIn("tvl.txt"), "<TVL/>")
            Host.Plugin("TVLImport").ImportData(Host.Connect, Host.FileIn("tvl.txt"))
            Assert.Equal(vbCrLf & "Error on open file!", Host.Messages.Last())

            ' With no callback and no connection, nothing is reported and no Error value is set.
            Dim Plugin = Host.Plugin("TVLImport", WithCallback:=False)
            Plugin.ImportData(Nothing, Host.FileIn("other.xml"))
            Assert.Null(ParamsValue(Plugin.Properties, "Error"))
        End Using
    End Sub

End Class
