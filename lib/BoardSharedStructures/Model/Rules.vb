Imports BoardSharedStructures.DBManagement

Namespace Global.BoardSharedStructures

    ''' <summary>The rules of a database and their groups, as sent to the client.</summary>
    <Serializable()>
    Public Class RulesXmlList

        Public Property Groups As New List(Of DB_Group)
        Public Property Records As New List(Of RecordRule)

    End Class

    ''' <summary>A rule: the formula of each member it covers.</summary>
    <Serializable()>
    Public Class RecordRule

        Public Property RuleIdx As Integer
        Public Property Title As String = String.Empty
        Public Property EntityIdx As Integer
        Public Property IsUserCreated As Boolean
        Public RuleElement() As RuleElementType

    End Class

    ''' <summary>A member of a rule and its formula.</summary>
    <Serializable()>
    Public Class RuleElementType

        Public Property ElementIdx As Integer
        Public Property Formula As String = String.Empty

    End Class

    ''' <summary>A member of a rule and its formula, as the database file keeps it (RecordRul.RulElement).</summary>
    <Serializable()>
    Public Structure RulElementType

        Public ElementIdx As Integer
        Public Formula As String

    End Structure

End Namespace
