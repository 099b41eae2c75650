Imports System.IO
Imports Mellaria.SAF.Host
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTSDExpNET

''' <summary>
''' The host's part in a test: a database of its own holding the declaration of Declaration.sql, the
''' plug-ins made by DefaultPlugin, and a callback that keeps each message and gives Answer.
''' </summary>
Public Class TestHost
    Implements ISAFCallback, IDisposable

    ''' <summary>
    ''' Each host gets a fresh random folder, which keeps tests apart. It holds the database and
    ''' every file made through FileIn, and Dispose removes it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Connect As SAFConnect
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Every MsgBox call returns this value, so a test sets it before the plug-in asks a question.
    ''' </summary>
    Public Answer As MsgBoxResult = MsgBoxResult.Yes

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Connect = New SAFConnect(Path.Combine(Folder, "host.db"))
        ' Declaration.sql is read from the test output directory, so it must be copied there at
        ' build.
        Connect.ExecuteSQL(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Declaration.sql")))
    End Sub

    Public Function Plugin(Name As String, Optional WithCallback As Boolean = True) As ISAFImportExportNET
        ' Each call makes a new DefaultPlugin, so plug-ins do not share state. Without the
        ' callback, the plug-in's messages are not captured in Messages.
        Dim Host As ISAFPluginNET = New DefaultPlugin
        Dim Result As ISAFImportExportNET = Host.CreatePlugin(Name)
        If WithCallback Then Result.Callback = Me
        Return Result
    End Function

    Public Sub Export(Plugin As ISAFImportExportNET, Selection As Object, FileName As String)
        Dim Document As New SAFObject(Connect)
        ' Options are set on the same document and selection before the export, which writes into
        ' the host's folder.
        Plugin.SetOptions(Document, Selection)
        Plugin.ExportData(Document, Selection, FileIn(FileName))
    End Sub

    Public Function FileIn(Name As String) As String
        Return Path.Combine(Folder, Name)
    End Function

    Public Sub SetOption(Section As String, Name As String, Value As String)
        ' Values are inserted by position, so the SAFOptions columns must be in the order user ID,
        ' section, name, value.
        Connect.NewCommand("insert into SAFOptions values (@p1, @p2, @p3, @p4)", Connect.UserID, Section, Name, Value).ExecuteNonQuery()
    End Sub

    Public Sub AddProcedure(Name As String, Body As String)
        Connect.NewCommand("insert into SAFProcedures values (@p1, @p2)", Name, Body).ExecuteNonQuery()
    End Sub

    Public Function Scalar(SQL As String) As Object
        Return Connect.NewCommand(SQL).ExecuteScalar()
    End Function

    ''' <summary>
    ''' Notifications are ignored; only MsgBox prompts are recorded.
    ''' </summary>
    Public Sub Notify(ID As Integer, Notify As enuSAFNotifies, Optional Text As String = "", Optional Value As Object = Nothing) Implements ISAFCallback.Notify
    End Sub

    Public Function MsgBox(ID As Integer, Prompt As String, Optional Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly,
                           Optional Title As String = "", Optional HelpFile As String = "", Optional Context As Integer = 0) As MsgBoxResult Implements ISAFCallback.MsgBox
        ' Only the prompt is kept; the buttons and title are dropped.
        Messages.Add(Prompt)
        Return Answer
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The connection is closed before the folder is deleted because the database file is
        ' inside that folder.
        Connect.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
