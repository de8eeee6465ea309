' Exposes the crawler to clients through shared entry points: listing the loaded database names,
' running a text search over crawler-indexed databases, and fetching a layout or a selection for a
' found item. The search, layout and selection calls first check that the crawler object exists
' and is not scanning, and throw a server error otherwise. The search wraps its work between
' PreStreamIN and PreStreamOUT. The layout and selection calls return Nothing unless PreStreamIN
' reports the caller as authorized.
Imports BoardSharedStructures
Imports BoardUtilities

Public NotInheritable Class Net_Crawler

#Region "CRAWLER"
  Public Shared Function CRW_GetDbList(ByVal Request As ClientRequest) As Collections.Generic.List(Of String)
    Dim AA As New Collections.Generic.List(Of String)

    ' Any exception while reading the keys is swallowed, so the caller gets the names collected so
    ' far, possibly an empty list.
    Try
      For Each d In BEng_DB.DTBs.Keys
        AA.Add(d)
      Next

    Catch ex As Exception

    End Try

    Return AA
  End Function

  Public Shared Function CRW_Find(ByVal Request As ClientRequest,
                                  ByVal Txt As String) As Generic.Dictionary(Of CrawlerSourceEnum, Generic.List(Of TypedPair(Of Guid, CrawlerResult)))
    Dim AA As Generic.Dictionary(Of CrawlerSourceEnum, Generic.List(Of TypedPair(Of Guid, CrawlerResult)))

    If IsNothing(Txt) Then Return Nothing
    ' Texts shorter than three characters are searched only if some character has a nonzero high
    ' byte, for example "ab" or an empty string returns Nothing, while a two-character text with a
    ' CJK character goes on.
    If Len(Txt) < 3 Then
      Dim HasFirstByte As Boolean = False
      ' UTF-16 little-endian stores each character's high byte at the odd index, which is why the
      ' loop starts at 1 and steps by 2.
      Dim bytes = System.Text.Encoding.Unicode.GetBytes(Txt) ' 2 bytes for each character
      For i As Int16 = 1 To bytes.Length - 1 Step 2
        ' The byte converts implicitly to Boolean, so any nonzero value counts.
        If bytes(i) Then
          HasFirstByte = True
          Exit For
        End If
      Next
      If Not HasFirstByte Then Return Nothing
    End If

    Dim Scoped As Boolean = False
    Dim NoSelect As Boolean = TYPES_DB.DB10params.Dummy(0) = 7
    Dim Inned As InnedModeEnum = InnedModeEnum.NoValue
    Dim XCm As COMMON_TYPES_NET.oStmType
    Try
      Inned = PreStreamIN(XCm, Request, DbModeEnum.READ_ONLY, True, False, False, "", "", False, Nothing, False, False, False, False, False, False, Guid.Empty) ' Allow non Authorized...

      If IsNothing(BEng_DB.CRW) Then Throw New BoardServerException(BoardErrorCodes.CrawlerObjectDisabled)
      If BEng_DB.CRWscanning Then Throw New BoardServerException(BoardErrorCodes.CrawlerScanning)

      If Scoped Then
        If IsNothing(XCm.oDtb) OrElse String.IsNullOrEmpty(XCm.oDtb.DbNam) Then
          Throw New BoardServerException(BoardErrorCodes.CrawlerDbForerstKo)
        End If
      End If

      ' The request's own database goes first if it is loaded and indexed by the crawler, then
      ' every other crawler-indexed database that is also loaded in DTBs, with no duplicates.
      Dim Dbs As New Collections.Generic.List(Of String)
      If Not IsNothing(XCm.oDtb) Then
        If BEng_DB.DTBs.ContainsKey(XCm.oDtb.DbNam) Then ' built by the user (if ongoing)
          If BEng_DB.CRW.DTBsCRW.Keys.Contains(XCm.oDtb.DbNam) Then
            Dbs.Add(XCm.oDtb.DbNam)
          End If
        End If
      End If
      If Not Scoped Then
        For Each DbNam In BEng_DB.CRW.DTBsCRW.Keys
          If Not Dbs.Contains(DbNam) Then
            If BEng_DB.DTBs.ContainsKey(DbNam) Then ' exist in the current forest?
              Dbs.Add(DbNam)
            End If
          End If
        Next
      End If

      ' With nothing to search, NoSelect is forced on; otherwise the user's selection in the
      ' request's database is reset, and the security selection is kept when a pass with ranges is
      ' active.
      If Dbs.Count = 0 Then
        NoSelect = True
      Else
        If Not String.IsNullOrEmpty(Request.DbName) AndAlso
         BEng_DB.DTBs.ContainsKey(Request.DbName) AndAlso
      Not IsNothing(XCm.oDtb) Then
          SelectModule.SelResetAll(XCm, True)
          If XCm.SessionDTB.oSct.PassOn > 0 And XCm.SessionDTB.oSct.PassRangeOn Then
            BEng_Security.SctSelKeepAll(XCm)
          End If
        End If
      End If
      ' A new map replaces any properties left over from an earlier search before Find runs.
      XCm.oUsr.CrwProps = New Generic.Dictionary(Of Guid, CrwPropsType)()

      AA = BEng_DB.CRW.Find(XCm, Scoped, NoSelect, Dbs, Txt)

    Finally
      ' This runs even when a check above throws, so every PreStreamIN gets its matching
      ' PreStreamOUT.
      PreStreamOUT(Request, XCm, Inned)
    End Try
    Return AA
  End Function

  Public Shared Function CRW_GetLayout(ByVal Request As ClientRequest,
                                       ByVal ID As Guid, ByVal EntityIdx As Integer) As CoreLayout
    Dim LinkedFiles As New Collections.Generic.List(Of DataReaderFile)
    Dim AA As CoreLayout
    Dim Inned As InnedModeEnum
    Dim XUsr As COMMON_TYPES_NET.oUsrType = Nothing

    Inned = PreStreamIN(XUsr)
    ' An unauthorized caller gets Nothing rather than an exception, unlike the crawler-state
    ' checks below.
    If Inned <> InnedModeEnum.Authorized Then Return Nothing

    If IsNothing(BEng_DB.CRW) Then Throw New BoardServerException(BoardErrorCodes.CrawlerObjectDisabled)
    If BEng_DB.CRWscanning Then Throw New BoardServerException(BoardErrorCodes.CrawlerScanning)

    AA = BEng_DB.CRW.GetLayout(XUsr, ID, Request.DbName, EntityIdx)

    Return AA
  End Function

  Public Shared Function CRW_GetSelect(ByVal Request As ClientRequest,
                                       ByVal ID As Guid, ByVal EntityIdx As Integer, ByVal MemberIdx As Integer) As UserSelection
    Dim LinkedFiles As New Collections.Generic.List(Of DataReaderFile)
    Dim AA As UserSelection
    Dim Inned As InnedModeEnum
    Dim XUsr As COMMON_TYPES_NET.oUsrType = Nothing

    Inned = PreStreamIN(XUsr)
    If Inned <> InnedModeEnum.Authorized Then Return Nothing

    If IsNothing(BEng_DB.CRW) Then Throw New BoardServerException(BoardErrorCodes.CrawlerObjectDisabled)
    If BEng_DB.CRWscanning Then Throw New BoardServerException(BoardErrorCodes.CrawlerScanning)

    AA = BEng_DB.CRW.GetSelect(XUsr, ID, Request.DbName, EntityIdx, MemberIdx)

    Return AA
  End Function

#End Region

End Class
