' Stand-in for the maker's SAFTypeLibNET library: the host's types that the plug-in's files call
' (languages, callback, document, connection and engine), with only the called members.
Namespace Mellaria.SAF.SAFTypeLibNET

    ''' <summary>The values are the columns that UIStrings reads; Default is none of them.</summary>
    Public Enum SAFLanguageEnum
        [Default] = 0
        English = 3
        Estonian = 4
        Russian = 5
    End Enum

    Public Enum enuSAFNotifies
        StatusText
        ModText
        InitMax
        Inc
        Finished
    End Enum

    ''' <summary>Same values as Visual Basic's MsgBoxStyle, so either can be handed on.</summary>
    Public Enum SAFMsgBoxStyle
        vbOKOnly = 0
        vbYesNo = 4
        vbExclamation = 48
    End Enum

    Public Enum SAFRecordSetType
        [Default] = 0
    End Enum

    Public Module SAFConstants
        Public Const safNotifyInitMax As enuSAFNotifies = enuSAFNotifies.InitMax
        Public Const safNotifyInc As enuSAFNotifies = enuSAFNotifies.Inc
        Public Const safNotifyFinished As enuSAFNotifies = enuSAFNotifies.Finished
        ' Field types of ISAFField.FType; any other type has a value of its own.
        Public Const safText As Integer = 1
        Public Const safMemo As Integer = 2
        Public Const safDate As Integer = 3
        ' Index of ISAFObject.Attributes that closes the record set.
        Public Const safObAttrClose As Integer = 1
    End Module

    Public Interface ISAFCallback
        Sub Notify(ID As Integer, Notify As enuSAFNotifies, Optional Text As String = "", Optional Value As Object = Nothing)
        Function MsgBox(ID As Integer, Prompt As String, Optional Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.vbOKOnly,
                        Optional Title As String = "", Optional HelpFile As String = "", Optional Context As Integer = 0) As MsgBoxResult
    End Interface

    Public Interface ISAFField
        ReadOnly Property Name As String
        ReadOnly Property FType As Integer
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable(Of ISAFField)
    End Interface

    ''' <summary>A document or record set of the host.</summary>
    Public Interface ISAFObject
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property EOF As Boolean
        Sub NextRec()
        ReadOnly Property Field(Name As String) As Object
        ReadOnly Property Fields As ISAFFields
        WriteOnly Property Attributes(Index As Integer) As Boolean
        Property Filter As String
    End Interface

    Public Interface ISAFEngine
        Function newISAFParams() As SAFParamsTypeLib.ISAFParams
        Function InitObject(SQL As String, Optional Reserved1 As String = "", Optional Reserved2 As String = "",
                            Optional Reserved3 As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.Default) As ISAFObject
        Function Translate(Key As String) As String
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property UserID As Integer
        ReadOnly Property Parent As ISAFEngine
        Function GetUserOption(UserID As Integer, Section As String, Name As String, Optional DefaultValue As Object = Nothing) As Object
        Function GetOption(UserID As Integer, Section As String, Name As String, Optional DefaultValue As Object = Nothing) As Object
        Sub ExecuteSQL(SQL As String)
        Function Execute(Command As String, Params As SAFParamsTypeLib.ISAFParams) As Object
    End Interface

End Namespace
