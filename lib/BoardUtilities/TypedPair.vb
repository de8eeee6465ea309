' Holds two values that together act as one dictionary key. TypedPair is a class with settable
' properties, while TypedPairFast is a structure with public fields. Both compare members through
' the default equality comparers and hash them through PairHash.Combine. A TypedPair must not be
' changed while it keys a dictionary, because its hash changes with it.
Imports System.Runtime.Serialization

Namespace Global.BoardUtilities

    ''' <summary>
    ''' Two typed values. Equal pairs (both members equal) give the same hash, so a pair can key a
    ''' dictionary.
    ''' </summary>
    <Serializable()>
    <DataContract()>
    Public Class TypedPair(Of TFirst, TSecond)
        Implements IEquatable(Of TypedPair(Of TFirst, TSecond))

        <DataMember()>
        Public Property First As TFirst
        <DataMember()>
        Public Property Second As TSecond

        Public Sub New()
        End Sub

        Public Sub New(ByVal first As TFirst, ByVal second As TSecond)
            Me.First = first
            Me.Second = second
        End Sub

        Public Overloads Function Equals(ByVal other As TypedPair(Of TFirst, TSecond)) As Boolean Implements IEquatable(Of TypedPair(Of TFirst, TSecond)).Equals
            If other Is Nothing Then Return False
            ' The default comparers treat two Nothing members as equal, and String members are
            ' compared with case.
            Return EqualityComparer(Of TFirst).Default.Equals(First, other.First) AndAlso EqualityComparer(Of TSecond).Default.Equals(Second, other.Second)
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' TryCast gives Nothing for any other type, which the typed overload turns into False.
            Return Equals(TryCast(obj, TypedPair(Of TFirst, TSecond)))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Order matters: (1, 2) hashes to 399 and (2, 1) to 795.
            Return PairHash.Combine(EqualityComparer(Of TFirst).Default.GetHashCode(First), EqualityComparer(Of TSecond).Default.GetHashCode(Second))
        End Function

        Public Overrides Function ToString() As String
            ' Convert.ToString turns a Nothing member into an empty string, so (Nothing, 5) shows
            ' as "(, 5)".
            Return "(" & Convert.ToString(First) & ", " & Convert.ToString(Second) & ")"
        End Function

        Public Shared Operator =(ByVal a As TypedPair(Of TFirst, TSecond), ByVal b As TypedPair(Of TFirst, TSecond)) As Boolean
            ' Two Nothing operands are equal; Nothing against a pair is not.
            If a Is Nothing Then Return b Is Nothing
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(ByVal a As TypedPair(Of TFirst, TSecond), ByVal b As TypedPair(Of TFirst, TSecond)) As Boolean
            Return Not a = b
        End Operator

    End Class

    ''' <summary>
    ''' The value-type pair used for the keys of the cube pages and of the grid cells: no
    ''' allocation per key, equality and hash over both members.
    ''' </summary>
    <Serializable()>
    <DataContract()>
    Public Structure TypedPairFast(Of TFirst, TSecond)
        Implements IEquatable(Of TypedPairFast(Of TFirst, TSecond))

        <DataMember()>
        Public First As TFirst
        <DataMember()>
        Public Second As TSecond

        Public Sub New(ByVal first As TFirst, ByVal second As TSecond)
            Me.First = first
            Me.Second = second
        End Sub

        Public Overloads Function Equals(ByVal other As TypedPairFast(Of TFirst, TSecond)) As Boolean Implements IEquatable(Of TypedPairFast(Of TFirst, TSecond)).Equals
            ' No null check is needed, since a structure is never Nothing.
            Return EqualityComparer(Of TFirst).Default.Equals(First, other.First) AndAlso EqualityComparer(Of TSecond).Default.Equals(Second, other.Second)
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Only a boxed TypedPairFast with the same type arguments can be equal; Nothing or any
            ' other type gives False.
            If TypeOf obj Is TypedPairFast(Of TFirst, TSecond) Then Return Equals(DirectCast(obj, TypedPairFast(Of TFirst, TSecond)))
            Return False
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return PairHash.Combine(EqualityComparer(Of TFirst).Default.GetHashCode(First), EqualityComparer(Of TSecond).Default.GetHashCode(Second))
        End Function

        Public Overrides Function ToString() As String
            Return "(" & Convert.ToString(First) & ", " & Convert.ToString(Second) & ")"
        End Function

        Public Shared Operator =(ByVal a As TypedPairFast(Of TFirst, TSecond), ByVal b As TypedPairFast(Of TFirst, TSecond)) As Boolean
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(ByVal a As TypedPairFast(Of TFirst, TSecond), ByVal b As TypedPairFast(Of TFirst, TSecond)) As Boolean
            Return Not a.Equals(b)
        End Operator

    End Structure

    Friend Module PairHash
        Friend Function Combine(ByVal h1 As Integer, ByVal h2 As Integer) As Integer
            ' The product is taken in Long so it cannot overflow, then masked to 31 bits, which
            ' keeps the result non-negative. Example: h1 = -1 and h2 = 0 give -397, which masks to
            ' 2147483251.
            Return CInt(((CLng(h1) * 397L) Xor CLng(h2)) And &H7FFFFFFFL)
        End Function
    End Module

End Namespace
