Imports Baudokumentation.Core
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure

''' <summary>Line of sight (WhereInfoPoint) and door navigation (GetDoorNavPoint, GetPannellumCams).</summary>
Public Class VisibilityTests

    ''' <summary>
    ''' Coordinates arrive as flat x, y pairs, so Area("A", 0, 0, 5.9, 0, ...) adds the points (0,
    ''' 0) and then (5.9, 0), in that order. GewerkID is fixed at 49 for every test room.
    ''' </summary>
    Private Shared Function Area(id As String, ParamArray xy() As Double) As Room
        Dim r = New Room With {.RKVID = id, .GewerkID = 49}
        For i = 0 To xy.Length - 1 Step 2
            r.Points.Add(New TORTERIOPoint(xy(i), xy(i + 1)))
        Next
        Return r
    End Function

    Private Shared Function WebInfo(type As FMBauDoku.Export360Type, ParamArray rooms() As Room) As Doku360Info
        ' ToDictionary keys the rooms by RKVID and throws on a repeated id, so rooms passed in one
        ' call need distinct ids.
        Dim info = New Doku360Info With {.IsWeb = True, .ExportType = type, .Rooms = rooms.ToDictionary(Function(r) r.RKVID)}
        info.SetDatasource(New TORTERIODataSource(New DataSet))
        Return info
    End Function

    Private Shared Function Cam(x As Double, y As Double) As Cam360
        Return New Cam360(New TORTERIOPoint(x, y))
    End Function

    <Fact>
    Public Sub FullExportUsesTheDistanceAlone()
        Dim info = WebInfo(FMBauDoku.Export360Type.Full)
        ' No rooms are passed for a Full export. The test expects a pass at distance 50 against
        ' 9.99 and a fail at distance 1 against 10, so targets nearer than the given distance are
        ' rejected.
        Assert.True(Export360.WhereInfoPoint(Cam(0, 0), Cam(50, 0), info, info.CombinedRooms, 9.99))
        Assert.False(Export360.WhereInfoPoint(Cam(0, 0), Cam(1, 0), info, info.CombinedRooms, 10))
    End Sub

    <Fact>
    Public Sub WallsBetweenRoomsHideAnOpenLineShows()
        ' Room A ends at x 5.9 and room B starts at x 6.1, which leaves a strip 0.2 wide that lies
        ' in neither room.
        Dim info = WebInfo(FMBauDoku.Export360Type.RkvView, Area("A", 0, 0, 5.9, 0, 5.9, 5, 0, 5), Area("B", 6.1, 0, 12, 0, 12, 5, 6.1, 5))
        ' The line at y 2.5 from x 3 to x 9 crosses that strip and is expected to be hidden. The
        ' next line stays inside A and is about 2.5 long, which is above the limit of 2.
        Assert.False(Export360.WhereInfoPoint(Cam(3, 2.5), Cam(9, 2.5), info, info.CombinedRooms, 6, info.Rooms))
        Assert.True(Export360.WhereInfoPoint(Cam(3, 2.5), Cam(1, 1), info, info.CombinedRooms, 2, info.Rooms))
        ' No rooms: nothing is visible.
        Assert.False(Export360.WhereInfoPoint(Cam(3, 2.5), Cam(1, 1), info, info.CombinedRooms, 2, New Dictionary(Of String, Room)))
    End Sub

    <Fact>
    Public Sub DoorCornerWithinDoorDistIsSeen()
        ' The line from (3.5, 1) to (3.5, 4) leaves room A through a notch and comes back: two hits on A.
        Dim notched = Area("A", 0, 0, 4, 0, 4, 2, 3, 2, 3, 3, 4, 3, 4, 5, 0, 5)
        Dim door = Area("T", 10, 10, 11, 10, 11, 11, 10, 11)
        Dim info = WebInfo(FMBauDoku.Export360Type.RkvView, notched, door)
        Dim isDoorCorner As Boolean
        ' This call, with the last flag False, and the next call, made before DoorDist is set,
        ' both expect the target to be hidden.
        Assert.False(Export360.WhereInfoPoint(Cam(3.5, 1), Cam(3.5, 4), info, info.CombinedRooms, 0, info.Rooms, "T", True, isDoorCorner, False))
        Assert.False(Export360.WhereInfoPoint(Cam(3.5, 1), Cam(3.5, 4), info, info.CombinedRooms, 0, info.Rooms, "T", True, isDoorCorner, True))
        Assert.False(isDoorCorner)
        info.DoorDist = 2 ' the farther hit lies 2 from the door point
        ' Once DoorDist is 2, the same line is accepted, and isDoorCorner, passed by reference,
        ' comes back True.
        Assert.True(Export360.WhereInfoPoint(Cam(3.5, 1), Cam(3.5, 4), info, info.CombinedRooms, 0, info.Rooms, "T", True, isDoorCorner, True))
        Assert.True(isDoorCorner)
    End Sub

    <Fact>
    Public Sub DoorLeadsToTheNearestCameraBehindItWhichGetsNoDirectHotspot()
        Dim ds As TORTERIODataSource = Nothing
        Dim info = Sample.DesktopInfo(ds)
        info.ExportType = FMBauDoku.Export360Type.Full
        Dim doc = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
        ' A camera block at (11, 4) is added to the shared graph document under key K4, so that a
        ' camera sits behind the door.
        doc.GraphObjects.Add(New TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGGroupInstance With {
            .Key = "K4", .RKVId = "100200-001-001-001-904", .GewerkID = 1001, .BlockName = "KAMERA360", .InsertPoint = New TORTERIOPoint(11, 4)}, "K4")
        Dim k1 = New Cam360(CType(doc.GraphObjects("K1"), TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase))

        Dim doors = Export360.GetDoorNavPoint(k1, Nothing, info)
        Dim door = doors(K2)
        Assert.Equal(HotSpotType.Door, door.HotSpot.type)
        ' The door hotspot angle is compared with 90 to six decimal places.
        Assert.Equal(90, door.HotSpot.angle, 6)
        Assert.Equal("Raum: 1.02" & vbNewLine & "Flur", door.HotSpot.description)
        ' The door holds the added camera, found by its RKVId.
        Assert.True(door.ContainsCam("100200-001-001-001-904"))

        Dim spots = Export360.GetPannellumCams(k1, info)
        Assert.Equal({(K2, HotSpotType.Door)}, spots.Select(Function(h) (h.key, h.type)))
        ' With door navigation on, only the door entry is listed. With it off, the added camera
        ' gets its own Cam360 hotspot, listed before the other entry.
        info.IsDoorNav = False
        spots = Export360.GetPannellumCams(k1, info)
        Assert.Equal({("100200-001-001-001-904", HotSpotType.Cam360), (K2, HotSpotType.Cam360)}, spots.Select(Function(h) (h.key, h.type)))
    End Sub

End Class
