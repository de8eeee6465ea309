Namespace Global.BoardSharedStructures

    ''' <summary>The members chosen for one entity.</summary>
    <Serializable()>
    Public Class UserSelection

        Public Property EntityIdx As Integer
        Public Property Mode As UserSelectionMode = UserSelectionMode.Standard
        Public Property ElementsList As New List(Of UserSelectionElement)
        ''' <summary>Pager action of the entity; None when it was not clicked.</summary>
        Public Property Clicked As PagerActionEnum
        Public Property PagerNoAll As Boolean
        Public Property PagerPeriod As BoardUtilities.DynabarPeriodOptionsEnum

        Public Sub New()
        End Sub

        Public Sub New(EntityIdx As Integer, Mode As UserSelectionMode)
            Me.EntityIdx = EntityIdx
            Me.Mode = Mode
        End Sub

    End Class

    ''' <summary>A member of a selection.</summary>
    <Serializable()>
    Public Class UserSelectionElement

        Public Property ElementIdx As Integer

        Public Sub New()
        End Sub

        Public Sub New(ElementIdx As Integer)
            Me.ElementIdx = ElementIdx
        End Sub

    End Class

    ''' <summary>A selection of periods that moves with the data: relative to the current or last saved period.</summary>
    <Serializable()>
    Public Class DynamicUserSelection
        Inherits UserSelection

        ''' <summary>Idx of the cube whose last loaded period is the reference; 0 for the current period.</summary>
        Public Property BasedOnCubeIdx As Integer
        Public Property BasedOnLastPeriodSaved As Boolean
        Public Property IsPreviousPeriod As Boolean
        Public Property OffsetValue As Integer
        Public Property Moving As Boolean

    End Class

    ''' <summary>A list of selections.</summary>
    <Serializable()>
    Public Class UserSelectionList

        Public Property Items As New List(Of UserSelection)

    End Class

    ''' <summary>The selections and page filters the server applied, per database name.</summary>
    <Serializable()>
    Public Class ServerFilters

        Public Property Selections As New Dictionary(Of String, List(Of FilterParams))
        Public Property Pages As New Dictionary(Of String, List(Of FilterParams))

    End Class

    ''' <summary>
    ''' The selection of one entity in its most compact form: a list of member idxs to keep or
    ''' to remove, or a bitmap with bit i for member i.
    ''' </summary>
    <Serializable()>
    Public Class FilterParams

        Public Property EntityIdx As Integer
        Public Property FilterMode As FiltersTypeEnum
        Public ElementIdxList() As Integer
        Public BytePosition() As Byte
        Public Property PagerElementIdx As Integer

    End Class

End Namespace
