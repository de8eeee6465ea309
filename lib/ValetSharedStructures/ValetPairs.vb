Imports BoardUtilities

Namespace Global.ValetSharedStructures

    ''' <summary>
    ''' Builds and reads the BoardUtilities pairs used as keys by the Valet classes, through the
    ''' pair's (First, Second) constructor and its First and Second members.
    ''' </summary>
    Friend Module ValetPairs

        Friend Function NewPair(Of T0, T1)(ByVal First As T0, ByVal Second As T1) As TypedPairFast(Of T0, T1)
            Return CType(Activator.CreateInstance(GetType(TypedPairFast(Of T0, T1)), New Object() {First, Second}), TypedPairFast(Of T0, T1))
        End Function

        Friend Function PairFirst(ByVal Pair As Object) As Object
            Return Pair.First
        End Function

        Friend Function PairSecond(ByVal Pair As Object) As Object
            Return Pair.Second
        End Function

    End Module

End Namespace
