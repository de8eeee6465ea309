' Turns a tabular data source held in a valet (column settings plus the values of each column)
' into database entities, relationships and cubes, and then loads its rows. Detection profiles
' each column's values and picks a role for it: time cube, entity code, description, or numeric,
' date or text set. It also finds code/description pairs and many-to-one links. Edited settings
' from the user are checked and merged back, and every edit is also written into the user's filter
' object, which is loaded from and saved to a per-database default file and read again by the next
' detection. The blend step reads ColsLM, ColsRootList, HsetCount and the column types that
' detection fills in, and it shares the valet's IsEngaged flag with detection. Option Compare Text
' makes every = between strings in this module a case-insensitive text comparison.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports BoardUtilities
Imports BoardSharedStructures
Imports TYPES_VLT = ValetSharedStructures.TYPES_VLT
Imports ValetSharedStructures


''' <summary>
''' All state is reached through the oStm, oDtb and valet objects passed in, plus LocalEngine and
''' pathBASE. Methods change those objects in place rather than returning new ones.
''' </summary>
Module NetValetActions
#Region "COLUMNS EDITOR"

    ''' <summary>
    ''' Builds a list of user-facing warnings for a proposed set of column settings and changes
    ''' nothing. The current settings of the user's valet are used only so that the description
    ''' checks look at columns whose type is changing. Any exception ends the checks and its message
    ''' is appended as one more warning, so the caller gets a partial list plus that message instead
    ''' of an error.
    ''' </summary>
    Public Function WrapNewParamsWarnings(ByVal oStm As oStmType, ByVal NewUsrParams As TYPES_VLT.ValetParamsClass) As List(Of String)
        Dim returnWarnings As New List(Of String)
        Dim OldUsrParams As TYPES_VLT.ValetParamsClass = oStm.oUsr.UserValet.Params

        Try
            'Check for Multiple Time Dimensions
            Dim TimeColsCount As Integer = 0
            Dim TimeColsList As String = String.Empty

            'Check for Only Cubes
            Dim EntColsCount As Integer = 0
            Dim SetColsCount As Integer = 0

            ' Case-insensitive set of the dimension names the new layout will supply. A time
            ' column adds the name of the database entity at slot 1, 6 or 7, chosen by its time
            ' kind, or its own board name when the kind is unknown. An entity column adds its
            ' board name. The cube check at the end compares an existing cube's dimensions against
            ' this set.
            Dim ExpectedDTBidxList As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
            For i As Integer = 0 To NewUsrParams.Cmax
                ' Ignored columns neither count toward the layout checks nor supply dimension
                ' names.
                If NewUsrParams.ColsParams(i).ColIgnore = True Then
                    Continue For
                End If

                If NewUsrParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube Then  'TIME
                    TimeColsCount += 1
                    TimeColsList += "[" + NewUsrParams.ColsParams(i).BoardName + "] "

                    ' Slot 0 stands for no recognised time kind; in that case the column's board
                    ' name goes into the expected set instead of an entity name.
                    Dim ExpectedDTBidx = New Short
                    Select Case NewUsrParams.ColsParams(i).ColTypeTime
                        Case TYPES_VLT.ColTypeTimeEnum.ColTypeTimeYEAR
                            ExpectedDTBidx = 1
                        Case TYPES_VLT.ColTypeTimeEnum.ColTypeTimeMONTH
                            ExpectedDTBidx = 6
                        Case TYPES_VLT.ColTypeTimeEnum.ColTypeTimeDATE
                            ExpectedDTBidx = 7
                        Case Else
                            ExpectedDTBidx = 0
                    End Select
                    If ExpectedDTBidx > 0 Then
                        ExpectedDTBidxList.Add(oStm.oDtb.DDe(ExpectedDTBidx).est)
                    Else
                        ExpectedDTBidxList.Add(NewUsrParams.ColsParams(i).BoardName)
                    End If

                End If

                If NewUsrParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColEnt Then  'ENT
                    EntColsCount += 1
                    ExpectedDTBidxList.Add(NewUsrParams.ColsParams(i).BoardName)
                End If
                If NewUsrParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet Then   'SET
                    SetColsCount += 1
                End If

            Next

            'Check for Multiple Time Dimensions
            If TimeColsCount > 1 Then
                ' TimeColsList holds every time column's board name in brackets, each followed by
                ' a space, so the message names all the competing columns.
                returnWarnings.Add("There are multiple time dimensions defined: " + TimeColsList + ". Please choose one field only to be the time dimension. ")
            End If

            'Check for Only Cubes
            If TimeColsCount > 0 Then
                ' A time column alone gives nothing to load, so at least one Set column must
                ' exist. Because TimeColsList ends in a space, the text reads for example "[Year]
                ' to ignore".
                If SetColsCount = 0 Then
                    returnWarnings.Add("A time dimension is defined without any cubes. Please set the field " + TimeColsList + "to ignore or define at least one other field as a cube.")
                End If
            End If
            'Check for Only Cubes
            If SetColsCount <> 0 Then
                ' Set columns need something to hang on. Without a time column, at least one
                ' entity column is required; a time column on its own is enough to pass this
                ' check.
                If TimeColsCount = 0 Then
                    If EntColsCount = 0 Then
                        returnWarnings.Add("There are fields defined as cubes but no entities. Set at least one field as an entity.")
                    End If
                End If
            End If

            'Check for Desc Unreferencing a Code
            For i As Integer = 0 To NewUsrParams.Cmax
                If NewUsrParams.ColsParams(i).ColIgnore = True Then
                    Continue For
                End If
                ' Only columns whose type is changing are checked, so a pairing that was already
                ' inconsistent before the edit raises no warning. Old and new settings are indexed
                ' by the same column numbers 0..Cmax, so both must describe the same columns.
                If NewUsrParams.ColsParams(i).ColType = OldUsrParams.ColsParams(i).ColType Then
                    Continue For
                End If
                If NewUsrParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColDesc Then   ' check consistency 
                    ' Zero in either pair field counts as no pairing. This also covers a pair
                    ' whose code column is column 0.
                    If NewUsrParams.ColsParams(i).ColIDcode = 0 OrElse NewUsrParams.ColsParams(i).ColIDdesc = 0 Then
                        returnWarnings.Add("The column [" + NewUsrParams.ColsParams(i).BoardName + "] is defined as a description but there is no field defined as entity code. Please ignore the column or define which field is the corresponding entity code.")
                    End If
                ElseIf NewUsrParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColEnt Then    ' Check description gets lost 
                    ' An entity that still points at a description column is checked against the
                    ' new type of that column. If the user moved that column away from ColDesc,
                    ' the description would no longer be loaded with the entity.
                    If NewUsrParams.ColsParams(i).ColIDdesc > 0 Then
                        Dim coldesc As Integer = NewUsrParams.ColsParams(i).ColIDdesc
                        If Not NewUsrParams.ColsParams(coldesc).ColType = TYPES_VLT.ColTypeEnum.ColDesc Then
                            returnWarnings.Add("The column [" + NewUsrParams.ColsParams(i).BoardName + "] contains a reference to a description field but the description is not defined.")
                        End If
                    End If
                End If
            Next


            ' Built from the cube definitions in DDv, not from entities. It maps each upper-cased
            ' cube name to its index, skips entries with idx <= 0 and keeps the first of any
            ' duplicate names. It is used only to see whether a Set column reuses an existing cube
            ' name.
            Dim DDeDict As New Dictionary(Of String, Integer)
            For Each dde As TYPES_DB.DDvType In oStm.oDtb.DDv
                If dde.idx <= 0 Then
                    Continue For
                End If
                If DDeDict.ContainsKey(dde.est.ToUpper) Then
                    Continue For
                End If
                DDeDict.Add(dde.est.ToUpper, dde.idx)
            Next
            'Check for cube extra dimensions
            For Each ColIdx As Integer In NewUsrParams.ColsParams.Keys
                If NewUsrParams.ColsParams(ColIdx).ColIgnore = True Then
                    Continue For
                End If
                If NewUsrParams.ColsParams(ColIdx).ColType <> TYPES_VLT.ColTypeEnum.ColSet Then
                    Continue For
                End If
                Dim IsMissingDimensions As Boolean = False
                Dim MissingDimensions As New List(Of String)
                'On DB there is a field of same name
                If DDeDict.Keys.Contains(NewUsrParams.ColsParams(ColIdx).BoardName.ToUpper) Then
                    For Each dvv As TYPES_DB.DDvType In oStm.oDtb.DDv
                        If dvv.idx = 0 Then Continue For
                        If dvv.ver <> 1 Then Continue For
                        If dvv.est.ToUpper = NewUsrParams.ColsParams(ColIdx).BoardName.Trim.ToUpper Then
                            If dvv.ver <> 1 Then Continue For
                            If ExpectedDTBidxList.Count >= dvv.Dims.nrd Then
                                IsMissingDimensions = True
                                For i As Integer = 1 To dvv.Dims.nrd
                                    Dim deidx = dvv.Dims.DDe(i)
                                    If Not ExpectedDTBidxList.Contains(oStm.oDtb.DDe(deidx).est) Then
                                        IsMissingDimensions = False
                                        MissingDimensions.Add(oStm.oDtb.DDe(deidx).est)
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
                ' IsMissingDimensions stays True only when every dimension was found, so the
                ' warning appears when the walk stopped on a missing name. At most one name is
                ' listed per matching cube definition.
                If IsMissingDimensions = False AndAlso MissingDimensions.Count > 0 Then
                    Dim MissingDimensionsMsg As String = String.Empty
                    For Each s As String In MissingDimensions
                        MissingDimensionsMsg += s + " "
                    Next
                    returnWarnings.Add("The cube [" + NewUsrParams.ColsParams(ColIdx).BoardName + "] already exists and it has more dimensions. The following entities are missing < " + MissingDimensionsMsg + ">. Add the missing dimensions or rename the field to create a new cube.")
                End If
            Next

        Catch ex As Exception

            ' The exception text becomes a warning so the user sees it alongside the warnings
            ' gathered before the failure.
            returnWarnings.Add(ex.Message)
        End Try

        Return returnWarnings

    End Function


    ''' <summary>
    ''' Applies a user's edited column settings onto the current valet parameters in place. Every
    ''' difference is also recorded in UserValetFilters, which Detect later passes to
    ''' UseIgnoreAndForcedType, UseForcedCodeAndDesc and UseForcedRelationships. Each pass compares
    ''' old and new column by column over 0..Cmax. Returns False if any step throws; edits copied
    ''' before the failure stay applied.
    ''' </summary>
    Public Function WrapNewParams(ByVal oStm As oStmType, ByVal NewUsrParams As TYPES_VLT.ValetParamsClass, ByVal BlendRunning As Boolean) As Boolean
        Dim OldUsrParams As TYPES_VLT.ValetParamsClass = oStm.oUsr.UserValet.Params

        ' Makes sure the current settings carry a non-null Warnings list; this method itself adds
        ' nothing to it.
        If IsNothing(OldUsrParams.Warnings) Then
            OldUsrParams.Warnings = New List(Of String)
        End If

        Dim OK As Boolean = True

        Try

            ' The standard parameters (flat mode, code/description mode, big data and the rest)
            ' are taken over as a whole object.
            OldUsrParams.ValetDtbStandardParams = NewUsrParams.ValetDtbStandardParams

            ' First pass handles type changes. The type is copied and the database index and time
            ' kind are reset to 0, so DtbBlend has to map the column again. This happens even for
            ' columns now marked ignored; only the filter bookkeeping that follows is skipped for
            ' them.
            For i As Integer = 0 To OldUsrParams.Cmax   'Check all Fields for each column
                If OldUsrParams.ColsParams(i).ColType = NewUsrParams.ColsParams(i).ColType Then
                    Continue For
                End If
                Dim coltypeOld = OldUsrParams.ColsParams(i).ColType
                Dim coltypeNew = NewUsrParams.ColsParams(i).ColType
                OldUsrParams.ColsParams(i).ColType = NewUsrParams.ColsParams(i).ColType
                OldUsrParams.ColsParams(i).idx = 0
                OldUsrParams.ColsParams(i).ColTypeTime = 0

                If NewUsrParams.ColsParams(i).ColIgnore = True Then
                    Continue For
                End If

                ' The source name moves from the old type's forced list to the new type's list.
                ' The Contains checks keep each name at most once per list.
                If oStm.oUsr.UserValetFilters.OfTypeHSet(coltypeOld).Contains(OldUsrParams.ColsParams(i).SourceName) Then
                    oStm.oUsr.UserValetFilters.OfTypeHSet(coltypeOld).Remove(OldUsrParams.ColsParams(i).SourceName)
                End If
                If Not oStm.oUsr.UserValetFilters.OfTypeHSet(coltypeNew).Contains(OldUsrParams.ColsParams(i).SourceName) Then
                    oStm.oUsr.UserValetFilters.OfTypeHSet(coltypeNew).Add(OldUsrParams.ColsParams(i).SourceName)
                End If

                ' Entity and description columns also take over the new pair indexes. When code
                ' and description are different columns, the pair is stored as "|code source|desc
                ' source|"; for example, source columns ID and Name give "|ID|Name|".
                If coltypeNew = TYPES_VLT.ColTypeEnum.ColEnt OrElse coltypeNew = TYPES_VLT.ColTypeEnum.ColDesc Then
                    Dim ColIDcode = NewUsrParams.ColsParams(i).ColIDcode       'new pair col
                    Dim ColIDdesc = NewUsrParams.ColsParams(i).ColIDdesc       'new pair col

                    OldUsrParams.ColsParams(i).ColIDcode = ColIDcode
                    OldUsrParams.ColsParams(i).ColIDdesc = ColIDdesc
                    If ColIDcode <> ColIDdesc Then  'also add filter information if we have desc and code
                        Dim strConcat As String = "|" + OldUsrParams.ColsParams(ColIDcode).SourceName + "|" + OldUsrParams.ColsParams(ColIDdesc).SourceName + "|"
                        If Not oStm.oUsr.UserValetFilters.CodeAndDesc.Contains(strConcat) Then
                            oStm.oUsr.UserValetFilters.CodeAndDesc.Add(strConcat)
                        End If
                    Else
                        ' A column leaving the description role with no pair: every column whose
                        ' ColIDdesc points at it loses both pair indexes, so no entity keeps
                        ' referring to a description that no longer exists.
                        If coltypeOld = TYPES_VLT.ColTypeEnum.ColDesc Then
                            If ColIDcode = 0 AndAlso ColIDdesc = 0 Then     ''was desc and now it is forced to be something else!!!
                                For j As Integer = 0 To OldUsrParams.Cmax
                                    If OldUsrParams.ColsParams(j).ColIDdesc = i Then
                                        OldUsrParams.ColsParams(j).ColIDcode = 0
                                        OldUsrParams.ColsParams(j).ColIDdesc = 0
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next

            ' Second pass over pair edits. A non-ignored Ent or Desc column whose type changed
            ' already got its new pair in the first pass, so here only columns that kept their
            ' type can differ. If the old pair was complete, its "|code|desc|" entry is removed;
            ' otherwise the new pair's entry is removed. The new pair indexes are then copied.
            For i As Integer = 0 To OldUsrParams.Cmax
                If Not OldUsrParams.ColsParams(i).ColIgnore Then
                    If OldUsrParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColEnt OrElse OldUsrParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColDesc Then
                        If (OldUsrParams.ColsParams(i).ColIDcode <> NewUsrParams.ColsParams(i).ColIDcode) OrElse (OldUsrParams.ColsParams(i).ColIDdesc <> NewUsrParams.ColsParams(i).ColIDdesc) Then
                            If OldUsrParams.ColsParams(i).ColIDcode > 0 AndAlso OldUsrParams.ColsParams(i).ColIDdesc > 0 Then
                                Dim strConcat As String = "|" + OldUsrParams.ColsParams(OldUsrParams.ColsParams(i).ColIDcode).SourceName + "|" + OldUsrParams.ColsParams(OldUsrParams.ColsParams(i).ColIDdesc).SourceName + "|"
                                If oStm.oUsr.UserValetFilters.CodeAndDesc.Contains(strConcat) Then
                                    oStm.oUsr.UserValetFilters.CodeAndDesc.Remove(strConcat)
                                End If
                            Else
                                If NewUsrParams.ColsParams(i).ColIDcode > 0 AndAlso NewUsrParams.ColsParams(i).ColIDdesc > 0 Then
                                    Dim strConcat As String = "|" + NewUsrParams.ColsParams(NewUsrParams.ColsParams(i).ColIDcode).SourceName + "|" + NewUsrParams.ColsParams(NewUsrParams.ColsParams(i).ColIDdesc).SourceName + "|"
                                    If oStm.oUsr.UserValetFilters.CodeAndDesc.Contains(strConcat) Then
                                        oStm.oUsr.UserValetFilters.CodeAndDesc.Remove(strConcat)
                                    End If
                                End If
                            End If
                            OldUsrParams.ColsParams(i).ColIDcode = NewUsrParams.ColsParams(i).ColIDcode
                            OldUsrParams.ColsParams(i).ColIDdesc = NewUsrParams.ColsParams(i).ColIDdesc
                        End If
                    End If
                End If
            Next
            ' Renames. The board name is copied; under Option Compare Text a change only in letter
            ' case counts as no change and is skipped. For a non-ignored Ent, Cube or Set column
            ' whose new board name differs from its source name, the source name is added to a
            ' case-insensitive set kept under that board name in Associations, so several sources
            ' can map to one name. Detect uses this to rename columns on later runs.
            For i As Integer = 0 To OldUsrParams.Cmax
                If OldUsrParams.ColsParams(i).BoardName = NewUsrParams.ColsParams(i).BoardName Then
                    Continue For
                End If
                OldUsrParams.ColsParams(i).BoardName = NewUsrParams.ColsParams(i).BoardName
                If Not OldUsrParams.ColsParams(i).ColIgnore Then
                    If OldUsrParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColEnt OrElse OldUsrParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube OrElse OldUsrParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet Then
                        If Not NewUsrParams.ColsParams(i).BoardName.ToUpper = NewUsrParams.ColsParams(i).SourceName.ToUpper Then
                            If Not oStm.oUsr.UserValetFilters.Associations.ContainsKey(NewUsrParams.ColsParams(i).BoardName) Then
                                Dim newSourceDefinition As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
                                newSourceDefinition.Add(NewUsrParams.ColsParams(i).SourceName)
                                oStm.oUsr.UserValetFilters.Associations.Add(NewUsrParams.ColsParams(i).BoardName, newSourceDefinition)
                            Else
                                oStm.oUsr.UserValetFilters.Associations(NewUsrParams.ColsParams(i).BoardName).Add(NewUsrParams.ColsParams(i).SourceName)
                            End If
                        End If
                    End If
                End If
            Next

            ' Every changed ignore flag is recorded by source name, true or false, so un-ignoring
            ' a column is kept as well as ignoring one.
            For i As Integer = 0 To OldUsrParams.Cmax
                If OldUsrParams.ColsParams(i).ColIgnore = NewUsrParams.ColsParams(i).ColIgnore Then
                    Continue For
                End If
                OldUsrParams.ColsParams(i).ColIgnore = NewUsrParams.ColsParams(i).ColIgnore
                oStm.oUsr.UserValetFilters.Ignore(NewUsrParams.ColsParams(i).SourceName) = NewUsrParams.ColsParams(i).ColIgnore
            Next

            'Relationships
            Dim dict As Dictionary(Of TypedPairFast(Of Integer, Integer), Boolean) = OldUsrParams.ColsLM
            ' Relationship flags are compared key by key over the new ColsLM, so the old map must
            ' hold every key of the new one; otherwise the lookup throws and the method returns
            ' False. Each changed flag is stored in Relationships under the upper-cased source
            ' names of the two columns, not under column indexes.
            Dim newdict As Dictionary(Of TypedPairFast(Of Integer, Integer), Boolean) = NewUsrParams.ColsLM
            For Each kvp As KeyValuePair(Of TypedPairFast(Of Integer, Integer), Boolean) In newdict
                If Not dict(kvp.Key) = newdict(kvp.Key) Then
                    dict(kvp.Key) = newdict(kvp.Key)
                    Dim key As New TypedPairFast(Of String, String)(OldUsrParams.ColsParams(kvp.Key.First).SourceName.ToUpper, OldUsrParams.ColsParams(kvp.Key.Second).SourceName.ToUpper)
                    oStm.oUsr.UserValetFilters.Relationships(key) = newdict(kvp.Key)
                End If
            Next

            ' While a blend is running and the user's filters are the database default, the
            ' updated filters are written back as the default at once.
            If BlendRunning Then
                If oStm.oUsr.UserValetFilters.IsDefault Then
                    ValetDtbFiltersSave(oStm)
                End If
            End If
            For i As Integer = 0 To OldUsrParams.Cmax
                If OldUsrParams.ColsParams(i).ColType <> NewUsrParams.ColsParams(i).ColType Then
                    OldUsrParams.ColsParams(i).ColType = NewUsrParams.ColsParams(i).ColType
                    OldUsrParams.ColsParams(i).idx = 0
                    OldUsrParams.ColsParams(i).ColTypeTime = 0
                End If
            Next

        Catch ex As Exception
            OK = False
        End Try

        Return OK

    End Function


#End Region

#Region "DTB Management"

    ''' <summary>
    ''' Gives the user the database's default filters, reading them from FastTrackFilters.dat in the
    ''' database folder when needed. pathDbNam is joined to the file name by plain concatenation, so
    ''' it must already end with a separator.
    ''' </summary>
    Public Sub ValetDtbFiltersLoad(ByVal oStm As oStmType)
        Try
            Dim newDtbDefaultFiltersFileNamePath As String = oStm.oDtb.pathDbNam + "FastTrackFilters.dat"
            If IsNothing(oStm.oDtb.ValetFiltersDefault) Then
                oStm.oDtb.ValetFiltersDefault = New TYPES_VLT.ValetFiltersClass
            End If

            ' The file is read only when the in-memory default is empty, so a default already
            ' filled in this session wins over the file. Loaded filters are flagged IsDefault,
            ' which ValetDtbFiltersSave(oStm) requires before it writes anything.
            If oStm.oDtb.ValetFiltersDefault.IsEmpty Then
                If Z_Users.FileExists(newDtbDefaultFiltersFileNamePath) Then
                    oStm.oDtb.ValetFiltersDefault = CType(BoardUtilities.SerializationHelper.DeserializeFromBinaryFile(newDtbDefaultFiltersFileNamePath), TYPES_VLT.ValetFiltersClass)
                    oStm.oDtb.ValetFiltersDefault.IsDefault = True
                End If
            End If

        Catch ex As Exception
        End Try
        ' Load errors are swallowed and the default stays as it was. With LocalEngine the user
        ' receives the result of Cloner.Clone; otherwise the user's filters and the database
        ' default are the same instance, so every edit changes the default directly.
        If LocalEngine Then
            oStm.oUsr.UserValetFilters = BoardUtilities.Cloner.Clone(oStm.oDtb.ValetFiltersDefault)
        Else
            oStm.oUsr.UserValetFilters = oStm.oDtb.ValetFiltersDefault
        End If
    End Sub

    ''' <summary>
    ''' Writes the user's filters as the database default, but only when they are flagged IsDefault;
    ''' any other filter set is left alone. The in-memory default becomes Cloner.Clone of the user's
    ''' filters before the disk write. The old file is deleted first and a new one is written only
    ''' when the filters are not empty, so saving an empty set removes the file and the next load
    ''' finds nothing. File errors are swallowed, which can leave memory and disk out of step.
    ''' </summary>
    Public Sub ValetDtbFiltersSave(ByVal oStm As oStmType)
        If Not oStm.oUsr.UserValetFilters.IsDefault Then
            Exit Sub
        End If

        oStm.oDtb.ValetFiltersDefault = BoardUtilities.Cloner.Clone(oStm.oUsr.UserValetFilters)

        Try
            Dim newDtbDefaultFiltersFileNamePath As String = oStm.oDtb.pathDbNam + "FastTrackFilters.dat"

            Z_Users.FileKill(newDtbDefaultFiltersFileNamePath)  'NOT ENCRYPTING FOR GT

            If Not oStm.oDtb.ValetFiltersDefault.IsEmpty Then
                SerializationHelper.SerializeToBinaryFile(oStm.oDtb.ValetFiltersDefault, newDtbDefaultFiltersFileNamePath)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same as the other overload, but for a given database and filter set and with no IsDefault
    ''' check. The stored default is Cloner.Clone of NewFilters, while the file is written from
    ''' NewFilters itself.
    ''' </summary>
    Public Sub ValetDtbFiltersSave(ByVal oDtb As oDtbType, ByVal NewFilters As TYPES_VLT.ValetFiltersClass)

        oDtb.ValetFiltersDefault = BoardUtilities.Cloner.Clone(NewFilters)
        Try
            Dim newDtbDefaultFiltersFileNamePath As String = oDtb.pathDbNam + "FastTrackFilters.dat"
            Z_Users.FileKill(newDtbDefaultFiltersFileNamePath)  'NOT ENCRYPTING FOR GT
            If Not NewFilters.IsEmpty Then
                SerializationHelper.SerializeToBinaryFile(NewFilters, newDtbDefaultFiltersFileNamePath)
            End If
        Catch ex As Exception

        End Try

    End Sub

    '-------------- FASTTRACK DETECTION

    Public Sub Detect(ByVal oStm As oStmType, ByVal ThisValet As TYPES_VLT.ValetClass)

        ' Detect picks each column's role in fixed stages: per-column statistics, time column
        ' search, sets, entities by default, optional code/description pairing, ColsLM links, root
        ' columns, numeric clean-up, name de-duplication, renames from Associations, and mapping
        ' to existing entities with a match rate. Each stage reads what the earlier ones wrote, so
        ' the order matters.
        Dim ThisValetParams As TYPES_VLT.ValetParamsClass = ThisValet.Params
        Dim ThisValetValues As Dictionary(Of Integer, String()) = ThisValet.Values
        ' These assignments run before the IsEngaged check, so the user's filters take the valet's
        ' standard parameters even when Detect returns early. NewtValetFilters is the user's
        ' filter object itself, so removals from CodeAndDesc below change it directly.
        oStm.oUsr.UserValetFilters.ValetDtbStandardParams = ThisValet.Params.ValetDtbStandardParams
        Dim NewtValetFilters As TYPES_VLT.ValetFiltersClass = oStm.oUsr.UserValetFilters

        ' IsEngaged keeps a second Detect or a DtbBlend off the same valet. It is set inside the
        ' Try, so the Finally always clears it, and an early exit never clears a flag held by
        ' another call.
        If ThisValet.IsEngaged Then Exit Sub
        Try
            ThisValet.IsEngaged = True

            ' Profiling reads rows 0..MaxRows inclusive, at most 1,000,001 rows. Values(i) must
            ' hold at least MaxRows+1 entries for every column 0..Cmax.
            Dim MaxRows As Integer = Math.Min(ThisValetParams.Rmax, 1000000)
            Dim saturation(ThisValetParams.Cmax) As Integer
            For i As Integer = 0 To ThisValetParams.Cmax
                ' saturation starts at -1, so a fully filled column ends at MaxRows and
                ' SaturationPct comes out exactly 1. Example: MaxRows 9 means 10 rows; all filled
                ' gives 9/9 = 1, while one blank cell gives 8/9 ≈ 0.89, which rules the column out
                ' as the time column below.
                saturation(i) = -1
                ThisValetParams.ColsParams(i).ItemMinLength = Integer.MaxValue
                ThisValetParams.ColsParams(i).ItemMaxLength = 0
                ThisValetParams.ColsParams(i).ItemAvgLength = 0
                ThisValetParams.ColsParams(i).Hset = New HashSet(Of String)
                For r = 0 To MaxRows
                    Dim s As String = ThisValetValues(i)(r)
                    ' Width
                    If Not String.IsNullOrEmpty(s) Then
                        saturation(i) += 1
                        Dim l As Integer = s.Length
                        ThisValetParams.ColsParams(i).ItemMinLength = Math.Min(ThisValetParams.ColsParams(i).ItemMinLength, l)
                        ThisValetParams.ColsParams(i).ItemMaxLength = Math.Max(ThisValetParams.ColsParams(i).ItemMaxLength, l)
                        ' ItemAvgLength first sums the lengths of non-blank cells. After the row
                        ' loop the total is divided by MaxRows, not by the number of filled cells,
                        ' and rounded by CInt; for example, 45 characters with MaxRows 9 gives 5.
                        ThisValetParams.ColsParams(i).ItemAvgLength += l
                    End If
                    ' Hset
                    ThisValetParams.ColsParams(i).Hset.Add(s)
                Next
                ThisValetParams.ColsParams(i).SaturationPct = CSng(saturation(i) / MaxRows)
                ThisValetParams.ColsParams(i).ItemAvgLength = CInt(ThisValetParams.ColsParams(i).ItemAvgLength / MaxRows)
                ' Hset also takes Nothing and empty cells as a value, so HsetCount counts distinct
                ' cells including blank. Only the count is kept; the set is released to free
                ' memory.
                ThisValetParams.ColsParams(i).HsetCount = ThisValetParams.ColsParams(i).Hset.Count
                ThisValetParams.ColsParams(i).Hset = Nothing
            Next

            ' Outside flat mode a column with at most one distinct value, whether constant or
            ' entirely blank, is ignored.
            If ThisValetParams.ValetDtbStandardParams.FlatMode = False Then
                For i As Integer = 0 To ThisValetParams.Cmax
                    If (ThisValetParams.ColsParams(i).HsetCount <= 1) Then
                        ThisValetParams.ColsParams(i).ColIgnore = True
                    End If
                Next
            End If

            ' Applies forced types and ignore flags from the filters. The searches below treat
            ' columns marked ColForced as fixed.
            ThisValet.UseIgnoreAndForcedType(NewtValetFilters)  '' RECOGNIZE FORCED END IGNORE

            '----------------------------------------------------------------------
            'FIND TIME
            Dim ExistsTime As Boolean = False
            ' First time search, by name. Every non-forced column is reset to ColNeutral, then
            ' only fully filled columns go to ColBoardNameIsTime, and the first one that returns a
            ' time kind becomes the Cube time column. The reset comes before the ExistsTime check,
            ' so columns after a hit are still reset. Forced columns are never changed here.
            For i As Integer = 0 To ThisValetParams.Cmax
                If ThisValetParams.ColsParams(i).ColForced Then
                    If Not ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube Then
                        Continue For
                    End If
                End If
                If Not ThisValetParams.ColsParams(i).ColForced Then
                    ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColNeutral
                    If ThisValetParams.ColsParams(i).SaturationPct < 1 Then Continue For
                    If Not ThisValetParams.ColsParams(i).ItemMinLength = ThisValetParams.ColsParams(i).ItemMinLength Then Continue For

                    If ExistsTime Then Continue For

                    Select Case ValetMethods.ColBoardNameIsTime(ThisValetParams, i)
                        Case TYPES_VLT.ColTypeTimeEnum.ColTypeTimeYEAR
                            ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube
                            ThisValetParams.ColsParams(i).ColTypeTime = TYPES_VLT.ColTypeTimeEnum.ColTypeTimeYEAR
                            ExistsTime = True
                            Continue For
                        Case TYPES_VLT.ColTypeTimeEnum.ColTypeTimeMONTH
                            ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube
                            ThisValetParams.ColsParams(i).ColTypeTime = TYPES_VLT.ColTypeTimeEnum.ColTypeTimeMONTH
                            ExistsTime = True
                            Continue For
                        Case TYPES_VLT.ColTypeTimeEnum.ColTypeTimeDATE
                            ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube
                            ThisValetParams.ColsParams(i).ColTypeTime = TYPES_VLT.ColTypeTimeEnum.ColTypeTimeDATE
                            ExistsTime = True
                            Continue For
                        Case Else
                            Continue For
                    End Select

                End If
            Next
            ' A time column found by name skips the content-based search.
            If ExistsTime Then
                GoTo TimeChecked
            End If

            ' Second time search, by content, over fully filled columns. A column flagged
            ' ColSeemsDate becomes a DATE cube and ends the search. Otherwise a column that is
            ' both time-like and numeric, or a forced Cube, is typed by its shortest item length.
            For i As Integer = 0 To ThisValetParams.Cmax
                If ThisValetParams.ColsParams(i).ColForced Then
                    If Not ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube Then
                        Continue For
                    End If
                End If
                If ThisValetParams.ColsParams(i).SaturationPct < 1 Then Continue For
                If Not ThisValetParams.ColsParams(i).ItemMinLength = ThisValetParams.ColsParams(i).ItemMinLength Then Continue For

                If ThisValetParams.ColsParams(i).ColSeemsDate = True Then
                    ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube
                    ThisValetParams.ColsParams(i).ColTypeTime = TYPES_VLT.ColTypeTimeEnum.ColTypeTimeDATE
                    ExistsTime = True
                    Exit For
                ElseIf (ThisValetParams.ColsParams(i).ColSeemsTime = True AndAlso ThisValetParams.ColsParams(i).ColSeemsNumeric2 = True) OrElse (ThisValetParams.ColsParams(i).ColForced = True AndAlso ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube) Then
                    ' Four-character years take ColTypeTimeMONTH and six-character yyyyMM codes
                    ' ColTypeTimeYEAR, the kinds DtbBlend puts on the year (6) and month (1) slots.
                    Select Case ThisValetParams.ColsParams(i).ItemMinLength
                        Case 4
                            ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube
                            ThisValetParams.ColsParams(i).ColTypeTime = TYPES_VLT.ColTypeTimeEnum.ColTypeTimeMONTH
                            ExistsTime = True
                            GoTo ExitTimeSearch
                        Case 6
                            ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube
                            ThisValetParams.ColsParams(i).ColTypeTime = TYPES_VLT.ColTypeTimeEnum.ColTypeTimeYEAR
                            ExistsTime = True
                            GoTo ExitTimeSearch
                        ' Eight-character items give DATE, which DtbBlend maps to slot 7. Any
                        ' other length leaves the column unchanged and the search moves on to the
                        ' next column.
                        Case 8
                            ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube
                            ThisValetParams.ColsParams(i).ColTypeTime = TYPES_VLT.ColTypeTimeEnum.ColTypeTimeDATE
                            ExistsTime = True
                            GoTo ExitTimeSearch
                    End Select
                End If
            Next
ExitTimeSearch:
TimeChecked:

            ' Non-forced, non-cube columns with date-like content, eight-character time-like
            ' content, or numeric content become Set columns with the matching flag. ColSeemsDate
            ' is tested first, so a column that looks both like a date and numeric ends with
            ' ColIsDate.
            For i As Integer = 0 To ThisValetParams.Cmax
                If ThisValetParams.ColsParams(i).ColForced Then
                    Continue For
                End If
                If ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube Then Continue For
                If ThisValetParams.ColsParams(i).ColSeemsDate = True Then
                    ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet
                    ThisValetParams.ColsParams(i).ColIsDate = True

                ElseIf (ThisValetParams.ColsParams(i).ColSeemsTime = True AndAlso ThisValetParams.ColsParams(i).ItemMinLength = 8) AndAlso ThisValetParams.ColsParams(i).ItemMinLength = ThisValetParams.ColsParams(i).ItemMinLength Then
                    ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet
                    ThisValetParams.ColsParams(i).ColIsDate = True
                ElseIf (ThisValetParams.ColsParams(i).ColSeemsNumeric = True) Then
                    ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet
                    ThisValetParams.ColsParams(i).ColIsNumeric = True
                End If
            Next

            ' Anything still neutral becomes an entity; entity is the fallback role.
            For i As Integer = 0 To ThisValetParams.Cmax
                If ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColNeutral Then
                    ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColEnt
                End If
            Next

            ' Only records whether date cells need converting. DtbBlend runs the conversion with
            ' True when this flag is set.
            ThisValet.NewFileCsvNeeded = ThisValet.DateCellsToBoardFormat(False)

            'Relationships determination
            If ThisValetParams.ValetDtbStandardParams.CodeDescMode Then

                ' Code/description pairs the user forced earlier, as (code column, description
                ' column) index pairs.
                Dim forcedCodeAndDesc As List(Of TypedPairFast(Of Integer, Integer)) = ThisValetParams.UseForcedCodeAndDesc(NewtValetFilters)

                ' In flat mode column 0 is the anchor that the flat-mode link code below joins to
                ' every entity column, so pairing starts at column 1.
                Dim IsFlat As Integer = 0
                If ThisValetParams.ValetDtbStandardParams.FlatMode = True Then
                    IsFlat = 1
                End If
                Dim pairsColsSaturationMatch As New Dictionary(Of TypedPairFast(Of Integer, Integer), Double)

                ' Candidate pairs (i, j) where j has no more distinct values than i. A pair passes
                ' only if each value of i shows one single value of j across all profiled rows:
                ' CheckStream keeps the first j value seen for each i value, and any mismatch
                ' rejects the pair. The j values are compared ignoring case (Option Compare Text),
                ' while the dictionary keys for i are case-sensitive.
                For i As Integer = IsFlat To ThisValetParams.Cmax - 1
                    If ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube OrElse ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet Then Continue For
                    For j As Integer = i + 1 To ThisValetParams.Cmax
                        If ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColCube OrElse ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColSet Then Continue For
                        If ThisValetParams.ColsParams(j).HsetCount > ThisValetParams.ColsParams(i).HsetCount Then
                            Continue For
                        End If

                        Dim CheckStream As New Dictionary(Of String, String)
                        Dim pass As Boolean = True
                        For r = 0 To MaxRows
                            Dim s1 As String = ThisValetValues(i)(r)
                            Dim s2 As String = ThisValetValues(j)(r)
                            If CheckStream.ContainsKey(s1) Then
                                If CheckStream(s1) = s2 Then Continue For
                                pass = False
                                Exit For
                            Else
                                CheckStream(s1) = s2
                            End If
                        Next
                        If Not pass Then
                            Continue For
                        End If
                        '-------------------------
                        Dim spct As Double = CDbl(Math.Min(ThisValetParams.ColsParams(i).HsetCount, ThisValetParams.ColsParams(j).HsetCount) / Math.Max(ThisValetParams.ColsParams(i).HsetCount, ThisValetParams.ColsParams(j).HsetCount))
                        ' The distinct-count ratio must be above 0.85. Example: 100 and 90
                        ' distinct values give 0.9 and are kept. 100 and 85 give 0.85 and are
                        ' dropped, because 0.85F widened to Double is slightly above 0.85.
                        If spct <= 0.85F Then Continue For
                        Dim key As New TypedPairFast(Of Integer, Integer)(i, j)
                        pairsColsSaturationMatch(key) = spct
                    Next
                Next

                '''' JOIN SOURCE
                Dim BestHits As New HashSet(Of TypedPairFast(Of Integer, Integer))
                ' For each column j, the best ratio among all pairs touching j is found. Only a
                ' pair that has j as its first member and exactly that ratio is added, the first
                ' one met in dictionary order. Example: if column 2's best ratio of 0.95 comes
                ' from pair (1, 2), nothing is added for j = 2; the pair is added at j = 1, and
                ' only if 0.95 is also column 1's best.
                For j As Integer = IsFlat To ThisValetParams.Cmax
                    Dim besthit As Double = 0
                    For Each key As TypedPairFast(Of Integer, Integer) In pairsColsSaturationMatch.Keys
                        If key.First = j OrElse key.Second = j Then
                            besthit = Math.Max(besthit, pairsColsSaturationMatch(key))
                        End If
                    Next
                    If besthit > 0 Then
                        For Each key As TypedPairFast(Of Integer, Integer) In pairsColsSaturationMatch.Keys
                            If key.First = j AndAlso pairsColsSaturationMatch(key) = besthit Then
                                BestHits.Add(key)
                                Exit For
                            End If
                        Next
                    End If
                Next

                '' relationshp between two cols will be always defined in one versus
                For i As Integer = IsFlat To ThisValetParams.Cmax - 1
                    For j As Integer = i + 1 To ThisValetParams.Cmax
                        Dim keyI As New TypedPairFast(Of Integer, Integer)(i, j)
                        Dim keyJ As New TypedPairFast(Of Integer, Integer)(j, i)
                        ' Forced pairs override sampling. A forced (i, j) that sampling also found
                        ' has its "|i|j|" entry removed from the user's CodeAndDesc and is left to
                        ' the BestHits pass; a forced pair that sampling missed is applied here
                        ' with i as code and j as description. A forced pair stored the other way
                        ' round, (j, i), drops (i, j) from BestHits and makes j the code and i the
                        ' description.
                        If forcedCodeAndDesc.Contains(keyI) Then    'FORCED          
                            If BestHits.Contains(keyI) Then
                                Dim strConcat As String = "|" + ThisValetParams.ColsParams(i).SourceName + "|" + ThisValetParams.ColsParams(j).SourceName + "|"
                                If NewtValetFilters.CodeAndDesc.Contains(strConcat) Then
                                    NewtValetFilters.CodeAndDesc.Remove(strConcat)
                                End If
                            Else
                                ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColEnt
                                ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColDesc
                                ' Both columns of a pair carry the same ColIDcode (the code
                                ' column) and ColIDdesc (the description column), so either side
                                ' can find its partner.
                                ThisValetParams.ColsParams(i).ColIDcode = i
                                ThisValetParams.ColsParams(i).ColIDdesc = j
                                ThisValetParams.ColsParams(j).ColIDcode = i
                                ThisValetParams.ColsParams(j).ColIDdesc = j
                            End If
                        ElseIf forcedCodeAndDesc.Contains(keyJ) Then    'FORCED BUT INVERTED
                            If BestHits.Contains(keyI) Then
                                BestHits.Remove(keyI)
                            End If
                            ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColEnt
                            ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColDesc
                            ThisValetParams.ColsParams(j).ColIDcode = j
                            ThisValetParams.ColsParams(j).ColIDdesc = i
                            ThisValetParams.ColsParams(i).ColIDcode = j
                            ThisValetParams.ColsParams(i).ColIDdesc = i
                        End If
                    Next
                Next

                ' Applies each sampled pair. If either column already belongs to a pair, an
                ' unpaired column of the two becomes a Set; when both are paired, i's existing
                ' pair is applied again. Otherwise the column with the shorter maximum length is
                ' guessed to be the code and the other the description. No guess is made when a
                ' forced type contradicts it or when the would-be description looks numeric.
                For Each key As TypedPairFast(Of Integer, Integer) In BestHits
                    Dim i As Integer = key.First
                    Dim j As Integer = key.Second
                    Dim codeanddesc As Boolean = False

                    '' TWO MEANINGFUL FIELDS ARE JOINED BY SAMPLING
                    If ThisValetParams.ColsParams(i).ColIDcode + ThisValetParams.ColsParams(i).ColIDdesc > 0 Then
                        codeanddesc = True
                    End If
                    If ThisValetParams.ColsParams(j).ColIDcode + ThisValetParams.ColsParams(j).ColIDdesc > 0 Then
                        codeanddesc = True
                    End If
                    If codeanddesc = True Then
                        If ThisValetParams.ColsParams(i).ColIDcode + ThisValetParams.ColsParams(i).ColIDdesc = 0 Then
                            ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet
                            Continue For
                        ElseIf ThisValetParams.ColsParams(j).ColIDcode + ThisValetParams.ColsParams(j).ColIDdesc = 0 Then
                            ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColSet
                            Continue For
                        Else
                            Dim i_pairColCode As Short = ThisValetParams.ColsParams(i).ColIDcode
                            ThisValetParams.ColsParams(i_pairColCode).ColType = TYPES_VLT.ColTypeEnum.ColEnt
                            Dim i_pairColDesc As Short = ThisValetParams.ColsParams(i).ColIDdesc
                            ThisValetParams.ColsParams(i_pairColDesc).ColType = TYPES_VLT.ColTypeEnum.ColDesc
                            Continue For
                        End If
                    Else
                        'GUESS
                        If ThisValetParams.ColsParams(i).ItemMaxLength < ThisValetParams.ColsParams(j).ItemMaxLength Then
                            If ThisValetParams.ColsParams(i).ColForced = True AndAlso Not ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColEnt Then
                                Continue For
                            End If
                            If ThisValetParams.ColsParams(j).ColForced = True AndAlso Not ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColDesc Then
                                Continue For
                            End If
                            If ThisValetParams.ColsParams(j).ColSeemsNumeric = True Then
                                Continue For
                            End If

                            ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColEnt
                            ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColDesc
                            ThisValetParams.ColsParams(i).ColIDcode = i
                            ThisValetParams.ColsParams(i).ColIDdesc = j
                            ThisValetParams.ColsParams(j).ColIDcode = i
                            ThisValetParams.ColsParams(j).ColIDdesc = j
                        Else
                            If ThisValetParams.ColsParams(j).ColForced = True AndAlso Not ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColEnt Then
                                Continue For
                            End If
                            If ThisValetParams.ColsParams(i).ColForced = True AndAlso Not ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColDesc Then
                                Continue For
                            End If
                            If ThisValetParams.ColsParams(i).ColSeemsNumeric = False Then
                                ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColEnt
                                ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColDesc

                                ThisValetParams.ColsParams(j).ColIDcode = j
                                ThisValetParams.ColsParams(j).ColIDdesc = i
                                ThisValetParams.ColsParams(i).ColIDcode = j
                                ThisValetParams.ColsParams(i).ColIDdesc = i
                            End If
                        End If
                    End If
                Next

                '' MERGE DUPLICATED BOARDNAMES FOR ENTS
                For i As Integer = IsFlat To ThisValetParams.Cmax - 1
                    ' Entity columns sharing a board name (trimmed, ignoring case) get numbered
                    ' suffixes in column order: three columns named Region become Region, Region
                    ' (2) and Region (3). This runs only in code/description mode and, in flat
                    ' mode, leaves column 0 out.
                    If ThisValetParams.ColsParams(i).ColType <> TYPES_VLT.ColTypeEnum.ColEnt Then Continue For
                    Dim col1 As String = ThisValetParams.ColsParams(i).BoardName.ToUpper.Trim
                    Dim counter As Integer = 1
                    For j As Integer = i + 1 To ThisValetParams.Cmax
                        If ThisValetParams.ColsParams(j).ColType <> TYPES_VLT.ColTypeEnum.ColEnt Then Continue For
                        Dim col2 As String = ThisValetParams.ColsParams(j).BoardName.ToUpper.Trim
                        If col1 = col2 Then
                            counter += 1
                            ThisValetParams.ColsParams(j).BoardName += " (" + counter.ToString + ")"
                        End If
                    Next
                Next
                ' FORCED TYPE ADJUSTMENTS!!!
                For i As Integer = 0 To ThisValetParams.Cmax
                    ' Clears any pair index whose target no longer has the expected role (a code
                    ' must be Ent, a description must be Desc), so later stages never follow a
                    ' stale pair. An index of 0 is checked against column 0 like any other.
                    Dim iCodePairCol As Integer = ThisValetParams.ColsParams(i).ColIDcode
                    Dim iDescPairCol As Integer = ThisValetParams.ColsParams(i).ColIDdesc
                    If Not ThisValetParams.ColsParams(iCodePairCol).ColType = TYPES_VLT.ColTypeEnum.ColEnt Then
                        ThisValetParams.ColsParams(i).ColIDcode = 0
                    End If
                    If Not ThisValetParams.ColsParams(iDescPairCol).ColType = TYPES_VLT.ColTypeEnum.ColDesc Then
                        ThisValetParams.ColsParams(i).ColIDdesc = 0
                    End If
                Next

            End If
            '' END OF RELATIONSHIP SECTION

            '' RELATIONSHIPS!!!!
            ' DETERMINES RELATIONSHIPS BASED ON FORCED RELATIONSHIPS
            Dim pFiltersLM As Dictionary(Of TypedPairFast(Of Integer, Integer), Boolean) = ThisValetParams.UseForcedRelationships(NewtValetFilters)
            ' ColsLM is rebuilt from scratch. Keys are (from, to) column pairs, and the value says
            ' whether the link is used. A value forced in the filters wins over the default of
            ' True.
            ThisValetParams.ColsLM = New Dictionary(Of TypedPairFast(Of Integer, Integer), Boolean)

            Dim fromCols As New HashSet(Of Integer)
            Dim toCols As New HashSet(Of Integer)
            ' In flat mode every non-ignored entity-like column from 1 up is linked from column 0,
            ' with no sampling. A link forced off is stored as False and does not touch toCols or
            ' fromCols.
            If ThisValetParams.ValetDtbStandardParams.FlatMode Then
                For j As Integer = 1 To ThisValetParams.Cmax
                    If ThisValetParams.ColsParams(j).ColIgnore Then
                        Continue For
                    End If
                    If ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColCube OrElse ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColSet Then Continue For
                    Dim key As New TypedPairFast(Of Integer, Integer)(0, j)
                    Dim pass As Boolean = True
                    If pFiltersLM.ContainsKey(key) Then
                        pass = pFiltersLM(key)
                    End If
                    ThisValetParams.ColsLM.Add(key, pass)
                    If pass Then
                        toCols.Add(j)
                        fromCols.Add(0)
                    End If
                Next
            Else
                ' Outside flat mode only pairs of Ent columns with different distinct counts are
                ' tested. The column with more values must determine the other in every profiled
                ' row. The link is stored as (finer, coarser), and the coarser column goes into
                ' toCols. Example: City with 50 values and Country with 5, where each city always
                ' shows the same country, gives key (City, Country) and puts Country in toCols.
                ' Equal counts give no link.
                Dim IgnoreCouples As New HashSet(Of TypedPairFast(Of Integer, Integer))
                For i As Integer = 0 To ThisValetParams.Cmax - 1
                    If ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube OrElse ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet Then Continue For
                    If Not ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColEnt Then
                        Continue For
                    End If

                    For j As Integer = i + 1 To ThisValetParams.Cmax
                        Dim couple As New TypedPairFast(Of Integer, Integer)(i, j)
                        If ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube OrElse ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet Then Continue For
                        If ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColEnt Then
                            If ThisValetParams.ColsParams(j).HsetCount < ThisValetParams.ColsParams(i).HsetCount Then
                                Dim CheckStream As New Dictionary(Of String, String) 'String from j form a function for i
                                Dim pass As Boolean = True
                                For r = 0 To MaxRows
                                    Dim s1 As String = ThisValetValues(i)(r)
                                    Dim s2 As String = ThisValetValues(j)(r)
                                    If CheckStream.ContainsKey(s1) Then
                                        If CheckStream(s1) = s2 Then Continue For
                                        pass = False
                                        Exit For
                                    Else
                                        CheckStream(s1) = s2
                                    End If
                                Next
                                If Not pass Then
                                    Continue For
                                End If
                                '-------------------------
                                '' LINK J -> I (NO MULTIPLE RELATIONSHIPS)
                                Dim key As New TypedPairFast(Of Integer, Integer)(i, j)
                                '-------------------------
                                Dim PassLM As Boolean = True
                                If pFiltersLM.ContainsKey(key) Then
                                    PassLM = pFiltersLM(key)
                                End If
                                ' Links involving an ignored column are still stored, but as
                                ' False, so later readers of ColsLM see the key without using it.
                                If ThisValetParams.ColsParams(i).ColIgnore OrElse ThisValetParams.ColsParams(j).ColIgnore Then
                                    PassLM = False
                                End If
                                ThisValetParams.ColsLM.Add(key, PassLM)
                                '' otherwise the relationship is just an indexed thing from desc!
                                If PassLM Then
                                    toCols.Add(j)
                                    fromCols.Add(i)
                                End If
                            ElseIf ThisValetParams.ColsParams(j).HsetCount > ThisValetParams.ColsParams(i).HsetCount Then
                                Dim CheckStream As New Dictionary(Of String, String) 'String from i form a function for j
                                Dim pass As Boolean = True
                                For r = 0 To MaxRows
                                    Dim s1 As String = ThisValetValues(i)(r)
                                    Dim s2 As String = ThisValetValues(j)(r)
                                    If CheckStream.ContainsKey(s2) Then
                                        If CheckStream(s2) = s1 Then Continue For
                                        pass = False
                                        Exit For
                                    Else
                                        CheckStream(s2) = s1
                                    End If
                                Next
                                If Not pass Then Continue For
                                'LINK I -> J (NO MULTIPLE RELATIONSHIPS)
                                '-------------------------
                                Dim key As New TypedPairFast(Of Integer, Integer)(j, i)
                                Dim PassLM As Boolean = True
                                If pFiltersLM.ContainsKey(key) Then PassLM = pFiltersLM(key)
                                If ThisValetParams.ColsParams(i).ColIgnore OrElse ThisValetParams.ColsParams(j).ColIgnore Then
                                    PassLM = False
                                End If

                                ThisValetParams.ColsLM.Add(key, PassLM)
                                '' otherwise the relationship is just an indexed thing from desc!
                                If PassLM Then
                                    toCols.Add(i)
                                    fromCols.Add(j)
                                End If
                            End If
                        End If
                    Next
                Next

                'A-> B -> A
                'INTEGRITY
                For Each toKey In toCols    ' for each col, check for inverse relationship
                    ' Integrity pass over two-step chains. For each from/to pair, every link (mid,
                    ' toKey) reachable as fromKey → mid → toKey is collected. Each such link
                    ' enters allTo only once, so bestKey ends as the last one met in key order,
                    ' and all other links of that shape are marked to be switched off.
                    For Each fromKey In fromCols
                        Dim allTo As New Dictionary(Of TypedPairFast(Of Integer, Integer), Integer)
                        Dim bestKey As New TypedPairFast(Of Integer, Integer)
                        For Each pair As TypedPairFast(Of Integer, Integer) In ThisValetParams.ColsLM.Keys   'SEARCH DIRECT
                            If pair.First = fromKey Then
                                For Each pair2 As TypedPairFast(Of Integer, Integer) In ThisValetParams.ColsLM.Keys         'SEARCH INVERSE
                                    If pair2.Second = toKey AndAlso pair2.First = pair.Second Then
                                        If Not allTo.ContainsKey(pair2) Then
                                            bestKey = pair2
                                            allTo(pair2) = ThisValetParams.ColsParams(pair2.First).HsetCount
                                        ElseIf ThisValetParams.ColsParams(pair2.First).HsetCount > allTo(pair2) Then
                                            bestKey = pair2
                                            allTo(pair2) = ThisValetParams.ColsParams(pair2.First).HsetCount
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        For Each pair As TypedPairFast(Of Integer, Integer) In ThisValetParams.ColsLM.Keys   'SEARCH DIRECT
                            If pair.First = fromKey Then
                                For Each pair2 As TypedPairFast(Of Integer, Integer) In ThisValetParams.ColsLM.Keys         'SEARCH INVERSE
                                    If pair2.Second = toKey AndAlso pair2.First = pair.Second AndAlso Not pair2 = bestKey Then
                                        IgnoreCouples.Add(pair2)
                                    End If
                                Next
                            End If
                        Next
                    Next
                Next
                ' The marked links are switched off only after the scans, so ColsLM is not changed
                ' while its keys are being enumerated.
                For Each pair As TypedPairFast(Of Integer, Integer) In IgnoreCouples
                    ThisValetParams.ColsLM(pair) = False
                Next
            End If

            ' Root columns are entity or time columns that no active link points to; in the
            ' City/Country example City is a root and Country is not. A link forced off leaves its
            ' target a root. DtbBlendCubes builds the dimensions of new cubes from these roots.
            ThisValetParams.ColsRootList = New HashSet(Of Integer)    'TOP LEVEL COLS
            For i As Integer = 0 To ThisValetParams.Cmax
                If ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColEnt OrElse ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube Then
                    If Not toCols.Contains(i) Then
                        ThisValetParams.ColsRootList.Add(i)
                    End If
                End If
            Next

            ' Clean-up of numeric-looking, non-time columns. An unpaired root that is the source
            ' of any ColsLM key, on or off, stays an entity and loses ColIsNumeric. An unpaired
            ' root with no outgoing key is dropped from the roots. Every other numeric column ends
            ' as a Set with ColIsNumeric, and ColIsDate too when it also seems a date, unless it
            ' was forced to a non-Set type; then ColIsNumeric is cleared.
            For i As Integer = 0 To ThisValetParams.Cmax
                If ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColCube Then
                    Continue For
                End If
                If ThisValetParams.ColsParams(i).ColSeemsNumeric Then
                    Dim acceptset As Boolean = True

                    If ThisValetParams.ColsParams(i).ColIDcode = 0 AndAlso ThisValetParams.ColsParams(i).ColIDdesc = 0 Then
                        If Not toCols.Contains(i) Then
                            If ThisValetParams.ColsRootList.Contains(i) Then
                                Dim anchor As Boolean = False
                                For Each kvp As TypedPairFast(Of Integer, Integer) In ThisValetParams.ColsLM.Keys
                                    If kvp.First = i Then
                                        anchor = True
                                        Exit For
                                    End If
                                Next
                                If anchor Then
                                    acceptset = False
                                    ThisValetParams.ColsParams(i).ColIsNumeric = False
                                Else
                                    ThisValetParams.ColsRootList.Remove(i)
                                End If
                            End If
                        End If
                    End If
                    If acceptset Then
                        If ThisValetParams.ColsParams(i).ColForced Then
                            If ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet Then
                                If ThisValetParams.ColsParams(i).ColSeemsDate Then
                                    ThisValetParams.ColsParams(i).ColIsDate = True
                                    ThisValetParams.ColsParams(i).ColIsNumeric = True
                                Else
                                    ThisValetParams.ColsParams(i).ColIsNumeric = True
                                End If
                            Else
                                ThisValetParams.ColsParams(i).ColIsNumeric = False
                            End If
                        Else
                            ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet
                            If ThisValetParams.ColsParams(i).ColSeemsDate Then
                                ThisValetParams.ColsParams(i).ColIsDate = True
                                ThisValetParams.ColsParams(i).ColIsNumeric = True
                            Else
                                ThisValetParams.ColsParams(i).ColIsNumeric = True
                            End If
                        End If
                    End If
                End If
            Next

            '' MERGE DUPLICATED BOARDNAMES FOR SETS
            For i As Integer = 0 To ThisValetParams.Cmax - 1
                ' Same suffix numbering as for entities, now for Set columns, in every mode,
                ' starting at column 0.
                If ThisValetParams.ColsParams(i).ColType = TYPES_VLT.ColTypeEnum.ColSet Then

                    Dim col1 As String = ThisValetParams.ColsParams(i).BoardName.ToUpper.Trim
                    Dim counter As Integer = 1
                    For j As Integer = i + 1 To ThisValetParams.Cmax
                        If ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColSet Then
                            Dim col2 As String = ThisValetParams.ColsParams(j).BoardName.ToUpper.Trim
                            If col1 = col2 Then
                                counter += 1
                                ThisValetParams.ColsParams(j).BoardName += " (" + counter.ToString + ")"
                            End If
                        End If
                    Next
                End If
            Next

            Try
                ' A column whose board name and source name are both unknown to Associations takes
                ' the board name of an association whose source set contains its source name. If
                ' several contain it, the last in key order wins. Errors are ignored so that
                ' renaming never stops detection.
                If oStm.oUsr.UserValetFilters.Associations.Count > 0 Then
                    For Each colIdx In ThisValetParams.ColsParams.Keys
                        If ThisValetParams.ColsParams(colIdx).ColType = TYPES_VLT.ColTypeEnum.ColEnt OrElse ThisValetParams.ColsParams(colIdx).ColType = TYPES_VLT.ColTypeEnum.ColCube OrElse ThisValetParams.ColsParams(colIdx).ColType = TYPES_VLT.ColTypeEnum.ColSet Then
                            If Not oStm.oUsr.UserValetFilters.Associations.ContainsKey(ThisValetParams.ColsParams(colIdx).BoardName) Then
                                If Not oStm.oUsr.UserValetFilters.Associations.ContainsKey(ThisValetParams.ColsParams(colIdx).SourceName) Then
                                    For Each kvp In oStm.oUsr.UserValetFilters.Associations.Keys
                                        If oStm.oUsr.UserValetFilters.Associations(kvp).Contains(ThisValetParams.ColsParams(colIdx).SourceName) Then
                                            ThisValetParams.ColsParams(colIdx).BoardName = kvp
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try

            Try
                'FIND EXISTING DDV IDX
                For Each colIdx In ThisValetParams.ColsParams.Keys
                    ThisValetParams.ColsParams(colIdx).MatchPct = 0
                Next

                ' Entity lookup by upper-cased name. Entries with idx <= 0 are skipped and the
                ' first of any duplicate names is kept.
                Dim DDeDict As New Dictionary(Of String, Integer)
                For Each dde As TYPES_DB.DDeType In oStm.oDtb.DDe
                    If dde.idx <= 0 Then
                        Continue For
                    End If
                    If DDeDict.ContainsKey(dde.est.ToUpper) Then
                        Continue For
                    End If
                    DDeDict.Add(dde.est.ToUpper, dde.idx)
                Next
                For Each colIdx In ThisValetParams.ColsParams.Keys
                    If ThisValetParams.ColsParams(colIdx).ColType = TYPES_VLT.ColTypeEnum.ColEnt OrElse ThisValetParams.ColsParams(colIdx).ColType = TYPES_VLT.ColTypeEnum.ColCube Then
                        ' Ent and Cube columns whose board name matches an existing entity take
                        ' its index; unmatched columns keep whatever idx they already had.
                        If DDeDict.Keys.Contains(ThisValetParams.ColsParams(colIdx).BoardName.ToUpper) Then
                            ThisValetParams.ColsParams(colIdx).idx = DDeDict(ThisValetParams.ColsParams(colIdx).BoardName.ToUpper)
                        End If
                    End If
                Next

                For Each colIdx In ThisValetParams.ColsParams.Keys
                    If ThisValetParams.ColsParams(colIdx).ColType = TYPES_VLT.ColTypeEnum.ColEnt OrElse ThisValetParams.ColsParams(colIdx).ColType = TYPES_VLT.ColTypeEnum.ColCube Then
                        ThisValetParams.ColsParams(colIdx).MatchPct = 0
                        ' MatchPct samples rows 0..min(999, MaxRows) and counts the values
                        ' BCodSeekIdx finds in the entity, read back through the session's NoMatch
                        ' flag. Example: 1000 sampled rows with 250 found give 250/1000 × 100 =
                        ' 25. A column with no entity behind it (entidx <= 0) keeps 0.
                        Dim entidx As Short = oStm.oDtb.EntTbl(ThisValetParams.ColsParams(colIdx).idx)
                        If entidx > 0 Then
                            Dim cont As Integer = 0
                            For r = 0 To Math.Min(999, MaxRows)
                                Dim s1 As String = ThisValetValues(colIdx)(r)
                                Dim match As Short = 0
                                oStm.oDtb.ENT(entidx).BCodSeekIdx(oStm, s1, match)
                                If Not oStm.SessionDTB.oEnt(entidx).NoMatch Then
                                    cont += 1
                                End If
                            Next
                            ThisValetParams.ColsParams(colIdx).MatchPct = CShort(CDbl(cont / (Math.Min(999, MaxRows) + 1)) * 100)
                        End If
                    End If
                Next


            Catch ex As Exception
                ' Any failure while matching sets every MatchPct to 0, so no partial percentages
                ' remain.
                For Each colIdx In ThisValetParams.ColsParams.Keys
                    ThisValetParams.ColsParams(colIdx).MatchPct = 0
                Next
            End Try

        Finally
            ' Cleared whatever happened above, so the next Detect or DtbBlend on this valet can
            ' run.
            ThisValet.IsEngaged = False
        End Try

    End Sub


    ''' <summary>
    ''' Writes a detected valet into the database in a fixed order: entities, then relationships,
    ''' then cubes, then the row data, with a dictionary save and reset between steps so each step
    ''' sees what the one before created. With CubesModeReplace, Set values are read in Replace
    ''' mode, and in flat mode the anchor entity is emptied first. Errors inside the blend are
    ''' rethrown after DtbVerSet(0, True) has run.
    ''' </summary>
    Public Sub DtbBlend(ByVal oStm As oStmType, ByVal ThisValet As TYPES_VLT.ValetClass, ByVal NewValetParams As TYPES_VLT.ValetParamsClass, ByVal CubesModeReplace As Boolean)
        Dim ThisValetParams As TYPES_VLT.ValetParamsClass = ThisValet.Params '' UserValetParams
        Dim ThisValetValues As Dictionary(Of Integer, String()) = ThisValet.Values

        If ThisValet.IsEngaged Then Exit Sub
        Try
            ThisValet.IsEngaged = True

            ' Flat mode with replace empties the anchor entity (column 0's entity) before loading,
            ' so its items are rebuilt from this source. A failure here is ignored and the load
            ' goes on.
            If ThisValetParams.ValetDtbStandardParams.FlatMode = True Then
                If CubesModeReplace Then
                    Try
                        Dim AnchorEntIdx As Short = oStm.oDtb.EntTbl(ThisValetParams.ColsParams(0).idx)
                        If oStm.oDtb.DDe(AnchorEntIdx).ItemNr > 0 Then
                            BEng_DB.GENclrENT(oStm, AnchorEntIdx, False)
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If

            ' Converts date cells only when Detect reported that conversion is needed.
            If ThisValet.NewFileCsvNeeded Then
                ThisValet.DateCellsToBoardFormat(True)
            End If

            ' A shared source is read later from ThisValet.FinalFileName, so this method's
            ' reference to the in-memory rows is dropped and a collection is requested;
            ' ThisValet.Values itself is not cleared here.
            If ThisValet.IsSharedSource Then    '' DOUBLE UNLOAD
                Try
                    If Not IsNothing(ThisValetValues) Then
                        ThisValetValues = Nothing
                        GC.Collect()
                    End If
                Catch ex2 As Exception

                End Try
            End If


            Try
                'BLEND
                Dim DDeDict As New Dictionary(Of String, Integer)
                For Each dde As TYPES_DB.DDeType In oStm.oDtb.DDe
                    If dde.idx <= 0 Then
                        Continue For
                    End If
                    If DDeDict.ContainsKey(dde.est.ToUpper) Then
                        Continue For
                    End If
                    DDeDict.Add(dde.est.ToUpper, dde.idx)
                Next

                ' ENT
                Dim EntId As New HashSet(Of Integer)
                ' Each non-ignored Ent or Cube column gets its entity index. Time kinds YEAR,
                ' MONTH and DATE use the fixed slots 1, 6 and 7. Other columns reuse an entity
                ' with the same upper-cased name, and the rest are marked -1 and queued in EntId
                ' for creation. The time kind is tested first, so a time column never binds to a
                ' same-named entity.
                For Each ci As Integer In ThisValetParams.ColsParams.Keys
                    If ThisValetParams.ColsParams(ci).ColIgnore Then Continue For
                    If Not (ThisValetParams.ColsParams(ci).ColType = TYPES_VLT.ColTypeEnum.ColEnt OrElse ThisValetParams.ColsParams(ci).ColType = TYPES_VLT.ColTypeEnum.ColCube) Then Continue For
                    If ThisValetParams.ColsParams(ci).ColTypeTime = TYPES_VLT.ColTypeTimeEnum.ColTypeTimeYEAR Then
                        ThisValetParams.ColsParams(ci).idx = 1
                    ElseIf ThisValetParams.ColsParams(ci).ColTypeTime = TYPES_VLT.ColTypeTimeEnum.ColTypeTimeMONTH Then
                        ThisValetParams.ColsParams(ci).idx = 6
                    ElseIf ThisValetParams.ColsParams(ci).ColTypeTime = TYPES_VLT.ColTypeTimeEnum.ColTypeTimeDATE Then
                        ThisValetParams.ColsParams(ci).idx = 7
                    ElseIf DDeDict.Keys.Contains(ThisValetParams.ColsParams(ci).BoardName.ToUpper) Then
                        ThisValetParams.ColsParams(ci).idx = DDeDict(ThisValetParams.ColsParams(ci).BoardName.ToUpper)
                    Else
                        EntId.Add(ci)
                        ThisValetParams.ColsParams(ci).idx = -1
                    End If
                Next

                'CREATE ENTITIES IF MISSING
                For Each v As Integer In EntId    'MUST BE SET TO 0 IF REQUIRED IN DTBDEFIN
                    ' New entity definition named after the column's board name. idx -1 asks
                    ' DTBaddEntity for a new slot.
                    If Not ThisValetParams.ColsParams(v).ColIgnore Then
                        Dim newent As New TYPES_DB.DDeType
                        newent.idx = -1
                        newent.est = ThisValetParams.ColsParams(v).BoardName ' FullyQualifiedName
                        newent.wco = 0
                        newent.wde = 0    'NEEDED BELOW
                        ' dmx grows with the number of digits in a scaled distinct count. Example
                        ' at most a million rows: HsetCount 250 gives 750, three digits, so dmx
                        ' 1000. Example above a million: Rmax 3,000,000 and HsetCount 500 give 500
                        ' × 10 × 3 = 15000, five digits, so 100000, capped at 10,000,000. CInt
                        ' rounds Rmax/1,000,000 half to even.
                        If ThisValetParams.Rmax > 1000000 Then
                            newent.dmx = CInt(Math.Min(10000000, 10 ^ (ThisValetParams.ColsParams(v).HsetCount * 10 * CInt(ThisValetParams.Rmax / 1000000)).ToString.Length))
                        Else
                            newent.dmx = CInt(10 ^ CInt(ThisValetParams.ColsParams(v).HsetCount * 3).ToString.Length)
                        End If
                        newent.BUniqueName = String.Empty
                        newent.AllowUserView = 1
                        ' The display and sort settings depend on whether the entity has a
                        ' non-ignored description column.
                        If ThisValetParams.ColsParams(v).ColIDdesc > 0 AndAlso Not ThisValetParams.ColsParams(ThisValetParams.ColsParams(v).ColIDdesc).ColIgnore Then
                            newent.dsp = 2
                            newent.srt = 2
                        Else
                            newent.dsp = 3
                            newent.srt = 1
                        End If
                        ' DTBaddEntity returns the new entity index. The entity is then filed
                        ' under the group named after the data source and written back to the
                        ' column.
                        newent.idx = NetDatabase.DTBaddEntity(oStm, newent)

                        SetMyDDeGroup(oStm.oDtb, ThisValet.DataSourceName, newent.idx)

                        ThisValetParams.ColsParams(v).idx = newent.idx
                    End If
                Next
                'save pointers for descriptions...


                For ci As Integer = 0 To ThisValetParams.Cmax
                    ' Description columns share the entity index of their code column, so the
                    ' description loads into that entity. ColIDcode must point at a column whose
                    ' idx is already set; 0 reads column 0's idx.
                    If ThisValetParams.ColsParams(ci).ColIgnore Then Continue For
                    If ThisValetParams.ColsParams(ci).ColType = TYPES_VLT.ColTypeEnum.ColDesc Then
                        ThisValetParams.ColsParams(ci).idx = ThisValetParams.ColsParams(ThisValetParams.ColsParams(ci).ColIDcode).idx
                    End If
                Next ' for ci
                '' ADD RELATIONSHIPS
                oStm.oDtb.BeXmlDDSave(True)
                ' The dictionary is saved and reset before relationships so DtbBlendRels sees the
                ' new entities. The same happens before cubes, and once more only when
                ' DtbBlendCubes reports that it created cubes.
                BEng_DD.DD_Reset(oStm, True, False, False, False, False, Nothing)
                DtbBlendRels(oStm, ThisValet)
                '               --------------------------------------------------------------
                'ADD CUBES
                oStm.oDtb.BeXmlDDSave(True)
                BEng_DD.DD_Reset(oStm, True, False, False, False, False, Nothing)
                If DtbBlendCubes(oStm, ThisValet) Then
                    oStm.oDtb.BeXmlDDSave(True)
                    BEng_DD.DD_Reset(oStm, True, False, False, False, False, Nothing)
                End If

                'FILL DATA
                Dim prR As New DReadProtocol
                Dim HasDates As Boolean = False

                ' Read protocol for the CSV: one field per non-ignored column with a known role,
                ' packed from index 0 in column order through iimp. Each field reads source column
                ' j+1 with width 1.
                With prR
                    .CSVmode = True
                    .CSVchar = CType(ThisValet.ColsSeparator, Char)
                    .HasHeaders = True
                    Dim ci As Integer = 0
                    Dim iimp As Integer = -1
                    ReDim .Field(ThisValetParams.Cmax + 1)
                    For j As Integer = 0 To ThisValetParams.Cmax
                        If ThisValetParams.ColsParams(j).ColIgnore Then Continue For
                        ci += 1
                        .Field(ci) = New DReadField
                        Select Case ThisValetParams.ColsParams(j).ColType
                            ' Time columns are read as Date into the entity behind the column's
                            ' idx.
                            Case TYPES_VLT.ColTypeEnum.ColCube  'TIME
                                iimp += 1
                                .Field(iimp) = New DReadField
                                With .Field(iimp)
                                    .start = j + 1
                                    .width = 1
                                    .ope = CStr(1)
                                    .tipo = "Date"
                                    .mode = ""
                                    .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(ThisValetParams.ColsParams(j).idx)).nam
                                    .nidx = 0
                                End With
                            ' Entity codes are read in Append mode, adding codes the entity does
                            ' not hold yet.
                            Case TYPES_VLT.ColTypeEnum.ColEnt
                                iimp += 1
                                .Field(iimp) = New DReadField
                                With .Field(iimp)
                                    .start = j + 1
                                    .width = 1
                                    .ope = CStr(1)
                                    .tipo = "Code"
                                    .mode = "Append"
                                    .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(ThisValetParams.ColsParams(j).idx)).nam
                                    .nidx = 0
                                End With
                            ' Descriptions are read in Replace mode into the code column's entity,
                            ' which they share through idx.
                            Case TYPES_VLT.ColTypeEnum.ColDesc  'pcol    'LEAVE ALSO THE ORIGINAL DESCRIPTION COLUMN
                                iimp += 1
                                .Field(iimp) = New DReadField
                                With .Field(iimp)
                                    .start = j + 1
                                    .width = 1
                                    .ope = CStr(1)
                                    .tipo = "Desc"
                                    .mode = "Replace"
                                    .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(ThisValetParams.ColsParams(j).idx)).nam
                                    .nidx = 0
                                End With
                            Case TYPES_VLT.ColTypeEnum.ColSet   'SET

                                ' HasDates is set for every Set column, date or not, and triggers
                                ' the extra save and reset after the load.
                                HasDates = True

                                iimp += 1
                                .Field(iimp) = New DReadField
                                With .Field(iimp)
                                    .start = j + 1
                                    .width = 1
                                    .ope = CStr(1)
                                    .tipo = ""
                                    If CubesModeReplace Then
                                        .mode = "Replace"
                                    Else
                                        .mode = ""
                                    End If

                                    ' A Set field is named after the first entry of the cube at
                                    ' the column's idx, and nidx carries that cube index.
                                    .name = oStm.oDtb.HDDv(ThisValetParams.ColsParams(j).idx)(0).nam
                                    .nidx = ThisValetParams.ColsParams(j).idx

                                End With

                        End Select
                    Next j

                    ' Shrinks the field array to the used count. Example: Cmax 4 with one ignored
                    ' column gives iimp 3 and an upper bound of 4 instead of 5.
                    If iimp + 1 < ThisValetParams.Cmax + 1 Then     'Corrects ncolmpx if some messy source of data happens
                        ReDim Preserve .Field(iimp + 1)
                    End If

                End With

                ' A shared source is read from its final file with the valet's separator.
                ' Otherwise the in-memory rows are written to a temporary file ending in "~" under
                ' pathBASE\Dataset\FastTrack, read with a tab separator, and deleted afterwards.
                Dim TempCSVfile As String
                'THREADSAFE
                If ThisValet.IsSharedSource Then
                    TempCSVfile = ThisValet.FinalFileName
                Else
                    TempCSVfile = System.IO.Path.Combine(pathBASE, "Dataset", "FastTrack", ThisValet.DataSourceName + ".csv~")
                    ThisValet.FileCreateCSV(ThisValetValues, TempCSVfile)
                    prR.CSVchar = ControlChars.Tab
                End If
                If Z_Users.FileExists(TempCSVfile) Then
                    ' Flat mode without replace, on an anchor entity that already has items: the
                    ' file is rewritten by ValetTXTtoCSVfileFlatIncrementalMode with the current
                    ' item count before reading. Failures are ignored and the file is read as it
                    ' is.
                    If ThisValetParams.ValetDtbStandardParams.FlatMode AndAlso Not CubesModeReplace Then
                        Try
                            Dim AnchorEntIdx As Short = oStm.oDtb.EntTbl(ThisValetParams.ColsParams(0).idx)
                            If oStm.oDtb.DDe(AnchorEntIdx).ItemNr > 0 Then
                                Dim NewEntities = oStm.oDtb.DDe(AnchorEntIdx).ItemNr
                                ValetMethods.ValetTXTtoCSVfileFlatIncrementalMode(TempCSVfile, NewEntities, ThisValet.Encoding)
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                    ' TReadGo runs on this thread, so the read is finished before the temporary
                    ' file is deleted below.
                    Dim params As New THREADS.FRT(oStm, TempCSVfile, -1, False, False, True, False, prR, False, True, 0)
                    params.TReadGo()
                End If
                If TempCSVfile.EndsWith("~") Then
                    Z_Users.FileKill(TempCSVfile)
                End If
                Try
                    ' After the load, the user's current query for this data source (table name
                    ' compared ignoring case) takes Cloner.Clone of the default filters, flagged
                    ' not default. It is saved as <DataSourceName>.qry and registered in
                    ' ServerSharedFilesFullPathName. The Finally clears the current query in every
                    ' case.
                    If Not IsNothing(oStm.oUsr.UserValetCurrentQuerySQL) Then
                        If oStm.oUsr.UserValetFilters.IsDefault Then
                            If oStm.oUsr.UserValetCurrentQuerySQL.TableName = ThisValet.DataSourceName Then
                                oStm.oUsr.UserValetCurrentQuerySQL.Filters = BoardUtilities.Cloner.Clone(oStm.oUsr.UserValetFilters)
                                oStm.oUsr.UserValetCurrentQuerySQL.Filters.IsDefault = False
                                Dim NewQueryFileNamePath As String = System.IO.Path.Combine(pathBASE, "Dataset", "FastTrack", ThisValet.DataSourceName + ".qry")
                                Z_Users.FileKill(NewQueryFileNamePath)  'NOT ENCRYPTING FOR GT
                                BoardUtilities.SerializationHelper.SerializeToBinaryFile(oStm.oUsr.UserValetCurrentQuerySQL, NewQueryFileNamePath)
                                ValetSharedStructures.ValetMethods.ServerSharedFilesFullPathName(ThisValet.DataSourceName + ".qry") = NewQueryFileNamePath ''  This QRY belongs to FT (the original one can be overwritten on client by the REST/flat valet because is an Api call)
                            End If
                        End If
                    End If
                Catch ex As Exception

                Finally
                    oStm.oUsr.UserValetCurrentQuerySQL = Nothing
                End Try

                ' Set columns were loaded, so the dictionary is saved once more and reset with its
                ' fifth flag on.
                If HasDates Then
                    oStm.oDtb.BeXmlDDSave(True)
                    BEng_DD.DD_Reset(oStm, True, False, False, False, True, Nothing)
                End If
            Catch ex As Exception
                Throw
            Finally
                ' Runs whether the blend succeeded or threw.
                oStm.oDtb.DtbVerSet(0, True)
            End Try

        Finally
            ThisValet.IsEngaged = False
        End Try
    End Sub

    ''' <summary>
    ''' Turns the active ColsLM links into database relationships. A link is used when its value is
    ''' True and the forced filters do not switch it off; column indexes are mapped to entity
    ''' indexes, and links touching index 0 are skipped. An existing DDr record with the same pair
    ''' is reused, so calling this again adds no duplicates.
    ''' </summary>
    Private Sub DtbBlendRels(ByVal oStm As oStmType, ByVal ThisValet As TYPES_VLT.ValetClass)


        Dim ThisValetParams As TYPES_VLT.ValetParamsClass = ThisValet.Params '' UserValetParams
        Dim ThisValetValues As Dictionary(Of Integer, String()) = ThisValet.Values

        Dim CodeIdx As New List(Of Integer)
        For j As Integer = 0 To ThisValetParams.Cmax ' Finding & Sorting new pointer to DDE array
            If ThisValetParams.ColsParams(j).ColIgnore Then Continue For
            If ThisValetParams.ColsParams(j).ColType = TYPES_VLT.ColTypeEnum.ColEnt Then
                CodeIdx.Add(ThisValetParams.ColsParams(j).idx) 'register code idx together with new col
            End If
        Next

        Dim prR As New List(Of DReadProtocol)
        Dim DTBmustbeSaved As Boolean
        ' CREA GLI IMPLICIT LINKS PER TUTTI I PAIRCODES
        If ThisValetParams.ColsLM.Count > 0 Then

            Dim pFiltersLM As Dictionary(Of TypedPairFast(Of Integer, Integer), Boolean) = ThisValetParams.UseForcedRelationships(oStm.oUsr.UserValetFilters)
            Dim FastTrackColsVsHeadVerticalCandidates As New List(Of Short)
            For Each k As TypedPairFast(Of Integer, Integer) In ThisValetParams.ColsLM.Keys

                ' Links stored as False (ignored columns, links forced off, or links cut by the
                ' integrity pass) are never created.
                If Not ThisValetParams.ColsLM(k) Then Continue For
                Dim key As New TypedPairFast(Of Integer, Integer)(k.First, k.Second)
                If pFiltersLM.ContainsKey(key) Then
                    If Not pFiltersLM(key) Then
                        Continue For
                    End If
                End If

                ' #### SONO APPENA STATI AGGIUNTI DIRETTAMENTE DAL TAVOLO DELL'UTENTE, PER TANTO 
                Dim trovata As Boolean = False
                Dim newRel As New TypedPairFast(Of Integer, Integer)(ThisValetParams.ColsParams(k.First).idx, ThisValetParams.ColsParams(k.Second).idx)   ' FOREIGN COL
                ' An index of 0 means the column has no entity, so no relationship can be defined
                ' for it.
                If (newRel.First = 0) OrElse (newRel.Second = 0) Then Continue For    ' #### VEDO SE NON APPENA STATO AGGIUNTO QUEL LINK (se l' accesso al codice di tipo 3 è stato definito)
                For j As Short = 1 To oStm.oDtb.DDrNr
                    If oStm.oDtb.DDr(j).idxl = newRel.First AndAlso oStm.oDtb.DDr(j).idxm = newRel.Second Then ' and prx per ogni pcol con questo code idx... ma anche col new pc
                        trovata = True
                        Exit For
                    End If
                Next

                If trovata = False Then
                    Dim offs As Short = 0

                    ' BeMaintain_DDr fills offs. DDr is then resized to the number of stored DDr
                    ' records, and the new link goes into the last slot, keeping DDrNr equal to
                    ' that count.
                    BEng_DB.BeMaintain_DDr(oStm, "define", newRel.First, newRel.Second, offs, 0, False)
                    oStm.oDtb.DDrNr = CShort(oStm.oDtb.BeXmlDDr.Records.Count)
                    ReDim Preserve oStm.oDtb.DDr(oStm.oDtb.DDrNr)
                    With oStm.oDtb.DDr(oStm.oDtb.DDrNr)
                        .idxl = CShort(newRel.First)    '' MUST NESTED ON GROUP BY user col
                        .idxm = CShort(newRel.Second)
                        .offs = offs
                    End With
                    ' Each first-side entity is queued once and saved after the loop, even if it
                    ' gains several links.
                    Dim oldCodeIdx As Short = oStm.oDtb.EntTbl(newRel.First)
                    If Not FastTrackColsVsHeadVerticalCandidates.Contains(oldCodeIdx) Then
                        FastTrackColsVsHeadVerticalCandidates.Add(oldCodeIdx)
                    End If
                End If
            Next '          '''' ########## new pcs + pcs
            ' Diagram, DDramR1 and the special time functions are recalculated once after all
            ' links, and only when ColsLM had entries.
            SelectModule.DiagramCalc(oStm)
            BEng_DD.DDramR1(oStm.oDtb)
            BEng_DD.DDTimeFunctionSpecial(oStm)
            For Each tryentidx As Short In FastTrackColsVsHeadVerticalCandidates
                oStm.oDtb.ENT(tryentidx).FileEntSave(False, False, False)
            Next
        End If

        Dim progr As Integer = 25
        Z_Common.ProgressGeneric(oStm, progr, "Loading Implicit Relationships <" + ThisValet.DataSourceName + "> On <" + oStm.oDtb.DbNam + ">")

        'THREADSAFE
        Dim pcCodeidxvirtualids As New List(Of Short)
        If DTBmustbeSaved AndAlso prR.Count > 0 Then

            Dim ththvrd As Thread
            Dim ththds As New List(Of Thread)

            For Each prx As DReadProtocol In prR

                Dim params As New THREADS.FRT(oStm, String.Empty, prx.prot, False, False, True, False, prx, False, True, 0)
                ththvrd = New Thread(AddressOf params.TReadGo)
                ththds.Add(ththvrd)
            Next

            For Each ththvrd In ththds
                ththvrd.Start()
                ththvrd.Join()
            Next

            If pcCodeidxvirtualids.Count > 0 Then
                For Each cuid As Short In pcCodeidxvirtualids
                    oStm.oDtb.ENT(cuid).FileEntSave(False, False, False)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the year range for the time model from the time column's sampled values. DATE
    ''' columns use the sampled years when date-like, or the first four characters of numeric
    ''' values. YEAR kind uses the first four characters, and MONTH kind uses the values as they
    ''' are. With N as the current year, a result outside 1900..2050 falls back to N-5 for the start
    ''' and N+1 for the end, and the end is never below N+1. Example: a MONTH column sampled from 1
    ''' to 12 gives N-5 to N+1.
    ''' </summary>
    Private Function RecognizeTimeRange(ByVal ThisValet As TYPES_VLT.ValetClass, ByVal TimeCol As Integer) As TypedPairFast(Of Integer, Integer)

        Dim ThisValetParams As TYPES_VLT.ValetColsParamsClass = ThisValet.Params.ColsParams(TimeCol)

        Dim ret As New TypedPairFast(Of Integer, Integer)
        Dim nystr As Short = CShort(Val(Now.ToString("yyyy")))

        Try
            Select Case ThisValetParams.ColTypeTime
                Case TYPES_VLT.ColTypeTimeEnum.ColTypeTimeDATE
                    If ThisValetParams.ColSeemsDate = True Then
                        ret.First = ThisValetParams.MinYearSampled
                        ret.Second = ThisValetParams.MaxYearSampled
                    ElseIf ThisValetParams.ColSeemsNumeric Then
                        ret.First = CInt(Val(ThisValetParams.MinValueSampled.ToString.Substring(0, 4)))
                        ret.Second = CInt(Val(ThisValetParams.MaxValueSampled.ToString.Substring(0, 4)))
                    End If
                    Exit Select
                Case TYPES_VLT.ColTypeTimeEnum.ColTypeTimeYEAR
                    ret.First = CInt(Val(ThisValetParams.MinValueSampled.ToString.Substring(0, 4)))
                    ret.Second = CInt(Val(ThisValetParams.MaxValueSampled.ToString.Substring(0, 4)))
                    Exit Select
                Case TYPES_VLT.ColTypeTimeEnum.ColTypeTimeMONTH
                    ret.First = CInt(ThisValetParams.MinValueSampled)
                    ret.Second = CInt(ThisValetParams.MaxValueSampled)
                    Exit Select
                Case Else
                    Exit Select
            End Select
        Catch ex As Exception
            ' An exception, such as Substring on a value shorter than four characters, gives the
            ' same N-5..N+1 range.
            ret.First = nystr - 5
            ret.Second = nystr + 1
        End Try
        ' Each bound is checked on its own, so a valid start can be kept alongside a replaced end.
        If ret.First < 1900 OrElse ret.First > 2050 Then
            ret.First = nystr - 5
        End If
        If ret.Second < 1900 OrElse ret.Second > 2050 Then
            ret.Second = nystr + 1
        End If
        ret.Second = Math.Max(ret.Second, nystr + 1)

        Return ret

    End Function

    ''' <summary>
    ''' Creates or reuses cubes for the Set columns. It returns True only when new cubes were
    ''' defined, telling DtbBlend to save and reset again. When the time model is empty it is set up
    ''' first from the time column. Existing cubes are reused by name only when all their dimensions
    ''' are present; new cubes get the root entities as dimensions, with sparsity or big-data
    ''' settings chosen from the sizes of those entities.
    ''' </summary>
    Private Function DtbBlendCubes(ByVal oStm As oStmType, ByVal ThisValet As TYPES_VLT.ValetClass) As Boolean

        Dim ThisValetParams As TYPES_VLT.ValetParamsClass = ThisValet.Params

        ''---------------------------------------------------------------
        'check for timemodel. if empty YYYY to YYYY
        If oStm.oDtb.DDe(1).ItemNr = 0 Then   'missing timemodel, setup
            ' When entity slot 1 has no items, the time model is set up from the first Cube column
            ' in ColsParams key order, using RecognizeTimeRange for the years. Without a Cube
            ' column nothing is set.
            Dim ColTimeIdx As Integer = -1
            For Each col As Integer In ThisValetParams.ColsParams.Keys
                If ThisValetParams.ColsParams(col).ColType = TYPES_VLT.ColTypeEnum.ColCube Then
                    ColTimeIdx = col
                    Exit For
                End If
            Next
            If ColTimeIdx >= 0 Then
                Dim TimePro As DtbTimePropertiesClass = BoardUtilities.Cloner.Clone(oStm.oDtb.BeXmlHDR.TimeProperties)
                Dim RangeYXY As TypedPairFast(Of Integer, Integer) = RecognizeTimeRange(ThisValet, ColTimeIdx)
                TimePro.YearFrom = CShort(RangeYXY.First)
                TimePro.YearTo = CShort(RangeYXY.Second)
                BEng_DB.BDB_TimeSet(oStm, TimePro, False)
            End If
        End If
        ''---------------------------------------------------------------

        Dim DDvDict As New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
        ' Case-insensitive map of cube names to cube indexes. Entries with idx <= 0 are skipped
        ' and the first of any duplicate names is kept.
        For Each dde As TYPES_DB.DDvType In oStm.oDtb.DDv
            If dde.idx <= 0 Then
                Continue For
            End If
            If DDvDict.ContainsKey(dde.est.ToUpper) Then
                Continue For
            End If
            DDvDict.Add(dde.est.ToUpper, dde.idx)
        Next

        Dim ColsCubeIns As New HashSet(Of Integer)
        Dim ColsRootIdxHset As New HashSet(Of Integer)
        Dim ColsAllIdxHset As New HashSet(Of Integer)
        ' ColsRootIdxHset holds the entity indexes of non-ignored root columns, the dimensions
        ' every new cube gets. ColsAllIdxHset holds those of all non-ignored Ent and Cube columns
        ' and is used to see whether an existing cube's dimensions are all present. Columns still
        ' at idx 0 are left out of both.
        For Each k As Integer In ThisValetParams.ColsRootList
            If ThisValetParams.ColsParams(k).ColIgnore Then Continue For
            If ThisValetParams.ColsParams(k).idx = 0 Then
                Continue For ' col vuoto
            End If
            If ThisValetParams.ColsParams(k).ColType = TYPES_VLT.ColTypeEnum.ColEnt OrElse ThisValetParams.ColsParams(k).ColType = TYPES_VLT.ColTypeEnum.ColCube Then
                'registra idx. code e pos. col
                ColsRootIdxHset.Add(ThisValetParams.ColsParams(k).idx)
            End If
        Next
        For Each k As Integer In ThisValetParams.ColsParams.Keys
            If ThisValetParams.ColsParams(k).ColType = TYPES_VLT.ColTypeEnum.ColCube OrElse ThisValetParams.ColsParams(k).ColType = TYPES_VLT.ColTypeEnum.ColEnt Then
                If ThisValetParams.ColsParams(k).ColIgnore Then Continue For
                If ThisValetParams.ColsParams(k).idx = 0 Then
                    Continue For ' col vuoto
                End If
                ColsAllIdxHset.Add(ThisValetParams.ColsParams(k).idx)
            End If
        Next

        'Check for field that is indeed a cube
        For Each ci As Integer In ThisValetParams.ColsParams.Keys
            ' Every Set column gains a data flag, tested date first, then numeric, then text.
            ' Flags set earlier by Detect stay, and the DataType below reads them in the same
            ' priority.
            If ThisValetParams.ColsParams(ci).ColType = TYPES_VLT.ColTypeEnum.ColSet Then
                If ThisValetParams.ColsParams(ci).ColSeemsDate Then
                    ThisValetParams.ColsParams(ci).ColIsDate = True
                ElseIf ThisValetParams.ColsParams(ci).ColSeemsNumeric Then
                    ThisValetParams.ColsParams(ci).ColIsNumeric = True
                Else
                    ThisValetParams.ColsParams(ci).ColIsText = True
                End If
            End If
        Next

        '' MUST CONTAIN EVERY KEY :
        For Each ci As Integer In ThisValetParams.ColsParams.Keys
            ' A version-1 cube with the same name is reused when all its dimensions (dmh) are
            ' among ColsAllIdxHset. If one is missing, CanSetIgnore turns False and the column
            ' keeps its idx without a cube being created. A name match with more dimensions than
            ' available entities leaves both flags at their defaults, so a new cube is queued.
            If ThisValetParams.ColsParams(ci).ColIgnore Then Continue For
            If Not ThisValetParams.ColsParams(ci).ColType = TYPES_VLT.ColTypeEnum.ColSet Then Continue For
            Dim acceptnewcube As Boolean = False
            Dim CanSetIgnore As Boolean = True
            ' The name is looked up ignoring case through DDvDict, then matched against each
            ' definition by trimmed upper-cased name.
            If DDvDict.Keys.Contains(ThisValetParams.ColsParams(ci).BoardName.ToUpper) Then
                For Each dvv As TYPES_DB.DDvType In oStm.oDtb.DDv
                    If dvv.idx = 0 Then Continue For
                    If dvv.ver <> 1 Then Continue For ' in FT managed only one version. versioning is done only by FT according to free defined version column
                    If dvv.est.ToUpper = ThisValetParams.ColsParams(ci).BoardName.Trim.ToUpper Then
                        If ColsAllIdxHset.Count >= dvv.Dims.nrd Then
                            acceptnewcube = True
                            For i As Integer = 1 To dvv.Dims.nrd
                                Dim deidx = dvv.Dims.dmh(i)
                                If Not ColsAllIdxHset.Contains(deidx) Then
                                    acceptnewcube = False
                                    CanSetIgnore = False
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            ' Reused cubes take their index from DDvDict; queued columns are marked -1 until their
            ' cube exists.
            If acceptnewcube Then 'cubes
                'map engine map
                ThisValetParams.ColsParams(ci).idx = DDvDict(ThisValetParams.ColsParams(ci).BoardName.ToUpper) ' col with entitycodes that references the entity name in pc + col ih.
            ElseIf CanSetIgnore Then
                ColsCubeIns.Add(ci)
                ThisValetParams.ColsParams(ci).idx = -1
            End If

        Next
        ' Each queued column gets a new cube named after its board name, with one version (number
        ' 1, in RAM) whose dimensions are the root entities.
        For Each ci As Integer In ColsCubeIns
            Dim newCube As New Cube
            newCube.Extended = ThisValetParams.ColsParams(ci).BoardName ' FullyQualifiedName
            newCube.Idx = -1
            newCube.Name = String.Empty

            Dim MapCBI As HashSet(Of Integer) = Nothing
            Dim dims As New List(Of Dimension)
            ' Sparse dimensions come from DtbBlendCubesGetEngine unless big-data mode is already
            ' on.
            If Not ThisValetParams.ValetDtbStandardParams.BigData Then
                MapCBI = DtbBlendCubesGetEngine(oStm.oDtb, ColsRootIdxHset)
                ' A Nothing result (matrix too large or an error) switches to big-data mode. The
                ' switch is stored in ValetDtbStandardParams, so it also applies to later cubes in
                ' this loop and to later runs.
                If IsNothing(MapCBI) Then
                    ThisValetParams.ValetDtbStandardParams.BigData = True
                End If
            End If
            For Each idx As Integer In ColsRootIdxHset
                Dim newdim As New Dimension
                newdim.EntityIdx = idx
                newdim.IsSparse = False
                If Not ThisValetParams.ValetDtbStandardParams.BigData Then
                    newdim.IsSparse = MapCBI.Contains(idx)
                End If
                dims.Add(newdim)
            Next
            With newCube
                .IsRubberCube = False
                .Hidden = False
                If ThisValetParams.ColsParams(ci).ColIsDate Then
                    .DataType = DataTypeEnum.DateTime
                ElseIf ThisValetParams.ColsParams(ci).ColIsNumeric Then
                    .DataType = DataTypeEnum.Amount
                Else
                    .DataType = DataTypeEnum.Text
                End If

                .Version = New CubeVersionCollection
                Dim CubeVersion1 As New CubeVersion
                .Version.Add(CubeVersion1)
                CubeVersion1.Dimensions = dims
                CubeVersion1.InRAM = True
                CubeVersion1.VersionNumber = 1
                CubeVersion1.ProtocolIdx = 0
            End With

            Dim Encoding As Short = 0
            newCube.BigDataMode = 0
            ' Big-data cubes use whole-cube sparsity. Versioning is Dimensional with encoding 3,
            ' except for cubes with one or two dimensions or with text or date data, which use
            ' Cube versioning with encoding 1.
            If ThisValetParams.ValetDtbStandardParams.BigData Then
                newCube.BigDataMode = 1
                Dim cubeVersion_ As CubeVersion = newCube.Version.Item(0)
                newCube.SparsityLevel = CubeSparsityLevel.WholeCube
                newCube.VersioningLevel = CubeVersioningLevel.Dimensional
                Encoding = 3
                Select Case cubeVersion_.Dimensions.Count
                    Case 1, 2
                        newCube.VersioningLevel = CubeVersioningLevel.Cube
                        Encoding = 1
                    Case Else
                        Select Case newCube.DataType
                            Case DataTypeEnum.Text, DataTypeEnum.DateTime
                                newCube.VersioningLevel = CubeVersioningLevel.Cube
                                Encoding = 1
                        End Select
                End Select
            End If
            ' BDB_VrbDfn returns the new cube index, which is filed under the data source's group
            ' and written back to the column.
            Dim newCdi As Integer = BEng_DB.BDB_VrbDfn(oStm, newCube, Nothing, newCube.IsRubberCube, newCube.IsRubberCubeWriteEnabled, "", "", False, Encoding, "", 0)
            SKE_FastTrack.SetMyDDvGroup(oStm.oDtb, ThisValet.DataSourceName, newCdi)
            ThisValetParams.ColsParams(ci).idx = newCdi
        Next ' Close  For Each ci As Integer In ColsCubeIns

        ' True tells DtbBlend that new cubes exist and the dictionary must be saved and reset
        ' again.
        Return (ColsCubeIns.Count > 0)

    End Function

    ''' <summary>
    ''' Chooses which root entities a new cube treats as sparse, returning their entity indexes.
    ''' Nothing means the chosen set would be too large, or an error occurred; the caller then
    ''' switches to big-data mode. An empty set means no sparse dimensions.
    ''' </summary>
    Private Function DtbBlendCubesGetEngine(ByVal oDtb As oDtbType, ByVal ColsRootIdxHset As HashSet(Of Integer)) As HashSet(Of Integer)
        Try

            Dim bestMatrix As HashSet(Of Integer)
            Dim myMap As New HashSet(Of Integer)
            Dim totS As Short = 0

            Dim listDDeC As New List(Of Short)     'list
            Dim listDim As New List(Of Integer)
            ' With fewer than two roots there is nothing to choose, and no dimension is sparse.
            If ColsRootIdxHset.Count < 2 Then
                Return myMap
            End If
            For Each i As Integer In ColsRootIdxHset
                ' Entity indexes up to 10 are not candidates. They only show whether such an
                ' entity is present: totS becomes its table index, which is non-zero for an
                ' existing entity.
                If i <= 10 Then
                    totS = oDtb.EntTbl(i)
                Else
                    listDDeC.Add(oDtb.EntTbl(i))
                    listDim.Add(oDtb.DDe(oDtb.EntTbl(i)).dmx)
                End If
            Next i
            If listDDeC.Count < 2 Then
                Return myMap
            End If

            ' With exactly two candidates, both become sparse, but only when a low-index entity is
            ' also present.
            If listDDeC.Count = 2 Then
                If totS = 0 Then
                    Return myMap
                End If
                For Each dimc As Short In listDDeC
                    myMap.Add(oDtb.DDe(dimc).idx)
                Next
                Return myMap
            End If

            ' totS becomes the number of dimensions counted, and maxNr is half of it rounded down,
            ' clamped to 2..4. Example: five candidates plus one low-index entity give totS 6 and
            ' maxNr 3.
            If totS > 0 Then
                totS = CShort(1 + listDDeC.Count)
            Else
                totS = CShort(listDDeC.Count)
            End If

            Dim maxNr As Short = CType(Math.Floor(CDec(totS / 2)), Short)

            maxNr = CShort(Math.Max(maxNr, 2)) ' not less than 2
            maxNr = CShort(Math.Min(maxNr, 4)) ' not more than 4

            listDim.Sort()

            Dim selectedLDE As New List(Of Short)
            Dim alreadySelectedLDE As New HashSet(Of Short)

            ' Reorders the candidates by ascending dmx. Entities with equal dmx keep their listed
            ' order.
            For Each o As Integer In listDim
                For Each dim4 As Short In listDDeC
                    If Not alreadySelectedLDE.Contains(dim4) Then
                        If o = oDtb.DDe(dim4).dmx Then
                            selectedLDE.Add(dim4)
                            alreadySelectedLDE.Add(dim4)
                        End If
                    End If
                Next
            Next
            Dim TheMatrixSize As Decimal
            Try
                TheMatrixSize = 1
                ' Takes the maxNr entities with the largest dmx from the end of the list and
                ' multiplies their dmx values. Example: dmx 10, 100, 1000 and 1000 with maxNr 2
                ' pick the two entities of 1000, a product of 1,000,000.
                For j As Short = CShort(selectedLDE.Count - 1) To CShort(selectedLDE.Count - maxNr) Step -1
                    myMap.Add(oDtb.DDe(selectedLDE(j)).idx)
                    TheMatrixSize *= oDtb.DDe(selectedLDE(j)).dmx
                Next
                ' Products above 10^15 return Nothing, so the caller falls back to big-data mode.
                If TheMatrixSize > 1000000000000000D Then
                    bestMatrix = Nothing
                Else
                    bestMatrix = myMap
                End If
            Catch ex As System.Exception
                bestMatrix = Nothing
            End Try
            Return bestMatrix

        Catch ex As Exception
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Files an entity under the entity group named after a data source. Nothing happens if the
    ''' entity is already in any group. Otherwise the group whose description matches GroupTitle
    ''' ignoring case is used, or a new group with that title is created and added, so repeated
    ''' calls never list the entity twice.
    ''' </summary>
    Private Sub SetMyDDeGroup(ByVal oDtb As oDtbType, ByVal GroupTitle As String, ByVal EntityIdx As Integer)

        For Each g As DD_Group(Of Integer) In oDtb.BeXmlDDe.Groups
            If g.Items.Contains(EntityIdx) Then
                'ALREADY
                Exit Sub
            End If
        Next

        Dim exists As Boolean = False
        Dim workGroup As DD_Group(Of Integer)
        For Each g As DD_Group(Of Integer) In oDtb.BeXmlDDe.Groups
            If g.Description.ToUpper = GroupTitle.ToUpper Then
                exists = True
                workGroup = g
                Exit For
            End If
        Next
        If Not exists Then
            Dim g = New DD_Group(Of Integer)
            g.Description = GroupTitle
            oDtb.BeXmlDDe.Groups.Add(g)
            workGroup = g
        End If

        If Not workGroup.Items.Contains(EntityIdx) Then
            workGroup.Items.Add(EntityIdx)
        End If

    End Sub
#End Region


End Module
