' Plain stand-in of the host program: its engine, connection and record set over a SQLite
' database. The plug-in's SQL Server SQL runs after a translation of the idioms it uses.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Namespace Mellaria.SAF.Host

    Public Class SAFEngine
        Implements ISAFEngine

        Private ReadOnly mConnect As SAFConnect

        Friend Sub New(Connect As SAFConnect)
            mConnect = Connect
        End Sub

        Public Function newISAFParams() As ISAFParams Implements ISAFEngine.newISAFParams
            Return New SAFParams
        End Function

        Public Function InitObject(SQL As String, Optional Reserved1 As String = "", Optional Reserved2 As String = "",
                                   Optional Reserved3 As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.Default) As ISAFObject Implements ISAFEngine.InitObject
            Return New SAFObject(mConnect, SQL)
        End Function

        Public Function Translate(Key As String) As String Implements ISAFEngine.Translate
            Return Key
        End Function
    End Class

    ''' <summary>
    ''' The connection to the host's database. Options are rows of SAFOptions (user 0 holds the
    ''' company's), stored procedures rows of SAFProcedures: a SQLite body that reads the inputs as
    ''' @p1, @p2… and whose first row fills the output parameters in order.
    ''' </summary>
    Public Class SAFConnect
        Implements ISAFConnect, IDisposable

        Private ReadOnly mConnection As SqliteConnection

        Public Sub New(DatabaseFile As String, Optional UserID As Integer = 1)
            Me.UserID = UserID
            Parent = New SAFEngine(Me)
            mConnection = New SqliteConnection("Data Source=" & DatabaseFile)
            mConnection.Open()
            Using Schema As New StreamReader(GetType(SAFConnect).Assembly.GetManifestResourceStream("HostSchema.sql"))
                NewCommand(Schema.ReadToEnd()).ExecuteNonQuery()
            End Using
        End Sub

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
        Public ReadOnly Property Parent As ISAFEngine Implements ISAFConnect.Parent

        Public Function GetUserOption(UserID As Integer, Section As String, Name As String, Optional DefaultValue As Object = Nothing) As Object Implements ISAFConnect.GetUserOption
            Dim Value As Object = NewCommand("select Value from SAFOptions where UserID=@p1 and Section=@p2 and Name=@p3", UserID, Section, Name).ExecuteScalar()
            Return If(Value Is Nothing OrElse IsDBNull(Value), DefaultValue, Value)
        End Function

        Public Function GetOption(UserID As Integer, Section As String, Name As String, Optional DefaultValue As Object = Nothing) As Object Implements ISAFConnect.GetOption
            Return GetUserOption(UserID, Section, Name, DefaultValue)
        End Function

        Public Sub ExecuteSQL(SQL As String) Implements ISAFConnect.ExecuteSQL
            NewCommand(TranslateSQL(SQL)).ExecuteNonQuery()
        End Sub

        ''' <summary>Runs the stored procedure named by Params "Name" ("ExecuteSP" is the one command).</summary>
        Public Function Execute(Command As String, Params As ISAFParams) As Object Implements ISAFConnect.Execute
            If Command <> "ExecuteSP" Then Throw New NotSupportedException(Command)
            Dim Name As String = ParamsValue(Params, "Name")
            Dim Body As Object = NewCommand("select Body from SAFProcedures where Name=@p1", Name).ExecuteScalar()
            If Body Is Nothing OrElse IsDBNull(Body) Then Throw New InvalidOperationException("Stored procedure not found: " & Name)
            Dim Indexes As List(Of String) = Params.Add("SPParams").Names.OrderBy(Function(Index) CInt(Index)).ToList()
            Dim Cmd As SqliteCommand = NewCommand(Body)
            For Each Index As String In Indexes
                If ParamsValue(Params, "SPParams", Index, "Direction") = 1 Then
                    Cmd.Parameters.AddWithValue("@p" & Index, If(ParamsValue(Params, "SPParams", Index, "Value"), DBNull.Value))
                End If
            Next
            Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                If Reader.Read() Then
                    Dim Column As Integer = 0
                    For Each Index As String In Indexes
                        If ParamsValue(Params, "SPParams", Index, "Direction") = 2 AndAlso Column < Reader.FieldCount Then
                            ParamsValue(Params, "SPParams", Index, "Value") = If(Reader.IsDBNull(Column), Nothing, Reader.GetValue(Column))
                            Column += 1
                        End If
                    Next
                End If
            End Using
            Return Nothing
        End Function

        Public Function NewCommand(SQL As String, ParamArray Values() As Object) As SqliteCommand
            Dim Cmd As New SqliteCommand(SQL, mConnection)
            For i As Integer = 0 To Values.Length - 1
                Cmd.Parameters.AddWithValue("@p" & (i + 1), Values(i))
            Next
            Return Cmd
        End Function

        ''' <summary>
        ''' The SQL Server idioms of the plug-in's SQL in SQLite's words: with (nolock) dropped, N'…'
        ''' as '…', isnull as ifnull, left(x,n) as substr(x,1,n), select top 1 as limit 1, + beside a
        ''' string literal as ||, and year() and month() of a date.
        ''' </summary>
        Public Shared Function TranslateSQL(SQL As String) As String
            ' Odd pieces are the string literals, which stay as they are.
            Dim Pieces() As String = Regex.Split(SQL, "('(?:[^']|'')*')")
            For i As Integer = 0 To Pieces.Length - 1 Step 2
                Dim Piece As String = Pieces(i)
                If i < Pieces.Length - 1 Then Piece = Regex.Replace(Regex.Replace(Piece, "\bN$", ""), "\+\s*$", "||")
                If i > 0 Then Piece = Regex.Replace(Piece, "^\s*\+", "||")
                Piece = Regex.Replace(Piece, "with\s*\(nolock\)", "", RegexOptions.IgnoreCase)
                Piece = Regex.Replace(Piece, "\bisnull\(", "ifnull(", RegexOptions.IgnoreCase)
                Piece = Regex.Replace(Piece, "\bleft\(([^(),]+),\s*(\d+)\)", "substr($1,1,$2)", RegexOptions.IgnoreCase)
                Piece = Regex.Replace(Piece, "\byear\(([^()]+)\)", "cast(strftime('%Y',$1) as integer)", RegexOptions.IgnoreCase)
                Piece = Regex.Replace(Piece, "\bmonth\(([^()]+)\)", "cast(strftime('%m',$1) as integer)", RegexOptions.IgnoreCase)
                Pieces(i) = Piece
            Next
            SQL = String.Concat(Pieces)
            Dim Top As Match = Regex.Match(SQL, "^\s*select\s+top\s+1\s+", RegexOptions.IgnoreCase)
            If Top.Success Then SQL = "select " & SQL.Substring(Top.Length) & " limit 1"
            Return SQL
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mConnection.Dispose()
        End Sub
    End Class

    Public Class SAFField
        Implements ISAFField
        Public Sub New(Name As String, FType As Integer)
            Me.Name = Name
            Me.FType = FType
        End Sub
        Public ReadOnly Property Name As String Implements ISAFField.Name
        Public ReadOnly Property FType As Integer Implements ISAFField.FType
    End Class

    Public Class SAFFields
        Inherits List(Of ISAFField)
        Implements ISAFFields
    End Class

    ''' <summary>A document, or the rows of a query read at once, with a current row.</summary>
    Public Class SAFObject
        Implements ISAFObject

        Private ReadOnly mFields As New SAFFields
        Private ReadOnly mRows As New List(Of Object())
        Private mRow As Integer

        ''' <summary>Without SQL it is a document of the connection with no rows.</summary>
        Public Sub New(Connect As SAFConnect, Optional SQL As String = Nothing)
            SAFConnect = Connect
            If SQL Is Nothing Then Return
            Using Reader As SqliteDataReader = Connect.NewCommand(Host.SAFConnect.TranslateSQL(SQL)).ExecuteReader()
                For i As Integer = 0 To Reader.FieldCount - 1
                    mFields.Add(New SAFField(Reader.GetName(i), FieldType(Reader.GetDataTypeName(i))))
                Next
                While Reader.Read()
                    Dim Row(Reader.FieldCount - 1) As Object
                    For i As Integer = 0 To Reader.FieldCount - 1
                        Row(i) = If(Reader.IsDBNull(i), Nothing, Reader.GetValue(i))
                    Next
                    mRows.Add(Row)
                End While
            End Using
        End Sub

        ''' <summary>The field type from the declared column type; any other type is 0.</summary>
        Private Shared Function FieldType(Declared As String) As Integer
            Declared = LCase(Declared)
            If Declared.Contains("date") OrElse Declared.Contains("time") Then Return safDate
            If Declared = "text" Then Return safText
            If Declared = "ntext" Then Return safMemo
            Return 0
        End Function

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mRow >= mRows.Count
            End Get
        End Property

        Public Sub NextRec() Implements ISAFObject.NextRec
            mRow += 1
        End Sub

        Public ReadOnly Property Field(Name As String) As Object Implements ISAFObject.Field
            Get
                Dim Index As Integer = mFields.FindIndex(Function(F) String.Equals(F.Name, Name, StringComparison.OrdinalIgnoreCase))
                If Index < 0 Then Throw New ArgumentException("No field " & Name)
                Return mRows(mRow)(Index)
            End Get
        End Property

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Public WriteOnly Property Attributes(Index As Integer) As Boolean Implements ISAFObject.Attributes
            Set(Value As Boolean)
                If Index = safObAttrClose AndAlso Value Then mRows.Clear()
            End Set
        End Property

        Public Property Filter As String Implements ISAFObject.Filter
    End Class

End Namespace
