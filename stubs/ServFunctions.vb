' Stand-in for the maker's ServFunctions library: the language setting and the helpers that read
' and write an ISAFParams tree by a path of names.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        Public Property SAFLang As SAFLanguageEnum = SAFLanguageEnum.English

        ''' <summary>
        ''' The value at the path of names (numbers are read as text); reading a missing path gives
        ''' Nothing, writing makes it.
        ''' </summary>
        Public Property ParamsValue(Params As ISAFParams, ParamArray Path() As Object) As Object
            Get
                Dim Node As ISAFParams = Params
                For Each Name As Object In Path
                    If Node Is Nothing Then Return Nothing
                    Node = Node.Item(CStr(Name))
                Next
                Return If(Node Is Nothing, Nothing, Node.Value)
            End Get
            Set(Value As Object)
                Dim Node As ISAFParams = Params
                For Each Name As Object In Path
                    Node = Node.Add(CStr(Name))
                Next
                Node.Value = Value
            End Set
        End Property

        ''' <summary>Puts a stored procedure's parameter under SPParams/Index; Direction 1 is in, 2 out.</summary>
        Public Sub AddSPParams(Params As ISAFParams, Index As Integer, ParamType As Integer, Direction As Integer, Value As Object, Size As Integer)
            ParamsValue(Params, "SPParams", Index, "Type") = ParamType
            ParamsValue(Params, "SPParams", Index, "Direction") = Direction
            ParamsValue(Params, "SPParams", Index, "Value") = Value
            ParamsValue(Params, "SPParams", Index, "Size") = Size
        End Sub

    End Module

End Namespace
