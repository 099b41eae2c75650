' Exports one TSD declaration and its annexes as an indented XML file, checks the saved file
' against TSD_schema.xsd and reports the result through the host callback or the Error parameter.
' ExportData turns the selection into a T.ID filter and runs one query per section. It writes each
' result through StartDOMElement, AddDOMElement and EndDOMElement, which share the domOB document
' and hand the open element back through ByRef variables. TSDGroup mode first loads tab-separated
' .tsd files into the L1 and L2 tables and deletes those rows at exit. TSDPersons mode writes only
' those rows to a .tsd text file. Option Compare Text makes string comparisons case-insensitive.
Option Compare Text

Imports System.Text
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.VB6Helper
Imports System.Xml
Imports System.IO
Imports Mellaria.SAF.ServFunctions
Imports System.Text.RegularExpressions

''' <summary>
''' Callback is optional. When it is Nothing, ExportData reports its result through
''' Properties("Error") instead of progress notifications and message boxes.
''' </summary>
Public Class TSDExp
  Implements SAFPluginNET.ISAFImportExportNET


  ''' <summary>
  ''' Host callback for progress notifications and message boxes. When it is Nothing, the final
  ''' result of ExportData is written to Properties("Error") instead.
  ''' </summary>
  Private mCallback As ISAFCallback
  ''' <summary>
  ''' Parameter set created in the constructor. It holds FileMask, and ExportData writes Refresh for
  ''' single selections and Error when no callback is set.
  ''' </summary>
  Private mProperties As ISAFParams
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Message shown at the end of ExportData when it is non-empty. An empty value together with an
  ''' empty Err.Description is what marks a successful run.
  ''' </summary>
  Private mErrText As String

  ''' <summary>
  ''' Document under construction. The DOM helpers create every node from it, so ExportData assigns
  ''' it before calling them and releases it at exit.
  ''' </summary>
  Private domOB As XmlDocument  'Salvestamise objekt
  Private mSAFObj As ISAFObject
  Private mRowCount As Integer
  ''' <summary>
  ''' Maps query column names to XML element names, matched case-insensitively. ExportData looks
  ''' names up with Item, which throws for an unknown key. That error jumps to EndFunc and fails the
  ''' export, so every column a mapped section can emit needs an entry.
  ''' </summary>
  Private mXMLFields As Dictionary(Of String, String)

  ''' <summary>
  ''' Validation messages collected by ValidationEventHandler while the saved file is read back. The
  ''' field is cleared just before that read.
  ''' </summary>
  Private xmlValidationErrors As String

  Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

  Property Mode As String Implements ISAFImportExportNET.Mode

  ''' <summary>
  ''' Write-only, so the host can set the callback but never read it back from the plugin.
  ''' </summary>
  Private WriteOnly Property ISAFImportExportNET_Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
    Set(ByVal value As ISAFCallback)
      mCallback = value
    End Set
  End Property


  ''' <summary>
  ''' The host may replace the parameter set created in the constructor. ExportData writes Refresh
  ''' and Error into whichever set is current at that time.
  ''' </summary>
  Private Property ISAFImportExportNET_Properties() As SAFParamsTypeLib.ISAFParams Implements ISAFImportExportNET.Properties
    Get
      Return mProperties
    End Get
    Set(ByVal value As SAFParamsTypeLib.ISAFParams)
      mProperties = value
    End Set
  End Property
  ''' <summary>
  ''' Called only from New. It creates the parameter set, stores the localized file mask and fills
  ''' the column-to-element map that ExportData depends on.
  ''' </summary>
  Private Sub Class_Initialize_Renamed()
    mProperties = CreateParams()

    ParamsValue(mProperties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.strTSDFileMask, "", "")

    InitializeXMLFieldCollection()
  End Sub
  Public Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
  End Sub
  Private Sub Class_Terminate_Renamed()
    mProperties = Nothing
  End Sub

  ''' <summary>
  ''' Accepts any options without looking at the object or the selection.
  ''' </summary>
  Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject _
      , ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
    Return True
  End Function
  ''' <summary>
  ''' Exports the first declaration matched by Selection to FileName and reports the outcome itself.
  ''' The return value is never assigned, so callers receive Nothing. Control runs through the
  ''' header, Inf1, L1 and L2 sections, then, outside TSDPersons mode, through L3 to L7, the save
  ''' and the schema check, and ends in ErrorExit. Each section reopens qObj with a new query and
  ''' closes it before the next section starts.
  ''' </summary>
  Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject,
                                                  ByVal Selection As Object,
                                                  ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
    Dim Cols() As String
    Dim elExpDoc As XmlElement
    ' Current element at each nesting depth. StartDOMElement sets one of them, EndDOMElement
    ' clears it, and later sections reuse the same variables.
    Dim elNode1, elNode2, elNode3, elNode4, elNode5, elNode6, elNode7 As XmlElement
    Dim xmlR As XmlReader
    Dim xmlRSettings As XmlReaderSettings
    Dim DestFile As StreamWriter
    Dim i As Integer
    Dim xmlNode As XmlNode
    Dim SourceFileStr As StreamReader
    Dim sContent() As String
    Dim sContentStr As String
    Dim LastLine As Integer
    Dim ExportXmls As Boolean
    Dim Docdate As Date
    ' ID of the single L3, L6 or L7 row whose child tables are being read.
    Dim AnnexRowID As Integer
    Dim tmpTSDExportType As String
    Dim tsdFilePath As String
    ' Text of the person file, built line by line from the L1 and L2 rows.
    Dim tmpPersonFile As String
    Dim tmpField As String
    Dim tsdFolder As String
    ' Identity code of the person element that is currently open. An empty value means no person
    ' element is open.
    Dim tmpPersonCode As String
    Dim ID As Integer
    Dim IDs As String = ""
    Dim SAFField As SAFTypeLibNET.ISAFField
    Dim SAFFields As SAFTypeLibNET.ISAFFields
    Dim qObj, qObj2 As SAFTypeLibNET.ISAFObject
    ' SQL condition on the declaration alias T. It is reused by the .tsd inserts, the header query
    ' and the deletes at exit.
    Dim constr As String = ""

    ' From here any runtime error jumps to EndFunc. Its description is captured at ErrorExit and
    ' shown together with mErrText.
    On Error GoTo EndFunc

    mErrText = UIStrings.SStr(UIStrings.safStrings.str_ExpDataError)

    mSAFConnect = SAFObject.SAFConnect

    ' Export mode, read per user, with TSDStandard as the default. TSDGroup adds the import of
    ' .tsd files, and TSDPersons writes only the L1/L2 person file. Any other value gives the full
    ' XML export.
    tmpTSDExportType = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Wages", "TSDExportType", "TSDStandard")

    If Not IsNothing(Selection) Then
      ' Worked example: Selection {5, 8} builds IDs ",5,8", Mid drops the leading comma, and
      ' constr becomes "T.ID in (5,8)". After the loop i is UBound+1, so i = 1 means a zero-based
      ' array with a single element. That case gets the same RefreshCurrent as a scalar ID.
      If IsArray(Selection) Then
        For i = LBound(Selection) To UBound(Selection)
          IDs = IDs & "," & CType(Selection, Array).GetValue(i)
        Next
        If i = 1 Then
          ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
        End If

        constr = "T.ID in (" & Mid(IDs, 2) & ")"
      ElseIf IsNumeric(Selection) Then
        constr = "T.ID=" & Selection
        ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
      End If

    End If

    ' With no usable selection nothing is queried, and the run ends with the generic export error
    ' still in mErrText.
    If constr = "" Then GoTo EndFunc

    If Not mCallback Is Nothing Then
      mCallback.Notify(123, safNotifyInitMax, "", 1)
      mCallback.Notify(123, safNotifyInc, "", 10)
    End If


    ' TSDGroup mode first appends the rows of every .tsd file in the configured folder to the L1
    ' and L2 tables of each selected declaration. Those rows are removed again at ErrorExit.
    If tmpTSDExportType = "TSDGroup" Then
      tsdFolder = mSAFConnect.GetUserOption(mSAFConnect.UserID, "Wages", "TSDFolder", "")
      ' A missing folder stops the run after the user has been told.
      If Not IO.Directory.Exists(tsdFolder) Then
        mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_FolderNotFound), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation)
        GoTo EndFunc
      End If

      For Each tsdFilePath In IO.Directory.GetFiles(tsdFolder)
        ' Under Option Compare Text this test also matches .TSD. The copies made below end in
        ' .old, so they are skipped on later runs.
        If Right(tsdFilePath, 4) = ".tsd" Then
          ' True lets the reader take the encoding from a byte order mark.
          SourceFileStr = New StreamReader(tsdFilePath, True)
          sContentStr = SourceFileStr.ReadToEnd()
          ' Lines are split on CR LF only. The person file written by TSDPersons mode uses the
          ' same line ending, so that output can be read back here.
          sContent = Split(sContentStr, vbCrLf)
          LastLine = UBound(sContent)
          For i = 0 To LastLine
            tmpField = Trim(sContent(i))
            ' Only lines that start with # after trimming are records. Cols(0) is the record tag,
            ' and the remaining tab-separated columns are values read by position.
            If Left(tmpField, 1) = "#" Then
              Cols = Split(tmpField, vbTab)
              ' Each #L1 line becomes one insert-select, which adds a row to every declaration
              ' matched by constr. Text columns are quoted through SqlText and numbers pass
              ' through SqlNumber. A line with fewer than 21 tab-separated parts raises an index
              ' error that ends the export.
              If Cols(0) = "#L1" Then
                mSAFConnect.ExecuteSQL("insert into WPTSDL1_15 (IDWPTSD_15, c1000, c1010, c1020, c1030_Summa, c1040" & vbCrLf &
                                    "   , c1050, c1060_Smvm, c1070_TvpVah, c1080_KuumVah, c1090_KuumSuur" & vbCrLf &
                                    "   , c1100_Sm, c1110_Kp, c1120_Tkvm, c1130_Tk, c1140_Ttk" & vbCrLf &
                                    "   , c1160_610, c1160_620, c1160_630, c1160_640, c1170_Tm)" & vbCrLf &
                                    "select T.ID, N'" & SqlText(Cols(1)) & "', N'" & SqlText(Cols(2)) & "', N'" & SqlText(Cols(3)) & "', " & SqlNumber(Cols(4)) & ", " & SqlNumber(Cols(5)) & vbCrLf &
                                    "   , N'" & SqlText(Cols(6)) & "', " & SqlNumber(Cols(7)) & ", " & SqlNumber(Cols(8)) & ", " & SqlNumber(Cols(9)) & ", " & SqlNumber(Cols(10)) & vbCrLf &
                                    "   , " & SqlNumber(Cols(11)) & ", " & SqlNumber(Cols(12)) & ", " & SqlNumber(Cols(13)) & ", " & SqlNumber(Cols(14)) & ", " & SqlNumber(Cols(15)) & vbCrLf &
                                    "   , " & SqlNumber(Cols(16)) & ", " & SqlNumber(Cols(17)) & ", " & SqlNumber(Cols(18)) & ", " & SqlNumber(Cols(19)) & ", " & SqlNumber(Cols(20)) & vbCrLf &
                                    "from WPTSD_15 T with (nolock)" & vbCrLf &
                                    "where " & constr)

              ElseIf Cols(0) = "#L2" Then
                ' #L2 lines work the same way with Cols(1) to Cols(18), so they need at least 19
                ' parts. Lines with any other tag are ignored.
                mSAFConnect.ExecuteSQL("insert into WPTSDL2_15 (IDWPTSD_15, c2000, c2010, c2020, c2030, c2040_Summa" & vbCrLf &
                                    "   , c2050, c2060, c2070_Smvm, c2080_TvpVah, c2090_KuumVah" & vbCrLf &
                                    "   , c2100_KuumSuur, c2110_Sm, c2120_Tkvm, c2130_Tk, c2140_Ttk" & vbCrLf &
                                    "   , c2150_Tmvm, c2160_TmMaar, c2170_Tm)" & vbCrLf &
                                    "select T.ID, N'" & SqlText(Cols(1)) & "', N'" & SqlText(Cols(2)) & "', N'" & SqlText(Cols(3)) & "', N'" & SqlText(Cols(4)) & "', " & SqlNumber(Cols(5)) & vbCrLf &
                                    "   , " & SqlNumber(Cols(6)) & ", N'" & SqlText(Cols(7)) & "', " & SqlNumber(Cols(8)) & ", " & SqlNumber(Cols(9)) & ", " & SqlNumber(Cols(10)) & vbCrLf &
                                    "   , " & SqlNumber(Cols(11)) & ", " & SqlNumber(Cols(12)) & ", " & SqlNumber(Cols(13)) & ", " & SqlNumber(Cols(14)) & ", " & SqlNumber(Cols(15)) & vbCrLf &
                                    "   , " & SqlNumber(Cols(16)) & ", " & SqlNumber(Cols(17)) & ", " & SqlNumber(Cols(18)) & vbCrLf &
                                    "from WPTSD_15 T with (nolock)" & vbCrLf &
                                    "where " & constr)

              End If
            End If
          Next
          ' Closed before File.Copy, so this reader no longer holds the source file open.
          SourceFileStr.Close()
          ' The source file is copied, not moved, so it stays in the folder and is loaded again on
          ' the next run. The copy replaces the .old file of an earlier run.
          File.Copy(tsdFilePath, tsdFilePath & ".old", True)
        End If
      Next


    End If

    'XML
    domOB = New XmlDocument
    ' Whitespace is preserved because the helpers build the indentation themselves, as CR LF plus
    ' tab text nodes. The saved file keeps exactly that layout.
    domOB.PreserveWhitespace = True
    ' The XML declaration is appended as a processing instruction, so it is the first node of the
    ' document.
    xmlNode = domOB.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'")
    domOB.AppendChild(xmlNode)
    xmlNode = Nothing
    elNode4 = Nothing
    elNode6 = Nothing

    ' Header query. Only the first returned row is exported, and its ID drives every later query
    ' even when constr matches several declarations. The totals add the sums of L1 and L2 rows
    ' that have no IDWRPerson and a non-empty code onto the stored values. For example, c110_Tm
    ' 100 with L1 c1170_Tm rows summing 20 and L2 c2170_Tm rows summing 5 gives 125.
    qObj = mSAFConnect.Parent.InitObject("select T.ID, T.DocDate" & vbCrLf &
                                        "   , (select RegNo from GRCompany with (nolock) where ID=" & CInt(mSAFConnect.GetOption(0, "Owner", "GRCompany", 0)) & ") as RegNo" & vbCrLf &
                                        "   , T.c110_Tm+isnull(L1.c1250,0)+isnull(L2.c2250,0) as c110_Tm" & vbCrLf &
                                        "   , T.c114_TmEj" & vbCrLf &
                                        "   , T.c115_Sm+isnull(L1.c1210,0)+isnull(L2.c2210,0) as c115_Sm" & vbCrLf &
                                        "   , T.c116_Tk+isnull(L1.c1230,0)+isnull(L1.c1240,0)+isnull(L2.c2220,0)+isnull(L2.c2230,0) as c116_Tk" & vbCrLf &
                                        "   , T.c117_Kp+isnull(L1.c1220,0) as c117_Kp" & vbCrLf &
                                        "from WPTSD_15 T with (nolock)" & vbCrLf &
                                        "   left join (select IDWPTSD_15, sum(c1100_Sm) as c1210, sum(c1110_Kp) as c1220, sum(c1130_Tk) as c1230, sum(c1140_Ttk) as c1240, sum(c1170_Tm) as c1250" & vbCrLf &
                                        "           from WPTSDL1_15 with (nolock)" & vbCrLf &
                                        "           where IDWRPerson is null and isnull(c1000,N'')<>N''" & vbCrLf &
                                        "           group by IDWPTSD_15) L1 on T.ID=L1.IDWPTSD_15" & vbCrLf &
                                        "   left join (select IDWPTSD_15, sum(c2110_Sm) as c2210, sum(c2130_Tk) as c2220, sum(c2140_Ttk) as c2230, sum(c2170_Tm) as c2250" & vbCrLf &
                                        "           from WPTSDL2_15 with (nolock)" & vbCrLf &
                                        "           where IDWRPerson is null and isnull(c2000,N'')<>N''" & vbCrLf &
                                        "           group by IDWPTSD_15) L2 on T.ID=L2.IDWPTSD_15" & vbCrLf &
                                        "where " & constr, "", "", "", CType(9, SAFRecordSetType))

    ' Root element; every section below is appended under it.
    elExpDoc = domOB.CreateElement("tsd_vorm")
    domOB.AppendChild(elExpDoc)

    With qObj
      If .EOF Then  'Tühi
        GoTo EndFunc
      End If

      ' ID and DocDate are kept for the rest of the method. ID keys the annex queries, and the
      ' year and month of DocDate key the register queries.
      ID = .Field("ID")
      Docdate = .Field("DocDate")

      AddDOMElement(elExpDoc, "regKood", .Field("RegNo"), 2)
      ' Year and month come from DocDate as plain numbers, so March is written as 3, not 03.
      AddDOMElement(elExpDoc, "c108_Aasta", CStr(Year(Docdate)), 2)
      AddDOMElement(elExpDoc, "c109_Kuu", CStr(Month(Docdate)), 2)
      AddDOMElement(elExpDoc, "laadimisViis", "P", 2)
      AddDOMElement(elExpDoc, "vorm", "TSD", 2)
      ' ForceNumericValue True writes a zero total as 0 rather than as an empty element.
      AddDOMElement(elExpDoc, "c110_Tm", .Field("c110_Tm"), 2, True)
      AddDOMElement(elExpDoc, "c114_TmEj", .Field("c114_TmEj"), 2, True)
      AddDOMElement(elExpDoc, "c115_Sm", .Field("c115_Sm"), 2, True)
      AddDOMElement(elExpDoc, "c116_Tk", .Field("c116_Tk"), 2, True)
      AddDOMElement(elExpDoc, "c117_Kp", .Field("c117_Kp"), 2, True)
      ' The overall obligation is the sum of the five totals above, for example 125 + 0 + 30 + 10
      ' + 5 = 170. CDec keeps the addition in Decimal.
      AddDOMElement(elExpDoc, "c118_KohustKokku", CDec(.Field("c110_Tm")) + CDec(.Field("c114_TmEj")) + CDec(.Field("c115_Sm")) + CDec(.Field("c116_Tk")) + CDec(.Field("c117_Kp")), 2, True)
    End With
    ' Setting safObAttrClose closes the record set before qObj is replaced by the next query.
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing
    elNode3 = Nothing

    ' The Inf1 section is selected by the year and month of the declaration, not by its ID.
    StartDOMElement(elNode4, elExpDoc, "tsd_Inf1_0", 1)

    ' Rows are grouped per Inf1 document and payer. c13080_Osatahtsus is the taxable share of the
    ' document, sum(V9)/sum(V8) rounded to 7 places; for example, 300 / 1000 gives 0.3. nullif
    ' turns a zero denominator into null, and isnull then returns 0.
    qObj = mSAFConnect.Parent.InitObject("select A.ID" & vbCrLf &
                                         "   , isnull(C.RegNo,E.IdentityCode) as c13000_EstRegkood" & vbCrLf &
                                         "   , B.c13010_ValisRegkood" & vbCrLf &
                                         "   , isnull(C.Name,ltrim(E.FirstName+N' '+E.SurName)) as c13020_Nimi" & vbCrLf &
                                         "   , left(B.V3,2) as c13030_RiikKood" & vbCrLf &
                                         "   , B.c13040_ValisAadress" & vbCrLf &
                                         "   , left(B.V7,25) as c13050_VmValiKood" & vbCrLf &
                                         "   , sum(B.V8) as c13060_VmSumma" & vbCrLf &
                                         "   , sum(B.V9) as c13070_VmMaksustSumma" & vbCrLf &
                                         "   , sum(B.c13072_MvtSumma) as c13072_MvtSumma, max(B.c13073_TmMaar) as c13073_TmMaar, sum(B.c13074_KpTmSumma) as c13074_KpTmSumma" & vbCrLf &
                                         "   , isnull((select round(sum(X.V9)/nullif(sum(X.V8),0),7) from WPTaxRetINF1Row_09 X with (nolock) where A.ID=X.IDWPTaxRetINF1_09),0) as c13080_Osatahtsus" & vbCrLf &
                                         "from WPTaxRetINF1_09 A with (nolock)" & vbCrLf &
                                         "   inner join WPTaxRetINF1Row_09 B with (nolock) on A.ID=B.IDWPTaxRetINF1_09" & vbCrLf &
                                         "   left join GRCompany C with (nolock) on C.ID=B.IDGRCompany" & vbCrLf &
                                         "   left join WRPerson P with (nolock) on P.ID=B.IDWRPerson" & vbCrLf &
                                         "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
                                         "where A.YearNum=" & Year(Docdate) & " and A.MonthNum=" & Month(Docdate) & vbCrLf &
                                         "group by A.ID, A.c13075_KpTmKokku, isnull(C.RegNo,E.IdentityCode), B.c13010_ValisRegkood, isnull(C.Name,ltrim(E.FirstName+N' '+E.SurName)), left(B.V3,2), B.c13040_ValisAadress, left(B.V7,25)")

    With qObj

      If Not .EOF Then
        ' The share is taken from the first row only and written once, before the list. The format
        ' 0.0000000 gives 0.3000000 for 0.3, and the Replace turns a comma into a dot.
        AddDOMElement(elNode4, "c13080_Osatahtsus", Replace(Vb6Format(.Field("c13080_Osatahtsus"), "0.0000000"), ",", "."), 2)
        ' The list element exists only when there are rows, so an empty Inf1 leaves tsd_Inf1_0
        ' without a list.
        StartDOMElement(elNode3, elNode4, "tsd_Inf1_1List", 2)
      End If

      Do Until .EOF

        StartDOMElement(elNode6, elNode3, "tsd_Inf1_1", 3)

        SAFFields = .Fields
        For Each SAFField In SAFFields
          tmpField = SAFField.Name

          ' ID and the share are left out, because the share was written above. Other columns keep
          ' their query names as element names and are skipped when IsEmptyValue treats them as
          ' empty.
          If tmpField <> "ID" AndAlso tmpField <> "c13080_Osatahtsus" Then
            If Not IsEmptyValue(.Field(tmpField)) Then
              AddDOMElement(elNode6, tmpField, .Field(tmpField), 4, SAFField.FType = safDate)
            End If
          End If
        Next

        ' EndDOMElement adds the closing indent inside the element and clears elNode6, so the next
        ' row starts a fresh element.
        EndDOMElement(elNode6, 5)

        .NextRec()
      Loop

    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing

    EndDOMElement(elNode4, 1)
    elNode1 = Nothing
    elNode2 = Nothing
    ' tmpPersonFile is reset here, so the person file holds only L1 and L2 records.
    tmpPersonFile = ""
    elNode5 = Nothing
    elNode7 = Nothing

    ' tsd_L1_0 holds both the A list from WPTSDL1_15 and the B list from WPTSDL1B_15.
    StartDOMElement(elNode4, elExpDoc, "tsd_L1_0", 1)

    tmpPersonCode = ""


    ' Rows are sorted by identity code first because the loop below groups consecutive rows by
    ' tmpPersonCode. A person whose rows were not adjacent would get a second tsd_L1_A_Isik element.
    ' Linked employee data takes precedence over the stored code and name, and an empty income
    ' code falls back to '10'.
    qObj = mSAFConnect.Parent.InitObject("select isnull(E.IdentityCode,L.c1000) as c1000_Kood, isnull(ltrim(E.FirstName+N' '+E.SurName),c1010) as c1010_Nimi" & vbCrLf &
                                         "   , case when isnull(I.Code,L.c1020)=N'' then N'10' else isnull(I.Code,L.c1020) end as c1020_ValiKood, L.c1030_Summa" & vbCrLf &
                                         "   , L.c1040 as c1040_OtMaar" & vbCrLf &
                                         "   , isnull(P.CountryCode,L.c1050) as c1050_RiikKood" & vbCrLf &
                                         "   , L.c1060_Smvm, L.c1070_TvpVah, L.c1080_KuumVah, L.c1090_KuumSuur, L.c1100_Sm, L.c1110_Kp, L.c1120_Tkvm, L.c1130_Tk, L.c1140_Ttk" & vbCrLf &
                                         "   , L.c1160_610, L.c1160_620, L.c1160_630, L.c1160_640, L.c1170_Tm" & vbCrLf &
                                         "from WPTSDL1_15 L with (nolock)" & vbCrLf &
                                         "   left join WRPerson P with (nolock) on P.ID=L.IDWRPerson" & vbCrLf &
                                         "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
                                         "   left join WRIncome I with (nolock) on I.ID=L.IDWRIncome" & vbCrLf &
                                         "where L.IDWPTSD_15=" & ID & vbCrLf &
                                         "order by isnull(E.IdentityCode,L.c1000), isnull(I.Code,L.c1020)")

    With qObj


      ' aIsikList is opened only when rows exist. The closing after the loop relies on
      ' tmpPersonCode, which is non-empty exactly when at least one row was read.
      If Not .EOF Then
        StartDOMElement(elNode1, elNode4, "aIsikList", 2)
      End If

      Do While Not .EOF
        ' A row without an identity code stops the whole export. The message names the person so
        ' the record can be found.
        If Trim(.Field("c1000_Kood")) = "" Then
          mErrText = mSAFConnect.Parent.Translate("IdentityCode") & mSAFConnect.Parent.Translate("Err_MustHaveaValue") & ": " & Trim(.Field("c1010_Nimi"))
          GoTo EndFunc
        End If

        ' tmpPersonFile gathers the person file text. The "#L1" tag is added in every mode, but the
        ' values follow it only in TSDPersons mode, and the text is written to disk only then.
        tmpPersonFile = tmpPersonFile & "#L1"
        ' When the code changes, the previous person's vmList and person element are closed before
        ' a new tsd_L1_A_Isik is opened. Example: codes A, A, B give one element for A with two
        ' payments and one element for B.
        If tmpPersonCode <> CStr(.Field("c1000_Kood")) Then


          If tmpPersonCode <> "" Then

            EndDOMElement(elNode3, 4)
            EndDOMElement(elNode2, 3)
          End If

          StartDOMElement(elNode2, elNode1, "tsd_L1_A_Isik", 3)

          AddDOMElement(elNode2, "c1000_Kood", .Field("c1000_Kood"), 4)
          AddDOMElement(elNode2, "c1010_Nimi", .Field("c1010_Nimi"), 4)
          StartDOMElement(elNode3, elNode2, "vmList", 4)


          tmpPersonCode = .Field("c1000_Kood")
        End If

        ' One tsd_L1_A_Vm per row, placed inside the current person's vmList.
        StartDOMElement(elNode6, elNode3, "tsd_L1_A_Vm", 5)

        SAFFields = .Fields
        For Each SAFField In SAFFields
          tmpField = SAFField.Name

          ' Selects the columns written as payment fields: not text, not an ID column, name longer
          ' than 6 characters, and not SYS_FLAGS, the code or the name. Under Option Compare Text,
          ' Left(..., 5) <> "C1160" also excludes the lower-case c1160_610 to c1160_640 columns,
          ' which go to mvtList below.
          If SAFField.FType <> safText AndAlso Left(tmpField, 2) <> "ID" AndAlso Len(tmpField) > 6 AndAlso tmpField <> "SYS_FLAGS" _
              AndAlso tmpField <> "c1000_Kood" AndAlso tmpField <> "c1010_Nimi" AndAlso Left(tmpField, 5) <> "C1160" Then
            ' The workload rate is written only for income codes 10 to 13. For any other code,
            ' this empty branch drops it.
            If tmpField = "c1040_OtMaar" AndAlso CStr(.Field("c1020_ValiKood")) <> "10" AndAlso CStr(.Field("c1020_ValiKood")) <> "11" _
                AndAlso CStr(.Field("c1020_ValiKood")) <> "12" AndAlso CStr(.Field("c1020_ValiKood")) <> "13" Then
            ElseIf tmpField = "c1050_RiikKood" AndAlso 0 = InStr(1, ",11,12,19,20,22,23,26,27,30,31,34,35,", "," & .Field("c1020_ValiKood") & ",", CompareMethod.Text) Then
            Else
              ' Numeric columns are written when they are non-zero, but c1040_OtMaar, c1030_Summa
              ' and c1170_Tm are written even at zero. A zero Decimal or Double sum becomes an
              ' empty element, while c1040_OtMaar is forced numeric and becomes 0.
              If IsNumeric(.Field(tmpField)) Then
                If CDbl(.Field(tmpField)) <> 0 Or tmpField = "c1040_OtMaar" Or tmpField = "c1030_Summa" Or tmpField = "c1170_Tm" Then
                  AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 6, SAFField.FType = safDate Or tmpField = "c1040_OtMaar")
                End If
              Else
                ' Non-numeric values, such as codes, are written when they are not empty.
                If CStr(.Field(tmpField)) <> "" Then
                  AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 6, SAFField.FType = safDate Or tmpField = "c1040_OtMaar")
                End If
              End If
            End If
          End If

          ' The column order of this query is the person file format. Each non-text value becomes
          ' the next tab-separated column after "#L1", and the TSDGroup import reads the columns
          ' back by position as Cols(1) to Cols(20). Adding, removing or reordering a non-text
          ' column here shifts every later column in that insert.
          If tmpTSDExportType = "TSDPersons" Then
            ' This test is looser than the XML test above. The code, the name and the c1160
            ' columns are not excluded here, so they appear in the file in query order.
            If SAFField.FType <> safText And Left(tmpField, 2) <> "ID" And Len(tmpField) > 6 And tmpField <> "SYS_FLAGS" Then
              ' Memo values are written unchanged. Other values get dots in place of commas so
              ' that SqlNumber can read them back, because Val stops at a comma: "12,5" would load
              ' as 12, while "12.5" loads as 12.5.
              tmpPersonFile = tmpPersonFile & vbTab & If(SAFField.FType = safMemo, CStr(.Field(tmpField)), Replace(CStr(.Field(tmpField)), ",", "."))
            End If
          End If
        Next

        ' mvtList is written only when at least one of the four c1160 amounts is non-zero.
        If CDec(.Field("C1160_610")) <> 0 OrElse CDec(.Field("C1160_620")) <> 0 OrElse CDec(.Field("C1160_630")) <> 0 OrElse CDec(.Field("C1160_640")) <> 0 Then


          StartDOMElement(elNode5, elNode6, "mvtList", 6)

          ' i builds both the column name and the code. For example, i = 3 reads C1160_630 and
          ' writes c1150_TuliKood 630.
          For i = 1 To 4
            If CDec(.Field("C1160_6" & CStr(i) & "0")) <> 0 Then

              StartDOMElement(elNode7, elNode5, "tsd_L1_A_Mvt", 7)

              AddDOMElement(elNode7, "c1150_TuliKood", "6" & i & "0", 8)
              AddDOMElement(elNode7, "c1160_Summa", .Field("C1160_6" & i & "0"), 8, True)

              EndDOMElement(elNode7, 7)

            End If
          Next

          EndDOMElement(elNode5, 6)
        End If

        EndDOMElement(elNode6, 5)

        ' Each row is one line of the person file, ended with CR LF to match the Split in the
        ' TSDGroup import.
        tmpPersonFile = tmpPersonFile & vbCrLf
        .NextRec()
      Loop
    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing

    ' The last person's elements are closed after the loop. tmpPersonCode stays empty when the query
    ' returned no rows, so nothing is closed then.
    If tmpPersonCode <> "" Then

      EndDOMElement(elNode3, 4)
      EndDOMElement(elNode2, 3)
      EndDOMElement(elNode1, 2)

    End If


    ' The B list of annex L1 comes from WPTSDL1B_15. It is written to the XML only, never to the
    ' person file.
    tmpPersonCode = ""

    ' Same ordering rule as the A list: rows are sorted by identity code so each person's rows are
    ' adjacent, and an empty income code falls back to 10.
    qObj = mSAFConnect.Parent.InitObject("select isnull(E.IdentityCode,L.c1300_Kood) as c1300_Kood, isnull(ltrim(E.FirstName+N' '+E.SurName),c1310_Nimi) as c1310_Nimi" & vbCrLf &
                                         "   , case when isnull(I.Code,L.c1320_ValiKood)=N'' then N'10' else isnull(I.Code,L.c1320_ValiKood) end as c1320_ValiKood" & vbCrLf &
                                         "   , L.c1330_Summa, L.c1340_Aasta, L.c1350_Kuu, L.c1360_Pohjus" & vbCrLf &
                                         "   , L.c1370_Smvm, L.c1380_SmvmVah, L.c1390_SmvmSuur, L.c1400_SmvmSk, L.c1410_Sm, L.c1420_Kp, L.c1430_Tkvm, L.c1440_Tk, L.c1450_Ttk" & vbCrLf &
                                         "   , L.c1470_610, L.c1470_620, L.c1470_630, L.c1470_640, L.c1480_Tm, L.pohjusSelgitus" & vbCrLf &
                                         "from WPTSDL1B_15 L with (nolock)" & vbCrLf &
                                         "   left join WRPerson P with (nolock) on P.ID=L.IDWRPerson" & vbCrLf &
                                         "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
                                         "   left join WRIncome I with (nolock) on I.ID=L.IDWRIncome" & vbCrLf &
                                         "where L.IDWPTSD_15=" & ID & vbCrLf &
                                         "order by isnull(E.IdentityCode,L.c1300_Kood), isnull(I.Code,L.c1320_ValiKood)")

    With qObj


      If Not .EOF Then
        ' bIsikList sits beside aIsikList inside tsd_L1_0, which stays open until both lists are
        ' done.
        StartDOMElement(elNode1, elNode4, "bIsikList", 2)
      End If

      Do While Not .EOF
        If Trim(.Field("c1300_Kood")) = "" Then
          mErrText = mSAFConnect.Parent.Translate("IdentityCode") & mSAFConnect.Parent.Translate("Err_MustHaveaValue") & ": " & Trim(.Field("c1310_Nimi"))
          GoTo EndFunc
        End If
        If tmpPersonCode <> CStr(.Field("c1300_Kood")) Then


          If tmpPersonCode <> "" Then

            EndDOMElement(elNode3, 4)
            EndDOMElement(elNode2, 3)
          End If

          StartDOMElement(elNode2, elNode1, "tsd_L1_B_Isik", 3)

          AddDOMElement(elNode2, "c1300_Kood", .Field("c1300_Kood"), 4)
          AddDOMElement(elNode2, "c1310_Nimi", .Field("c1310_Nimi"), 4)
          StartDOMElement(elNode3, elNode2, "vmList", 4)


          tmpPersonCode = .Field("c1300_Kood")
        End If

        StartDOMElement(elNode6, elNode3, "tsd_L1_B_Vm", 5)

        SAFFields = .Fields
        For Each SAFField In SAFFields
          tmpField = SAFField.Name

          ' Same column test as the A list, but the mvt columns are excluded by the prefix c1470.
          ' Element names here are the raw column names, not values looked up in mXMLFields.
          If SAFField.FType <> safText And Left(tmpField, 2) <> "ID" And Len(tmpField) > 6 And tmpField <> "SYS_FLAGS" _
              And tmpField <> "c1300_Kood" And tmpField <> "c1310_Nimi" And Left(tmpField, 5) <> "c1470" Then
            If IsNumeric(.Field(tmpField)) Then
              ' Only c1330_Summa is written at zero; other zero numbers are left out.
              If CDbl(.Field(tmpField)) <> 0 Or tmpField = "c1330_Summa" Then
                AddDOMElement(elNode6, tmpField, .Field(tmpField), 6, SAFField.FType = safDate)
              End If
            Else
              If CStr(.Field(tmpField)) <> "" Then
                AddDOMElement(elNode6, tmpField, .Field(tmpField), 6, SAFField.FType = safDate)
              End If
            End If
          End If
        Next

        If CDec(.Field("c1470_610")) <> 0 Or CDec(.Field("c1470_620")) <> 0 Or CDec(.Field("c1470_630")) <> 0 Or CDec(.Field("c1470_640")) <> 0 Then

          StartDOMElement(elNode5, elNode6, "mvtList", 6)

          ' Same mvt pattern as the A list. For example, i = 2 reads c1470_620 and writes
          ' c1460_TuliKood 620.
          For i = 1 To 4
            If CDec(.Field("c1470_6" & CStr(i) & "0")) <> 0 Then

              StartDOMElement(elNode7, elNode5, "tsd_L1_B_Mvt", 7)

              AddDOMElement(elNode7, "c1460_TuliKood", "6" & i & "0", 8)
              AddDOMElement(elNode7, "c1470_Summa", .Field("c1470_6" & i & "0"), 8, True)

              EndDOMElement(elNode7, 7)

            End If
          Next

          EndDOMElement(elNode5, 6)
        End If

        EndDOMElement(elNode6, 5)

        .NextRec()
      Loop
    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing

    If tmpPersonCode <> "" Then

      EndDOMElement(elNode3, 4)
      EndDOMElement(elNode2, 3)
      EndDOMElement(elNode1, 2)

    End If

    ' Closes tsd_L1_0 after both of its lists.
    EndDOMElement(elNode4, 1)

    StartDOMElement(elNode4, elExpDoc, "tsd_L2_0", 1)

    tmpPersonCode = ""


    ' Annex L2: linked person data overrides the stored country, workload and residence permit
    ' country. An empty OECD code falls back to 120.
    qObj = mSAFConnect.Parent.InitObject("select isnull(E.IdentityCode,L.c2000) as c2000_Kood, isnull(ltrim(E.FirstName+N' '+E.SurName),L.c2010) as c2010_Nimi" & vbCrLf &
                                         "   , isnull(P.CountryCode,L.c2020) as c2020_RiikKood, case when isnull(O.Code,L.c2030)=N'' then N'120' else isnull(O.Code,L.c2030) end as c2030_ValiKood" & vbCrLf &
                                         "   , L.c2040_Summa, isnull(P.WorkLoad,L.c2050) as c2050_OtMaar, isnull(P.ResidencePermitCntr,L.c2060) as c2060_RiikKood, L.c2070_Smvm" & vbCrLf &
                                         "   , L.c2080_TvpVah, L.c2090_KuumVah, L.c2100_KuumSuur, L.c2110_Sm, L.c2120_Tkvm, L.c2130_Tk, L.c2140_Ttk, L.c2150_Tmvm, L.c2160_TmMaar, L.c2170_Tm" & vbCrLf &
                                         "from WPTSDL2_15 L with (nolock)" & vbCrLf &
                                         "   left join WRPerson P with (nolock) on P.ID=L.IDWRPerson" & vbCrLf &
                                         "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
                                         "   left join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
                                         "where L.IDWPTSD_15=" & ID & vbCrLf &
                                         "order by isnull(E.IdentityCode,L.c2000), isnull(O.Code,L.c2030)")

    With qObj


      If Not .EOF Then
        StartDOMElement(elNode1, elNode4, "aIsikList", 2)
      End If

      Do While Not .EOF
        ' Person file lines for L2 rows come after all L1 lines, because this query runs after the
        ' L1 ones.
        tmpPersonFile = tmpPersonFile & "#L2"
        If Trim(.Field("c2000_Kood")) = "" Then
          mErrText = mSAFConnect.Parent.Translate("IdentityCode") & mSAFConnect.Parent.Translate("Err_MustHaveaValue") & ": " & Trim(.Field("c2010_Nimi"))
          GoTo EndFunc
        End If
        ' Grouping works as in annex L1, keyed on c2000_Kood.
        If tmpPersonCode <> CStr(.Field("c2000_Kood")) Then


          If tmpPersonCode <> "" Then

            EndDOMElement(elNode3, 4)
            EndDOMElement(elNode2, 3)
          End If

          StartDOMElement(elNode2, elNode1, "tsd_L2_A_Isik", 3)

          AddDOMElement(elNode2, "c2000_Kood", .Field("c2000_Kood"), 4)
          AddDOMElement(elNode2, "c2010_Nimi", .Field("c2010_Nimi"), 4)
          StartDOMElement(elNode3, elNode2, "vmList", 4)


          tmpPersonCode = .Field("c2000_Kood")
        End If

        StartDOMElement(elNode6, elNode3, "tsd_L2_A_Vm", 5)

        SAFFields = .Fields
        For Each SAFField In SAFFields
          tmpField = SAFField.Name

          If SAFField.FType <> safText And Left(tmpField, 2) <> "ID" And Len(tmpField) > 6 And tmpField <> "SYS_FLAGS" _
              And tmpField <> "c2000_Kood" And tmpField <> "c2010_Nimi" Then
            ' Unlike annex L1, every non-empty value is written, with no income-code conditions
            ' and no mvt list.
            If Not IsEmptyValue(.Field(tmpField)) Then
              AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 6, SAFField.FType = safDate)
            End If
          End If

          ' This is the same positional format as the L1 record. The #L2 insert reads it back as
          ' Cols(1) to Cols(18), so the non-text columns of this query must stay in step with
          ' that insert.
          If tmpTSDExportType = "TSDPersons" Then
            If SAFField.FType <> safText And Left(tmpField, 2) <> "ID" And Len(tmpField) > 6 And tmpField <> "SYS_FLAGS" Then
              tmpPersonFile = tmpPersonFile & vbTab & If(SAFField.FType = safMemo, CStr(.Field(tmpField)), Replace(CStr(.Field(tmpField)), ",", "."))
            End If
          End If
        Next

        EndDOMElement(elNode6, 5)

        tmpPersonFile = tmpPersonFile & vbCrLf
        .NextRec()
      Loop
    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing

    If tmpPersonCode <> "" Then

      EndDOMElement(elNode3, 4)
      EndDOMElement(elNode2, 3)
      EndDOMElement(elNode1, 2)

    End If


    tmpPersonCode = ""

    ' L2 B rows are written to the XML only, not to the person file.
    qObj = mSAFConnect.Parent.InitObject("select isnull(E.IdentityCode,L.c2300_Kood) as c2300_Kood, isnull(ltrim(E.FirstName+N' '+E.SurName),L.c2310_Nimi) as c2310_Nimi" & vbCrLf &
                                         "   , case when isnull(O.Code,L.c2320_ValiKood)=N'' then N'120' else isnull(O.Code,L.c2320_ValiKood) end as c2320_ValiKood" & vbCrLf &
                                         "   , L.c2330_Summa, L.c2340_Aasta, L.c2350_Kuu, L.c2360_Pohjus" & vbCrLf &
                                         "   , L.c2370_Smvm, L.c2380_SmvmVah, L.c2390_SmvmSuur, L.c2400_SmvmSk, L.c2410_Sm, L.c2420_Tkvm, L.c2430_Tk, L.c2440_Ttk, L.c2450_Tmvm, L.c2460_TmMaar, L.c2470_Tm, L.pohjusSelgitus" & vbCrLf &
                                         "from WPTSDL2B_15 L with (nolock)" & vbCrLf &
                                         "   left join WRPerson P with (nolock) on P.ID=L.IDWRPerson" & vbCrLf &
                                         "   left join EREmployee E with (nolock) on E.ID=P.IDEREmployee" & vbCrLf &
                                         "   left join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
                                         "where L.IDWPTSD_15=" & ID & vbCrLf &
                                         "order by isnull(E.IdentityCode,L.c2300_Kood), isnull(O.Code,L.c2320_ValiKood)")

    With qObj


      If Not .EOF Then
        StartDOMElement(elNode1, elNode4, "bIsikList", 2)
      End If

      Do While Not .EOF
        If Trim(.Field("c2300_Kood")) = "" Then
          mErrText = mSAFConnect.Parent.Translate("IdentityCode") & mSAFConnect.Parent.Translate("Err_MustHaveaValue") & ": " & Trim(.Field("c2310_Nimi"))
          GoTo EndFunc
        End If
        If tmpPersonCode <> CStr(.Field("c2300_Kood")) Then


          If tmpPersonCode <> "" Then

            EndDOMElement(elNode3, 4)
            EndDOMElement(elNode2, 3)
          End If

          StartDOMElement(elNode2, elNode1, "tsd_L2_B_Isik", 3)

          AddDOMElement(elNode2, "c2300_Kood", .Field("c2300_Kood"), 4)
          AddDOMElement(elNode2, "c2310_Nimi", .Field("c2310_Nimi"), 4)
          StartDOMElement(elNode3, elNode2, "vmList", 4)


          tmpPersonCode = .Field("c2300_Kood")
        End If

        StartDOMElement(elNode6, elNode3, "tsd_L2_B_Vm", 5)

        SAFFields = .Fields
        For Each SAFField In SAFFields
          tmpField = SAFField.Name

          If SAFField.FType <> safText And Left(tmpField, 2) <> "ID" And Len(tmpField) > 6 And tmpField <> "SYS_FLAGS" _
              And tmpField <> "c2300_Kood" And tmpField <> "c2310_Nimi" Then
            If IsNumeric(.Field(tmpField)) Then
              ' Zero numbers are left out here, with no exceptions.
              If CDbl(.Field(tmpField)) <> 0 Then
                AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 6, SAFField.FType = safDate)
              End If
            Else
              If CStr(.Field(tmpField)) <> "" Then
                AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 6, SAFField.FType = safDate)
              End If
            End If
          End If

        Next

        EndDOMElement(elNode6, 5)

        .NextRec()
      Loop
    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing

    If tmpPersonCode <> "" Then

      EndDOMElement(elNode3, 4)
      EndDOMElement(elNode2, 3)
      EndDOMElement(elNode1, 2)

    End If

    ' Investment fund list: WRTSDL2_2 register rows for the declaration's year and month, grouped
    ' by fund code, with min() picking one value per column. The inner join to WPTSDL2_15 means
    ' the list appears only when the declaration has at least one L2 row.
    tmpPersonCode = ""

    qObj = mSAFConnect.Parent.InitObject("select C.c2700_Kood, min(C.c2710_Nimi) as c2710_Nimi, min(C.c2720_RiikKood) as c2720_RiikKood, min(C.c2730_FvKood) as c2730_FvKood, min(C.c2740_FvNimi) as c2740_FvNimi, min(C.c2750_FvRiikKood) as c2750_FvRiikKood, min(C.c2780_Osalus) as c2780_Osalus" & vbCrLf &
                                        "from WPTSDL2_15 L with (nolock) " & vbCrLf &
                                        vbTab & "inner join WPTSD_15 A with (nolock) on A.ID=L.IDWPTSD_15" & vbCrLf &
                                        vbTab & "inner join WRTSD_15 B on B.YearNum=year(A.DocDate) and B.MonthNum=month(A.DocDate)" & vbCrLf &
                                        vbTab & "inner join WRTSDL2_2 C on B.ID=C.IDWRTSD_15" & vbCrLf &
                                        "where A.ID=" & ID & vbCrLf &
                                        "group by C.c2700_Kood")

    With qObj

      If Not .EOF Then
        StartDOMElement(elNode3, elNode4, "invFondList", 2)

        Do While Not .EOF
          StartDOMElement(elNode6, elNode3, "tsd_L2_2_Inv_Fond", 3)

          SAFFields = .Fields
          For Each SAFField In SAFFields
            tmpField = SAFField.Name

            ' The payment columns are excluded here because they are written per payment from
            ' qObj2 below.
            If SAFField.FType <> safText And Left(tmpField, 2) <> "ID" And Len(tmpField) > 6 And tmpField <> "SYS_FLAGS" _
                And tmpField <> "c2760_ValiKood" And tmpField <> "c2770_Summa" And tmpField <> "c2790_Tm" Then
              If IsNumeric(.Field(tmpField)) Then
                If CDbl(.Field(tmpField)) <> 0 Then
                  AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 4, SAFField.FType = safDate)
                End If
              Else
                If CStr(.Field(tmpField)) <> "" Then
                  AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 4, SAFField.FType = safDate)
                End If
              End If

            End If
          Next

          ' Payments of one fund. c2790_Tm is 0.1 of the amount for fund country US, EL or BN and
          ' 0.2 otherwise, rounded to 2 places. For example, 1234.56 gives 123.46 in the first
          ' case and 246.91 in the second.
          qObj2 = mSAFConnect.Parent.InitObject("select C.c2760_ValiKood, C.c2770_Summa" & vbCrLf &
                                          vbTab & ", round(case when C.c2720_RiikKood in (N'US',N'EL',N'BN') then 0.1 else 0.2 end*C.c2770_Summa,2) as c2790_Tm" & vbCrLf &
                                          "from WPTSDL2_15 L with (nolock) " & vbCrLf &
                                          vbTab & "inner join WPTSD_15 A with (nolock) on A.ID=L.IDWPTSD_15" & vbCrLf &
                                          vbTab & "inner join WRTSD_15 B on B.YearNum=year(A.DocDate) and B.MonthNum=month(A.DocDate)" & vbCrLf &
                                          vbTab & "inner join WRTSDL2_2 C on B.ID=C.IDWRTSD_15" & vbCrLf &
                                          "where A.ID=" & ID & " and C.c2700_Kood=N'" & Replace(CStr(.Field("c2700_Kood")), "'", "''") & "'")

          With qObj2
            If Not .EOF Then
              StartDOMElement(elNode5, elNode6, "vmList", 4)

              Do Until .EOF
                StartDOMElement(elNode7, elNode5, "tsd_L2_2_Vm", 5)

                AddDOMElement(elNode7, "c2760_ValiKood", .Field("c2760_ValiKood"), 6)
                AddDOMElement(elNode7, "c2770_Summa", .Field("c2770_Summa"), 6, True)
                AddDOMElement(elNode7, "c2790_Tm", .Field("c2790_Tm"), 6, True)

                EndDOMElement(elNode7, 5)


                .NextRec()
              Loop

              EndDOMElement(elNode5, 4)
            End If
            ' Only qObj2 is closed here. The outer With still refers to qObj, whose .NextRec then
            ' moves on to the next fund.
            .Attributes(safObAttrClose) = True
          End With
          qObj2 = Nothing

          EndDOMElement(elNode6, 3)

          .NextRec()
        Loop
        EndDOMElement(elNode3, 2)
      End If
    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing


    EndDOMElement(elNode4, 1)

    ' TSDPersons mode skips annexes L3 to L7, the XML save and the schema check. Only the person
    ' file is written, at TryAndSave.
    If tmpTSDExportType = "TSDPersons" Then GoTo TryAndSave

    ' Holds the current L3_4 type while rows are grouped into one list per type.
    Dim tmpTyyp As String = ""

    StartDOMElement(elNode4, elExpDoc, "tsd_L3_0", 1)

    ' Only the first L3 row is read, and its ID links the child tables below. AnnexRowID stays
    ' 0 when there is no L3 row.
    qObj = mSAFConnect.Parent.InitObject("select top 1 L.* from WPTSDL3_15 L with (nolock) where L.IDWPTSD_15=" & ID)

    With qObj
      If Not .EOF Then
        AnnexRowID = .Field("ID")
        SAFFields = .Fields
        For Each SAFField In SAFFields
          tmpField = SAFField.Name

          ' The profit and advance columns excluded here are written later in tsd_L3_6. The
          ' remaining fields go straight into tsd_L3_0, with names taken from mXMLFields.
          If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" And tmpField <> "c3900_Kasum" And tmpField <> "c3910_MvKasum" And tmpField <> "c3920_Kahjum" _
                      And tmpField <> "c3930_AvansTmKasum" And tmpField <> "c3940_AvansTm" And tmpField <> "c3965_EelmAastaTmVahendus" Then
            If Not IsEmptyValue(.Field(tmpField)) Then
              AddDOMElement(elNode4, mXMLFields.Item(tmpField), .Field(tmpField), 2, SAFField.FType = safDate)
            End If
          End If
        Next
      End If
    End With
    qObj = Nothing

    ' Rows of the L3_2 table that belong to the L3 row read above, in ID order, with company and
    ' income code joined in.
    qObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c3030_KoodE, L.c3040_KoodR, C.Name as c3050_Nimi, left(C.Country,2) as c3060_RiikKood, L.c3070_Kpv" & vbCrLf &
                                         "   , I.Code as c3080_TuliKood, L.c3090_DSo, L.c3100_OvSo, L.c3110_VM, L.c3120_Tulu, L.c3130_KpTm, L.c3140_KinnitusTun, L.c3150_TmMm, L.c3160_Vs, L.c3170_Nt" & vbCrLf &
                                         "from WPTSDL3_2_15 L with (nolock)" & vbCrLf &
                                         "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                         "   inner join WRIncome I with (nolock) on I.ID=L.IDWRIncome" & vbCrLf &
                                         "where L.IDWPTSDL3_15=" & AnnexRowID & vbCrLf &
                                         "order by L.ID")


    With qObj
      If Not .EOF Then
        StartDOMElement(elNode3, elNode4, "tsd_L3_2_TomavaList", 2)
        Do Until .EOF
          StartDOMElement(elNode6, elNode3, "tsd_L3_2_Tomava", 3)

          SAFFields = .Fields
          For Each SAFField In SAFFields
            tmpField = SAFField.Name

            If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then
              If Not IsEmptyValue(.Field(tmpField)) Then
                AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 4, SAFField.FType = safDate)
              End If
            End If
          Next
          EndDOMElement(elNode6, 3)
          .NextRec()
        Loop
        EndDOMElement(elNode3, 2)
      End If
    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing

    ' Each WRTSDL3_4 row of the declaration's year and month appears under its Type when
    ' c3x10_Vara is non-zero, and under Type plus Div when c3x72_Div is non-zero, so one row can
    ' be listed twice. Ordering by Type keeps each type's rows together. KoodE gets the RegNo for
    ' country EE or an empty country; KoodR gets it for any other country.
    qObj = mSAFConnect.Parent.InitObject("select U.*" & vbCrLf &
                                        "from WPTSDL3_15 L with (nolock)" & vbCrLf &
                                        vbTab & "inner join WPTSD_15 A with (nolock) on A.ID=L.IDWPTSD_15" & vbCrLf &
                                        vbTab & "inner join WRTSD_15 B on B.YearNum=year(A.DocDate) and B.MonthNum=month(A.DocDate)" & vbCrLf &
                                        vbTab & "inner join (" & vbCrLf &
                                        vbTab & vbTab & vbTab & "select R.IDWRTSD_15, R.[Type]" & vbCrLf &
                                        vbTab & vbTab & vbTab & vbTab & ", C.RegNo, C.Name, C.Country, case when C.Country=N'EE' or C.Country=N'' then C.RegNo else N'' end as c30xx_KoodE, case when C.Country=N'EE' or C.Country=N'' then N'' else C.RegNo end as c30xx_KoodR" & vbCrLf &
                                        vbTab & vbTab & vbTab & vbTab & ", R.c3x10_Vara, R.c3x30_TmM, R.c3x50_MvTuluV, R.c3x71_Aasta, R.c3x72_Div, R.c3x73_ShMmDiv, R.c3x90_KredasEelmAastaAvans, R.c3x91_KredasSeeAastaAvans" & vbCrLf &
                                        vbTab & vbTab & vbTab & "from WRTSDL3_4 R with (nolock)" & vbCrLf &
                                        vbTab & vbTab & vbTab & vbTab & "inner join GRCompany C with (nolock) on C.ID=R.IDGRCompany" & vbCrLf &
                                        vbTab & vbTab & vbTab & "where R.c3x10_Vara<>0" & vbCrLf &
                                        vbTab & vbTab & vbTab & "union all" & vbCrLf &
                                        vbTab & vbTab & vbTab & "select R.IDWRTSD_15, R.[Type]+N'Div'" & vbCrLf &
                                        vbTab & vbTab & vbTab & vbTab & ", C.RegNo, C.Name, C.Country, case when C.Country=N'EE' or C.Country=N'' then C.RegNo else N'' end as c30xx_KoodE, case when C.Country=N'EE' or C.Country=N'' then N'' else C.RegNo end as c30xx_KoodR" & vbCrLf &
                                        vbTab & vbTab & vbTab & vbTab & ", R.c3x10_Vara, R.c3x30_TmM, R.c3x50_MvTuluV, R.c3x71_Aasta, R.c3x72_Div, R.c3x73_ShMmDiv, R.c3x90_KredasEelmAastaAvans, R.c3x91_KredasSeeAastaAvans" & vbCrLf &
                                        vbTab & vbTab & vbTab & "from WRTSDL3_4 R with (nolock)" & vbCrLf &
                                        vbTab & vbTab & vbTab & vbTab & "inner join GRCompany C with (nolock) on C.ID=R.IDGRCompany" & vbCrLf &
                                        vbTab & vbTab & vbTab & "where R.c3x72_Div<>0" & vbCrLf &
                                        vbTab & vbTab & vbTab & ") U on B.ID=U.IDWRTSD_15" & vbCrLf &
                                        "where L.ID=" & AnnexRowID & vbCrLf &
                                        "order by U.[Type]")

    With qObj
      If Not .EOF Then

        Do Until .EOF
          ' A new type closes the previous list and opens a list named after the type. For
          ' example, Type Saamine opens tsd_L3_4_SaamineList with tsd_L3_4_Saamine items.
          If tmpTyyp <> CStr(.Field("Type")) Then
            If tmpTyyp <> "" Then
              EndDOMElement(elNode3, 2)
            End If

            tmpTyyp = .Field("Type")
            StartDOMElement(elNode3, elNode4, "tsd_L3_4_" & tmpTyyp & "List", 2)
          End If

          StartDOMElement(elNode6, elNode3, "tsd_L3_4_" & tmpTyyp, 3)
          ' The shared c3x columns are renamed per type: Andmine uses c34xx names and Saamine uses
          ' c35xx names. The Div variants write year and dividend fields instead of asset fields.
          ' A type not listed here gives an item element with no fields.
          If tmpTyyp = "Andmine" Then
            AddDOMElement(elNode6, "c3006_KoodE", .Field("c30xx_KoodE"), 4)
            AddDOMElement(elNode6, "c3007_KoodR", .Field("c30xx_KoodR"), 4)
            AddDOMElement(elNode6, "c3008_Nimi", .Field("Name"), 4)
            AddDOMElement(elNode6, "c3009_RiikKood", .Field("Country"), 4)

            AddDOMElement(elNode6, "c3410_Vara", .Field("c3x10_Vara"), 4, True)
            AddDOMElement(elNode6, "c3430_TmM", .Field("c3x30_TmM"), 4, True)
            AddDOMElement(elNode6, "c3450_MvTuluV", .Field("c3x50_MvTuluV"), 4, True)
            AddDOMElement(elNode6, "c3490_KredasEelmAastaAvans", .Field("c3x90_KredasEelmAastaAvans"), 4, True)
            AddDOMElement(elNode6, "c3491_KredasSeeAastaAvans", .Field("c3x91_KredasSeeAastaAvans"), 4, True)
          ElseIf tmpTyyp = "AndmineDiv" Then
            AddDOMElement(elNode6, "c3006_KoodE", .Field("c30xx_KoodE"), 4)
            AddDOMElement(elNode6, "c3007_KoodR", .Field("c30xx_KoodR"), 4)
            AddDOMElement(elNode6, "c3008_Nimi", .Field("Name"), 4)
            AddDOMElement(elNode6, "c3009_RiikKood", .Field("Country"), 4)

            AddDOMElement(elNode6, "c3471_Aasta", .Field("c3x71_Aasta"), 4)
            AddDOMElement(elNode6, "c3472_Div", .Field("c3x72_Div"), 4, True)
            AddDOMElement(elNode6, "c3473_ShMmDiv", .Field("c3x73_ShMmDiv"), 4, True)
          ElseIf tmpTyyp = "Saamine" Then
            AddDOMElement(elNode6, "c3012_KoodE", .Field("c30xx_KoodE"), 4)
            AddDOMElement(elNode6, "c3013_KoodR", .Field("c30xx_KoodR"), 4)
            AddDOMElement(elNode6, "c3014_Nimi", .Field("Name"), 4)
            AddDOMElement(elNode6, "c3015_RiikKood", .Field("Country"), 4)

            AddDOMElement(elNode6, "c3510_Vara", .Field("c3x10_Vara"), 4, True)
            AddDOMElement(elNode6, "c3530_TmM", .Field("c3x30_TmM"), 4, True)
            AddDOMElement(elNode6, "c3550_MvTuluV", .Field("c3x50_MvTuluV"), 4, True)
            AddDOMElement(elNode6, "c3590_KredasEelmAastaAvans", .Field("c3x90_KredasEelmAastaAvans"), 4, True)
            AddDOMElement(elNode6, "c3591_KredasSeeAastaAvans", .Field("c3x91_KredasSeeAastaAvans"), 4, True)
          ElseIf tmpTyyp = "SaamineDiv" Then
            AddDOMElement(elNode6, "c3012_KoodE", .Field("c30xx_KoodE"), 4)
            AddDOMElement(elNode6, "c3013_KoodR", .Field("c30xx_KoodR"), 4)
            AddDOMElement(elNode6, "c3014_Nimi", .Field("Name"), 4)
            AddDOMElement(elNode6, "c3015_RiikKood", .Field("Country"), 4)

            AddDOMElement(elNode6, "c3571_Aasta", .Field("c3x71_Aasta"), 4)
            AddDOMElement(elNode6, "c3572_Div", .Field("c3x72_Div"), 4, True)
            AddDOMElement(elNode6, "c3573_ShMmDiv", .Field("c3x73_ShMmDiv"), 4, True)
          End If

          EndDOMElement(elNode6, 3)
          .NextRec()
        Loop

        ' Closes the last type's list. It is reached only when there was at least one row, so
        ' elNode3 is set.
        EndDOMElement(elNode3, 2)
      End If

    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing

    ' tsd_L3_6 is written only when one of the first five amounts is non-zero. c3965 is selected
    ' and written in that case, but it does not trigger the section on its own.
    qObj = mSAFConnect.Parent.InitObject("select top 1 L.c3900_Kasum, L.c3910_MvKasum, L.c3920_Kahjum, L.c3930_AvansTmKasum, L.c3940_AvansTm, L.c3965_EelmAastaTmVahendus" & vbCrLf &
                                        "from WPTSDL3_15 L with (nolock)" & vbCrLf &
                                        "where L.IDWPTSD_15=" & ID & vbCrLf &
                                        vbTab & "and (L.c3900_Kasum<>0 or L.c3910_MvKasum<>0 or L.c3920_Kahjum<>0 or L.c3930_AvansTmKasum<>0 or L.c3940_AvansTm<>0)")

    With qObj

      If Not .EOF Then

        StartDOMElement(elNode3, elNode4, "tsd_L3_6", 2)

        SAFFields = .Fields
        For Each SAFField In SAFFields
          tmpField = SAFField.Name

          If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then
            If Not IsEmptyValue(.Field(tmpField)) Then
              AddDOMElement(elNode3, tmpField, .Field(tmpField), 4, SAFField.FType = safDate)
            End If
          End If
        Next

        EndDOMElement(elNode3, 2)
      End If

    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing
    EndDOMElement(elNode4, 1)

    StartDOMElement(elNode4, elExpDoc, "tsd_L4_0", 1)

    ' Every L4 row adds its fields directly to tsd_L4_0, with no element per row.
    qObj = mSAFConnect.Parent.InitObject("select L.* from WPTSDL4_15 L with (nolock) where L.IDWPTSD_15=" & ID)

    With qObj

      Do While Not .EOF

        SAFFields = .Fields
        For Each SAFField In SAFFields
          tmpField = SAFField.Name

          If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then
            If Not IsEmptyValue(.Field(tmpField)) Then
              AddDOMElement(elNode4, mXMLFields.Item(tmpField), .Field(tmpField), 2, SAFField.FType = safDate)
            End If
          End If

        Next

        .NextRec()
      Loop
    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing

    EndDOMElement(elNode4, 1)

    StartDOMElement(elNode4, elExpDoc, "tsd_L5_0", 1)

    qObj = mSAFConnect.Parent.InitObject("select L.* from WPTSDL5_15 L with (nolock) where L.IDWPTSD_15=" & ID)

    With qObj

      Do While Not .EOF

        SAFFields = .Fields
        For Each SAFField In SAFFields
          tmpField = SAFField.Name

          If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then

            ' Empty values are skipped except for the two month fields, which are always written.
            ' Jumping to nextField continues the For Each with the next column.
            If IsEmptyValue(.Field(tmpField)) AndAlso tmpField <> "c5100_KyKuluKuu" AndAlso tmpField <> "c5010_IKiKuu" Then
              GoTo nextField
            End If

            AddDOMElement(elNode4, mXMLFields.Item(tmpField), .Field(tmpField), 2, SAFField.FType = safDate)
          End If

nextField:

        Next

        .NextRec()
      Loop

    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing

    'XML blokk
    EndDOMElement(elNode4, 1)


    '<tsd_L6_0>
    StartDOMElement(elNode4, elExpDoc, "tsd_L6_0", 1)

    'Loen
    AnnexRowID = 0

    ' AnnexRowID was reset to 0 just above, so a missing L6 row does not leave the L3 ID in
    ' place for the child queries.
    qObj = mSAFConnect.Parent.InitObject("select top 1 L.* from WPTSDL6_15 L with (nolock) where L.IDWPTSD_15=" & ID)

    With qObj

      If Not .EOF Then
        AnnexRowID = .Field("ID")
        SAFFields = .Fields
        For Each SAFField In SAFFields
          tmpField = SAFField.Name

          If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then

            If Not IsEmptyValue(.Field(tmpField)) Then
              AddDOMElement(elNode4, mXMLFields.Item(tmpField), .Field(tmpField), 2, SAFField.FType = safDate)
            End If
          End If
        Next
      End If
    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing
    'c6141_Kuu, c6142_Aasta, c6143_Summa
    qObj = mSAFConnect.Parent.InitObject("select L.* from WPTSDL6_140_15 L with (nolock) where L.IDWPTSDL6_15=" & AnnexRowID)

    ' Each WPTSDL6_140_15 row of the L6 row becomes one tsd_L6_1 item.
    With qObj
      If Not .EOF Then
        StartDOMElement(elNode3, elNode4, "tsd_L6_1List", 2)
        Do Until .EOF

          StartDOMElement(elNode6, elNode3, "tsd_L6_1", 3)

          SAFFields = .Fields
          For Each SAFField In SAFFields
            tmpField = SAFField.Name

            If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then
              If Not IsEmptyValue(.Field(tmpField)) Then
                AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 4, SAFField.FType = safDate)
              End If


            End If
          Next

          EndDOMElement(elNode6, 3)


          .NextRec()
        Loop


        EndDOMElement(elNode3, 2)
      End If
    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing

    ' Companies of the L6 row, with register code, name and a two-letter country code, in ID
    ' order.
    qObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c6200_Kood, C.Name as c6210_Nimi, left(C.Country,2) as c6220_RiikKood, L.c6230_MSumma" & vbCrLf &
                                         "from WPTSDL6_200_15 L with (nolock)" & vbCrLf &
                                         "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                         "where L.IDWPTSDL6_15=" & AnnexRowID & vbCrLf &
                                         "order by L.ID")

    With qObj
      If Not .EOF Then
        StartDOMElement(elNode3, elNode4, "tsd_L6_2List", 2)
        Do Until .EOF

          StartDOMElement(elNode6, elNode3, "tsd_L6_2", 3)

          SAFFields = .Fields
          For Each SAFField In SAFFields
            tmpField = SAFField.Name

            If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then
              If Not IsEmptyValue(.Field(tmpField)) Then
                AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 4, SAFField.FType = safDate)
              End If
            End If
          Next
          EndDOMElement(elNode6, 3)
          .NextRec()
        Loop

        EndDOMElement(elNode3, 2)
      End If
    End With
    qObj.Attributes(safObAttrClose) = True
    qObj = Nothing


    EndDOMElement(elNode4, 1)

    '<tsd_L7_0>
    qObj = mSAFConnect.Parent.InitObject("select top 1 L.* from WPTSDL7_15 L with (nolock) where L.IDWPTSD_15=" & ID)

    ' Annex L7 is written only when the declaration has an L7 row. Otherwise tsd_L7_0 is left out,
    ' while tsd_L3_0 to tsd_L6_0 are always written in these modes.
    If Not qObj.EOF Then

      StartDOMElement(elNode4, elExpDoc, "tsd_L7_0", 1)
      ' Set from the L7 row just below; the child queries filter on it.
      AnnexRowID = 0

      With qObj

        If Not .EOF Then
          AnnexRowID = .Field("ID")
          SAFFields = .Fields
          For Each SAFField In SAFFields
            tmpField = SAFField.Name

            ' The profit and advance columns are left for tsd_L7_5 at the end of this annex.
            If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" _
                      And tmpField <> "c7600_Kasum" And tmpField <> "c7610_Tulu" And tmpField <> "c7620_Kahjum" And tmpField <> "c7630_AvansTmKasum" And tmpField <> "c7640_AvansTm" And tmpField <> "c7660_EelmAastaTmVahendus" Then
              ' c7008_DivKokku is written as c7009_DivMadal + c7010_VmMaksust when that sum is
              ' non-zero; for example, 1000 + 250 gives 1250. Otherwise the stored value is
              ' written if it is not empty.
              If tmpField = "c7008_DivKokku" And (CDec(.Field("c7009_DivMadal")) + CDec(.Field("c7010_VmMaksust"))) <> 0 Then
                AddDOMElement(elNode4, mXMLFields.Item(tmpField), CDec(.Field("c7009_DivMadal")) + CDec(.Field("c7010_VmMaksust")), 2, True)
              Else
                If Not IsEmptyValue(.Field(tmpField)) Then
                  AddDOMElement(elNode4, mXMLFields.Item(tmpField), .Field(tmpField), 2, SAFField.FType = safDate)
                End If
              End If
            End If
          Next
        End If
      End With
      qObj = Nothing

      ' The company and OECD code of each L7_100 row come from joins. Because L.* is also
      ' selected, every non-ID column goes through mXMLFields.
      qObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7101_Regkood, C.Name as c7102_Nimi, left(C.Country,2) as c7103_RiikKood, O.Code as c7110_TuliKood, L.*" & vbCrLf &
                                           "from WPTSDL7_100_15 L with (nolock)" & vbCrLf &
                                           "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                           "   inner join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
                                           "where L.IDWPTSDL7_15=" & AnnexRowID & vbCrLf &
                                           "order by L.ID")

      With qObj
        If Not .EOF Then
          StartDOMElement(elNode3, elNode4, "tsd_L7_1bList", 2)
          Do Until .EOF

            StartDOMElement(elNode6, elNode3, "tsd_L7_1b", 3)

            SAFFields = .Fields
            For Each SAFField In SAFFields
              tmpField = SAFField.Name

              If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then
                If Not IsEmptyValue(.Field(tmpField)) Then
                  AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 4, SAFField.FType = safDate)
                End If
              End If
            Next

            EndDOMElement(elNode6, 3)

            .NextRec()
          Loop

          EndDOMElement(elNode3, 2)
        End If
      End With
      qObj.Attributes(safObAttrClose) = True
      qObj = Nothing



      ' Only rows with a non-zero c7250_Summa go to tsd_L7_2.
      qObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7201_Regkood, C.Name as c7202_Nimi, left(C.Country,2) as c7203_RiikKood, O.Code as c7210_TuliKood" & vbCrLf &
                                           vbTab & ", L.c7220_Kpv, L.c7230_OsalusDiv, L.c7240_OsalusOmakap, L.c7250_Summa, L.c7260_VrTasutudTm, L.c7270_VrMaksustKasum, L.c7280_Mvt" & vbCrLf &
                                           "from WPTSDL7_200_15 L with (nolock)" & vbCrLf &
                                           "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                           "   inner join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
                                           "where L.IDWPTSDL7_15=" & AnnexRowID & vbCrLf &
                                           "   and L.c7250_Summa<>0" & vbCrLf &
                                           "order by L.ID")

      With qObj
        If Not .EOF Then
          StartDOMElement(elNode3, elNode4, "tsd_L7_2List", 2)
          Do Until .EOF

            StartDOMElement(elNode6, elNode3, "tsd_L7_2", 3)

            SAFFields = .Fields
            For Each SAFField In SAFFields
              tmpField = SAFField.Name

              If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then
                If Not IsEmptyValue(.Field(tmpField)) Then
                  AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 4, SAFField.FType = safDate)
                End If
              End If
            Next

            EndDOMElement(elNode6, 3)

            .NextRec()
          Loop

          EndDOMElement(elNode3, 2)
        End If
      End With
      qObj.Attributes(safObAttrClose) = True
      qObj = Nothing

      ' Loan rows of the same table go to tsd_L7_2B when the loan amount is non-zero, so a row
      ' with both amounts appears in both lists. The aliases already give the XML names, so these
      ' fields are written under their query names without mXMLFields.
      qObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7201_Regkood, C.Name as c7202_Nimi, left(C.Country,2) as c7203_RiikKood, O.Code as c7210_TuliKood" & vbCrLf &
                                           vbTab & ", L.c7220_Kpv, L.c7211_TagastatudLaen as c7211_TagLaen, L.c7212_LaenuSumma as c7212_Summa, L.c7213_LaenuKuu as c7213_Kuu, L.c7214_LaenuAasta as c7214_Aasta, L.c7215_TagCfc, L.c7216_TagLahkumismaks, L.c7280_Mvt" & vbCrLf &
                                           "from WPTSDL7_200_15 L with (nolock)" & vbCrLf &
                                           "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                           "   inner join WROECD O with (nolock) on O.ID=L.IDWROECD" & vbCrLf &
                                           "where L.IDWPTSDL7_15=" & AnnexRowID & vbCrLf &
                                           "   and L.c7212_LaenuSumma<>0" & vbCrLf &
                                           "order by L.ID")
      With qObj
        If Not .EOF Then
          StartDOMElement(elNode3, elNode4, "tsd_L7_2BList", 2)
          Do Until .EOF

            StartDOMElement(elNode6, elNode3, "tsd_L7_2B", 3)

            SAFFields = .Fields
            For Each SAFField In SAFFields
              tmpField = SAFField.Name

              If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then
                If Not IsEmptyValue(.Field(tmpField)) Then
                  AddDOMElement(elNode6, tmpField, .Field(tmpField), 4, SAFField.FType = safDate)
                End If
              End If
            Next

            EndDOMElement(elNode6, 3)

            .NextRec()
          Loop

          EndDOMElement(elNode3, 2)
        End If
      End With
      qObj.Attributes(safObAttrClose) = True
      qObj = Nothing

      ' L7_3 rows come from the monthly register for the declaration's year and month, not from
      ' the declaration itself. Rows whose listed amounts are all zero are left out. The dividend
      ' columns are written in tsd_L7_3B instead.
      qObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7401_Regkood, C.Name as c7402_Nimi, left(C.Country,2) as c7403_RiikKood, L.*" & vbCrLf &
                                           "from WRTSD_15 R with (nolock)" & vbCrLf &
                                           "   inner join WRTSDL7_400_15 L with (nolock) on R.ID=L.IDWRTSD_15" & vbCrLf &
                                           "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                           "where R.YearNum=" & Year(Docdate) & " and R.MonthNum=" & Month(Docdate) & vbCrLf &
                                           vbTab & "and not (L.c7410_AyhSmYleVm=0 and L.c7420_PtkSmYleVm=0 and L.c7430_AyhVrTasutudTm=0 and L.c7440_PtkVrTasutudTm=0 and L.c7450_AyhVmt=0 and L.c7460_PtkVmt=0 and L.c7480_MmDiv=0 and L.c7490_KredasEelmAastaAvans=0 and L.c7491_KredasSeeAastaAvans=0)" & vbCrLf &
                                           "order by L.ID")
      With qObj
        If Not .EOF Then
          StartDOMElement(elNode3, elNode4, "tsd_L7_3List", 2)
          Do Until .EOF

            StartDOMElement(elNode6, elNode3, "tsd_L7_3", 3)

            SAFFields = .Fields
            For Each SAFField In SAFFields
              tmpField = SAFField.Name

              If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" _
                      And tmpField <> "c7470_Aasta" And tmpField <> "c7471_Div" And tmpField <> "c7472_ShMmDiv" Then
                If Not IsEmptyValue(.Field(tmpField)) Then
                  AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 4, SAFField.FType = safDate)
                End If
              End If
            Next

            EndDOMElement(elNode6, 3)

            .NextRec()
          Loop

          EndDOMElement(elNode3, 2)
        End If
      End With
      qObj.Attributes(safObAttrClose) = True
      qObj = Nothing

      ' Dividend rows of the same register, kept when either dividend amount is non-zero.
      qObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7401_Regkood, C.Name as c7402_Nimi, left(C.Country,2) as c7403_RiikKood, L.c7470_Aasta, L.c7471_Div, L.c7472_ShMmDiv" & vbCrLf &
                                           "from WRTSD_15 R with (nolock)" & vbCrLf &
                                           "   inner join WRTSDL7_400_15 L with (nolock) on R.ID=L.IDWRTSD_15" & vbCrLf &
                                           "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                           "where R.YearNum=" & Year(Docdate) & " and R.MonthNum=" & Month(Docdate) & vbCrLf &
                                           vbTab & "and not (L.c7471_Div=0 and L.c7472_ShMmDiv=0)" & vbCrLf &
                                           "order by L.ID")
      With qObj
        If Not .EOF Then
          StartDOMElement(elNode3, elNode4, "tsd_L7_3BList", 2)
          Do Until .EOF

            StartDOMElement(elNode6, elNode3, "tsd_L7_3B", 3)

            SAFFields = .Fields
            For Each SAFField In SAFFields
              tmpField = SAFField.Name

              If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then
                If Not IsEmptyValue(.Field(tmpField)) Then
                  AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 4, SAFField.FType = safDate)
                End If
              End If
            Next

            EndDOMElement(elNode6, 3)

            .NextRec()
          Loop

          EndDOMElement(elNode3, 2)
        End If
      End With
      qObj.Attributes(safObAttrClose) = True
      qObj = Nothing

      ' Same pattern for the L7_500 register: main values go to tsd_L7_4 and dividend columns to
      ' tsd_L7_4B.
      qObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7501_Regkood, C.Name as c7502_Nimi, left(C.Country,2) as c7503_RiikKood, L.*" & vbCrLf &
                                           "from WRTSD_15 R with (nolock)" & vbCrLf &
                                           "   inner join WRTSDL7_500_15 L with (nolock) on R.ID=L.IDWRTSD_15" & vbCrLf &
                                           "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                           "where R.YearNum=" & Year(Docdate) & " and R.MonthNum=" & Month(Docdate) & vbCrLf &
                                           vbTab & "and not (L.c7510_AyhSm=0 and L.c7520_PtkSm=0 and L.c7530_AyhVrTasutudTm=0 and L.c7540_PtkVrTasutudTm=0 and L.c7550_AyhVmt=0 and L.c7560_PtkVmt=0 and L.c7580_MmDiv=0 and L.c7590_KredasEelmAastaAvans=0 and L.c7591_KredasSeeAastaAvans=0)" & vbCrLf &
                                           "order by L.ID")
      With qObj
        If Not .EOF Then
          StartDOMElement(elNode3, elNode4, "tsd_L7_4List", 2)
          Do Until .EOF

            StartDOMElement(elNode6, elNode3, "tsd_L7_4", 3)

            SAFFields = .Fields
            For Each SAFField In SAFFields
              tmpField = SAFField.Name

              If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" _
                      And tmpField <> "c7570_Aasta" And tmpField <> "c7571_Div" And tmpField <> "c7572_ShMmDiv" Then
                If Not IsEmptyValue(.Field(tmpField)) Then
                  AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 4, SAFField.FType = safDate)
                End If
              End If
            Next

            EndDOMElement(elNode6, 3)

            .NextRec()
          Loop

          EndDOMElement(elNode3, 2)
        End If
      End With
      qObj.Attributes(safObAttrClose) = True
      qObj = Nothing


      qObj = mSAFConnect.Parent.InitObject("select L.ID, C.RegNo as c7501_Regkood, C.Name as c7502_Nimi, left(C.Country,2) as c7503_RiikKood, L.c7570_Aasta, L.c7571_Div, L.c7572_ShMmDiv" & vbCrLf &
                                           "from WRTSD_15 R with (nolock)" & vbCrLf &
                                           "   inner join WRTSDL7_500_15 L with (nolock) on R.ID=L.IDWRTSD_15" & vbCrLf &
                                           "   inner join GRCompany C with (nolock) on C.ID=L.IDGRCompany" & vbCrLf &
                                           "where R.YearNum=" & Year(Docdate) & " and R.MonthNum=" & Month(Docdate) & vbCrLf &
                                           vbTab & "and not (L.c7571_Div=0 and L.c7572_ShMmDiv=0)" & vbCrLf &
                                           "order by L.ID")
      With qObj
        If Not .EOF Then
          StartDOMElement(elNode3, elNode4, "tsd_L7_4BList", 2)
          Do Until .EOF

            StartDOMElement(elNode6, elNode3, "tsd_L7_4B", 3)

            SAFFields = .Fields
            For Each SAFField In SAFFields
              tmpField = SAFField.Name

              If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then
                If Not IsEmptyValue(.Field(tmpField)) Then
                  AddDOMElement(elNode6, mXMLFields.Item(tmpField), .Field(tmpField), 4, SAFField.FType = safDate)
                End If
              End If
            Next
            EndDOMElement(elNode6, 3)
            .NextRec()
          Loop
          EndDOMElement(elNode3, 2)
        End If
      End With
      qObj.Attributes(safObAttrClose) = True
      qObj = Nothing

      ' tsd_L7_5 is written only when any of the six amounts is non-zero, using the raw column
      ' names.
      qObj = mSAFConnect.Parent.InitObject("select top 1 L.c7600_Kasum, L.c7610_Tulu, L.c7620_Kahjum, L.c7630_AvansTmKasum, L.c7640_AvansTm, L.c7660_EelmAastaTmVahendus" & vbCrLf &
                                           "from WPTSDL7_15 L with (nolock)" & vbCrLf &
                                           "where L.IDWPTSD_15=" & ID & vbCrLf &
                                           vbTab & "and (L.c7600_Kasum<>0 or L.c7610_Tulu<>0 or L.c7620_Kahjum<>0 or L.c7630_AvansTmKasum<>0 or L.c7640_AvansTm<>0 or L.c7660_EelmAastaTmVahendus<>0)")

      With qObj
        If Not .EOF Then

          StartDOMElement(elNode6, elNode4, "tsd_L7_5", 2)

          SAFFields = .Fields
          For Each SAFField In SAFFields
            tmpField = SAFField.Name

            If Left(tmpField, 2) <> "ID" And tmpField <> "SYS_FLAGS" Then
              If Not IsEmptyValue(.Field(tmpField)) Then
                AddDOMElement(elNode6, tmpField, .Field(tmpField), 4, SAFField.FType = safDate)
              End If
            End If
          Next
          EndDOMElement(elNode6, 2)
        End If
      End With
      qObj.Attributes(safObAttrClose) = True
      qObj = Nothing

      EndDOMElement(elNode4, 1)

    End If
    'Region Create empty line at end
    elExpDoc.AppendChild(domOB.CreateTextNode(vbCrLf & vbTab))
    elExpDoc.AppendChild(domOB.CreateTextNode(vbCrLf))
    'EndRegion
    domOB.Save(FileName)
    ' mErrText holds the generic export error from the start of the method and is cleared only
    ' here, after the file is saved, or after the person file is written. Every earlier jump to
    ' EndFunc is therefore reported as a failure, with a more specific text where one was set.
    mErrText = ""

    'XSD skeemi vastu kontrollimine
    xmlRSettings = New XmlReaderSettings

    ' The schema is read from TSD_schema.xsd in the application folder and registered for the
    ' empty namespace. If loading it raises an error, the run jumps to EndFunc after the XML has
    ' already been saved.
    xmlRSettings.Schemas.Add("", My.Application.Info.DirectoryPath & "\TSD_schema.xsd")
    xmlRSettings.ValidationType = ValidationType.Schema
    AddHandler xmlRSettings.ValidationEventHandler, AddressOf ValidationEventHandler

    xmlR = XmlReader.Create(FileName, xmlRSettings)
    xmlValidationErrors = ""
    ' Reading to the end is what runs the validation; each problem found calls
    ' ValidationEventHandler.
    While xmlR.Read()
    End While

    xmlR.Close()

    ' Validation problems mark the run as failed even though the file is already saved.
    If xmlValidationErrors <> "" Then
      mErrText = UIStrings.SStr(UIStrings.safStrings.str_ErrXML) & "!" & vbCrLf & vbCrLf & xmlValidationErrors
    End If
' Reached by falling through in the XML modes and by the jump from TSDPersons mode.
TryAndSave:
    'TXT languud
    If tmpTSDExportType = "TSDPersons" Then

      Dim DestFilePath As String
      ' The person file sits beside FileName with the last four characters replaced; for example,
      ' decl.xml gives decl.tsd.
      DestFilePath = Left(FileName, Len(FileName) - 4) & ".tsd"

      ' From here errors no longer jump; they only set Err. ErrorExit reads Err.Description before
      ' its own On Error statement, so a write error is still reported.
      On Error Resume Next

      If File.Exists(DestFilePath) Then
        ' Declining the overwrite leaves mErrText at the generic export error, so the run is
        ' reported as failed.
        If mCallback.MsgBox(123, UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = vbNo Then GoTo EndFunc
      End If

      DestFile = New StreamWriter(DestFilePath)
      DestFile.WriteLine(tmpPersonFile)
      DestFile.Close()
      ' Clears the generic error text. In this mode the skipped save step did not clear it.
      mErrText = ""

    End If

' Common exit: every jump and the normal flow end in ErrorExit.
EndFunc:
    GoTo ErrorExit
    Resume
ErrorExit:

    Dim ErrDesc As String
    ' Captured first, because the On Error statement on the next line resets Err.
    ErrDesc = Err.Description
    On Error Resume Next

    elExpDoc = Nothing
    domOB = Nothing

    If Not mSAFObj Is Nothing Then
      mSAFObj.Filter = ""
      mSAFObj = Nothing
    End If

    ' Closes a .tsd reader left open when an error interrupted the import.
    If Not SourceFileStr Is Nothing Then SourceFileStr.Close()

    If tmpTSDExportType = "TSDGroup" Then
      ' Rows loaded from .tsd files have no IDWRPerson. That is what lets these deletes remove the
      ' loaded L1 and L2 rows of every selected declaration after every TSDGroup run, whether the
      ' export succeeded or not. Rows linked to a person are kept.
      mSAFConnect.ExecuteSQL("delete from WPTSDL1_15 where IDWPTSD_15 in (select T.ID from WPTSD_15 T where " & constr & ") and IDWRPerson is null")
      mSAFConnect.ExecuteSQL("delete from WPTSDL2_15 where IDWPTSD_15 in (select T.ID from WPTSD_15 T where " & constr & ") and IDWRPerson is null")
    End If

    ' Success needs both an empty mErrText and no runtime error. With a callback, the user gets
    ' the finished notification and a message box. Without one, the result goes to
    ' Properties("Error") as OK or as the error text.
    If mErrText = "" AndAlso ErrDesc = "" Then
      If Not mCallback Is Nothing Then
        mCallback.Notify(124, safNotifyFinished)

        If Not ExportXmls Then
          mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess), MsgBoxStyle.OkOnly)
        End If
      Else
        ParamsValue(mProperties, "Error") = "OK"
      End If
    Else
      If Not mCallback Is Nothing Then
        mCallback.Notify(124, safNotifyFinished, " ")
        mCallback.MsgBox(124, mErrText & vbCrLf & ErrDesc, vbOKOnly + vbExclamation)
      Else
        ParamsValue(mProperties, "Error") = mErrText & vbCrLf & ErrDesc
      End If
    End If

    ' Clears Err so no error state is left behind for the caller.
    Err.Clear()

  End Function

  ''' <summary>
  ''' Appends each schema message on a new line, prefixed with ERROR: or WARNING:. Messages of any
  ''' other severity are ignored.
  ''' </summary>
  Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
    If e.Severity = Schema.XmlSeverityType.Error Then
      xmlValidationErrors &= vbCrLf & "ERROR:" & e.Message
    ElseIf e.Severity = Schema.XmlSeverityType.Warning Then
      xmlValidationErrors &= vbCrLf & "WARNING:" & e.Message
    End If

  End Sub

  Private Sub AddDOMAttribute(ByRef ParentNode As XmlElement _
      , ByVal AttributeName As String, ByVal AttributeValue As String)

    Dim xmlAttribute As XmlAttribute
    xmlAttribute = domOB.CreateAttribute(AttributeName)
    xmlAttribute.Value = AttributeValue
    ParentNode.SetAttributeNode(xmlAttribute)
    xmlAttribute = Nothing

  End Sub

  ''' <summary>
  ''' Appends one leaf element, preceded by a text node of CR LF plus TabNum tabs, after formatting
  ''' the value. Any error inside jumps to EndFunc and exits, so a value that cannot be formatted
  ''' drops only its own element and the export goes on.
  ''' </summary>
  Private Sub AddDOMElement(ByRef ParentNode As XmlElement _
      , ByVal ElementName As String, ByVal ElementValue As Object, Optional ByVal TabNum As Integer = 0 _
                            , Optional ForceNumericValue As Boolean = False)
    On Error GoTo EndFunc
    Dim tmpNewElement As XmlElement

    ' Currency, Double and Decimal values, and any value named FineRatePerDay, take this path.
    ' Zero becomes 0 when ForceNumericValue is set and an empty element otherwise. Other values
    ' get two decimals, for example 1234.5 gives 1234.50, and the separator that Vb6Format yields
    ' becomes a dot. An Integer goes to the CStr branch instead, so an Integer 0 is written as 0.
    If TypeName(ElementValue) = "Currency" Or TypeName(ElementValue) = "Double" Or TypeName(ElementValue) = "Decimal" Or ElementName = "FineRatePerDay" Then
      If ElementValue = 0 Then
        If ForceNumericValue Then
          ElementValue = "0"
        Else
          ElementValue = ""
        End If
      Else
        If ElementName = "ItemAmount" Then
          ' ItemAmount keeps up to four decimals. CDbl drops trailing zeros, so 2.5000 is written
          ' as 2.5.
          ElementValue = Replace(CStr(CDbl(Vb6Format(ElementValue, "0.0000"))), Vb6Format(0, "."), ".")
        Else
          ElementValue = Replace(Vb6Format(ElementValue, "0.00"), Vb6Format(0, "."), ".")
        End If

      End If


    ElseIf TypeName(ElementValue) = "Date" Then
      ' Dates become year-month-day with month and day padded to two digits; for example, month 3
      ' and day 7 give the parts 03 and 07.
      ElementValue = Year(ElementValue) & "-" & New String("0"c, 2 - Len(CStr(Month(ElementValue)))) & Month(ElementValue) & "-" & New String("0"c, 2 - Len(CStr(Day(ElementValue)))) & Day(ElementValue)
    Else
      ElementValue = CStr(ElementValue)
    End If


    ' An empty E-mailAddress element is left out entirely, including its indent.
    If ElementName = "E-mailAddress" And ElementValue = "" Then Exit Sub

    ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))

    tmpNewElement = domOB.CreateElement(ElementName)
    ' An empty value leaves the element without text, so it is saved as an empty tag.
    If ElementValue <> "" Then tmpNewElement.InnerText = ElementValue

    ParentNode.AppendChild(tmpNewElement)

    tmpNewElement = Nothing

EndFunc:
    Exit Sub
    Resume
  End Sub

  ''' <summary>
  ''' Opens a child element: writes the indent text into ParentNode, then appends the new element
  ''' and returns it through ChildNode. The caller's variable then serves as the parent for the next
  ''' level.
  ''' </summary>
  Private Sub StartDOMElement(ByRef ChildNode As XmlElement, ByRef ParentNode As XmlElement _
      , ByVal ElementName As String, Optional ByVal TabNum As Integer = 0)

    ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))

    ChildNode = domOB.CreateElement(ElementName)

    ParentNode.AppendChild(ChildNode)

  End Sub
  ''' <summary>
  ''' Closing only affects layout, since the DOM needs no end marker. This appends the CR LF plus
  ''' TabNum tabs that put the end tag on its own line, then clears the caller's variable. TabNum 0
  ''' adds no text.
  ''' </summary>
  Private Sub EndDOMElement(ByRef ChildNode As XmlElement, Optional ByVal TabNum As Integer = 0)
    If TabNum <> 0 Then ChildNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
    ChildNode = Nothing
  End Sub
  Private Function FieldExists(ByRef SAFObj As SAFTypeLibNET.ISAFObject, ByVal FieldName As String) As Boolean
    Dim tmpVar
    On Error GoTo ReturnFalse
    tmpVar = SAFObj.Field(FieldName)
    FieldExists = True
ReturnFalse:
  End Function

  ''' <summary>
  ''' Escapes text for an N'...' literal by doubling apostrophes; for example, a'b becomes a''b.
  ''' </summary>
  Private Function SqlText(ByVal Value As String) As String
    Return Replace(Value, "'", "''")
  End Function

  ''' <summary>
  ''' Turns file text into a SQL number. Val reads the leading number with a dot decimal, and Str
  ''' writes it with a dot, so "12.50" gives 12.5, "12,5" gives 12, and empty or non-numeric text
  ''' gives 0. Trim removes the leading space that Str adds for non-negative values.
  ''' </summary>
  Private Function SqlNumber(ByVal Value As String) As String
    Return Trim(Str(Val(Value)))
  End Function

  Private Sub InitializeXMLFieldCollection()
    ' Keys are matched ignoring case, and the values are the element names written. Add throws on
    ' a duplicate key, which would make the constructor fail.
    mXMLFields = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    mXMLFields.Add("c1000_Kood", "c1000_Kood")
    mXMLFields.Add("c1010_Nimi", "c1010_Nimi")
    mXMLFields.Add("c1020_ValiKood", "c1020_ValiKood")
    mXMLFields.Add("c1030_Summa", "c1030_Summa")
    mXMLFields.Add("c1040_OtMaar", "c1040_OtMaar")
    mXMLFields.Add("c1050_RiikKood", "c1050_RiikKood")
    mXMLFields.Add("c1060_Smvm", "c1060_Smvm")
    mXMLFields.Add("c1070_TvpVah", "c1070_TvpVah")
    mXMLFields.Add("c1080_KuumVah", "c1080_KuumVah")
    mXMLFields.Add("c1090_KuumSuur", "c1090_KuumSuur")
    mXMLFields.Add("c1100_Sm", "c1100_Sm")
    mXMLFields.Add("c1110_Kp", "c1110_Kp")
    mXMLFields.Add("c1120_Tkvm", "c1120_Tkvm")
    mXMLFields.Add("c1130_Tk", "c1130_Tk")
    mXMLFields.Add("c1140_Ttk", "c1140_Ttk")
    mXMLFields.Add("c1160_610", "c1160_610")
    mXMLFields.Add("c1160_620", "c1160_620")
    mXMLFields.Add("c1160_630", "c1160_630")
    mXMLFields.Add("c1160_640", "c1160_640")
    mXMLFields.Add("c1170_Tm", "c1170_Tm")
    mXMLFields.Add("c1300_Kood", "c1300_Kood")
    mXMLFields.Add("c1310_Nimi", "c1310_Nimi")
    mXMLFields.Add("c1320_ValiKood", "c1320_ValiKood")
    mXMLFields.Add("c1330_Summa", "c1330_Summa")
    mXMLFields.Add("c1340_Aasta", "c1340_Aasta")
    mXMLFields.Add("c1350_Kuu", "c1350_Kuu")
    mXMLFields.Add("c1360_Pohjus", "c1360_Pohjus")
    mXMLFields.Add("c1370_Smvm", "c1370_Smvm")
    mXMLFields.Add("c1380_SmvmVah", "c1380_SmvmVah")
    mXMLFields.Add("c1390_SmvmSuur", "c1390_SmvmSuur")
    mXMLFields.Add("c1400_SmvmSk", "c1400_SmvmSk")
    mXMLFields.Add("c1410_Sm", "c1410_Sm")
    mXMLFields.Add("c1420_Kp", "c1420_Kp")
    mXMLFields.Add("c1430_Tkvm", "c1430_Tkvm")
    mXMLFields.Add("c1440_Tk", "c1440_Tk")
    mXMLFields.Add("c1450_Ttk", "c1450_Ttk")
    mXMLFields.Add("c1460_TuliKood", "c1460_TuliKood")
    mXMLFields.Add("c1470_Summa", "c1470_Summa")
    mXMLFields.Add("c1480_Tm", "c1480_Tm")
    mXMLFields.Add("pohjusSelgitus", "pohjusSelgitus")
    mXMLFields.Add("c2000_Kood", "c2000_Kood")
    mXMLFields.Add("c2010_Nimi", "c2010_Nimi")
    mXMLFields.Add("c2020_RiikKood", "c2020_RiikKood")
    mXMLFields.Add("c2030_ValiKood", "c2030_ValiKood")
    mXMLFields.Add("c2040_Summa", "c2040_Summa")
    mXMLFields.Add("c2050_OtMaar", "c2050_OtMaar")
    mXMLFields.Add("c2060_RiikKood", "c2060_RiikKood")
    mXMLFields.Add("c2070_Smvm", "c2070_Smvm")
    mXMLFields.Add("c2080_TvpVah", "c2080_TvpVah")
    mXMLFields.Add("c2090_KuumVah", "c2090_KuumVah")
    mXMLFields.Add("c2100_KuumSuur", "c2100_KuumSuur")
    mXMLFields.Add("c2110_Sm", "c2110_Sm")
    mXMLFields.Add("c2120_Tkvm", "c2120_Tkvm")
    mXMLFields.Add("c2130_Tk", "c2130_Tk")
    mXMLFields.Add("c2140_Ttk", "c2140_Ttk")
    mXMLFields.Add("c2150_Tmvm", "c2150_Tmvm")
    mXMLFields.Add("c2160_TmMaar", "c2160_TmMaar")
    mXMLFields.Add("c2170_Tm", "c2170_Tm")
    mXMLFields.Add("c2300_Kood", "c2300_Kood")
    mXMLFields.Add("c2310_Nimi", "c2310_Nimi")
    mXMLFields.Add("c2320_ValiKood", "c2320_ValiKood")
    mXMLFields.Add("c2330_Summa", "c2330_Summa")
    mXMLFields.Add("c2340_Aasta", "c2340_Aasta")
    mXMLFields.Add("c2350_Kuu", "c2350_Kuu")
    mXMLFields.Add("c2360_Pohjus", "c2360_Pohjus")
    mXMLFields.Add("c2370_Smvm", "c2370_Smvm")
    mXMLFields.Add("c2380_SmvmVah", "c2380_SmvmVah")
    mXMLFields.Add("c2390_SmvmSuur", "c2390_SmvmSuur")
    mXMLFields.Add("c2400_SmvmSk", "c2400_SmvmSk")
    mXMLFields.Add("c2410_Sm", "c2410_Sm")
    mXMLFields.Add("c2420_Tkvm", "c2420_Tkvm")
    mXMLFields.Add("c2430_Tk", "c2430_Tk")
    mXMLFields.Add("c2440_Ttk", "c2440_Ttk")
    mXMLFields.Add("c2450_Tmvm", "c2450_Tmvm")
    mXMLFields.Add("c2460_TmMaar", "c2460_TmMaar")
    mXMLFields.Add("c2470_Tm", "c2470_Tm")
    mXMLFields.Add("c2700_Kood", "c2700_Kood")
    mXMLFields.Add("c2710_Nimi", "c2710_Nimi")
    mXMLFields.Add("c2720_RiikKood", "c2720_RiikKood")
    mXMLFields.Add("c2730_FvKood", "c2730_FvKood")
    mXMLFields.Add("c2740_FvNimi", "c2740_FvNimi")
    mXMLFields.Add("c2750_FvRiikKood", "c2750_FvRiikKood")
    mXMLFields.Add("c2760_ValiKood", "c2760_ValiKood")
    mXMLFields.Add("c2770_Summa", "c2770_Summa")
    mXMLFields.Add("c2780_Osalus", "c2780_Osalus")
    mXMLFields.Add("c2790_Tm", "c2790_Tm")
    mXMLFields.Add("c3000_VKasum", "c3000_VKasum")
    mXMLFields.Add("c3010_Mv", "c3010_Mv")
    mXMLFields.Add("c3020_RiikKood", "c3020_RiikKood")
    mXMLFields.Add("c3200_VKokku", "c3200_VKokku")
    mXMLFields.Add("c3210_MKokku", "c3210_MKokku")
    mXMLFields.Add("c3220_VAlgjaak", "c3220_VAlgjaak")
    mXMLFields.Add("c3230_VabaV", "c3230_VabaV")
    mXMLFields.Add("c3240_MAlgjaak", "c3240_MAlgjaak")
    mXMLFields.Add("c3250_VabaM", "c3250_VabaM")
    mXMLFields.Add("c3260_MvKasumV", "c3260_MvKasumV")
    mXMLFields.Add("c3270_MKasum", "c3270_MKasum")
    mXMLFields.Add("c3280_Tm", "c3280_Tm")
    mXMLFields.Add("c3290_MaTmM", "c3290_MaTmM")
    mXMLFields.Add("c3300_TmEj", "c3300_TmEj")
    mXMLFields.Add("c3310_VJaak", "c3310_VJaak")
    mXMLFields.Add("c3320_MJaak", "c3320_MJaak")
    mXMLFields.Add("c3350_Tm", "c3350_Tm")
    mXMLFields.Add("c3405_YVKokku", "c3405_YVKokku")
    mXMLFields.Add("c3505_YMKokku", "c3505_YMKokku")
    mXMLFields.Add("c3605_YVmKokku", "c3605_YVmKokku")
    mXMLFields.Add("c3030_KoodE", "c3030_KoodE")
    mXMLFields.Add("c3040_KoodR", "c3040_KoodR")
    mXMLFields.Add("c3050_Nimi", "c3050_Nimi")
    mXMLFields.Add("c3060_RiikKood", "c3060_RiikKood")
    mXMLFields.Add("c3070_Kpv", "c3070_Kpv")
    mXMLFields.Add("c3080_TuliKood", "c3080_TuliKood")
    mXMLFields.Add("c3090_DSo", "c3090_DSo")
    mXMLFields.Add("c3100_OvSo", "c3100_OvSo")
    mXMLFields.Add("c3110_VM", "c3110_VM")
    mXMLFields.Add("c3120_Tulu", "c3120_Tulu")
    mXMLFields.Add("c3130_KpTm", "c3130_KpTm")
    mXMLFields.Add("c3140_KinnitusTun", "c3140_KinnitusTun")
    mXMLFields.Add("c3150_TmMm", "c3150_TmMm")
    mXMLFields.Add("c3160_Vs", "c3160_Vs")
    mXMLFields.Add("c3170_Nt", "c3170_Nt")
    mXMLFields.Add("c3401_Kood", "c3401_Kood")
    mXMLFields.Add("c3402_Nimi", "c3402_Nimi")
    mXMLFields.Add("c3403_Kpv", "c3403_Kpv")
    mXMLFields.Add("c3404_YV", "c3404_YV")
    mXMLFields.Add("c3501_Kood", "c3501_Kood")
    mXMLFields.Add("c3502_Nimi", "c3502_Nimi")
    mXMLFields.Add("c3503_Kpv", "c3503_Kpv")
    mXMLFields.Add("c3504_YM", "c3504_YM")
    mXMLFields.Add("c3601_Kood", "c3601_Kood")
    mXMLFields.Add("c3602_Nimi", "c3602_Nimi")
    mXMLFields.Add("c3603_Kpv", "c3603_Kpv")
    mXMLFields.Add("c3604_YVm", "c3604_YVm")
    mXMLFields.Add("c3810_AntudLaen", "c3810_AntudLaen")
    mXMLFields.Add("c3820_TmKe", "c3820_TmKe")
    mXMLFields.Add("c3900_Kasum", "c3900_Kasum")
    mXMLFields.Add("c3910_MvKasum", "c3910_MvKasum")
    mXMLFields.Add("c3920_Kahjum", "c3920_Kahjum")
    mXMLFields.Add("c3930_AvansTmKasum", "c3930_AvansTmKasum")
    mXMLFields.Add("c3940_AvansTm", "c3940_AvansTm")
    mXMLFields.Add("c3333_ToodudVara", "c3333_ToodudVara")
    mXMLFields.Add("c3272_KasumMadal", "c3272_KasumMadal")
    mXMLFields.Add("c3273_KasumTava", "c3273_KasumTava")
    mXMLFields.Add("c3815_AyTulu", "c3815_AyTulu")
    mXMLFields.Add("c3965_EelmAastaTmVahendus", "c3965_EelmAastaTmVahendus")
    mXMLFields.Add("c4000_ElKulu", "c4000_ElKulu")
    mXMLFields.Add("c4010_KiKulu", "c4010_KiKulu")
    mXMLFields.Add("c4020_LaKulu", "c4020_LaKulu")
    mXMLFields.Add("c4030_Is", "c4030_Is")
    mXMLFields.Add("c4040_Ts", "c4040_Ts")
    mXMLFields.Add("c4050_Mv", "c4050_Mv")
    mXMLFields.Add("c4060_SoLaen", "c4060_SoLaen")
    mXMLFields.Add("c4061_TuruIntr", "c4061_TuruIntr")
    mXMLFields.Add("c4062_LaenIntr", "c4062_LaenIntr")
    mXMLFields.Add("c4070_AllaTh", "c4070_AllaTh")
    mXMLFields.Add("c4071_Th", "c4071_Th")
    mXMLFields.Add("c4072_Rh", "c4072_Rh")
    mXMLFields.Add("c4080_OoTulu", "c4080_OoTulu")
    mXMLFields.Add("c4081_OoTh", "c4081_OoTh")
    mXMLFields.Add("c4082_ORh", "c4082_ORh")
    mXMLFields.Add("c4083_Op", "c4083_Op")
    mXMLFields.Add("c4090_YleTh", "c4090_YleTh")
    mXMLFields.Add("c4091_Rh", "c4091_Rh")
    mXMLFields.Add("c4092_Th", "c4092_Th")
    mXMLFields.Add("c4100_LoobuRn", "c4100_LoobuRn")
    mXMLFields.Add("c4110_KoKulu", "c4110_KoKulu")
    mXMLFields.Add("c4120_TeKulu", "c4120_TeKulu")
    mXMLFields.Add("c4130_MEs", "c4130_MEs")
    mXMLFields.Add("c4140_EsSumma", "c4140_EsSumma")
    mXMLFields.Add("c4150_EiTm", "c4150_EiTm")
    mXMLFields.Add("c4160_EiSm", "c4160_EiSm")
    mXMLFields.Add("c4170_TmEj", "c4170_TmEj")
    mXMLFields.Add("c4180_Sm", "c4180_Sm")
    mXMLFields.Add("c4181_SmEs", "c4181_SmEs")
    mXMLFields.Add("c5000_Ki", "c5000_Ki")
    mXMLFields.Add("c5010_IKiKuu", "c5010_IKiKuu")
    mXMLFields.Add("c5020_IKiAasta", "c5020_IKiAasta")
    mXMLFields.Add("c5030_IIsmv", "c5030_IIsmv")
    mXMLFields.Add("c5040_IKasSumma", "c5040_IKasSumma")
    mXMLFields.Add("c5050_10Prots", "c5050_10Prots")
    mXMLFields.Add("c5060_IMs", "c5060_IMs")
    mXMLFields.Add("c5070_ITm", "c5070_ITm")
    mXMLFields.Add("c5080_ITasTm", "c5080_ITasTm")
    mXMLFields.Add("c5090_ITagTm", "c5090_ITagTm")
    mXMLFields.Add("c5100_KyKuluKuu", "c5100_KyKuluKuu")
    mXMLFields.Add("c5110_KyKuluAasta", "c5110_KyKuluAasta")
    mXMLFields.Add("c5120_KyIsmv", "c5120_KyIsmv")
    mXMLFields.Add("c5130_KyTm", "c5130_KyTm")
    mXMLFields.Add("c5140_KyTasTm", "c5140_KyTasTm")
    mXMLFields.Add("c5150_KyTagTm", "c5150_KyTagTm")
    mXMLFields.Add("c5160_TasTmEj", "c5160_TasTmEj")
    mXMLFields.Add("c5170_TagTmEj", "c5170_TagTmEj")
    mXMLFields.Add("c5180_MaKi", "c5180_MaKi")
    mXMLFields.Add("c5190_TmEj", "c5190_TmEj")
    mXMLFields.Add("c6000_TVahe", "c6000_TVahe")
    mXMLFields.Add("c6010_Trsr", "c6010_Trsr")
    mXMLFields.Add("c6011_ETrsr", "c6011_ETrsr")
    mXMLFields.Add("c6020_Intr", "c6020_Intr")
    mXMLFields.Add("c6021_EIntr", "c6021_EIntr")
    mXMLFields.Add("c6030_Kvara", "c6030_Kvara")
    mXMLFields.Add("c6040_Kkt", "c6040_Kkt")
    mXMLFields.Add("c6041_EKkt", "c6041_EKkt")
    mXMLFields.Add("c6050_Pistis", "c6050_Pistis")
    mXMLFields.Add("c6060_Lm", "c6060_Lm")
    mXMLFields.Add("c6070_PdokVm", "c6070_PdokVm")
    mXMLFields.Add("c6080_KvmMuu", "c6080_KvmMuu")
    mXMLFields.Add("c6090_Vpk", "c6090_Vpk")
    mXMLFields.Add("c6100_Osk", "c6100_Osk")
    mXMLFields.Add("c6110_Kahj", "c6110_Kahj")
    mXMLFields.Add("c6120_Laen", "c6120_Laen")
    mXMLFields.Add("c6130_KrKah", "c6130_KrKah")
    mXMLFields.Add("c6140_MsVhnd", "c6140_MsVhnd")
    mXMLFields.Add("c6150_SumKokku", "c6150_SumKokku")
    mXMLFields.Add("c6160_Tasutav", "c6160_Tasutav")
    mXMLFields.Add("c6170_Tagast", "c6170_Tagast")
    mXMLFields.Add("c6141_Kuu", "c6141_Kuu")
    mXMLFields.Add("c6142_Aasta", "c6142_Aasta")
    mXMLFields.Add("c6143_Summa", "c6143_Summa")
    mXMLFields.Add("c6200_Kood", "c6200_Kood")
    mXMLFields.Add("c6210_Nimi", "c6210_Nimi")
    mXMLFields.Add("c6220_RiikKood", "c6220_RiikKood")
    mXMLFields.Add("c6230_MSumma", "c6230_MSumma")
    mXMLFields.Add("c6240_ValiKood", "c6240_ValiKood")
    mXMLFields.Add("c7008_DivKokku", "c7008_DivKokku")
    mXMLFields.Add("c7010_VmMaksust", "c7010_VmMaksust")
    ' The only entry whose element name differs from its column name: c7012_VmKeSumma is written
    ' as c7012_VmKeSum.
    mXMLFields.Add("c7012_VmKeSumma", "c7012_VmKeSum")
    mXMLFields.Add("c7014_Lahkumismaks", "c7014_Lahkumismaks")
    mXMLFields.Add("c7020_OmakapSmEnne2015", "c7020_OmakapSmEnne2015")
    mXMLFields.Add("c7030_OmakapSm", "c7030_OmakapSm")
    mXMLFields.Add("c7040_OmakapSmKokku", "c7040_OmakapSmKokku")
    mXMLFields.Add("c7050_OmakapSmKorrig", "c7050_OmakapSmKorrig")
    mXMLFields.Add("c7060_OmakapVm", "c7060_OmakapVm")
    mXMLFields.Add("c7070_OmakapValjamaksmata", "c7070_OmakapValjamaksmata")
    mXMLFields.Add("c7080_VmYleSmMaksust", "c7080_VmYleSmMaksust")
    mXMLFields.Add("c7160_VrTasutudTm", "c7160_VrTasutudTm")
    mXMLFields.Add("c7170_VrTasutudTmKorrig", "c7170_VrTasutudTmKorrig")
    mXMLFields.Add("c7180_VrVahendus", "c7180_VrVahendus")
    mXMLFields.Add("c7190_VrVmTmKasutamata", "c7190_VrVmTmKasutamata")
    mXMLFields.Add("c7200_TasutavTm", "c7200_TasutavTm")
    mXMLFields.Add("c7290_MvVm", "c7290_MvVm")
    mXMLFields.Add("c7300_MvVmKorrig", "c7300_MvVmKorrig")
    mXMLFields.Add("c7310_MvVmDiv", "c7310_MvVmDiv")
    mXMLFields.Add("c7320_MvVmOmakap", "c7320_MvVmOmakap")
    mXMLFields.Add("c7330_MvVmKasutamata", "c7330_MvVmKasutamata")
    mXMLFields.Add("c7101_Regkood", "c7101_Regkood")
    mXMLFields.Add("c7102_Nimi", "c7102_Nimi")
    mXMLFields.Add("c7103_RiikKood", "c7103_RiikKood")
    mXMLFields.Add("c7110_TuliKood", "c7110_TuliKood")
    mXMLFields.Add("c7120_Kpv", "c7120_Kpv")
    mXMLFields.Add("c7130_VrSumma", "c7130_VrSumma")
    mXMLFields.Add("c7140_VrTasutudTm", "c7140_VrTasutudTm")
    mXMLFields.Add("c7150_KohustVahendSumma", "c7150_KohustVahendSumma")
    mXMLFields.Add("c7201_Regkood", "c7201_Regkood")
    mXMLFields.Add("c7202_Nimi", "c7202_Nimi")
    mXMLFields.Add("c7203_RiikKood", "c7203_RiikKood")
    mXMLFields.Add("c7210_TuliKood", "c7210_TuliKood")
    mXMLFields.Add("c7220_Kpv", "c7220_Kpv")
    mXMLFields.Add("c7230_OsalusDiv", "c7230_OsalusDiv")
    mXMLFields.Add("c7240_OsalusOmakap", "c7240_OsalusOmakap")
    mXMLFields.Add("c7250_Summa", "c7250_Summa")
    mXMLFields.Add("c7260_VrTasutudTm", "c7260_VrTasutudTm")
    mXMLFields.Add("c7270_VrMaksustKasum", "c7270_VrMaksustKasum")
    mXMLFields.Add("c7280_Mvt", "c7280_Mvt")
    mXMLFields.Add("c7401_Regkood", "c7401_Regkood")
    mXMLFields.Add("c7402_Nimi", "c7402_Nimi")
    mXMLFields.Add("c7403_RiikKood", "c7403_RiikKood")
    mXMLFields.Add("c7410_AyhSmYleVm", "c7410_AyhSmYleVm")
    mXMLFields.Add("c7420_PtkSmYleVm", "c7420_PtkSmYleVm")
    mXMLFields.Add("c7430_AyhVrTasutudTm", "c7430_AyhVrTasutudTm")
    mXMLFields.Add("c7440_PtkVrTasutudTm", "c7440_PtkVrTasutudTm")
    mXMLFields.Add("c7450_AyhVmt", "c7450_AyhVmt")
    mXMLFields.Add("c7460_PtkVmt", "c7460_PtkVmt")
    mXMLFields.Add("c7501_Regkood", "c7501_Regkood")
    mXMLFields.Add("c7502_Nimi", "c7502_Nimi")
    mXMLFields.Add("c7503_RiikKood", "c7503_RiikKood")
    mXMLFields.Add("c7510_AyhSm", "c7510_AyhSm")
    mXMLFields.Add("c7520_PtkSm", "c7520_PtkSm")
    mXMLFields.Add("c7530_AyhVrTasutudTm", "c7530_AyhVrTasutudTm")
    mXMLFields.Add("c7540_PtkVrTasutudTm", "c7540_PtkVrTasutudTm")
    mXMLFields.Add("c7550_AyhVmt", "c7550_AyhVmt")
    mXMLFields.Add("c7560_PtkVmt", "c7560_PtkVmt")
    mXMLFields.Add("c7600_Kasum", "c7600_Kasum")
    mXMLFields.Add("c7610_Tulu", "c7610_Tulu")
    mXMLFields.Add("c7620_Kahjum", "c7620_Kahjum")
    mXMLFields.Add("c7630_AvansTmKasum", "c7630_AvansTmKasum")
    mXMLFields.Add("c7640_AvansTm", "c7640_AvansTm")
    mXMLFields.Add("c7009_DivMadal", "c7009_DivMadal")
    mXMLFields.Add("c7016_Cfc", "c7016_Cfc")
    mXMLFields.Add("c7215_TagCfc", "c7215_TagCfc")
    mXMLFields.Add("c7216_TagLahkumismaks", "c7216_TagLahkumismaks")
    mXMLFields.Add("c7217_DivOmakapTm", "c7217_DivOmakapTm")
    mXMLFields.Add("c7218_TmVrVahendus", "c7218_TmVrVahendus")
    mXMLFields.Add("c7219_TmKredasVahendus", "c7219_TmKredasVahendus")
    mXMLFields.Add("c7301_MvMmDivAlgus", "c7301_MvMmDivAlgus")
    mXMLFields.Add("c7302_MvMmDivYa", "c7302_MvMmDivYa")
    mXMLFields.Add("c7311_MvVmMmDiv", "c7311_MvVmMmDiv")
    mXMLFields.Add("c7331_MvMmDivKasutamata", "c7331_MvMmDivKasutamata")
    mXMLFields.Add("c7470_Aasta", "c7470_Aasta")
    mXMLFields.Add("c7471_Div", "c7471_Div")
    mXMLFields.Add("c7472_ShMmDiv", "c7472_ShMmDiv")
    mXMLFields.Add("c7480_MmDiv", "c7480_MmDiv")
    mXMLFields.Add("c7490_KredasEelmAastaAvans", "c7490_KredasEelmAastaAvans")
    mXMLFields.Add("c7491_KredasSeeAastaAvans", "c7491_KredasSeeAastaAvans")
    mXMLFields.Add("c7570_Aasta", "c7570_Aasta")
    mXMLFields.Add("c7571_Div", "c7571_Div")
    mXMLFields.Add("c7572_ShMmDiv", "c7572_ShMmDiv")
    mXMLFields.Add("c7580_MmDiv", "c7580_MmDiv")
    mXMLFields.Add("c7590_KredasEelmAastaAvans", "c7590_KredasEelmAastaAvans")
    mXMLFields.Add("c7591_KredasSeeAastaAvans", "c7591_KredasSeeAastaAvans")
    mXMLFields.Add("c7660_EelmAastaTmVahendus", "c7660_EelmAastaTmVahendus")
    mXMLFields.Add("_Summa", "_Summa")
  End Sub

  ''' <summary>
  ''' Import is not supported: nothing is read and Nothing is returned.
  ''' </summary>
  Public Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object Implements ISAFImportExportNET.ImportData
    Return Nothing
  End Function

  ''' <summary>
  ''' Empty, in line with the unsupported import.
  ''' </summary>
  Public ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
    Get
      Return ""
    End Get
  End Property

  ''' <summary>
  ''' Decides whether a field is skipped as empty. Strings count as empty only when they are exactly
  ''' "" or "0", so "0.00" is kept. Other values count as empty when their text parses as a Double
  ''' and the value is 0. Nothing and DBNull give "" from Convert.ToString, which does not parse, so
  ''' for them the function returns False.
  ''' </summary>
  Private Function IsEmptyValue(ByVal val As Object) As Boolean
    Dim tmpstr As String = System.Convert.ToString(val)
    Dim tmpDbl As Double = 0
    IsEmptyValue = False

    If TypeName(val) = "String" Then

      If tmpstr = "" Or tmpstr = "0" Then
        Return True
      End If
    ElseIf Double.TryParse(tmpstr, tmpDbl) AndAlso CDbl(val) = 0 Then
      Return True
    End If

  End Function
End Class
