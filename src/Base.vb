' Shared helpers that work out which room a plan element belongs to. When dokuInfo.IsWeb is False
' they read the graph document of the current XML document, and otherwise they load areas, cameras
' and defects through the web data source of dokuInfo. The GetAllPlan* collectors gather cameras,
' defects, DOX icons and area polylines. The ZuRaumId* methods first read a room id stored on the
' element and only then fall back to a point lookup in GetRkvIdByPoint, which tries rooms, an
' optional selected room and then the nearest area of a given gewerk. GetFakeRoom draws a
' rectangle around elements that match no room, and ReadImagesAndSort orders panorama photos by
' capture date.
Imports System.Drawing
Imports TORTERIO.ExifLib

''' <summary>
''' Basis-Klasse für PlugIns
''' </summary>
Public Class Base
    Inherits TORTERIO.BLL.Baudoku.Base

    ''' <summary>
    ''' Returns the dictionary from dokuInfo.Rooms after adding a fake room and any other areas to
    ''' it, each keyed by its RKVID. If dokuInfo.Rooms is Nothing, every `?.ContainsKey(...) =
    ''' False` test gives Nothing, which If treats as False, so nothing is added and Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function GetRoomsFromCurrentPlan(ByVal dokuInfo As TORTERIO.BLL.Doku360Info) As Dictionary(Of String, TORTERIO.BLL.Baudoku.Room)
        Dim retValue As Dictionary(Of String, TORTERIO.BLL.Baudoku.Room) = dokuInfo.Rooms

        ' The fake room is only built when no room with the sentinel id "000000-000-000-000-000"
        ' exists yet, so calling this again does not add a second entry under that key.
        If retValue?.ContainsKey("000000-000-000-000-000") = False Then
            '' Fake Raum erstellen
            Dim templateRoom = GetFakeRoom(dokuInfo)
            ' GetFakeRoom yields Nothing on the web, when no element lacks a room, or when the
            ' graph code fails before the polyline is made, so Add is skipped in those cases.
            If templateRoom IsNot Nothing Then
                retValue.Add(templateRoom.RKVID, templateRoom)
            End If
        End If

        '' ggf. sonstige Flächen hinzugefügt
        Dim otherAreaList = GetAllPlanOtherAreas(dokuInfo)
        ' Areas whose RKVID is already a key are skipped, so a real room or an earlier area under
        ' the same id keeps its entry and Add cannot throw on a duplicate key.
        If otherAreaList?.Count > 0 Then
            For Each room In otherAreaList
                If retValue?.ContainsKey(room.RKVID) = False Then
                    retValue.Add(room.RKVID, room)
                End If
            Next
        End If

        Return retValue
    End Function


    ''' <summary>
    ''' Builds a closed rectangular polyline on the desktop plan around every camera, defect and DOX
    ''' element whose room lookup gives the sentinel id, and wraps it in a Room that carries that
    ''' id. Returns Nothing on the web or when no such element exists.
    ''' </summary>
    Public Shared Function GetFakeRoom(ByVal dokuInfo As TORTERIO.BLL.Doku360Info) As TORTERIO.BLL.Baudoku.Room
        Dim retValue As TORTERIO.BLL.Baudoku.Room = Nothing
        Dim fakeRoomGraphObj As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine = Nothing

        ' On the web there is no graph document to draw into, so no fake room can be made.
        If dokuInfo.IsWeb Then
            retValue = Nothing
        Else
            Dim doc = TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
            Try
                ' Every SuspendAE is paired with the ResumeAE in the Finally block, so the
                ' document is resumed even when the body throws.
                doc.SuspendAE()

                Dim baseList As New List(Of TORTERIO.BLL.Baudoku.BaseElement)
                baseList.AddRange(GetAllPlan360Cams(dokuInfo))
                baseList.AddRange(GetAllPlanMaengel(dokuInfo))
                baseList.AddRange(GetAllPlanDoxElements(dokuInfo))

                ' The room id is resolved with useGeschossPoly False and all other flags at their
                ' defaults, so only real rooms (GewerkID 49 hits on the desktop) count, and the
                ' selected-room prompt is never shown. Any element that matches none of them ends
                ' up with the sentinel id. The query is lazy, so Count and the loop below each run
                ' the lookups again.
                Dim elementsWithoutRoom = From basePoint In baseList
                                          Select basePoint,
                                                 raumid = ZuRaumIdFromElement(dokuInfo, basePoint, useGeschossPoly:=False)
                                          Where raumid = "000000-000-000-000-000"
            ' A previous FakeRoom polyline is still in the plan while this query runs. Because it
            ' carries the sentinel id itself, a point that falls inside it still reads as without
            ' a room.
            If elementsWithoutRoom?.Count > 0 Then
                Dim pointArr As New List(Of TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
                ' The bounds start at the opposite extremes, so the first valid point sets all
                ' four at once. Example: points (2,5) and (8,1) give left 2, bottom 1, right 8,
                ' top 5.
                Dim left As Double = Double.MaxValue
                Dim bottom As Double = Double.MaxValue
                Dim right As Double = Double.MinValue
                Dim top As Double = Double.MinValue
                ' Entries whose basePoint is Nothing are ignored. If only such entries exist, the
                ' bounds keep their start values.
                For Each element In elementsWithoutRoom
                    If element IsNot Nothing AndAlso
                           element.basePoint Is Nothing = False Then
                        If element.basePoint.Position.X < left Then
                            left = element.basePoint.Position.X
                        End If
                        If element.basePoint.Position.Y < bottom Then
                            bottom = element.basePoint.Position.Y
                        End If
                        If element.basePoint.Position.X > right Then
                            right = element.basePoint.Position.X
                        End If
                        If element.basePoint.Position.Y > top Then
                            top = element.basePoint.Position.Y
                        End If
                    End If
                Next

                Dim fakeRoomLayerName As String = "FakeRoom"
                ' Any earlier object stored under the key "FakeRoom" is removed first, because the
                ' new polyline below is added under that same name.
                If doc.GraphObjects.ContainsKey(fakeRoomLayerName) Then
                    doc.RemoveGraphObject(fakeRoomLayerName)
                End If
                ' The layer is created only once and frozen at creation. An existing layer is
                ' reused as it is.
                If doc.LayerManager.Layers.ContainsKey(fakeRoomLayerName) = False Then
                    Dim tmpLayer = doc.LayerManager.AddLayer(fakeRoomLayerName)
                    tmpLayer.Frozen = True
                End If

                ' Each side is pushed out by one plan unit, so the elements lie inside the polygon
                ' and not on its edge. The example above becomes (1,0)–(9,6). A single point (3,4)
                ' becomes the 2×2 square (2,3)–(4,5) instead of an empty box.
                left -= 1
                bottom -= 1
                right += 1
                top += 1
                ' The corners are added counter-clockwise from bottom-left: (left,bottom),
                ' (right,bottom), (right,top), (left,top). Closed = True then joins the last
                ' corner back to the first.
                pointArr.Add(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(left, bottom))
                pointArr.Add(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(right, bottom))
                pointArr.Add(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(right, top))
                pointArr.Add(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(left, top))
                fakeRoomGraphObj = doc.AddPolyLine("FakeRoom", pointArr.ToArray)
                ' Tagging the polyline with the sentinel id and GewerkID 49 makes it match the
                ' room filters in GetRoomByPoint and the selected-room step of GetRkvIdByPoint.
                fakeRoomGraphObj.RKVId = "000000-000-000-000-000"
                fakeRoomGraphObj.Closed = True
                fakeRoomGraphObj.LayerName = fakeRoomLayerName
                fakeRoomGraphObj.GewerkID = 49 ''STANDARD RAUMTYP
            End If

            Catch ex As Exception
                ' Errors are only logged. If the exception comes after AddPolyLine,
                ' fakeRoomGraphObj is already set and a Room is still returned below.
                TORTERIO.LogHandler.LogError(GetType(Base), "Fehler beim Auslesen des Fakeraums!", ex)
            Finally
                doc.ResumeAE()
            End Try

            ' The Room is built after ResumeAE, from the polyline object that this call created.
            If fakeRoomGraphObj IsNot Nothing Then
                retValue = New TORTERIO.BLL.Baudoku.Room(fakeRoomGraphObj)
            End If
        End If

        Return retValue
    End Function


    ''' <summary>
    ''' Wraps a raw graph object in a Cam360 and resolves its room with all polygon flags False.
    ''' </summary>
    Public Shared Function ZuRaumIdFromElement(ByVal dokuInfo As TORTERIO.BLL.Doku360Info, ByVal base As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase)
        Return ZuRaumIdFromElement(dokuInfo, New TORTERIO.BLL.Baudoku.Cam360(base))
    End Function


    ''' <summary>
    ''' The id is resolved in this order: the zu_raum_id value stored on the element, then a point
    ''' lookup at base.Position, then the sentinel "000000-000-000-000-000". The result is therefore
    ''' never empty, which GetFakeRoom relies on when it tests for the sentinel.
    ''' </summary>
    Public Shared Function ZuRaumIdFromElement(ByVal dokuInfo As TORTERIO.BLL.Doku360Info, ByVal base As TORTERIO.BLL.Baudoku.Cam360, Optional ByVal useGeschossPoly As Boolean = False, Optional ByVal useLiegPoly As Boolean = False, Optional ByVal useObjPoly As Boolean = False) As String
        Dim retValue As String = String.Empty
        ' Elements backed by a graph object take the value from the theme fields of the attached
        ' graph node. Elements without one, such as web data, use their Attributes dictionary.
        If base.GBase IsNot Nothing Then
            Dim grNode As TORTERIO.XMLStructure.TORTERIOGraphNode = base.GBase.AttachedObjects
            If grNode IsNot Nothing Then
                ' The upper-case key "ZU_RAUM_ID" wins over the lower-case one when both are
                ' present.
                If grNode.ThemeFieldValColl.ContainsKey("zu_raum_id".ToUpper) Then
                    retValue = grNode.ThemeFieldValColl("zu_raum_id".ToUpper)
                ElseIf grNode.ThemeFieldValColl.ContainsKey("zu_raum_id") Then
                    retValue = grNode.ThemeFieldValColl("zu_raum_id")
                End If
            End If
        Else
            If base.Attributes?.ContainsKey("zu_raum_id".ToUpper) Then
                retValue = base.Attributes("zu_raum_id".ToUpper)
            ElseIf base.Attributes?.ContainsKey("zu_raum_id") Then
                retValue = base.Attributes("zu_raum_id")
            End If
        End If

        ' In VB a Nothing string compares equal to String.Empty, so a Nothing attribute value also
        ' falls through to the point lookup. useSelectedRoom is not passed, so no dialog can
        ' appear here.
        If retValue = String.Empty Then
            retValue = GetRoomRkvIdByPoint(dokuInfo, base.Position, useGeschossPoly:=useGeschossPoly, useLiegPoly:=useLiegPoly, useObjPoly:=useObjPoly)
        End If


        If retValue = String.Empty Then
            retValue = "000000-000-000-000-000"
        End If
        Return retValue
    End Function


    ''' <summary>
    ''' Resolves an id in up to five steps and stops at the first non-empty result: a room that
    ''' contains the point; a selected room after the user confirms (desktop only); then the nearest
    ''' Geschossflächen, Liegenschaftsplan and Flaechen_DIN_277 areas, each only when its flag is
    ''' set. GewerkId names the step that matched, with Waende used for both room steps, and stays
    ''' Nothing when nothing matched.
    ''' </summary>
    Public Shared Function GetRkvIdByPoint(ByVal dokuInfo As TORTERIO.BLL.Doku360Info, ByVal point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, Optional ByVal baseJumpPoint As TORTERIO.BLL.Baudoku.Cam360 = Nothing, Optional ByVal useGeschossPoly As Boolean = False, Optional ByVal useSelectedRoom As Boolean = False, Optional ByVal useLiegPoly As Boolean = False, Optional ByVal useObjPoly As Boolean = False) As (foundedRkvId As String, GewerkId As Integer?)
        Dim retValue As String = String.Empty
        Dim retGewerk As Integer? = Nothing
        Dim checkPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = point
        ' When a baseJumpPoint is given, its Position replaces point completely.
        If baseJumpPoint IsNot Nothing Then
            checkPoint = baseJumpPoint.Position
        End If

        ' A Nothing check point returns ("", Nothing) without any lookup.
        If checkPoint IsNot Nothing Then
            '' 1. Try - raum anhand punkt ermitteln
            Dim roomList As List(Of TORTERIO.BLL.Baudoku.Room) = GetRoomByPoint(dokuInfo, checkPoint)
            ' When several rooms contain the point, only the first returned by GetRoomByPoint is
            ' used.
            If roomList?.Count > 0 Then
                Dim room As TORTERIO.BLL.Baudoku.Room = roomList(0)
                If room IsNot Nothing Then
                    retValue = room.RKVID
                    If retValue <> String.Empty Then
                        retGewerk = TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Waende
                    End If
                End If
            End If

            If retValue = String.Empty Then
                '' 2. selektierten Raum verwenden
                If useSelectedRoom AndAlso retValue = String.Empty AndAlso dokuInfo.IsWeb = False Then
                    Dim doc = TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
                    ' Only polylines with GewerkID 49 that are currently selected count. The
                    ' dialog appears only when exactly one of them is selected, and No leaves the
                    ' id empty so the later steps still run.
                    Dim currentList = (From tElement As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In doc.GetGraphElementsByType(GetType(TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine), True)
                                       Select tElement
                                       Where tElement.GewerkID = 49 AndAlso tElement.Selected).ToList
                    If currentList?.Count = 1 Then
                        If MsgBox("Möchten Sie den selektierten Raum verwenden?", MsgBoxStyle.YesNo + MsgBoxStyle.Question,
                                  "selektierter Raum ...") = MsgBoxResult.Yes Then
                            retValue = currentList(0).RKVId
                            If retValue <> String.Empty Then
                                retGewerk = TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Waende
                            End If
                        End If
                    End If
                End If

                '' 3. Geschossflächen
                If useGeschossPoly AndAlso retValue = String.Empty Then
                    ' Each area step picks the nearest polygon of that gewerk, even when the point
                    ' lies outside it (see GetRkvIdFromGewerk).
                    retValue = GetRkvIdFromGewerk(dokuInfo, checkPoint, TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Geschossflaechen)
                    If retValue <> String.Empty Then
                        retGewerk = TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Geschossflaechen
                    End If
                End If

                If useLiegPoly AndAlso retValue = String.Empty Then
                    retValue = GetRkvIdFromGewerk(dokuInfo, checkPoint, TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Liegenschaftsplan)
                    If retValue <> String.Empty Then
                        retGewerk = TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Liegenschaftsplan
                    End If
                End If

                If useObjPoly AndAlso retValue = String.Empty Then
                    retValue = GetRkvIdFromGewerk(dokuInfo, checkPoint, TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Flaechen_DIN_277)
                    If retValue <> String.Empty Then
                        retGewerk = TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Flaechen_DIN_277
                    End If
                End If
            End If

        End If

        ' The tuple element names foundedRkvId and GewerkId are the ones callers read, for example
        ' GetRoomRkvIdByPoint.
        Return (retValue, retGewerk)
    End Function

    ''' <summary>
    ''' Holt die Raum-Id von einem Punkt
    ''' </summary>
    ''' <param name="point">zum startpunkt der suche</param>
    ''' <param name="baseJumpPoint">Wird die SuchFunktion in Meldungsverfolgung aufgerufen ....</param>
    ''' <param name="useGeschossPoly">Wenn beim raumauslesen die Geschossflächen aus der Geschosszeichnung verwendet werden soll</param>
    Public Shared Function GetRoomRkvIdByPoint(ByVal dokuInfo As TORTERIO.BLL.Doku360Info, ByVal point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, Optional ByVal baseJumpPoint As TORTERIO.BLL.Baudoku.Cam360 = Nothing, Optional ByVal useGeschossPoly As Boolean = False, Optional ByVal useSelectedRoom As Boolean = False, Optional ByVal useLiegPoly As Boolean = False, Optional ByVal useObjPoly As Boolean = False) As String
        ' Same lookup as GetRkvIdByPoint, but the gewerk part of the result is dropped.
        Return GetRkvIdByPoint(dokuInfo, point, baseJumpPoint, useGeschossPoly, useSelectedRoom, useLiegPoly, useObjPoly).foundedRkvId
    End Function


    ''' <summary>
    ''' Returns the rooms that contain the point as a List of Room. On the desktop, every hit
    ''' polyline with GewerkID 49 is returned. On the web, at most the first room that contains the
    ''' point is returned.
    ''' </summary>
    Public Shared Function GetRoomByPoint(ByVal dokuInfo As TORTERIO.BLL.Doku360Info, ByVal point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
        Dim retValue As New List(Of TORTERIO.BLL.Baudoku.Room)

        If dokuInfo.IsWeb = False Then
            '' für Desktop Version der Baudoku
            Dim searchPoint As PointF = TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.TransformPoint(point)
            ' The plan point is first turned into the PointF that the hit test expects, and then
            ' every graph element at that position is collected.
            Dim foundElementList = TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GetGraphElementsByPoint(searchPoint,
                                                                                                                      Nothing,
                                                                                                                      True,
                                                                                                                      False,
                                                                                                                      False,
                                                                                                                      -1)
            ' An empty or Nothing hit list leaves the result as an empty list, never Nothing.
            If foundElementList IsNot Nothing AndAlso foundElementList.Count > 0 Then
                retValue = (From tElement As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In foundElementList
                            Select tElement
                            Where tElement.GewerkID = 49
                            Select New TORTERIO.BLL.Baudoku.Room(CType(tElement, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine))).ToList
            End If
        Else
            '' WEB Version der Baudoku
            If dokuInfo.Rooms?.Count > 0 Then
                For Each r In dokuInfo.Rooms.Values
                    Dim hasPoint As Boolean? = r.Points?.Count > 0
                    ' Rooms with no points are skipped, because `r.Points?.Count > 0` is Nothing
                    ' or False and GetValueOrDefault turns that into False. Only a PointInArea
                    ' result of exactly 1 counts as a hit.
                    If hasPoint.GetValueOrDefault() AndAlso TORTERIO.TORTERIO2DEngine.Math.Math.PointInArea(point, r.Points.ToArray) = 1 Then
                        retValue.Add(r)
                        Exit For
                    End If
                Next
            End If
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Picks the area of the given gewerk nearest to the point and returns its RKVID, or an empty
    ''' string when the plan has no area of that gewerk. The point does not have to lie inside the
    ''' area.
    ''' </summary>
    Public Shared Function GetRkvIdFromGewerk(ByVal dokuInfo As TORTERIO.BLL.Doku360Info, ByVal point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, gerwerkId As TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds) As String
        Dim retValue As String = String.Empty

        ' GetAllPlanPolyLines returns every polyline on the desktop and only the six listed gewerk
        ' ids on the web, so the gewerk filter below is what narrows the list.
        Dim fromRkvElementList = Base.GetAllPlanPolyLines(dokuInfo)
        If fromRkvElementList?.Count > 0 Then
            Dim selectedList = From tElement As TORTERIO.BLL.Baudoku.Room In fromRkvElementList
                               Select tElement
                               Where tElement.GewerkID = gerwerkId
            ' With one candidate, its id is returned without measuring any distance.
            If selectedList IsNot Nothing AndAlso selectedList.Count > 0 Then
                '' wenn eine Raum in der Liste ist, dann wird 
                If selectedList.Count = 1 AndAlso selectedList.ElementAtOrDefault(0) IsNot Nothing Then
                    retValue = selectedList.ElementAtOrDefault(0).RKVID
                Else
                    ' Distance is measured from the point to the closest vertex of each polygon,
                    ' not to its edges. Example: point (0,0), room A with vertices (3,4) and
                    ' (10,0) scores 5, and room B with vertex (0,6) scores 6, so A is chosen. A
                    ' room with no points keeps Double.MaxValue.
                    Dim distList As New Dictionary(Of TORTERIO.BLL.Baudoku.Room, Double)
                    For Each room In selectedList
                        If distList.ContainsKey(room) = False Then
                            distList.Add(room, Double.MaxValue)
                        End If
                        For Each tPoint In room.Points
                            distList(room) = Math.Min(TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(point, tPoint), distList(room))
                        Next
                    Next

                    ' On a tie, FirstOrDefault takes the first of the tied rooms in dictionary
                    ' order.
                    Dim returnItem = (From tItem In distList Where distList.Values.Min = tItem.Value Select tItem).FirstOrDefault

                    retValue = returnItem.Key.RKVID
                End If
            End If
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Collects area polylines as Room objects. On the desktop this is every polyline in the plan,
    ''' whatever its gewerk. On the web it is the six gewerk ids listed below, appended in that
    ''' order.
    ''' </summary>
    Public Shared Function GetAllPlanPolyLines(ByVal dokuInfo As TORTERIO.BLL.Doku360Info) As List(Of TORTERIO.BLL.Baudoku.BaseElement)
        Dim retValue As New List(Of TORTERIO.BLL.Baudoku.BaseElement)
        If dokuInfo.IsWeb = False Then
            Dim elementHashList = TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GetGraphElementsByType(GetType(TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine), True)
            If elementHashList IsNot Nothing AndAlso elementHashList.Count > 0 Then
                For Each element As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In elementHashList
                    retValue.Add(New TORTERIO.BLL.Baudoku.Room(CType(element, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine)))
                Next
            End If
        Else
            Dim gewerkList As New List(Of Integer)
            gewerkList.Add(88) '' F_FLAECHEN_DIN_277
            gewerkList.Add(61) '' GESCHOSSFLAECHEN
            gewerkList.Add(62) '' LIEGENSCHAFTSPLAN

            gewerkList.Add(46) '' ANGEBAUTE BAUTEILE
            gewerkList.Add(47) '' FUNKTIONSSTELLE

            gewerkList.Add(49) '' RAUMKONTUR_RAUMLUFT_GEOM
            ' Each gewerk is requested separately, and empty or Nothing results are skipped, so
            ' the list never holds Nothing entries from this loop.
            For Each gewerkId In gewerkList
                Dim webList As List(Of TORTERIO.BLL.Baudoku.Room) = TORTERIO.BLL.FMWebPlan.GetAreas(dokuInfo.DS, dokuInfo.ProjectID, gewerkId, Nothing)

                If webList IsNot Nothing AndAlso webList.Count > 0 Then
                    retValue.AddRange(webList)
                End If
            Next
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Collects 360° camera points. On the desktop these are graph objects with GewerkID 1001 whose
    ''' block name passes Check360KameraBlockName. On the web they are the rows of the project's
    ''' camera table.
    ''' </summary>
    Public Shared Function GetAllPlan360Cams(ByVal dokuInfo As TORTERIO.BLL.Doku360Info) As List(Of TORTERIO.BLL.Baudoku.Cam360)

        Dim retValue As New List(Of TORTERIO.BLL.Baudoku.Cam360)
        If dokuInfo.IsWeb = False Then
            ' And, unlike AndAlso, also runs the block-name check for objects whose GewerkID is
            ' not 1001. Only objects that pass both checks are kept.
            retValue = (From basePanoPoint As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                        Where basePanoPoint.GewerkID = 1001 And TORTERIO.BLL.Baudoku.Base.Check360KameraBlockName(basePanoPoint.BlockName)
                        Select New TORTERIO.BLL.Baudoku.Cam360(basePanoPoint)).ToList
        Else
            Dim webDt = TORTERIO.BLL.FMWebPlan.GetCam360PointsDt(dokuInfo.DS, dokuInfo.ProjectID)
            If webDt?.Rows.Count > 0 Then
                ' CleanCamPoints is called on the table before GetCams360 turns its rows into
                ' Cam360 objects. A Nothing or empty table leaves an empty list.
                Markup.Core.DBLayer.CleanCamPoints(dokuInfo.DS, dokuInfo.ProjectID, webDt)
                retValue = TORTERIO.BLL.FMWebPlan.GetCams360(dokuInfo.DS, webDt)
            End If
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Returns the polylines with GewerkID 47 as Room objects. The same id is requested from the
    ''' web data source when dokuInfo.IsWeb is set.
    ''' </summary>
    Public Shared Function GetAllPlanDoors(ByVal dokuInfo As TORTERIO.BLL.Doku360Info) As List(Of TORTERIO.BLL.Baudoku.Room)

        Dim retValue As New List(Of TORTERIO.BLL.Baudoku.Room)
        If dokuInfo.IsWeb = False Then
            ' The TypeOf test comes first under AndAlso, so CType is only reached for real
            ' polylines.
            retValue = (From baseDoor As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                        Where TypeOf baseDoor Is TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine AndAlso
                              baseDoor.GewerkID = 47
                        Select New TORTERIO.BLL.Baudoku.Room(CType(baseDoor, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine))).ToList
        Else
            retValue = TORTERIO.BLL.FMWebPlan.GetAreas(dokuInfo.DS, dokuInfo.ProjectID, 47, Nothing)
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Returns the areas with gewerk 61, 62 and 88 as Room objects. These are the areas
    ''' GetRoomsFromCurrentPlan adds next to the real rooms.
    ''' </summary>
    Public Shared Function GetAllPlanOtherAreas(ByVal dokuInfo As TORTERIO.BLL.Doku360Info) As List(Of TORTERIO.BLL.Baudoku.Room)
        Dim retValue As New List(Of TORTERIO.BLL.Baudoku.Room)

        If dokuInfo.IsWeb = False Then
            ' On the desktop the result follows the order of GraphObjects, not the order of the
            ' ids.
            retValue = (From baseRoom As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                        Where TypeOf baseRoom Is TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine AndAlso
                              (baseRoom.GewerkID = 61 OrElse baseRoom.GewerkID = 62 OrElse baseRoom.GewerkID = 88)
                        Select New TORTERIO.BLL.Baudoku.Room(CType(baseRoom, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine))).ToList
        Else
            ' On the web each gewerk is fetched on its own and appended in the order 61, 62, 88,
            ' skipping Nothing or empty lists.
            Dim geschossList = TORTERIO.BLL.FMWebPlan.GetAreas(dokuInfo.DS, dokuInfo.ProjectID, 61, Nothing)
            Dim liegenList = TORTERIO.BLL.FMWebPlan.GetAreas(dokuInfo.DS, dokuInfo.ProjectID, 62, Nothing)
            Dim objList = TORTERIO.BLL.FMWebPlan.GetAreas(dokuInfo.DS, dokuInfo.ProjectID, 88, Nothing)

            If geschossList?.Count > 0 Then
                retValue.AddRange(geschossList)
            End If
            If liegenList?.Count > 0 Then
                retValue.AddRange(liegenList)
            End If
            If objList?.Count > 0 Then
                retValue.AddRange(objList)
            End If
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Collects defect markers, which on the desktop are script icons whose handler is named
    ''' "BAUDOKU_MANGEL", each wrapped as a Cam360.
    ''' </summary>
    Public Shared Function GetAllPlanMaengel(ByVal dokuInfo As TORTERIO.BLL.Doku360Info) As List(Of TORTERIO.BLL.Baudoku.Cam360)

        Dim retValue As New List(Of TORTERIO.BLL.Baudoku.Cam360)
        If dokuInfo.IsWeb = False Then
            ' The GraphObjectType check comes first under AndAlso, so the cast to ISHGScriptIcon
            ' is only made for script icons.
            retValue = (From basePanoPoint As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                        Where basePanoPoint.GraphObjectType = TORTERIO.TORTERIO2DEngine.GraphObjectType.GTScripticon AndAlso
                              CType(basePanoPoint, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGScriptIcon).ScriptHandler.Name = "BAUDOKU_MANGEL"
                        Select New TORTERIO.BLL.Baudoku.Cam360(basePanoPoint)).ToList
        Else
            retValue = TORTERIO.BLL.FMBauDoku.MangelPosition.GetWebPlanMaengel(dokuInfo.DS, dokuInfo.ProjectID)
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Collects DOX elements, which on the desktop are script icons whose handler is named
    ''' "DOX_GENERIC". On the web they come from FMBauDokuCore.GetDoxPositions.
    ''' </summary>
    Public Shared Function GetAllPlanDoxElements(ByVal dokuInfo As TORTERIO.BLL.Doku360Info) As List(Of TORTERIO.BLL.Baudoku.Cam360)
        Dim retValue As New List(Of TORTERIO.BLL.Baudoku.Cam360)
        If dokuInfo.IsWeb = False Then
            retValue = (From baseDoxPoint As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                        Where baseDoxPoint.GraphObjectType = TORTERIO.TORTERIO2DEngine.GraphObjectType.GTScripticon AndAlso
                              CType(baseDoxPoint, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGScriptIcon).ScriptHandler.Name = "DOX_GENERIC"
                        Select New TORTERIO.BLL.Baudoku.Cam360(baseDoxPoint)).ToList
        Else
            retValue = FMBauDokuCore.GetDoxPositions(dokuInfo.DS, dokuInfo)
        End If
        Return retValue
    End Function


    ''' <summary>
    ''' The room height falls back to 3.0 when no "RAUMHOEHE" or "raumhoehe" value is set or the
    ''' value is blank or does not parse.
    ''' </summary>
    Public Shared Function GetRaumHoeheFromElement(ByVal base As TORTERIO.BLL.Baudoku.Room) As Double
        Dim retValue As Double = 3.0
        Dim strValue As String = ""

        ' As in ZuRaumIdFromElement, the graph node's theme fields are read when a graph object
        ' exists, and the upper-case key wins over the lower-case one.
        If base.GBase IsNot Nothing Then
            Dim grNode As TORTERIO.XMLStructure.TORTERIOGraphNode = base.GBase.AttachedObjects
            If grNode IsNot Nothing Then
                If grNode.ThemeFieldValColl.ContainsKey("raumhoehe".ToUpper) Then
                    strValue = grNode.ThemeFieldValColl("raumhoehe".ToUpper)
                ElseIf grNode.ThemeFieldValColl.ContainsKey("raumhoehe") Then
                    strValue = grNode.ThemeFieldValColl("raumhoehe")
                End If
            End If
        Else
            If base.Attributes?.ContainsKey("raumhoehe".ToUpper) Then
                strValue = base.Attributes("raumhoehe".ToUpper)
            ElseIf base.Attributes?.ContainsKey("raumhoehe") Then
                strValue = base.Attributes("raumhoehe")
            End If
        End If

        If Not String.IsNullOrWhiteSpace(strValue) Then
            ' A height that cannot be parsed keeps 3.0. Parsing uses the current culture's decimal
            ' separator.
            Dim parsedValue As Double
            If Double.TryParse(strValue, parsedValue) Then retValue = parsedValue
        End If

        Return retValue
    End Function


    ''' <summary>
    ''' Finds the inner room id from "zu_raum_innen", then "zu_raum_id_innen" (upper-case key first
    ''' each time), then a point lookup. Unlike ZuRaumIdFromElement there is no sentinel, so an
    ''' empty string comes back when nothing matches.
    ''' </summary>
    Public Shared Function ZuRaumIdInnenFromElement(ByVal dokuInfo As TORTERIO.BLL.Doku360Info, ByVal base As TORTERIO.BLL.Baudoku.BaseElement) As String
        Dim retValue As String = String.Empty
        If base.GBase IsNot Nothing Then
            Dim grNode As TORTERIO.XMLStructure.TORTERIOGraphNode = base.GBase.AttachedObjects
            If grNode IsNot Nothing Then
                If grNode.ThemeFieldValColl.ContainsKey("zu_raum_innen".ToUpper) Then
                    retValue = grNode.ThemeFieldValColl("zu_raum_innen".ToUpper)
                ElseIf grNode.ThemeFieldValColl.ContainsKey("zu_raum_innen") Then
                    retValue = grNode.ThemeFieldValColl("zu_raum_innen")
                End If

                ' The second key is read only when the first gave no value, so "zu_raum_innen"
                ' takes precedence even when both keys are present.
                If retValue = String.Empty Then
                    If grNode.ThemeFieldValColl.ContainsKey("zu_raum_id_innen".ToUpper) Then
                        retValue = grNode.ThemeFieldValColl("zu_raum_id_innen".ToUpper)
                    ElseIf grNode.ThemeFieldValColl.ContainsKey("zu_raum_id_innen") Then
                        retValue = grNode.ThemeFieldValColl("zu_raum_id_innen")
                    End If
                End If
            End If
        Else
            If base.Attributes?.ContainsKey("zu_raum_innen".ToUpper) Then
                retValue = base.Attributes("zu_raum_innen".ToUpper)
            ElseIf base.Attributes?.ContainsKey("zu_raum_innen") Then
                retValue = base.Attributes("zu_raum_innen")
            End If

            If retValue = String.Empty Then
                If base.Attributes?.ContainsKey("zu_raum_id_innen".ToUpper) Then
                    retValue = base.Attributes("zu_raum_id_innen".ToUpper)
                ElseIf base.Attributes?.ContainsKey("zu_raum_id_innen") Then
                    retValue = base.Attributes("zu_raum_id_innen")
                End If
            End If
        End If

        ' The point lookup uses only the defaults, so it checks rooms that contain the point, with
        ' no area fallbacks and no dialog.
        If retValue = String.Empty Then
            retValue = GetRoomRkvIdByPoint(dokuInfo, base.Position)
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Mirror of ZuRaumIdInnenFromElement for the outer side, using "zu_raum_aussen", then
    ''' "zu_raum_id_aussen", then the point lookup. It may also return an empty string.
    ''' </summary>
    Public Shared Function ZuRaumIdAussenFromElement(ByVal dokuInfo As TORTERIO.BLL.Doku360Info, ByVal base As TORTERIO.BLL.Baudoku.BaseElement) As String
        Dim retValue As String = String.Empty
        If base.GBase IsNot Nothing Then
            Dim grNode As TORTERIO.XMLStructure.TORTERIOGraphNode = base.GBase.AttachedObjects
            If grNode IsNot Nothing Then
                If grNode.ThemeFieldValColl.ContainsKey("zu_raum_aussen".ToUpper) Then
                    retValue = grNode.ThemeFieldValColl("zu_raum_aussen".ToUpper)
                ElseIf grNode.ThemeFieldValColl.ContainsKey("zu_raum_aussen") Then
                    retValue = grNode.ThemeFieldValColl("zu_raum_aussen")
                End If

                If retValue = String.Empty Then
                    If grNode.ThemeFieldValColl.ContainsKey("zu_raum_id_aussen".ToUpper) Then
                        retValue = grNode.ThemeFieldValColl("zu_raum_id_aussen".ToUpper)
                    ElseIf grNode.ThemeFieldValColl.ContainsKey("zu_raum_id_aussen") Then
                        retValue = grNode.ThemeFieldValColl("zu_raum_id_aussen")
                    End If
                End If
            End If
        Else
            If base.Attributes?.ContainsKey("zu_raum_aussen".ToUpper) Then
                retValue = base.Attributes("zu_raum_aussen".ToUpper)
            ElseIf base.Attributes?.ContainsKey("zu_raum_aussen") Then
                retValue = base.Attributes("zu_raum_aussen")
            End If

            If retValue = String.Empty Then
                If base.Attributes?.ContainsKey("zu_raum_id_aussen".ToUpper) Then
                    retValue = base.Attributes("zu_raum_id_aussen".ToUpper)
                ElseIf base.Attributes?.ContainsKey("zu_raum_id_aussen") Then
                    retValue = base.Attributes("zu_raum_id_aussen")
                End If
            End If
        End If

        If retValue = String.Empty Then
            retValue = GetRoomRkvIdByPoint(dokuInfo, base.Position)
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Same nearest-vertex choice as GetRkvIdFromGewerk, but it works on the given document instead
    ''' of the current one and returns the polyline itself. Returns Nothing when no polyline has
    ''' that gewerk.
    ''' </summary>
    Public Shared Function GetPolyFromGewerk(ByVal point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByVal doc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument, ByVal gerwerkId As TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds) As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine
        Dim retValue As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine = Nothing
        ' Only polylines are fetched, so the typed range variable in the query below can treat
        ' each entry as ISHGPolyLine.
        Dim pPolys As TORTERIO.TORTERIOCollections.TORTERIOHashArrayList = doc.GetGraphElementsByType(GetType(TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine), True)

        If pPolys IsNot Nothing AndAlso pPolys.Count > 0 Then
            Dim selectedList = From tElement As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine In pPolys
                               Select tElement
                               Where tElement.GewerkID = gerwerkId
            If selectedList IsNot Nothing AndAlso selectedList.Count > 0 Then
                '' wenn eine Raum in der Liste ist, dann wird 
                If selectedList.Count = 1 AndAlso selectedList.ElementAtOrDefault(0) IsNot Nothing Then
                    retValue = selectedList.ElementAtOrDefault(0)
                Else
                    Dim distList As New Dictionary(Of TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine, Double)
                    For Each room In selectedList
                        If distList.ContainsKey(room) = False Then
                            distList.Add(room, Double.MaxValue)
                        End If
                        For Each tPoint In room.Points
                            distList(room) = Math.Min(TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(point, tPoint), distList(room))
                        Next
                    Next

                    ' Ties go to the first tied polyline in dictionary order, as in
                    ' GetRkvIdFromGewerk.
                    Dim returnItem = (From tItem In distList Where distList.Values.Min = tItem.Value Select tItem).FirstOrDefault

                    retValue = returnItem.Key
                End If
            End If
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Finds the first time, starting at startDate, that is not yet a key in imageDic. Example:
    ''' with 10:00:00 and 10:00:01 taken and a Nothing step, 10:00:00 gives 10:00:02. Each taken
    ''' slot adds one level of recursion.
    ''' </summary>
    Private Shared Function GetNewDateForImage(ByVal imageDic As SortedDictionary(Of Date, BauFoto360), ByVal startDate As DateTime, ByVal dateAdd As TimeSpan) As Date
        Dim retValue = startDate
        If imageDic.ContainsKey(retValue) = True Then
            ' Assigning Nothing to a TimeSpan gives TimeSpan.Zero, so a Nothing or zero step
            ' becomes one second. A zero step would otherwise test the same date again without
            ' end.
            If dateAdd = Nothing Then
                dateAdd = New TimeSpan(0, 0, 1)
            End If
            ' Later steps are always one second, whatever first step was passed in.
            retValue = GetNewDateForImage(imageDic, retValue.Add(dateAdd), New TimeSpan(0, 0, 1))
            Return retValue
        End If
        Return retValue
    End Function

    ''' <summary>
    ''' Builds a dictionary of photos sorted by capture date. A photo without FotoDate takes its
    ''' date from EXIF, and that date is written back to the photo.
    ''' </summary>
    Public Shared Function ReadImagesAndSort(ByVal files As List(Of BauFoto360), ByVal deleteSameDate As Boolean) As SortedDictionary(Of Date, BauFoto360)
        Dim retValue As New SortedDictionary(Of Date, BauFoto360)

        Try
            For Each tImage In files
                Dim newDate = tImage.FotoDate
                ' Only a missing FotoDate triggers the EXIF read. A date already set is kept even
                ' when it is shared with another photo.
                If newDate Is Nothing Then
                    newDate = ExifReader.GetImageDate(tImage.FotoPath)
                    tImage.FotoDate = newDate
                End If

                ' When duplicates are kept, the photo is moved to the next free second and
                ' FotoDate is updated, so the dictionary key and the photo's date stay the same.
                If deleteSameDate = False Then
                    newDate = GetNewDateForImage(retValue, CType(newDate, Date), Nothing)

                    tImage.FotoDate = newDate

                    retValue.Add(CType(newDate, Date), tImage)
                Else
                    ' When duplicates are dropped, the first photo in list order keeps its date,
                    ' and the file of each later photo with the same date is deleted from disk.
                    If retValue.ContainsKey(CType(newDate, Date)) = False Then
                        retValue.Add(CType(newDate, Date), tImage)
                    Else
                        ' A failed delete is ignored. The photo is simply left out of the result.
                        Try
                            IO.File.Delete(tImage.FotoPath)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
        Catch ex As Exception
            ' An exception in the loop stops the remaining photos from being processed. The
            ' dictionary is still returned with the photos added so far.
            TORTERIO.LogHandler.LogError(GetType(Base), "Fehler in ReadImagesAndSort" & vbNewLine & ex.Message, ex)
        End Try

        Return retValue
    End Function


End Class
