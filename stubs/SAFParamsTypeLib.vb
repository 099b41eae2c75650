' Stand-in for the maker's SAFParamsTypeLib library: a tree of named values.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Property Value As Object
        ''' <summary>The child of that name, or Nothing.</summary>
        Function Item(Name As String) As ISAFParams
        ''' <summary>The child of that name, made when missing.</summary>
        Function Add(Name As String) As ISAFParams
        ''' <summary>The children's names in the order they were added.</summary>
        ReadOnly Property Names As ICollection(Of String)
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mChildren As New Dictionary(Of String, ISAFParams)(StringComparer.OrdinalIgnoreCase)

        Public Property Value As Object Implements ISAFParams.Value

        Public Function Item(Name As String) As ISAFParams Implements ISAFParams.Item
            Dim Child As ISAFParams = Nothing
            mChildren.TryGetValue(Name, Child)
            Return Child
        End Function

        Public Function Add(Name As String) As ISAFParams Implements ISAFParams.Add
            If Not mChildren.ContainsKey(Name) Then mChildren.Add(Name, New SAFParams)
            Return mChildren(Name)
        End Function

        Public ReadOnly Property Names As ICollection(Of String) Implements ISAFParams.Names
            Get
                Return mChildren.Keys
            End Get
        End Property
    End Class

End Namespace
