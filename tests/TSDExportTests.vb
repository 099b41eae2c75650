Imports System.IO
Imports System.Xml.Linq
Imports Xunit
Imports Mellaria.SAF.ServFunctions

Public Class TSDExportTests

    <Fact>
    Public Sub StandardExportWritesTheDeclarationWithItsAnnexes()
        Using Host As New TestHost
            Host.Export(Host.Plugin("TSDExport"), 1, "tsd.xml")
            Assert.Equal({"Data exported successfully"}, Host.Messages)
            Dim Root As XElement = XDocument.Load(Host.FileIn("tsd.xml")).Root
            Assert.Equal("10000001", Root.Element("regKood").Value)
            Assert.Equal("440.00", Root.Element("c118_KohustKokku").Value)
            ' INF1 rows of the declaration's month only, with the share 300 / 1200.
            Assert.Equal("0.2500000", Root.Element("tsd_Inf1_0").Element("c13080_Osatahtsus").Value)
            ' Only one payment code element appears in the whole document.
            Assert.Equal({"ABC"}, Root.Descendants("c13050_VmValiKood").Select(Function(E) E.Value))
            Dim Persons As XElement() = Root.Element("tsd_L1_0").Element("aIsikList").Elements("tsd_L1_A_Isik").ToArray()
            ' The persons of annex 1 part A come out in identity code order.
            Assert.Equal({"38001010001", "39002020002"}, Persons.Select(Function(P) P.Element("c1000_Kood").Value))
            ' The first person has two payment rows but only one work rate, as the next check
            ' shows.
            Assert.Equal(2, Persons(0).Descendants("tsd_L1_A_Vm").Count())
            ' The work rate goes with payment code 10, not 21.
            Assert.Equal({"1.00"}, Persons(0).Descendants("c1040_OtMaar").Select(Function(E) E.Value))
            Assert.Equal("620", Persons(1).Descendants("tsd_L1_A_Mvt").Single().Element("c1150_TuliKood").Value)
            Assert.Equal("610", Root.Element("tsd_L1_0").Element("bIsikList").Descendants("c1460_TuliKood").Single().Value)
            Assert.Equal("39002020002", Root.Element("tsd_L2_0").Element("aIsikList").Descendants("c2000_Kood").Single().Value)
            Assert.Equal("X1", Root.Element("tsd_L2_0").Element("bIsikList").Descendants("c2300_Kood").Single().Value)
            ' A US fund withholds 10 %.
            Assert.Equal("100.00", Root.Element("tsd_L2_0").Element("invFondList").Descendants("c2790_Tm").Single().Value)
            Assert.Equal("70.00", Root.Element("tsd_L3_0").Element("tsd_L3_4_SaamineList").Descendants("c3510_Vara").Single().Value)
            Assert.Equal("20.00", Root.Element("tsd_L3_0").Element("tsd_L3_6").Element("c3900_Kasum").Value)
            Assert.Equal("10.00", Root.Element("tsd_L4_0").Element("c4000_ElKulu").Value)
            Assert.Equal("5.00", Root.Element("tsd_L5_0").Element("c5000_Ki").Value)
            Assert.Equal("8.00", Root.Element("tsd_L6_0").Element("tsd_L6_2List").Descendants("c6230_MSumma").Single().Value)
            ' The dividends total is the sum of its two parts.
            Assert.Equal("1000.00", Root.Element("tsd_L7_0").Element("c7008_DivKokku").Value)
            ' The fixed c fields of annex 7 are filtered out, so this checks which sub-lists are
            ' written and in what order.
            Assert.Equal({"tsd_L7_1bList", "tsd_L7_2List", "tsd_L7_2BList", "tsd_L7_3List", "tsd_L7_3BList", "tsd_L7_4List", "tsd_L7_5"},
                         Root.Element("tsd_L7_0").Elements().Where(Function(E) E.Name.LocalName.StartsWith("tsd_")).Select(Function(E) E.Name.LocalName))
        End Using
    End Sub

    <Fact>
    Public Sub PersonsModeWritesThePersonFileAndKeepsItWhenAnsweredNo()
        Using Host As New TestHost
            ' The option is stored for the company, and it switches the plug-in from the XML
            ' declaration to the person file.
            Host.SetOption("Wages", "TSDExportType", "TSDPersons")
            Dim Plugin = Host.Plugin("TSDExport", WithCallback:=False)
            ' The selection may also be an array of IDs.
            Host.Export(Plugin, New Object() {1}, "tsd.xml")
            ' In persons mode the plug-in reports "OK" through Properties and writes no XML.
            ' Instead it writes a tab-separated file with the same base name and the extension
            ' .tsd.
            Assert.Equal("OK", ParamsValue(Plugin.Properties, "Error"))
            Assert.False(File.Exists(Host.FileIn("tsd.xml")))
            ' Blank lines are dropped before the records are counted.
            Dim Records As String() = File.ReadAllLines(Host.FileIn("tsd.tsd")).Where(Function(L) L <> "").ToArray()
            ' The file holds three #L1 records followed by one #L2 record.
            Assert.Equal({"#L1", "#L1", "#L1", "#L2"}, Records.Select(Function(R) R.Split(vbTab)(0)))
            ' An #L1 record has 21 tab-separated fields: the tag, the identity code, the name, the
            ' payment code, the amounts and the country.
            Assert.Equal({"#L1", "38001010001", "Mari Maasikas", "10", "1000", "1", "EE", "0", "0", "0", "0", "330", "0", "0", "0", "0", "0", "0", "0", "0", "200"},
                         Records(0).Split(vbTab))
            ' An #L2 record has 19 fields. The group-mode test below feeds records in the same two
            ' layouts.
            Assert.Equal(19, Records(3).Split(vbTab).Length)

            File.WriteAllText(Host.FileIn("tsd.tsd"), "kept")
            Host.Answer = MsgBoxResult.No
            ' The person file exists now, so the plug-in asks before overwriting. Answering No
            ' leaves the file's text untouched.
            Host.Export(Host.Plugin("TSDExport"), 1, "tsd.xml")
            Assert.Equal("File already exists. Overwrite?", Host.Messages(0))
            Assert.Equal("kept", File.ReadAllText(Host.FileIn("tsd.tsd")))
        End Using
    End Sub

    <Fact>
    Public Sub GroupModeLoadsThePersonFilesOfTheFolder()
        Using Host As New TestHost
            Dim Folder As String = Host.FileIn("persons")
            Directory.CreateDirectory(Folder)
            ' The file holds one record of each kind, separated by CRLF, in the layout that
            ' persons mode writes.
            File.WriteAllText(Path.Combine(Folder, "a.tsd"),
                String.Join(vbTab, {"#L1", "49001010003", "Uus Isik", "10", "400", "1", "EE", "0", "0", "0", "0", "132", "0", "0", "0", "0", "0", "0", "0", "0", "80"}) & vbCrLf &
                String.Join(vbTab, {"#L2", "X9", "Foreign Person", "US", "120", "200", "1", "US", "0", "0", "0", "0", "60", "0", "0", "0", "0", "0", "30"}) & vbCrLf)
            Host.SetOption("Wages", "TSDExportType", "TSDGroup")
            Host.SetOption("Wages", "TSDFolder", Folder)
            Host.Export(Host.Plugin("TSDExport"), 1, "tsd.xml")
            Assert.Equal({"Data exported successfully"}, Host.Messages)
            Dim Root As XElement = XDocument.Load(Host.FileIn("tsd.xml")).Root
            ' 100 + 80 + 30 and 250 + 132 + 60
            Assert.Equal("210.00", Root.Element("c110_Tm").Value)
            Assert.Equal("442.00", Root.Element("c115_Sm").Value)
            ' The loaded persons appear beside the document's own persons, in annex 1 and annex 2.
            Assert.Contains("49001010003", Root.Element("tsd_L1_0").Descendants("c1000_Kood").Select(Function(E) E.Value))
            Assert.Contains("X9", Root.Element("tsd_L2_0").Descendants("c2000_Kood").Select(Function(E) E.Value))
            ' Each loaded file is renamed with ".old" added, and the export still succeeds.
            Assert.True(File.Exists(Path.Combine(Folder, "a.tsd.old")))
            ' Rows loaded from the folder carry no person ID. A count of 0 means the export
            ' removed them again.
            Assert.Equal(0L, Host.Scalar("select count(*) from WPTSDL1_15 where IDWRPerson is null"))

            ' A second run over the same folder, for two declarations, leaves no loaded row behind.
            Host.Connect.ExecuteSQL("insert into WPTSD_15 values (2, '2026-10-31', 0, 0, 0, 0, 0)")
            Host.Messages.Clear()
            Host.Export(Host.Plugin("TSDExport"), New Object() {1, 2}, "tsd.xml")
            Assert.Equal({"Data exported successfully"}, Host.Messages)
            ' The check covers both annex tables after the run over two declarations.
            Assert.Equal(0L, Host.Scalar("select count(*) from WPTSDL1_15 where IDWRPerson is null") +
                             Host.Scalar("select count(*) from WPTSDL2_15 where IDWRPerson is null"))
        End Using
    End Sub

    <Fact>
    Public Sub ExportErrorsAreReportedAndNothingIsSaved()
        Using Host As New TestHost
            ' With no selection the plug-in gives the generic export error, ending in CRLF, and
            ' writes no file.
            Host.Export(Host.Plugin("TSDExport"), Nothing, "none.xml")
            Assert.Equal("Error on data export" & vbCrLf, Host.Messages.Last())
            Assert.False(File.Exists(Host.FileIn("none.xml")))

            ' An employee without an identity code stops the export. The message joins the error
            ' key and the person's name, and no file is written.
            Host.Connect.ExecuteSQL("update EREmployee set IdentityCode='' where ID=2")
            Host.Export(Host.Plugin("TSDExport"), 1, "code.xml")
            Assert.Equal("IdentityCodeErr_MustHaveaValue: Jaan Tamm" & vbCrLf, Host.Messages.Last())
            Assert.False(File.Exists(Host.FileIn("code.xml")))

            Host.SetOption("Wages", "TSDExportType", "TSDGroup")
            ' A missing persons folder gives two messages in order, its own and then the generic
            ' export error.
            Host.SetOption("Wages", "TSDFolder", Host.FileIn("missing"))
            Host.Messages.Clear()
            Host.Export(Host.Plugin("TSDExport"), 1, "group.xml")
            Assert.Equal({"TSD persons folder not found", "Error on data export" & vbCrLf}, Host.Messages)
            Assert.False(File.Exists(Host.FileIn("group.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub InvalidDocumentStaysAndTheValidatorsMessagesAreReported()
        Using Host As New TestHost
            ' A null total makes the built document fail validation. The one message starts with
            ' "Invalid XML structure!" and names the element, and the file is still written.
            Host.Connect.ExecuteSQL("update WPTSD_15 set c114_TmEj=null")
            Host.Export(Host.Plugin("TSDExport"), 1, "tsd.xml")
            Assert.StartsWith("Invalid XML structure!", Host.Messages.Single())
            Assert.Contains("c114_TmEj", Host.Messages.Single())
            Assert.True(File.Exists(Host.FileIn("tsd.xml")))
        End Using
    End Sub

End Class
