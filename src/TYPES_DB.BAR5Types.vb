' Loads the DB10paramsType settings and defines the in-memory record and index containers for cube
' data. DB10paramsType.Load reads or recreates an XML settings file, then adjusts a few flags that
' depend on one another. The BAR5 structures are per-record payloads. BAR5lstStype, BAR5lstDtype
' and BAR5lstCtype keep them in append-only paged lists addressed by a Long position, while
' BAR5128type maps a TypedPairFast key to such a position across hashed dictionary shards.
' BAR5TENtypeMAP's constructor fills one map slot of its DDvType's BAR5TEN storage, choosing the
' key comparer and value-list types from that DDvType's dimensions, engine and data type.
Option Strict Off
Imports System.IO.Path
Imports System.IO.File
Imports System.Math

Imports System.SystemException
Imports ValetSharedStructures.TimeExpressionParsing
Imports BoardSharedStructures
Imports BoardSharedStructures.ServerSettings
Imports BoardSharedStructures.EngineBit
Imports BoardSharedStructures.SynchSystem
Imports BoardBaseStructures
Imports BoardUtilities
Imports Z_TestUtils
Imports ErrorTypeEnum = BoardUtilities.ErrorTypeEnum

Partial Module TYPES_DB


    Partial Public NotInheritable Class DB10paramsType
        ''' <summary>
        ''' Groups on/off switches read from the settings file; nothing in this file changes them
        ''' after loading.
        ''' </summary>
        Public Structure DB10paramsConcurrencyType
            Dim DataEntryEnabled As Boolean
            Dim DataFlowEnabled As Boolean
            Dim DataReadEnabled As Boolean
            Dim CubeClearEnabled As Boolean
            Dim CubeAlignEnabled As Boolean
            Dim ATO_Enabled As Boolean
        End Structure
        ''' <summary>
        ''' Load sets MAPS_NR to 8 when the file leaves it at zero or below, so code running after
        ''' Load sees a positive map count.
        ''' </summary>
        Public Structure DB10paramsMapsType

            Dim SCALED As Boolean
            Dim MAPS_NR As Short
            Dim MAPS_SIZE As Integer

        End Structure

        ''' <summary>
        ''' Load forces Unloading to False whenever Loading is False, so after Load unloading is on
        ''' only together with loading.
        ''' </summary>
        Public Structure DB10paramsOnDemandType
            Dim Loading As Boolean
            Dim Unloading As Boolean
            Dim MemoryCollectorEnabled As Boolean
            Dim MemoryLowBoundary_GB As Short
        End Structure

        Enum LicenseLevelCheckEnum
            Standard = 0
            Medium = 1
            High = 2
        End Enum

        ''' <summary>
        ''' Builds the settings from AdulaParams.xml beside the running assembly. It falls back to
        ''' defaults (a new DB10paramsType, written back with Save) when the file is missing, older
        ''' than the first cutoff, or fails to deserialize. File age is compared as an OLE
        ''' Automation date from FileDateTime, so each cutoff is a day count with a time fraction.
        ''' </summary>
        Public Shared Function Load() As DB10paramsType
            Dim xpth = GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) + "\AdulaParams.xml"
            Dim DB10params As DB10paramsType
            If Z_Users.FileExists(xpth) Then
                Try
                    ' Files last written before this cutoff are deleted instead of read, so their
                    ' contents never reach the returned settings.
                    If FileDateTime(xpth).ToOADate < 42072.64 Then
                        Z_Users.FileKill(xpth)
                        DB10params = New DB10paramsType
                        DB10params.Save()
                    Else
                        DB10params = SerializationHelper.DeserializeFromXmlFile(Of DB10paramsType)(xpth)
                        ' A file that deserialized fine but is older than this second, numerically
                        ' larger cutoff is written back through Save before being returned.
                        If FileDateTime(xpth).ToOADate < 42575.94 Then
                            DB10params.Save()
                        End If
                    End If
                Catch ex As System.Exception
                    DB10params = New DB10paramsType
                    DB10params.Save()
                End Try
            Else
                DB10params = New DB10paramsType
                DB10params.Save()
            End If

            ' Unloading without loading is not kept: a file with Loading=False and Unloading=True
            ' comes back with both False.
            If Not DB10params.CubesOnDemand.Loading Then DB10params.CubesOnDemand.Unloading = False
            ' Not binds tighter than Or, so this reads (Not InMemory) Or Unloading. Because of the
            ' line above, Unloading can only be True here when Loading is True. Either way both
            ' save delays are switched off.
            If Not ServerSettings.Default.InMemory Or DB10params.CubesOnDemand.Unloading Then
                DB10params.DataFlowSaveDelay = False
                DB10params.DataEntrySaveDelay = False
            End If
            If DB10params.MAPS.MAPS_NR <= 0 Then DB10params.MAPS.MAPS_NR = 8

            Return DB10params
        End Function
    End Class

    ''' <summary>
    ''' Class to store complete or partial custom time entity properties
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CustomTimeEntityPropertiesType
        ''' <summary>
        ''' Only Name and Mask take part in XML serialization; every field below carries XmlIgnore,
        ''' so after an XML round trip they hold their defaults (0, False or Nothing).
        ''' </summary>
        Public Name As String
        Public Mask As String
        <System.Xml.Serialization.XmlIgnore()> _
        <System.Runtime.Serialization.DataMember()> _
        Public iDDe As Short
        <System.Xml.Serialization.XmlIgnore()> _
        <System.Runtime.Serialization.DataMember()> _
            Public YearStart0 As Short
        <System.Xml.Serialization.XmlIgnore()> _
        <System.Runtime.Serialization.DataMember()> _
            Public YearLength As Short
        <System.Xml.Serialization.XmlIgnore()> _
        <System.Runtime.Serialization.DataMember()> _
        Public Compliant As Boolean
        <System.Xml.Serialization.XmlIgnore()> _
        <System.Runtime.Serialization.DataMember()> _
        Public MinPeriodMask As String

        <System.Xml.Serialization.XmlIgnore()> _
        <System.Runtime.Serialization.DataMember()> _
        Public SingularPeriodMask As String
    End Class
    Public Structure BAR5typeS
        Public pos As Long
        Public BitArr As BitArray
        Public vals() As Single
        Public Sub New(ByVal bytesUB As Short)
            ' Every field starts at its default, so pos is 0 and BitArr and vals stay Nothing.
        End Sub
    End Structure
    Public Structure BAR5typeD
        Public pos As Long
        Public BitArr As BitArray
        Public vals() As Double
        Public Sub New(ByVal bytesUB As Short)
        End Sub
    End Structure
    ''' <summary>
    ''' bytesUB is an upper bound, so bits gets bytesUB + 1 bytes, e.g. 4 bytes for bytesUB = 3.
    ''' vals is not allocated here and stays Nothing until assigned.
    ''' </summary>
    Public Structure BAR5typeI
        Public pos As Long
        Public bits() As Byte
        Public vals() As Short
        Public Sub New(ByVal bytesUB As Short)
            ReDim bits(bytesUB)
        End Sub
    End Structure
    Public Structure BAR5typeC
        Public pos As Long
        Public BitArr As BitArray
        Public vals() As Double
        Public Sub New(ByVal bytesUB As Short)
        End Sub
    End Structure
    Public Structure BAR5typeT1
        Public pos As Long
        Public bits() As Byte
        Public vals() As String
        Public Sub New(ByVal bytesUB As Short)
            ReDim bits(bytesUB)
        End Sub
    End Structure
    ''' <summary>
    ''' Keeps an Integer pagIdx where the other byte-array records keep a vals array.
    ''' </summary>
    Public Structure BAR5typeT3
        Public pos As Long
        Public bits() As Byte
        Public pagIdx As Integer
        Public Sub New(ByVal bytesUB As Short)
            ReDim bits(bytesUB)
        End Sub
    End Structure
    Public Structure BAR5typeB
        Public pos As Long
        Public bits() As Byte
        Public vals() As String
        Public Sub New(ByVal bytesUB As Short)
            ReDim bits(bytesUB)
        End Sub
    End Structure
    Public Structure BAR5typeG
        Public pos As Long
        Public bits() As Byte
        Public vals() As DateTime
        Public Sub New(ByVal bytesUB As Short)
            ReDim bits(bytesUB)
        End Sub
    End Structure
    ''' <summary>
    ''' Holds only the position and a byte array, sized as in BAR5typeI.
    ''' </summary>
    Public Structure BAR5typeBit

        Public pos As Long
        Public bits() As Byte
        Public Sub New(ByVal bytesUB As Short)
            ReDim bits(bytesUB)
        End Sub
    End Structure

    ''' <summary>
    ''' BAR5TENtypeMAP passes nrd to each box equality comparer and uses nrd_J, when it is 1 to 4,
    ''' to pick the comparer that keys the map dictionary.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class DDvTypeDims
        Public nrd As Short
        Public nrj As Short
        Public dms() As Integer
        Public dmh() As Integer
        Public dmk() As Decimal
        Public dmkMxDyn() As Decimal
        Public isj() As Boolean
        Public DDe() As Short
        Public nrd_H As Short
        Public nrd_J As Short
    End Class

    ''' <summary>
    ''' Stores BAR5typeS records in pages: position p lives in page p \ K_PAGES at index p Mod
    ''' K_PAGES, so no single List grows past K_PAGES items. Pages hold 20,000,000 records when the
    ''' DDvType time is unt and 200,000 otherwise.
    ''' </summary>
    Public NotInheritable Class BAR5lstStype
        Private K_PAGES As Integer
        ''' <summary>
        ''' Number of records appended through Add; it also selects the page the next Add writes to.
        ''' </summary>
        Public Count As Integer
        Public DicVLst As Generic.Dictionary(Of Integer, List(Of BAR5typeS))

        Public Sub New(oDDv As DDvType)
            If oDDv.time = BoardSharedStructures.BfinxTimeGran.unt Then
                K_PAGES = 20 * 1000 * 1000
            Else
                K_PAGES = 200 * 1000
            End If
            DicVLst = New Generic.Dictionary(Of Integer, List(Of BAR5typeS))
            DicVLst.Add(0, New List(Of BAR5typeS))
            Count = 0
        End Sub

        ''' <summary>
        ''' Pre-sizes pages for Capacity records without adding any. With K_PAGES = 200,000 and
        ''' Capacity = 450,000, pages 0 and 1 get capacity 200,000 and page 2 gets 50,000. When
        ''' Capacity is an exact multiple, the last page is created with capacity 0.
        ''' </summary>
        Public Sub New(ByVal oDDv As DDvType, ByVal Capacity As Integer)
            If oDDv.time = BoardSharedStructures.BfinxTimeGran.unt Then
                K_PAGES = 20 * 1000 * 1000
            Else
                K_PAGES = 200 * 1000
            End If
            DicVLst = New Generic.Dictionary(Of Integer, List(Of BAR5typeS))
            For iPAG As Integer = 0 To Capacity \ K_PAGES - 1

                DicVLst.Add(iPAG, New List(Of BAR5typeS)(K_PAGES))
            Next
            DicVLst.Add(Capacity \ K_PAGES, New List(Of BAR5typeS)(Capacity Mod K_PAGES))
            Count = 0
        End Sub

        ''' <summary>
        ''' Reads or overwrites existing records only: a position not yet reached by Add throws from
        ''' the List indexer, even if its page was pre-sized. Example: position 250,123 with
        ''' 200,000-record pages is page 1, index 50,123.
        ''' </summary>
        Public Default Property Item(ByVal b5pos As Long) As BAR5typeS
            Get
                Return DicVLst(b5pos \ K_PAGES)(b5pos Mod K_PAGES)
            End Get
            Set(ByVal value As BAR5typeS)
                DicVLst(b5pos \ K_PAGES)(b5pos Mod K_PAGES) = value
            End Set
        End Property
        ''' <summary>
        ''' Removes every page, page 0 included, so any Item access throws until Add recreates pages
        ''' on demand.
        ''' </summary>
        Public Sub Clear()

            DicVLst.Clear()
            Count = 0

        End Sub

        ''' <summary>
        ''' Appends at position Count. It creates the target page if it is absent or Nothing, then
        ''' adds the record and advances Count. Positions are handed out in order, so Count \
        ''' K_PAGES moves to a new page only after the previous page holds K_PAGES records.
        ''' </summary>
        Public Sub Add(b5 As BAR5typeS)

            If Not DicVLst.ContainsKey(Count \ K_PAGES) Then
                DicVLst.Add(Count \ K_PAGES, New List(Of BAR5typeS))
            ElseIf IsNothing(DicVLst(Count \ K_PAGES)) Then
                DicVLst(Count \ K_PAGES) = New List(Of BAR5typeS)
            End If
            DicVLst(Count \ K_PAGES).Add(b5)
            Count += 1
        End Sub
    End Class

    ''' <summary>
    ''' Same paging as BAR5lstStype, for BAR5typeD records, with 10,000,000-record pages for unt
    ''' time and 100,000 otherwise.
    ''' </summary>
    Public NotInheritable Class BAR5lstDtype
        Private K_PAGES As Integer
        Public Count As Integer
        Public DicVLst As Generic.Dictionary(Of Integer, List(Of BAR5typeD))

        Public Sub New(ByVal oDDv As DDvType)
            If oDDv.time = BoardSharedStructures.BfinxTimeGran.unt Then
                K_PAGES = 10 * 1000 * 1000
            Else
                K_PAGES = 100 * 1000
            End If
            DicVLst = New Generic.Dictionary(Of Integer, List(Of BAR5typeD))
            DicVLst.Add(0, New List(Of BAR5typeD))
            Count = 0
        End Sub

        ''' <summary>
        ''' Capacity 250,000 with 100,000-record pages gives pages 0 and 1 at capacity 100,000 and
        ''' page 2 at 50,000.
        ''' </summary>
        Public Sub New(ByVal oDDv As DDvType, ByVal Capacity As Integer)
            If oDDv.time = BoardSharedStructures.BfinxTimeGran.unt Then
                K_PAGES = 10 * 1000 * 1000
            Else
                K_PAGES = 100 * 1000
            End If
            DicVLst = New Generic.Dictionary(Of Integer, List(Of BAR5typeD))
            For iPAG As Integer = 0 To Capacity \ K_PAGES - 1

                DicVLst.Add(iPAG, New List(Of BAR5typeD)(K_PAGES))
            Next
            DicVLst.Add(Capacity \ K_PAGES, New List(Of BAR5typeD)(Capacity Mod K_PAGES))
            Count = 0
        End Sub

        ''' <summary>
        ''' Position 123,456 maps to page 1, index 23,456; positions not yet added throw.
        ''' </summary>
        Public Default Property Item(ByVal b5pos As Long) As BAR5typeD
            Get
                Return DicVLst(b5pos \ K_PAGES)(b5pos Mod K_PAGES)
            End Get
            Set(ByVal value As BAR5typeD)
                DicVLst(b5pos \ K_PAGES)(b5pos Mod K_PAGES) = value
            End Set
        End Property
        Public Sub Clear()

            DicVLst.Clear()
            Count = 0

        End Sub

        ''' <summary>
        ''' Appends at position Count and creates the target page if it is missing, exactly as in
        ''' BAR5lstStype.Add.
        ''' </summary>
        Public Sub Add(b5 As BAR5typeD)

            If Not DicVLst.ContainsKey(Count \ K_PAGES) Then
                DicVLst.Add(Count \ K_PAGES, New List(Of BAR5typeD))
            ElseIf IsNothing(DicVLst(Count \ K_PAGES)) Then
                DicVLst(Count \ K_PAGES) = New List(Of BAR5typeD)
            End If
            DicVLst(Count \ K_PAGES).Add(b5)
            Count += 1
        End Sub
    End Class
    ''' <summary>
    ''' Same paging as BAR5lstDtype, for BAR5typeC records, with the same page sizes.
    ''' </summary>
    Public NotInheritable Class BAR5lstCtype
        Private K_PAGES As Integer
        Public Count As Integer
        Public DicVLst As Generic.Dictionary(Of Integer, List(Of BAR5typeC))

        Public Sub New(ByVal oDDv As DDvType)
            If oDDv.time = BoardSharedStructures.BfinxTimeGran.unt Then
                K_PAGES = 10 * 1000 * 1000
            Else
                K_PAGES = 100 * 1000
            End If
            DicVLst = New Generic.Dictionary(Of Integer, List(Of BAR5typeC))
            DicVLst.Add(0, New List(Of BAR5typeC))
            Count = 0
        End Sub

        Public Sub New(ByVal oDDv As DDvType, ByVal Capacity As Integer)
            If oDDv.time = BoardSharedStructures.BfinxTimeGran.unt Then
                K_PAGES = 10 * 1000 * 1000
            Else
                K_PAGES = 100 * 1000
            End If
            DicVLst = New Generic.Dictionary(Of Integer, List(Of BAR5typeC))
            For iPAG As Integer = 0 To Capacity \ K_PAGES - 1

                DicVLst.Add(iPAG, New List(Of BAR5typeC)(K_PAGES))
            Next
            DicVLst.Add(Capacity \ K_PAGES, New List(Of BAR5typeC)(Capacity Mod K_PAGES))
            Count = 0
        End Sub

        ''' <summary>
        ''' Works only for positions already added; page and index come from b5pos \ K_PAGES and
        ''' b5pos Mod K_PAGES.
        ''' </summary>
        Public Default Property Item(ByVal b5pos As Long) As BAR5typeC
            Get
                Return DicVLst(b5pos \ K_PAGES)(b5pos Mod K_PAGES)
            End Get
            Set(ByVal value As BAR5typeC)
                DicVLst(b5pos \ K_PAGES)(b5pos Mod K_PAGES) = value
            End Set
        End Property
        Public Sub Clear()

            DicVLst.Clear()
            Count = 0

        End Sub

        Public Sub Add(b5 As BAR5typeC)

            If Not DicVLst.ContainsKey(Count \ K_PAGES) Then
                DicVLst.Add(Count \ K_PAGES, New List(Of BAR5typeC))
            ElseIf IsNothing(DicVLst(Count \ K_PAGES)) Then
                DicVLst(Count \ K_PAGES) = New List(Of BAR5typeC)
            End If
            DicVLst(Count \ K_PAGES).Add(b5)
            Count += 1
        End Sub
    End Class

    ''' <summary>
    ''' Maps a TypedPairFast(Of Integer, Decimal) key to a Long position. It spreads keys over K_MOD
    ''' dictionaries chosen by First Mod K_MOD and keeps a parallel key list in tpKeys.
    ''' SLK_TPKEYS_RESET guards Add, Remove, Clear and the key-list rebuild; ContainsKey, Values and
    ''' the indexer take no lock.
    ''' </summary>
    Public NotInheritable Class BAR5128type
        Public SLK_TPKEYS_RESET As New Object
        Private Const K_MOD_DEF As Integer = 30
        ''' <summary>
        ''' Shard count: DB10params.PtrSizeCubes when it lies in 1 to 1000, otherwise 30. It never
        ''' changes after construction, because every lookup recomputes First Mod K_MOD.
        ''' </summary>
        Private K_MOD As Integer
        ''' <summary>
        ''' Number of keys held in the shards; after Remove it can be smaller than tpKeys.Count.
        ''' </summary>
        Public Count As Integer
        Private tps As List(Of Dictionary(Of TypedPairFast(Of Integer, Decimal), Long))
        ''' <summary>
        ''' Grows on Add but Remove does not shrink it, so it may still list removed keys until
        ''' tpKeysReset rebuilds it.
        ''' </summary>
        Public tpKeys As List(Of TypedPairFast(Of Integer, Decimal))

        Public Sub New()

            If DB10params.PtrSizeCubes > 0 AndAlso DB10params.PtrSizeCubes <= 1000 Then
                K_MOD = DB10params.PtrSizeCubes
            Else
                K_MOD = K_MOD_DEF
            End If
            tps = New List(Of Dictionary(Of TypedPairFast(Of Integer, Decimal), Long))(K_MOD)
            tpKeys = New List(Of TypedPairFast(Of Integer, Decimal))
            For i = 0 To K_MOD - 1
                tps.Add(New Dictionary(Of TypedPairFast(Of Integer, Decimal), Long))
            Next
            Count = 0

        End Sub

        ''' <summary>
        ''' Sizes each shard for an even split: Capacity 100 with K_MOD 30 gives Ceiling(100 / 30) =
        ''' 4 slots per shard, and tpKeys gets room for all 100 keys.
        ''' </summary>
        Public Sub New(ByVal Capacity As Integer)
            If DB10params.PtrSizeCubes > 0 AndAlso DB10params.PtrSizeCubes <= 1000 Then
                K_MOD = DB10params.PtrSizeCubes
            Else
                K_MOD = K_MOD_DEF
            End If
            tps = New List(Of Dictionary(Of TypedPairFast(Of Integer, Decimal), Long))(K_MOD)
            tpKeys = New List(Of TypedPairFast(Of Integer, Decimal))(Capacity)
            Dim sz As Integer = Ceiling(Capacity / K_MOD)
            For i = 0 To K_MOD - 1
                tps.Add(New Dictionary(Of TypedPairFast(Of Integer, Decimal), Long)(sz))
            Next
            Count = 0

        End Sub
        ''' <summary>
        ''' Looks only in the shard that First Mod K_MOD selects, e.g. First = 65 with K_MOD 30
        ''' checks shard 5.
        ''' </summary>
        Public Function ContainsKey(ByVal tp As TypedPairFast(Of Integer, Decimal)) As Boolean
            Return tps(tp.First Mod K_MOD).ContainsKey(tp)
        End Function

        ''' <summary>
        ''' Returns the tpKeys list itself, first rebuilding it if it holds more entries than Count,
        ''' as after a Remove. tpKeysReset takes the same lock again, which SyncLock allows on the
        ''' thread that already holds it.
        ''' </summary>
        Public Function Keys() As List(Of TypedPairFast(Of Integer, Decimal))
            SyncLock SLK_TPKEYS_RESET
                If tpKeys.Count > Count Then
                    tpKeysReset()
                End If
                Return tpKeys
            End SyncLock
        End Function

        ''' <summary>
        ''' Rebuilds tpKeys from the keys now held in all shards, leaving it empty when Count is 0.
        ''' </summary>
        Public Sub tpKeysReset()
            SyncLock SLK_TPKEYS_RESET
                If tpKeys.Count > 0 Then
                    tpKeys.Clear()
                End If
                If Count > 0 Then
                    tpKeys.AddRange(New ListOfDictionariesKeysEnumerable(Of TypedPairFast(Of Integer, Decimal), Long)(tps))

                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Takes no lock, unlike Add and Remove.
        ''' </summary>
        Public Function Values() As IEnumerable(Of Long)
            Return New ListOfDictionariesValuesEnumerable(Of TypedPairFast(Of Integer, Decimal), Long)(tps)
        End Function

        ''' <summary>
        ''' Dictionary.Add throws on a duplicate key before tpKeys or Count change, so a failed Add
        ''' leaves the object as it was.
        ''' </summary>
        Public Sub Add(ByVal tp As TypedPairFast(Of Integer, Decimal), ByVal b5pos As Long)
            SyncLock SLK_TPKEYS_RESET
                tps(tp.First Mod K_MOD).Add(tp, b5pos)
                tpKeys.Add(tp)
                Count += 1
            End SyncLock
        End Sub

        ''' <summary>
        ''' Leaves tpKeys untouched; Keys later sees tpKeys.Count &gt; Count and rebuilds the list.
        ''' </summary>
        Public Sub Remove(ByVal tp As TypedPairFast(Of Integer, Decimal))
            ' Count drops only when the key was stored. This runs under the same lock as Add.
            SyncLock SLK_TPKEYS_RESET
                If tps(tp.First Mod K_MOD).Remove(tp) Then
                    Count -= 1
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Empties the shards but keeps them, so K_MOD and the shard list stay valid for further
        ''' Adds.
        ''' </summary>
        Public Sub Clear()
            SyncLock SLK_TPKEYS_RESET
                For Each dic In tps
                    dic.Clear()
                Next
                tpKeys.Clear()
                Count = 0
            End SyncLock
        End Sub

        ''' <summary>
        ''' Both get and set look the key up first, so a missing key throws KeyNotFoundException.
        ''' The setter therefore never adds keys, and it skips the write when the value is
        ''' unchanged.
        ''' </summary>
        Public Default Property Item(ByVal tp As TypedPairFast(Of Integer, Decimal)) As Long
            Get
                Return tps(tp.First Mod K_MOD)(tp)
            End Get
            Set(ByVal value As Long)
                If tps(tp.First Mod K_MOD)(tp) <> value Then
                    tps(tp.First Mod K_MOD)(tp) = value
                End If
            End Set

        End Property

    End Class
    Partial Public Class BAR5TENtypeMAP
        Private oDDv As DDvType
        ''' <summary>
        ''' Set only for a non-virtual DDvType; stays Nothing otherwise, as does MAPSfilenameH_i.
        ''' </summary>
        Public MAPSfilenameD_i As String
        Public MAPSfilenameH_i As String
        Private iMap0 As Integer
        Public DskPagPos As Generic.Dictionary(Of Integer, Long)
        ''' <summary>
        ''' One comparer of each kind is built, but only the one matching Dims.nrd_J is handed to
        ''' the map dictionary.
        ''' </summary>
        Public tmpDICeqJ1 As BoxEqualityComparerJ1
        Public tmpDICeqJ2 As BoxEqualityComparerJ2
        Public tmpDICeqJ3 As BoxEqualityComparerJ3
        Public tmpDICeqJ4 As BoxEqualityComparerJ4

        ''' <summary>
        ''' Prepares map slot iMap0 of oDDv.BAR5TEN: first the key dictionary, then the value
        ''' storage for the engine and data type. Each target array must already reach index iMap0.
        ''' Every new List starts with capacity tmpPAGcapacityPreEachChunk but holds no items.
        ''' </summary>
        Public Sub New(ByVal _oDDv As DDvType, ByVal _iMap0 As Integer)
            oDDv = _oDDv
            iMap0 = _iMap0
            If Not oDDv.IsVirtual Then
                MAPSfilenameD_i = oDDv.MAPSfilenameD(iMap0)
                MAPSfilenameH_i = oDDv.MAPSfilenameH(iMap0)
            End If
            DskPagPos = New Generic.Dictionary(Of Integer, Long)
            tmpDICeqJ1 = New BoxEqualityComparerJ1(oDDv.Dims.nrd)
            tmpDICeqJ2 = New BoxEqualityComparerJ2(oDDv.Dims.nrd)
            tmpDICeqJ3 = New BoxEqualityComparerJ3(oDDv.Dims.nrd)
            tmpDICeqJ4 = New BoxEqualityComparerJ4(oDDv.Dims.nrd)
            ' An nrd_J outside 1 to 4 matches no case and leaves tenDICS(iMap0) as it was.
            Select Case oDDv.Dims.nrd_J
                Case 1
                    oDDv.BAR5TEN.tenDICS(iMap0) = New Generic.Dictionary(Of UInteger(), UInteger)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk, tmpDICeqJ1)
                Case 2
                    oDDv.BAR5TEN.tenDICS(iMap0) = New Generic.Dictionary(Of UInteger(), UInteger)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk, tmpDICeqJ2)
                Case 3
                    oDDv.BAR5TEN.tenDICS(iMap0) = New Generic.Dictionary(Of UInteger(), UInteger)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk, tmpDICeqJ3)
                Case 4
                    oDDv.BAR5TEN.tenDICS(iMap0) = New Generic.Dictionary(Of UInteger(), UInteger)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk, tmpDICeqJ4)
            End Select
            ' Sparse engines get plain value lists. The point engines get page lists, plus tmpREAD
            ' lists of key/value pairs when ver is 1. An engine or type not listed here allocates
            ' nothing.
            Select Case oDDv.EngineBit
                Case ENG_SPARSE, ENG_SPARSE_Y
                    Select Case oDDv.typ
                        Case BoardTypes.nbr
                            oDDv.BAR5TEN.tenVals_S(iMap0) = New List(Of Single)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                        ' dbl and dec share the Double storage.
                        Case BoardTypes.dbl, BoardTypes.dec
                            oDDv.BAR5TEN.tenVals_D(iMap0) = New List(Of Double)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                        ' int values go into an Integer list here, while the point engines below
                        ' pair int with Short in tmpREAD.
                        Case BoardTypes.int
                            oDDv.BAR5TEN.tenVals_I(iMap0) = New List(Of Integer)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                        Case BoardTypes.bul
                            oDDv.BAR5TEN.tenVals_T1(iMap0) = New List(Of String)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                        Case BoardTypes.dat
                            oDDv.BAR5TEN.tenVals_G(iMap0) = New List(Of DateTime)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                    End Select
                Case ENG_POINT
                    Select Case oDDv.typ
                        Case BoardTypes.nbr
                            oDDv.BAR5TEN.tenHBMP_S(iMap0) = New List(Of BAR5TENpageTypeS)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            If oDDv.ver = 1 Then
                                oDDv.BAR5TEN.tmpREAD_S(iMap0) = New List(Of List(Of tenKeyValPair(Of Single)))(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            End If
                        Case BoardTypes.dbl, BoardTypes.dec
                            oDDv.BAR5TEN.tenHBMP_D(iMap0) = New List(Of BAR5TENpageTypeD)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            If oDDv.ver = 1 Then
                                oDDv.BAR5TEN.tmpREAD_D(iMap0) = New List(Of List(Of tenKeyValPair(Of Double)))(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            End If
                        Case BoardTypes.int
                            oDDv.BAR5TEN.tenHBMP_I(iMap0) = New List(Of BAR5TENpageTypeI)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            If oDDv.ver = 1 Then
                                oDDv.BAR5TEN.tmpREAD_I(iMap0) = New List(Of List(Of tenKeyValPair(Of Short)))(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            End If
                        Case BoardTypes.bul
                            oDDv.BAR5TEN.tenHBMP_T1(iMap0) = New List(Of BAR5TENpageTypeT1)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            If oDDv.ver = 1 Then
                                oDDv.BAR5TEN.tmpREAD_T1(iMap0) = New List(Of List(Of tenKeyValPair(Of String)))(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            End If
                        Case BoardTypes.dat
                            oDDv.BAR5TEN.tenHBMP_G(iMap0) = New List(Of BAR5TENpageTypeG)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            If oDDv.ver = 1 Then
                                oDDv.BAR5TEN.tmpREAD_G(iMap0) = New List(Of List(Of tenKeyValPair(Of Date)))(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            End If
                    End Select
                ' Same as ENG_POINT, except that a virtual DDvType gets no tmpREAD list even when
                ' ver is 1.
                Case ENG_POINT_SNGL, ENG_POINT_MULT, ENG_POINT_HYPER
                    Select Case oDDv.typ
                        Case BoardTypes.nbr
                            oDDv.BAR5TEN.tenHBMP_S(iMap0) = New List(Of BAR5TENpageTypeS)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            If oDDv.ver = 1 AndAlso Not oDDv.IsVirtual Then
                                oDDv.BAR5TEN.tmpREAD_S(iMap0) = New List(Of List(Of tenKeyValPair(Of Single)))(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            End If
                        Case BoardTypes.dbl, BoardTypes.dec
                            oDDv.BAR5TEN.tenHBMP_D(iMap0) = New List(Of BAR5TENpageTypeD)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            If oDDv.ver = 1 AndAlso Not oDDv.IsVirtual Then
                                oDDv.BAR5TEN.tmpREAD_D(iMap0) = New List(Of List(Of tenKeyValPair(Of Double)))(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            End If
                        Case BoardTypes.int
                            oDDv.BAR5TEN.tenHBMP_I(iMap0) = New List(Of BAR5TENpageTypeI)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            If oDDv.ver = 1 AndAlso Not oDDv.IsVirtual Then
                                oDDv.BAR5TEN.tmpREAD_I(iMap0) = New List(Of List(Of tenKeyValPair(Of Short)))(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            End If
                        Case BoardTypes.bul
                            oDDv.BAR5TEN.tenHBMP_T1(iMap0) = New List(Of BAR5TENpageTypeT1)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            If oDDv.ver = 1 AndAlso Not oDDv.IsVirtual Then
                                oDDv.BAR5TEN.tmpREAD_T1(iMap0) = New List(Of List(Of tenKeyValPair(Of String)))(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            End If
                        Case BoardTypes.dat
                            oDDv.BAR5TEN.tenHBMP_G(iMap0) = New List(Of BAR5TENpageTypeG)(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            If oDDv.ver = 1 AndAlso Not oDDv.IsVirtual Then
                                oDDv.BAR5TEN.tmpREAD_G(iMap0) = New List(Of List(Of tenKeyValPair(Of Date)))(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk)
                            End If
                    End Select
            End Select

        End Sub

    End Class


End Module
