Imports BoardSharedStructures.DBManagement

Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' The definition of a database as sent to the client: entities, cubes, rules and groups.
    ''' CacheVersion tells the client whether its cached copy is current.
    ''' </summary>
    <Serializable()>
    Public Class DataDictionary

        Public Property CacheVersion As String = String.Empty
        Public Property DBVersion As Integer
        Public Property HasReplication As Boolean
        Public Property PageSize As BoardUtilities.PageSize
        Public Property EntitiesCutOff As Integer
        Public Property EntitiesBooster As Boolean
        ''' <summary>Entities by idx.</summary>
        Public Property Entities As New Dictionary(Of Integer, Entity)
        Public Property EntityGroups As New List(Of DB_Group)
        Public Property Cubes As New List(Of Cube)
        Public Property CubeGroups As New List(Of DB_Group)
        ''' <summary>Rule titles by rule idx.</summary>
        Public Property RulesList As New Dictionary(Of Integer, String)
        ''' <summary>Names of the row formats of each entity, by entity idx.</summary>
        Public Property EntityRowFormats As New Dictionary(Of Integer, List(Of String))

        ''' <summary>The entity with this idx, or Nothing.</summary>
        Public Function GetEntity(Idx As Integer) As Entity
            Dim e As Entity = Nothing
            Entities.TryGetValue(Idx, e)
            Return e
        End Function

    End Class

    ''' <summary>The definition of an entity, as the client edits it.</summary>
    <Serializable()>
    Public Class CoreEntity

        ''' <summary>Entity idx; 0 for an entity still to be created.</summary>
        Public Property Idx As Integer
        Public Property Description As String = String.Empty
        Public Property CodeWidth As Integer
        Public Property DescWidth As Integer
        Public Property MaxItemNumber As Integer
        Public Property SortBy As BoardUtilities.SortByEnum
        ''' <summary>Zero-based display mode (the engine stores Display + 1).</summary>
        Public Property Display As BoardUtilities.DisplayEnum
        Public Property IsRollupEntity As Boolean
        Public Property AllowUserView As Boolean
        Public Property DefaultRowFormatter As String = String.Empty
        Public Property Group As String = String.Empty
        ''' <summary>Format mask of a custom time entity.</summary>
        Public Property Mask As String

    End Class

    ''' <summary>An entity of the database with its state: items, range, tree and the entities it aggregates into.</summary>
    <Serializable()>
    Public Class Entity

        Public Property CoreEntity As New CoreEntity
        Public Property ItemNumber As Integer
        Public Property IsDemanded As Boolean
        Public Property IsWritable As Boolean
        Public Property XMin As Integer
        Public Property XMax As Integer
        Public Property Tree As Short
        Public Property VPos As Short
        Public Property HPos As Single
        Public Property OriginalIdx As Integer
        Public Property ReplicatedIdx As Integer
        Public Property LanguageOn As Boolean
        Public Property IsHidden As Boolean
        Public Property IsCustomTimeCompliant As Boolean
        ''' <summary>The entities this one aggregates into.</summary>
        Public Property MoreAggregate As New List(Of Entity)

        Public Sub New()
        End Sub

        Public Sub New(Idx As Integer, Description As String, CodeWidth As Integer, DescWidth As Integer,
                       ItemNumber As Integer, MaxItemNumber As Integer, SortBy As Integer, Display As Integer,
                       IsRollupEntity As Boolean, AllowUserView As Boolean,
                       IsDemanded As Boolean, IsWritable As Boolean,
                       XMin As Integer, XMax As Integer, Tree As Short, VPos As Short, HPos As Single,
                       OriginalIdx As Integer, ReplicatedIdx As Integer, LanguageOn As Boolean,
                       DefaultRowFormatter As String,
                       IsHidden As Boolean, IsCustomTimeCompliant As Boolean, Group As String)
            With CoreEntity
                .Idx = Idx
                .Description = Description
                .CodeWidth = CodeWidth
                .DescWidth = DescWidth
                .MaxItemNumber = MaxItemNumber
                .SortBy = CType(SortBy, BoardUtilities.SortByEnum)
                .Display = CType(Display, BoardUtilities.DisplayEnum)
                .IsRollupEntity = IsRollupEntity
                .AllowUserView = AllowUserView
                .DefaultRowFormatter = DefaultRowFormatter
                .Group = Group
            End With
            Me.ItemNumber = ItemNumber
            Me.IsDemanded = IsDemanded
            Me.IsWritable = IsWritable
            Me.XMin = XMin
            Me.XMax = XMax
            Me.Tree = Tree
            Me.VPos = VPos
            Me.HPos = HPos
            Me.OriginalIdx = OriginalIdx
            Me.ReplicatedIdx = ReplicatedIdx
            Me.LanguageOn = LanguageOn
            Me.IsHidden = IsHidden
            Me.IsCustomTimeCompliant = IsCustomTimeCompliant
        End Sub

        Public ReadOnly Property Idx As Integer
            Get
                Return CoreEntity.Idx
            End Get
        End Property

    End Class

    ''' <summary>A member of an entity.</summary>
    <Serializable()>
    Public Class Element

        Public Property Idx As Integer
        Public Property Code As String = String.Empty
        Public Property Description As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(Idx As Integer, Code As String, Description As String)
            Me.Idx = Idx
            Me.Code = Code
            Me.Description = Description
        End Sub

        ''' <summary>Two answers name the same member when index and code agree (lists of one entity are compared so).</summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, Element)
            Return other IsNot Nothing AndAlso other.Idx = Idx AndAlso String.Equals(other.Code, Code)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Idx
        End Function

    End Class

    ''' <summary>A member to add to an entity, with the members it aggregates into.</summary>
    <Serializable()>
    Public Class ATONewElement

        Public Property EntityIdx As Integer
        Public Property ThisElement As New Element
        Public Property AutoIncremental As Boolean
        Public Property AllowDescEditing As Boolean
        Public Property MoreAggElements As New List(Of ATONewElement)

    End Class

    ''' <summary>A relationship between two entities and whether it is run on normalization.</summary>
    <Serializable()>
    Public Class NormalizationPath

        Public Property LessEntityIdx As Integer
        Public Property MoreEntityIdx As Integer
        Public Property ImplicitIdx As Integer
        Public Property CanExec As Boolean

        Public Sub New()
        End Sub

        Public Sub New(LessEntityIdx As Integer, MoreEntityIdx As Integer, ImplicitIdx As Integer, CanExec As Boolean)
            Me.LessEntityIdx = LessEntityIdx
            Me.MoreEntityIdx = MoreEntityIdx
            Me.ImplicitIdx = ImplicitIdx
            Me.CanExec = CanExec
        End Sub

    End Class

    ''' <summary>Row format of an entity's members.</summary>
    <Serializable()>
    Public Class RowFormat
    End Class

End Namespace
