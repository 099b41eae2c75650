Imports System.IO
Imports Xunit
Imports Mellaria.SAF.ServFunctions

Public Class MakseandmikExpTests

    ' The host's procedure: the body from the company of the ID, or an error text when there is none.
    Private Const Procedure As String =
        "select '<makse><kood>' || RegNo || '</kood></makse>', '' from GRCompany where ID=@p1 " &
        "union all select null, 'No company ' || @p1 where not exists (select 1 from GRCompany where ID=@p1)"

    <Fact>
    Public Sub ExportWritesTheBodyOfTheProcedure()
        Using Host As New TestHost
            Host.AddProcedure("ExportMakseandmikXML", Procedure)
            Host.Export(Host.Plugin("MakseandmikExp"), 1, "makse.xml")
            Assert.Equal({"Data exported successfully"}, Host.Messages)
            ' The written file is the procedure's body with an XML declaration line put in front
            ' of it.
            Assert.Equal("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine & "<makse><kood>10000001</kood></makse>", File.ReadAllText(Host.FileIn("makse.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub ProcedureErrorIsReportedAndATextSelectionWritesNothing()
        Using Host As New TestHost
            Host.AddProcedure("ExportMakseandmikXML", Procedure)
            ' Without a callback nothing reaches Messages, and the error is kept in Properties
            ' "Error" with a trailing new line.
            Dim Plugin = Host.Plugin("MakseandmikExp", WithCallback:=False)
            Host.Export(Plugin, 9, "missing.xml")
            Assert.Equal("No company 9" & vbNewLine, ParamsValue(Plugin.Properties, "Error"))

            ' A selection that is not a number writes no file and raises no message at all.
            Host.Export(Host.Plugin("MakseandmikExp"), "abc", "text.xml")
            Assert.False(File.Exists(Host.FileIn("text.xml")))
            Assert.Empty(Host.Messages)
        End Using
    End Sub

End Class
