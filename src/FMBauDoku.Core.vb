' Gathers construction documentation data for 360-degree panorama views. The core class maps
' jump-point assignments and loads the document symbol positions of a drawing. The web class
' serves hot spots for one camera and the positioned defect list for a viewer. The hot-spot
' service adds neighbouring camera spots, then defect spots that pass FilterHotSpots, then
' document spots, all built from the camera row and the photo offset. The defect-position service
' selects defects by the filters and keeps the ones the permission check returns. It then loads
' their positions for the 360 reference and, optionally, for a plan view, and groups positions
' that share the same X and Y.
Imports System.Data
Imports TORTERIO.BLL
Imports TORTERIO.TORTERIO2DEngine.Math
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.Baudoku
Imports DOX.Framework.Core.DataElements
Imports DOX.Framework.Core
Imports Newtonsoft.Json
Imports TORTERIO.BLL.WebApiBase
Imports Secure.Interface


Public Class FMBauDokuCore : Inherits FMBauDoku


    ''' <summary>
    ''' Builds a map from each jump-point assignment's ID1 to its ID2. When several rows share an
    ''' ID1, only the first row read is kept, and a missing or empty table yields an empty map.
    ''' </summary>
    Public Shared Function GetDoxJumpPoints(ds As TORTERIODataSource) As Dictionary(Of String, String)
        Dim Dict = New Dictionary(Of String, String)
        Dim DtAssigns As DataTable = SelectAssign(ds, FixedGUIDs.BAUDOK_JumpPointAssignType)
        ' A Nothing table makes this comparison Nothing, which the If treats as False, so the loop
        ' is skipped.
        If DtAssigns?.Rows.Count > 0 Then
            For Each assign In DtAssigns.Rows
                If Not Dict.ContainsKey(assign("ID1")) Then
                    Dict.Add(assign("ID1"), assign("ID2"))
                End If
            Next
        End If
        Return Dict
    End Function

    ''' <summary>
    ''' Returns one Cam360 per document symbol row found for the drawing named in dokuinfo, queried
    ''' through dokuinfo.DS; an empty DWFName or no rows gives an empty list.
    ''' </summary>
    Public Shared Function GetDoxPositions(ds As TORTERIODataSource, dokuinfo As Doku360Info) As List(Of Cam360)
        Dim doxPositions = New List(Of Cam360)
        If dokuinfo.DWFName <> "" Then

            Dim DtDoxPositions As DataTable =
                DataElementPosition.SelectPositionsByDwfName(dokuinfo.DS, dokuinfo.DWFName, "DOX_GENERIC", FixedGUIDs.SymbolRepresentation)
            If DtDoxPositions?.Rows.Count > 0 Then
                For Each dox As DataRow In DtDoxPositions.Rows
                    Dim tp = New Cam360(dox)
                    doxPositions.Add(tp)
                Next
            End If
        End If
        Return doxPositions
    End Function

End Class

Public Class Web

    ''' <summary>
    ''' Web entry point returning the hot spots shown in one camera's panorama: other cameras,
    ''' defects that pass FilterHotSpots, and document elements. An unknown camera ID, or the
    ''' RKVView_DisableSichtrechnen setting being true, yields an empty list.
    ''' </summary>
    <WebFunction("baudoku")>
    Public Shared Function GetHotSpots(ds As TORTERIODataSource, currentCamID As String,
                                       currentFotoID As Integer,
                                       current360DokuInfo As Doku360Info, atvStatus As List(Of Integer), art As List(Of Guid),
                                       firma As List(Of Integer), projectNr As String,
                                       Optional showOpen As Boolean = True, Optional showDeleted As Boolean = False,
                                       Optional showClosed As Boolean = False, Optional showAusgbldt As Boolean = False)
        Dim hotspots As New List(Of HotSpot)

        If FMWebLayer.GetWebConfigBoolean(ds, "RKVView_DisableSichtrechnen", False) Then
            Return hotspots
        End If

        ' The info object receives the request's data source and the web flag before the Export360
        ' calls below read it.
        current360DokuInfo.SetDatasource(ds)
        current360DokuInfo.IsWeb = True

        Dim currentCamDR = FMBauDoku.GetCamRow(ds, currentCamID)
        If currentCamDR IsNot Nothing Then
            ' dt only decides whether camera hot spots are built; with no rows for the camera's
            ' drawing, GetPannellumCams is not called.
            Dim dt = FMBauDoku.GetAllCams(ds, currentCamDR("DWG_NAME").ToString, New List(Of String)({currentCamID}))

            Dim CurrentCam = New Cam360(currentCamDR, HotSpotType.Cam)

            Dim FotoOffset = FMBauDoku.GetFotoOffset(ds, Nothing, Nothing, currentFotoID, Nothing)

            ' The photo offset overrides the camera offsets only when a result exists and its
            ' first item is not Guid.Empty. A Nothing result makes the comparison Nothing, so the
            ' offsets stay as the Cam360 constructor set them.
            If FotoOffset?.Item1 <> Guid.Empty Then
                CurrentCam.OffsetX = FotoOffset.Item2.X
                CurrentCam.OffsetY = FotoOffset.Item2.Y
                CurrentCam.OffsetZ = FotoOffset.Item2.Z
            End If
            If dt?.Rows.Count > 0 Then
                Dim cams = Export360.GetPannellumCams(CurrentCam, current360DokuInfo, Nothing)
                If cams?.Count > 0 Then
                    hotspots.AddRange(cams)
                End If
            End If

            Dim foto360 = New BauFoto360("", "", currentFotoID, "", "")
            Dim camMangel = Export360.GetPannellumMaengelElements(CurrentCam, foto360, current360DokuInfo, False,
                                                                  True, True)
            If camMangel?.Count > 0 Then
                For Each CamSpot In camMangel
                    ' Only defect hot spots go through the filter; camera and document spots are
                    ' added exactly as returned.
                    If FilterHotSpots(CamSpot, atvStatus, projectNr, art, firma, showOpen, showDeleted, showClosed, showAusgbldt) Then
                        hotspots.Add(CamSpot)
                    End If
                Next
            End If
            Dim camDox = Export360.GetPannellumDoxElements(ds, CurrentCam, Base.GetAllPlan360Cams(current360DokuInfo),
                                                           current360DokuInfo, False)
            If camDox?.Count > 0 Then
                hotspots.AddRange(camDox)
            End If
        End If

        Return hotspots
    End Function

    ''' <summary>
    ''' Decides whether a defect hot spot passes the viewer's filters. A null or empty filter list
    ''' lets every value through, and a DBNull column becomes -1, which only matches a list
    ''' containing -1. Example: with firma = {5}, a row whose FIRMA is DBNull gives -1 and is
    ''' rejected, while an empty firma list accepts it.
    ''' </summary>
    Public Shared Function FilterHotSpots(MangelHotspot As HotSpot, atvStatus As List(Of Integer),
                                          projectNr As String, art As List(Of Guid), firma As List(Of Integer),
                                          Optional showOpen As Boolean = True,
                                          Optional showDeleted As Boolean = False, Optional showClosed As Boolean = False,
                                          Optional showAusgbldt As Boolean = False) As Boolean
        '' Filterprüfungen
        Dim atvStatusValue = MangelHotspot.dataRow("FallbackATVStatus")
        If IsDBNull(atvStatusValue) Then
            atvStatusValue = -1
        End If

        Dim Status = MangelHotspot.dataRow.ToISHDataRow("status")
        If IsDBNull(Status) Then
            Status = -1
        End If

        Dim firmaValue = MangelHotspot.dataRow.ToISHDataRow("FIRMA")
        If IsDBNull(firmaValue) Then
            firmaValue = -1
        End If


        Dim tmpArt = MangelHotspot.dataRow("ART_UID")?.ToString()
        Dim artGuid As Guid
        ' The art filter applies only when the row has an ART_UID; a row without one passes
        ' whatever the art list holds. A non-empty ART_UID that is not a GUID makes the Guid
        ' constructor throw.
        If FMCommon.IsSomething(tmpArt) Then
            artGuid = New Guid(tmpArt)
            If If(art?.Count, 0) > 0 AndAlso Not art.Contains(artGuid) Then
                Return False
            End If
        End If
        If If(atvStatus?.Count, 0) > 0 AndAlso Not atvStatus.Contains(atvStatusValue) Then
            Return False
        End If

        If If(firma?.Count, 0) > 0 AndAlso Not firma.Contains(firmaValue) Then
            Return False
        End If

        ' Status is compared as text: 10 is hidden unless showOpen, 30 unless showDeleted, and 20
        ' unless showClosed. Any other status, including -1 from DBNull, passes these three
        ' checks. Example: status 20 with showClosed False returns False.
        If (Not showOpen And Status = "10") Then
            Return False
        End If

        If (Not showDeleted And Status = "30") Then
            Return False
        End If

        If (Not showClosed And Status = "20") Then
            Return False
        End If

        Return True
    End Function

    Public Shared Function GetHotSpots(currentCam As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase,
                                       current360DokuInfo As Doku360Info) As List(Of HotSpot)
        Return New List(Of HotSpot)
    End Function

    ''' <summary>
    ''' Web entry point returning the positions of the defects that the filters select and the
    ''' security provider allows, keyed by position UID as text. When no permitted defect remains,
    ''' an empty result is returned.
    ''' </summary>
    <WebFunction("baudoku")>
    Public Shared Function Get360DokuMaengelPositionOnline(ds As TORTERIODataSource, security As SecurityProviderBase,
                                                           atvStatus As List(Of Integer), projectNr As List(Of Integer),
                                                           art As List(Of Guid),
                                                           firma As List(Of Integer),
                                                           DateFrom As Date?, DateTo As Date?,
                                                           gefaehrdung As List(Of Guid),
                                                           createUsers As List(Of Integer),
                                                           Optional showOpen As Boolean = True,
                                                           Optional showDeleted As Boolean = False,
                                                           Optional showClosed As Boolean = False,
                                                           Optional showAusgbldt As Boolean = False,
                                                           Optional viewInfo As String = Nothing,
                                                           Optional additionalMangelUID As Guid = Nothing) As JsonMaengelPosition
        Dim data = SelectMaengelForDokumentation(ds, atvStatus, projectNr, art, firma, DateFrom, DateTo, gefaehrdung,
                                                 createUsers, showOpen, showDeleted, showClosed, showAusgbldt,
                                                 viewInfo, additionalMangelUID)
        ' From here on, only defects in this permission-checked table are used; their MANGEL_UID
        ' values drive the position queries.
        Dim resultMangel = GetMangelBerechtigt(ds, security, data)

        Dim internalResult = New JsonMaengelPosition
        If resultMangel?.Rows.Count > 0 Then
            Dim orderByDic As New Dictionary(Of Guid, DataRow)
            Dim viewObj As ViewInfo = Nothing
            ' viewInfo is a JSON string of a ViewInfo; when it is given, positions on that view's
            ' drawing are added as well.
            If viewInfo IsNot Nothing Then
                viewObj = JsonConvert.DeserializeObject(Of ViewInfo)(viewInfo)
            End If
            Dim mangelIds As New HashSet(Of String)
            For Each dr As DataRow In resultMangel.Rows
                mangelIds.Add(dr("MANGEL_UID").ToString)
            Next
            ' The extra defect is added to the id set only when the permission check above returned it.
            If additionalMangelUID <> Guid.Empty AndAlso resultMangel.Rows.Cast(Of DataRow).Any(Function(dr) additionalMangelUID.Equals(dr("MANGEL_UID"))) Then
                mangelIds.Add(additionalMangelUID.ToString)
            End If
            ' Positions for the 360 reference are added first, so a POS_UID that the view query
            ' finds again keeps its FT360 entry. Duplicates within one query keep the first row.
            Dim richtigeDokumentation = SelectMaengelPos(ds, mangelIds)
            If richtigeDokumentation?.Rows.Count > 0 Then
                For Each posDR As DataRow In richtigeDokumentation.Rows
                    If Not internalResult.Positions.ContainsKey(posDR("POS_UID").ToString) Then
                        Dim mp = New JsonMangelPosition(posDR, True, , FMBauDoku.MangelPosRefType.FT360)
                        internalResult.Positions.Add(posDR("POS_UID").ToString, mp)
                    End If
                Next
            End If
            If viewObj IsNot Nothing Then
                ' Only the file name of the view's dwfName is used to match positions, so any
                ' directory part is dropped.
                Dim dwfName = System.IO.Path.GetFileName(viewObj.dwfName)
                Dim zuordnungPos = SelectMaengelPos(ds, mangelIds, Nothing, dwfName)
                If zuordnungPos?.Rows.Count > 0 Then
                    For Each posDR As DataRow In zuordnungPos.Rows
                        If Not internalResult.Positions.ContainsKey(posDR("POS_UID").ToString) Then
                            Dim mp = New JsonMangelPosition(posDR, True, , FMBauDoku.MangelPosRefType.view)
                            ' View positions also get plan coordinates, converted from their X and
                            ' Y by the view's GetPlanPoint.
                            Dim planPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = viewObj.GetPlanPoint(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(mp.X, mp.Y))
                            mp.PlanX = planPoint.X
                            mp.PlanY = planPoint.Y
                            internalResult.Positions.Add(posDR("POS_UID").ToString, mp)
                        End If
                    Next
                End If
            End If


            For Each posDR As DataRow In resultMangel.Rows
                ' Add throws when two permitted rows share a MANGEL_UID, so the permission table
                ' must hold one row per defect. This map supplies the sort fields used below.
                orderByDic.Add(posDR("MANGEL_UID"), posDR)
            Next

            '14721 Farbe: Positionen mit Übereinstimmenden Position X und Y zusammenfassen
            ' Die Position mit der conc(begindatum, auftragsnummer) wird als Hauptposition dargestellt
            For Each CurrentMangelPos In internalResult.Positions.Values
                'MangelPosition mit andere vergleich um Positionen die auf dier selbe Stelle zeigen zu finden
                For Each OtherMangelPos In internalResult.Positions.Values

                    'Position ist nicht dieselbe MangelPosition
                    'und die X und Y Werte sind gleich
                    If (CurrentMangelPos.MangelUID <> OtherMangelPos.MangelUID) AndAlso CmpVal(CurrentMangelPos.X, OtherMangelPos.X) AndAlso CmpVal(CurrentMangelPos.Y, OtherMangelPos.Y) Then
                        'Liste initialisieren wenn sie noch nicht existiert
                        If CurrentMangelPos.MangelPositionOnSamePlacement Is Nothing Then
                            CurrentMangelPos.MangelPositionOnSamePlacement = New List(Of Guid)
                        End If

                        ' Each position collects the UIDs of all other positions at the same X and
                        ' Y that belong to a different defect; it never lists itself or positions
                        ' of its own defect. Example: three defects at one spot give each of them
                        ' a list of two UIDs.
                        CurrentMangelPos.MangelPositionOnSamePlacement.Add(OtherMangelPos.UID)

                    End If
                Next

                ' Lists with a single entry are left unsorted, so two positions sharing a place
                ' each keep their one-entry list as built.
                If CurrentMangelPos.MangelPositionOnSamePlacement?.Count > 1 Then

                    ' Sort key is beginndatum and auftragsnummer joined as text, descending, so
                    ' the comparison is by string, not by date. Every grouped position's MangelUID
                    ' must be a key in orderByDic or the lookup throws.
                    Dim orderedList = CurrentMangelPos.MangelPositionOnSamePlacement _
                                                      .OrderByDescending(
                                                          Function(key) _
                                                          orderByDic(
                                                              internalResult.Positions(key.ToString).MangelUID) _
                                                              ("beginndatum") _
                                                      _
                                                       & orderByDic(
                                                           internalResult.Positions(key.ToString).MangelUID) _
                                                           ("auftragsnummer") _
                                                      ).ToList
                    ' The sorted list replaces the collected one, putting the position with the
                    ' greatest joined begin-date and order-number text first.
                    CurrentMangelPos.MangelPositionOnSamePlacement = orderedList
                End If
            Next

        End If
        Return internalResult
    End Function

End Class
