' Serializable records for the hits of a crawler search. Every hit type derives from
' CrawlerResult, which holds the database name, and adds what locates the hit: a cube index, an
' entity index, an entity and member with code and description, or a screen in a capsule file.
Namespace Global.BoardSharedStructures

    ''' <summary>One hit of a crawler search.</summary>
    <Serializable()>
    Public MustInherit Class CrawlerResult
        Public DBName As String
    End Class

    <Serializable()>
    Public Class CrawlerCubeResult
        Inherits CrawlerResult
        Public CubeIdx As Integer
    End Class

    <Serializable()>
    Public Class CrawlerEntityResult
        Inherits CrawlerResult
        Public EntityIdx As Integer
    End Class

    <Serializable()>
    Public Class CrawlerMemberResult
        Inherits CrawlerResult
        Public EntityIdx As Integer
        Public MemberIdx As Integer
        Public MemberCode As String
        Public MemberDesc As String
    End Class

    <Serializable()>
    Public Class CrawlerScreenResult
        Inherits CrawlerResult
        Public CpsxPath As String
        Public CpsxName As String
        Public ScreenTitle As String
        Public ScreenID As Guid
        Public ScreenHasAnnotation As Boolean
        Public ThisIsTheHomeScreen As Boolean
        ''' <summary>
        ''' Source tells where the matched screen text came from, and Nature below tells whether it
        ''' is a screen title or a cube description.
        ''' </summary>
        Public ScreenInfoSource As CrwPropsScreenInfoSourceEnum
        Public ScreenInfoNature As CrwPropsScreenInfoNatureEnum
    End Class

End Namespace
