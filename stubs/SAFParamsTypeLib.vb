' Stands in for the host's library Mellaria.SAF.SAFParamsTypeLib: a set of values, each stored
' under a path of names, that a plug-in and the host both read and write.
Namespace Mellaria.SAF.SAFParamsTypeLib
    Public Interface ISAFParams
        Default Property Item(ByVal Key As String) As Object
    End Interface

    Friend Class SAFParams
        Implements ISAFParams
        Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(ByVal Key As String) As Object Implements ISAFParams.Item
            Get
                Dim value As Object = Nothing
                values.TryGetValue(Key, value)
                Return value
            End Get
            Set(ByVal value As Object)
                values(Key) = value
            End Set
        End Property
    End Class

    Public Module SAFParamsFunctions
        Public Function CreateParams() As ISAFParams
            Return New SAFParams
        End Function

        Public Property ParamsValue(ByVal Params As ISAFParams, ByVal Path() As String) As Object
            Get
                Return Params(String.Join("\", Path))
            End Get
            Set(ByVal value As Object)
                Params(String.Join("\", Path)) = value
            End Set
        End Property
    End Module
End Namespace
