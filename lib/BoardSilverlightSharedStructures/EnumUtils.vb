' Reads the Description and Category attributes placed on enum members. Both public functions find
' the member's public static field through MemberField and read the attribute from it. They fall
' back to the member's name or an empty string when no field or attribute is found.
Imports System.ComponentModel
Imports System.Reflection

Namespace Global.BoardSilverlightSharedStructures

    ''' <summary>The Description and Category attributes of enum members.</summary>
    Public NotInheritable Class EnumUtils

        Private Sub New()
        End Sub

        ''' <summary>The member's Description, or its name when it has none.</summary>
        Public Shared Function GetDescription(ByVal value As [Enum]) As String
            If value Is Nothing Then Return String.Empty
            Dim f As FieldInfo = MemberField(value)
            If f IsNot Nothing Then
                Dim a As DescriptionAttribute = f.GetCustomAttribute(Of DescriptionAttribute)(False)
                If a IsNot Nothing Then Return a.Description
            End If
            Return value.ToString()
        End Function

        ''' <summary>The member's Category, or an empty string when it has none.</summary>
        Public Shared Function GetCategory(ByVal value As [Enum]) As String
            If value Is Nothing Then Return String.Empty
            Dim f As FieldInfo = MemberField(value)
            If f IsNot Nothing Then
                Dim a As CategoryAttribute = f.GetCustomAttribute(Of CategoryAttribute)(False)
                If a IsNot Nothing Then Return a.Category
            End If
            Return String.Empty
        End Function

        Private Shared Function MemberField(ByVal value As [Enum]) As FieldInfo
            ' Enum.GetName returns Nothing for a value that is not a single member, such as 3
            ' where only 1 and 2 are defined. Where several members share a value it returns one
            ' of their names, and only that field's attributes are read.
            Dim name As String = [Enum].GetName(value.GetType(), value)
            If name Is Nothing Then Return Nothing
            Return value.GetType().GetField(name, BindingFlags.Public Or BindingFlags.Static)
        End Function

    End Class

End Namespace
