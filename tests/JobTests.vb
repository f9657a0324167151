Imports Baudokumentation.Core
Imports Newtonsoft.Json
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.XMLStructure

''' <summary>One test a job of JOBS.md, on the sample as the example joins it.</summary>
Public Class JobTests

    ''' <summary>
    ''' The tour data is checked as plain text by counting substrings, so the exact spacing the
    ''' writers emit, such as " : " between key and value, is part of what this test pins down.
    ''' </summary>
    <Fact>
    Public Sub Job1_ExportWritesTheTour()
        Dim dest = Sample.Export()
        Dim main = Dokumentation360.FolderMain(dest)
        Assert.True(File.Exists(Path.Combine(main, "index.html")))
        Dim data = File.ReadAllText(Dokumentation360.File360_Data(dest))
        ' One scene a photo, each camera's newest photo first and linked to the older one.
        Assert.Equal(4, Sample.Count(data, """panorama"" : Foto"))
        ' Photo variables are numbered with three digits in scene order, so K1's 2024 photo, shown
        ' first, is Foto000 and its 2023 photo is Foto001.
        Assert.Contains("var Foto000 =  imagePath + ""/11_k1_2024.jpg""", data)
        Assert.Contains("var Foto001 =  imagePath + ""/12_k1_2023.jpg""", data)
        ' The older scene's id is the camera id plus "-1"; the test only checks that both links
        ' occur, not which scene holds them.
        Assert.Contains("""left"" : """ & K1 & "-1""", data)
        Assert.Contains("""right"" : """ & K1 & """", data)
        ' Door from K1 to K2, element with its document and symbol, jump point K2 -> K3.
        Assert.Contains("marker_door", data)
        Assert.Contains("""URL"" : ""doc/20_Wartungsplan.txt""", data)
        Assert.Contains("dox_element SYM_FEUERLOESCHER", data)
        ' \s+ allows any spaces or line breaks between the fields, but their order hid, type,
        ' sceneId is fixed.
        Assert.Matches("""hid"" : ""DOX-0002"",\s+""type"" : ""scene"",\s+""sceneId"" : """ & K3 & """", data)
        Dim plan = File.ReadAllText(Dokumentation360.FilePlan_Data(dest))
        ' Count finds non-overlapping matches: one defect placed on a camera photo, four plan
        ' defects and two elements.
        Assert.Equal(1, Sample.Count(plan, """type"" : ""cameramangel"""))
        Assert.Contains("Steckdose fehlt", plan)
        Assert.Equal(4, Sample.Count(plan, """type"" : ""mangel"""))
        Assert.Equal(2, Sample.Count(plan, """type"" : ""element"""))
        ' Compared as exact text, spaces around the colon included, whereas the plan list below is
        ' expected without spaces.
        Assert.Equal("{""SYM_FEUERLOESCHER"" : ""SYM_FEUERLOESCHER.png""}", File.ReadAllText(Dokumentation360.FileSymbol_Data(dest)))
        Assert.True(File.Exists(Path.Combine(Dokumentation360.FolderImg(dest), "SYM_FEUERLOESCHER.png")))
        Assert.True(File.Exists(Path.Combine(Dokumentation360.FolderDoc(dest), "20_Wartungsplan.txt")))
        Assert.Equal(4, Directory.GetFiles(Path.Combine(main, "images")).Length)
        Assert.True(File.Exists(Path.Combine(Dokumentation360.FolderStartPage(dest), "logoLeft.png")))
        Assert.True(File.Exists(Path.Combine(Dokumentation360.FolderStartPage(dest), "liegenschaft.jpg")))
        Assert.Equal("{""plaene"":[""plan""]}", File.ReadAllText(Dokumentation360.FilePlanJson(dest)))
        Assert.True(File.Exists(Path.Combine(Dokumentation360.FolderPlan(dest), "plan", "viewInfo.json")))
        For Each f In {Dokumentation360.FileMangel(dest), Dokumentation360.FileMangelPositions(dest),
                       Dokumentation360.FileMaengelAdditionalInfo(dest), Dokumentation360.FileDoku360Info(dest)}
            Assert.True(File.Exists(f), f)
        Next
        ' Exporting again into the same folder, where the document and the symbol image already stand.
        File.Delete(Dokumentation360.FileSymbol_Data(dest))
        ' Because the symbol file was deleted, the next assertion shows that the second run into
        ' the same folder writes it again, while the document and symbol image copied by the first
        ' run stay in place.
        Sample.Export(dest:=dest)
        Assert.Equal("{""SYM_FEUERLOESCHER"" : ""SYM_FEUERLOESCHER.png""}", File.ReadAllText(Dokumentation360.FileSymbol_Data(dest)))
    End Sub

    <Fact>
    Public Sub Job1_MissingTemplateGivesTheMessageAndWritesNothing()
        Dim ds As TORTERIODataSource = Nothing
        Dim info = Sample.DesktopInfo(ds)
        Dim dest = Sample.TempPath()
        ' DialogAnswer clicks OK on every message box; exactly one, titled "360°
        ' Dokumentation...", is expected before ExportDoku returns.
        Using answer = New DialogAnswer("OK")
            Call New Export360(Path.Combine(Sample.Folder, "keine_Vorlage"), dest, info).ExportDoku(ds)
            Assert.Equal({"360° Dokumentation..."}, answer.Titles)
        End Using
        ' TempPath never creates the folder, so its absence shows the export wrote nothing.
        Assert.False(Directory.Exists(dest))
    End Sub

    <Fact>
    Public Sub Job2_HotSpotsOfACameraPhoto()
        Dim ds As TORTERIODataSource = Nothing
        Dim info = Sample.WebInfo(ds)
        ' With the four filter arguments Nothing, doors come first, then defects, then the DoxInfo
        ' point, whose title the test reads as the last item.
        Dim spots As List(Of HotSpot) = Web.GetHotSpots(ds, K2, 13, info, Nothing, Nothing, Nothing, Nothing)
        Assert.Equal({"Door", "Door", "Mangel", "Mangel", "Mangel", "DoxInfo"}, spots.Select(Function(h) h.type.ToString))
        ' Photo 13 stands 0.5 right of K2 (its offset): the door to K1 lies straight left.
        Dim toK1 = spots.Single(Function(h) h.key = K1)
        ' The third argument is a precision of six decimal places.
        Assert.Equal(-90, toK1.angle, 6)
        Assert.Equal("Zum Lager", spots.Last.title)
        Assert.Empty(Web.GetHotSpots(ds, "unbekannt", 13, info, Nothing, Nothing, Nothing, Nothing))
        ' The Settings row stays in this test's ds only; with it, the same call as above gives no
        ' hotspots at all.
        ds.Data.Tables("Settings").Rows.Add("RKVView_DisableSichtrechnen", "1")
        Assert.Empty(Web.GetHotSpots(ds, K2, 13, info, Nothing, Nothing, Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub Job3_DefectPositionsForTheOnlineDocumentation()
        Dim ds As TORTERIODataSource = Nothing
        Sample.WebInfo(ds)
        Dim user = TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider
        Dim view = File.ReadAllText(Path.Combine(Sample.Folder, "viewInfo.json"))
        ' Positions are keyed by the position GUID as text; the view info goes by name after the
        ' ten positional arguments.
        Dim result = Web.Get360DokuMaengelPositionOnline(ds, user, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, viewInfo:=view)
        Dim photoPos = result.Positions("b0000000-0000-4000-8000-000000000002")
        Assert.Equal(FMBauDoku.MangelPosRefType.FT360, photoPos.RefType)
        Dim planPos = result.Positions("b0000000-0000-4000-8000-000000000001")
        Assert.Equal(FMBauDoku.MangelPosRefType.view, planPos.RefType)
        ' With this view info, PlanX is expected as 100, while Job6 reads 10 for the same position
        ' from the exported file.
        Assert.Equal(100, planPos.PlanX)
        ' The two others at (10, 1), ordered by beginndatum and auftragsnummer, newest first.
        Assert.Equal({"b0000000-0000-4000-8000-000000000003", "b0000000-0000-4000-8000-000000000004"},
                     planPos.MangelPositionOnSamePlacement.Select(Function(g) g.ToString))
        ' The closed defect is left out, and a user without a granted project sees nothing.
        Assert.False(result.Positions.ContainsKey("b0000000-0000-4000-8000-000000000005"))
        ' The user with ID 99 has no granted project, so the query, here without view info,
        ' returns nothing.
        Dim stranger = New Secure.Interface.SecurityProviderBase
        stranger.CurrentUser.ID = 99
        Assert.Empty(Web.Get360DokuMaengelPositionOnline(ds, stranger, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing).Positions)
        ' An extra defect passes the filters, not the permission check.
        Dim closed = Web.Get360DokuMaengelPositionOnline(ds, user, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, viewInfo:=view,
                                                         additionalMangelUID:=New Guid("a0000000-0000-4000-8000-000000000005"))
        ' The extra defect is named by its defect UID (prefix a), and the result is keyed by its
        ' position UID (prefix b) with the same ending.
        Assert.True(closed.Positions.ContainsKey("b0000000-0000-4000-8000-000000000005"))
        ' Single throws unless exactly one defect UID ends in "3"; once that defect is moved to
        ' project 2, it must stay out even when named as the extra one.
        ds.Data.Tables("Maengel").Rows.Cast(Of DataRow).Single(Function(r) r("MANGEL_UID").ToString.EndsWith("3"))("PROJECT_ID") = 2
        result = Web.Get360DokuMaengelPositionOnline(ds, user, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, viewInfo:=view,
                                                     additionalMangelUID:=New Guid("a0000000-0000-4000-8000-000000000003"))
        Assert.False(result.Positions.ContainsKey("b0000000-0000-4000-8000-000000000003"))
    End Sub

    <Fact>
    Public Sub Job4_PhotoDefectPositionsOntoThePlan()
        Dim ds As TORTERIODataSource = Nothing
        Dim info = Sample.DesktopInfo(ds)
        ' X and Y hold yaw and pitch in degrees; Maengel360ToPlanPunkte overwrites them in place
        ' with plan coordinates for the camera named in ZU_RKV_ID.
        Dim table = New DataTable
        table.Columns.Add("ZU_RKV_ID")
        table.Columns.Add("X", GetType(Double))
        table.Columns.Add("Y", GetType(Double))
        ' With K1 at (3, 2.5) and height 1.5, pitch -45 meets the floor 1.5 ahead, at x 4.5. Pitch
        ' 30 meets the ceiling 1.5 above at 1.5 / tan 30° ≈ 2.598 ahead, at x ≈ 5.598.
        table.Rows.Add(K1, 0, -45)   ' floor, 1.5 in front of K1 (3, 2.5)
        table.Rows.Add(K1, 0, 30)    ' ceiling of the 3 m room: 1.5 / tan 30°
        ' At pitch -10 the floor lies 1.5 / tan 10° ≈ 8.5 ahead, beyond the wall at 5.9. At yaw 90
        ' the ray runs towards smaller y and ends at (3, 0).
        table.Rows.Add(K1, 0, -10)   ' the wall at x 5.9 is nearer than the floor
        table.Rows.Add(K1, 90, -10)  ' yaw turns clockwise: the wall at y 0
        table.Rows.Add("unbekannt", 0, 0)
        table.AcceptChanges() ' as read from the database
        Export360.Maengel360ToPlanPunkte(info, table)
        ' Rounding to three places absorbs the tangent's fraction; getting four pairs from five
        ' rows means the unknown camera's row is removed from the table.
        Dim xy = table.Rows.Cast(Of DataRow).Select(Function(r) (Math.Round(CDbl(r("X")), 3), Math.Round(CDbl(r("Y")), 3))).ToArray
        Assert.Equal({(4.5, 2.5), (5.598, 2.5), (5.9, 2.5), (3.0, 0.0)}, xy)
    End Sub

    <Fact>
    Public Sub Job5_CamerasOfASavedDocumentation()
        Dim ds As TORTERIODataSource = Nothing
        Dim info = Sample.DesktopInfo(ds)
        Dokumentation360.GetDokuCams(info)
        Assert.Equal({K1, K2, K3}, info.Cams)
        Assert.Equal(K1, info.StartCam)
    End Sub

    <Fact>
    Public Sub Job6_ReadTheExportedFilesBack()
        Dim dest = Sample.Export()
        Assert.Equal("plan", Dokumentation360.ReadPlanViewInfo(Path.Combine(Dokumentation360.FolderPlan(dest), "plan", "viewInfo.json")).viewInfo.RKVID)
        ' The export holds all five defects, the closed one too, which the online query of Job3
        ' leaves out.
        Assert.Equal(5, Dokumentation360.ReadMaengelJson(Dokumentation360.FileMangel(dest)).Maengel.Count)
        Dim positions = Dokumentation360.ReadMaengelPosJson(Dokumentation360.FileMangelPositions(dest)).Positions
        Assert.Equal(45, positions("b0000000-0000-4000-8000-000000000002").X)
        Assert.Equal(10, positions("b0000000-0000-4000-8000-000000000001").PlanX)
        Assert.Equal("Elektro", Dokumentation360.ReadMaengelAdditionalInfoJson(Dokumentation360.FileMaengelAdditionalInfo(dest)).Arten("c0000000-0000-4000-8000-000000000002"))
        Dim info = Dokumentation360.ReaDoku360InfoJson(Dokumentation360.FileDoku360Info(dest))
        Assert.Equal("startpage/logoLeft.png", info.LogoLeft.TrimStart("/"c))
        Assert.Equal(3, info.Cams.Count)
        ' A single position is serialized on its own, so ReadMangelPosJson reads the one-object
        ' form; its Y of -20 must survive the round trip.
        Dim onePosition = Path.Combine(dest, "position.json")
        File.WriteAllText(onePosition, JsonConvert.SerializeObject(positions("b0000000-0000-4000-8000-000000000002")))
        Assert.Equal(-20, Dokumentation360.ReadMangelPosJson(onePosition).Y)
        ' A missing file gives Nothing rather than an exception.
        Assert.Null(Dokumentation360.ReadMangelPosJson(Path.Combine(dest, "fehlt.json")))
    End Sub

    <Fact>
    Public Sub Job7_PhotosOrderedByCaptureDate()
        ' The three photos are copies of one JPEG and share its EXIF data; a and b get the same
        ' date by hand to force a collision.
        Dim dir = Sample.TempPath()
        Directory.CreateDirectory(dir)
        Dim fotos = New List(Of BauFoto360)
        For Each name In {"a.jpg", "b.jpg", "c.jpg"}
            File.Copy(Path.Combine(Sample.Folder, "fotos", "k1_2023.jpg"), Path.Combine(dir, name))
            fotos.Add(New BauFoto360(Path.Combine(dir, name), dir, -1, K1, R1))
        Next
        fotos(0).FotoDate = #2024-01-01 10:00:00#
        fotos(1).FotoDate = #2024-01-01 10:00:00#
        ' c has no date: its EXIF DateTimeOriginal is read.
        Dim shifted = Base.ReadImagesAndSort(fotos, False)
        ' Keys ascend by date; of the two equal dates, b's is moved one second later and written
        ' back into its FotoDate.
        Assert.Equal({#2023-06-01 10:00:00#, #2024-01-01 10:00:00#, #2024-01-01 10:00:01#}, shifted.Keys.ToArray)
        Assert.Equal(#2024-01-01 10:00:01#, fotos(1).FotoDate.Value)
        fotos(1).FotoDate = #2024-01-01 10:00:00#
        ' With the flag true, the duplicate b is dropped and its file deleted instead of shifted,
        ' leaving c then a.
        Dim deleted = Base.ReadImagesAndSort(fotos, True)
        Assert.Equal({"c.jpg", "a.jpg"}, deleted.Values.Select(Function(f) f.FotoName))
        Assert.False(File.Exists(Path.Combine(dir, "b.jpg")))
    End Sub

    <Fact>
    Public Sub Job8_RoomsOfElementsAndPoints()
        Dim ds As TORTERIODataSource = Nothing
        Dim info = Sample.DesktopInfo(ds)
        ' Objects added below change this shared current drawing, and they last until the next
        ' test opens the sample again.
        Dim doc = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
        Assert.Equal(R2, Base.ZuRaumIdFromElement(info, New Cam360(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(7, 1))))
        Assert.Equal(R1, Base.GetRkvIdByPoint(info, New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(1, 1)).foundedRkvId)
        Dim door = New Room(CType(doc.GraphObjects("T1"), TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine))
        Assert.Equal(R1, Base.ZuRaumIdInnenFromElement(info, door))
        Assert.Equal(R2, Base.ZuRaumIdAussenFromElement(info, door))
        ' An element outside every room gets the placeholder room drawn around it.
        Dim icon = New TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGScriptIcon("DOX_GENERIC") With {
            .Key = "E9", .InsertPoint = New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(20, 8)}
        doc.GraphObjects.Add(icon, "E9")
        ' A label of kind 61 is no floor area.
        doc.GraphObjects.Add(New TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGGroupInstance With {.Key = "L1", .GewerkID = 61}, "L1")
        Dim rooms = Base.GetRoomsFromCurrentPlan(info)
        Dim placeholder = rooms("000000-000-000-000-000")
        ' The placeholder is a 2 by 2 square around E9 at (20, 8), running from (19, 7)
        ' anticlockwise to (19, 9), on the frozen FakeRoom layer.
        Assert.Equal({(19.0, 7.0), (21.0, 7.0), (21.0, 9.0), (19.0, 9.0)}, placeholder.Points.Select(Function(p) (p.X, p.Y)))
        Assert.True(CType(doc.LayerManager.Layers("FakeRoom"), TORTERIO.TORTERIO2DEngine.TORTERIODocuments.Layer).Frozen)
        Assert.Equal("000000-000-000-000-000", Base.ZuRaumIdFromElement(info, New Cam360(icon)))
        ' On the web the rooms come from the data source.
        Dim webInfo = Sample.WebInfo(ds)
        ' The point (9, 2.5) lies in R2 here as well, and GetFakeRoom finds no placeholder.
        Assert.Equal(R2, Base.GetRoomRkvIdByPoint(webInfo, New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(9, 2.5)))
        Assert.Null(Base.GetFakeRoom(webInfo))
    End Sub

End Class
