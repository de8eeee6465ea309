' Makes deep copies. Clone returns null and the types IsImmutable lists as they are, and tries a
' binary-formatter round trip when the root type is serializable. Otherwise, or when that throws
' SerializationException, it hands the object to CopyGraph. CopyGraph recurses through array
' elements and fields and maps each reference-type source to its copy by identity, so a shared
' object or a cycle is copied once.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Global.BoardUtilities

    ''' <summary>
    ''' Deep copies. A serializable object graph goes through the binary formatter, so that
    ''' dictionaries and hashtables are rebuilt; any other graph is copied field by field, keeping
    ''' shared references and cycles as they are in the source.
    ''' </summary>
    Public NotInheritable Class Cloner

        Private Sub New()
        End Sub

        Public Shared Function Clone(Of T)(ByVal source As T) As T
            If source Is Nothing Then Return source
            Dim obj As Object = source
            If IsImmutable(obj.GetType()) Then Return source
            ' IsSerializable looks at the root type only. A non-serializable member further down
            ' makes Serialize throw SerializationException, which is caught, while any other
            ' exception propagates.
            If obj.GetType().IsSerializable Then
                Try
                    Using ms As New MemoryStream()
                        Dim bf As New BinaryFormatter()
                        bf.Serialize(ms, obj)
                        ms.Position = 0
                        Return CType(bf.Deserialize(ms), T)
                    End Using
                Catch ex As SerializationException
                    ' Some member is not serializable: copy field by field instead.
                End Try
            End If
            ' The map compares by reference, so two distinct objects that are Equal are still
            ' copied separately.
            Return CType(CopyGraph(obj, New Dictionary(Of Object, Object)(ReferenceComparer.Instance)), T)
        End Function

        ''' <summary>The same deep copy for a source whose type is only known at run time.</summary>
        Public Shared Function Clone(ByVal source As Object) As Object
            Return Clone(Of Object)(source)
        End Function

        Private Shared Function IsImmutable(ByVal t As Type) As Boolean
            Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse
                   t Is GetType(Date) OrElse t Is GetType(TimeSpan) OrElse t Is GetType(Guid) OrElse
                   GetType(Type).IsAssignableFrom(t) OrElse GetType([Delegate]).IsAssignableFrom(t) OrElse
                   GetType(Reflection.Pointer).IsAssignableFrom(t)
        End Function

        Private Shared Function CopyGraph(ByVal source As Object, ByVal done As Dictionary(Of Object, Object)) As Object
            If source Is Nothing Then Return Nothing
            Dim t As Type = source.GetType()
            If IsImmutable(t) Then Return source
            Dim copy As Object = Nothing
            ' Boxed value types are neither looked up nor recorded, since each boxing gives a new
            ' reference, so every occurrence is copied on its own.
            If Not t.IsValueType AndAlso done.TryGetValue(source, copy) Then Return copy

            If t.IsArray Then
                Dim src As Array = DirectCast(source, Array)
                Dim lengths(src.Rank - 1) As Integer, lower(src.Rank - 1) As Integer
                For r As Integer = 0 To src.Rank - 1
                    lengths(r) = src.GetLength(r) : lower(r) = src.GetLowerBound(r)
                Next
                Dim dst As Array = Array.CreateInstance(t.GetElementType(), lengths, lower)
                ' Recorded before the elements are copied, so an element that refers back to the
                ' array gets this copy and the recursion ends.
                done(source) = dst
                Dim elementImmutable As Boolean = IsImmutable(t.GetElementType())
                Dim index(src.Rank - 1) As Integer
                For n As Integer = 0 To src.Length - 1
                    Dim rest As Integer = n
                    ' Decodes n in row-major order. With lengths {2, 3} and lower bounds {0, 0}, n
                    ' = 4 gives index(1) = 4 Mod 3 = 1 with rest 1, then index(0) = 1 Mod 2 = 1,
                    ' so element (1, 1); nonzero lower bounds are added to each index.
                    For r As Integer = src.Rank - 1 To 0 Step -1
                        index(r) = lower(r) + rest Mod lengths(r)
                        rest \= lengths(r)
                    Next
                    Dim v As Object = src.GetValue(index)
                    dst.SetValue(If(elementImmutable, v, CopyGraph(v, done)), index)
                Next
                Return dst
            End If

            ' No constructor runs, so field initializers are skipped too, and every field is then
            ' set from the source below.
            copy = FormatterServices.GetUninitializedObject(t)
            If Not t.IsValueType Then done(source) = copy
            Dim ty As Type = t
            While ty IsNot Nothing
                ' DeclaredOnly together with the walk up BaseType reaches the private fields of
                ' each base class, each exactly once.
                For Each f As FieldInfo In ty.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    f.SetValue(copy, CopyGraph(f.GetValue(source), done))
                Next
                ty = ty.BaseType
            End While
            Return copy
        End Function

        Private NotInheritable Class ReferenceComparer
            Implements IEqualityComparer(Of Object)
            Public Shared ReadOnly Instance As New ReferenceComparer()
            Public Overloads Function Equals(ByVal x As Object, ByVal y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
                Return x Is y
            End Function
            Public Overloads Function GetHashCode(ByVal obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
                ' The runtime hash ignores any overridden GetHashCode, so hashing agrees with the
                ' identity test in Equals.
                Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
            End Function
        End Class

    End Class

End Namespace
