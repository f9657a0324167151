Imports System.Globalization
Imports System.Text
Imports System.Threading
Imports Baudokumentation.Core
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure

''' <summary>The rules the jobs rest on: filters, JSON text, room lookup, photo range and names.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Builds one row in typed, nullable columns, so a test can pass DBNull for any field; Rows.Add
    ''' returns the new row for the hotspot.
    ''' </summary>
    Private Shared Function Spot(atv As Object, status As Object, firma As Object, art As Object) As HotSpot
        Dim t = New DataTable
        t.Columns.Add("FallbackATVStatus", GetType(Integer))
        t.Columns.Add("STATUS", GetType(Integer))
        t.Columns.Add("FIRMA", GetType(Integer))
        t.Columns.Add("ART_UID", GetType(Guid))
        Return New HotSpot With {.dataRow = t.Rows.Add(atv, status, firma, art)}
    End Function

    ''' <summary>
    ''' By position, the three lists are matched against FallbackATVStatus, ART_UID and FIRMA. By
    ''' default status 10 passes, while 20 and 30 need showClosed and showDeleted.
    ''' </summary>
    <Fact>
    Public Sub FilterHotSpotsChecksStatusTypeCompanyAndAtv()
        Dim a = Guid.NewGuid, b = Guid.NewGuid
        Dim open = Spot(1, 10, 300, a)
        ' Nothing and an empty list both mean no filter.
        Assert.True(Web.FilterHotSpots(open, Nothing, "", Nothing, Nothing))
        Assert.True(Web.FilterHotSpots(open, New List(Of Integer), "", New List(Of Guid), New List(Of Integer)))
        Assert.False(Web.FilterHotSpots(open, Nothing, "", New List(Of Guid) From {b}, Nothing))
        ' A row without an art passes an art filter, but a row without an ATV status fails an ATV
        ' filter.
        Assert.True(Web.FilterHotSpots(Spot(1, 10, 300, DBNull.Value), Nothing, "", New List(Of Guid) From {b}, Nothing))
        Assert.False(Web.FilterHotSpots(open, New List(Of Integer) From {2}, "", Nothing, Nothing))
        Assert.False(Web.FilterHotSpots(Spot(DBNull.Value, 10, 300, a), New List(Of Integer) From {1}, "", Nothing, Nothing))
        Assert.True(Web.FilterHotSpots(open, New List(Of Integer) From {1}, "", New List(Of Guid) From {a}, New List(Of Integer) From {300}))
        Assert.False(Web.FilterHotSpots(open, Nothing, "", Nothing, New List(Of Integer) From {301}))
        Assert.False(Web.FilterHotSpots(open, Nothing, "", Nothing, Nothing, showOpen:=False))
        Assert.False(Web.FilterHotSpots(Spot(1, 20, 300, a), Nothing, "", Nothing, Nothing))
        Assert.True(Web.FilterHotSpots(Spot(1, 20, 300, a), Nothing, "", Nothing, Nothing, showClosed:=True))
        Assert.False(Web.FilterHotSpots(Spot(1, 30, 300, a), Nothing, "", Nothing, Nothing))
        Assert.True(Web.FilterHotSpots(Spot(1, 30, 300, a), Nothing, "", Nothing, Nothing, showDeleted:=True))
        ' A row without a status passes even with all three status flags false.
        Assert.True(Web.FilterHotSpots(Spot(1, DBNull.Value, 300, a), Nothing, "", Nothing, Nothing, False, False, False))
    End Sub

    ''' <summary>
    ''' The fourth argument ends the entry, with vbNewLine when it is left out; the fifth writes the
    ''' value unquoted, as a JavaScript variable name.
    ''' </summary>
    <Fact>
    Public Sub AddJsonValueWritesEachValueType()
        Dim g = New Guid("11111111-2222-3333-4444-555555555555")
        ' Strings are quoted, with a quote escaped as \" and CR LF as \r\n.
        Assert.Equal("""t"" : ""a\""b\r\n""," & vbNewLine, Dokumentation360.AddJsonValue("t", "a""b" & vbNewLine))
        Assert.Equal("""panorama"" : Foto000,", Dokumentation360.AddJsonValue("panorama", "Foto000", Nothing, ",", True))
        Assert.Equal("""x"" : 1.5" & vbNewLine, Dokumentation360.AddJsonValue("x", 1.5, Nothing, vbNewLine))
        Assert.Equal("""n"" : -3,", Dokumentation360.AddJsonValue("n", -3, Nothing, ","))
        ' Numbers stay bare, a Guid is quoted, True becomes lowercase true, and Nothing leaves
        ' nothing after the colon.
        Assert.Equal("""g"" : ""11111111-2222-3333-4444-555555555555"",", Dokumentation360.AddJsonValue("g", g, Nothing, ","))
        Assert.Equal("  ""b"" : true", Dokumentation360.AddJsonValue("b", True, "  ", ""))
        Assert.Equal("""e"" : ,", Dokumentation360.AddJsonValue("e", Nothing, Nothing, ","))
    End Sub

    <Fact>
    Public Sub DoubleToStringUsesAPointInEveryCulture()
        ' The thread culture is saved and restored in Finally so other tests on this thread keep
        ' theirs; under de-DE a plain ToString would give "1234,5".
        Dim culture = Thread.CurrentThread.CurrentCulture
        Try
            For Each name In {"de-DE", "en-US"}
                Thread.CurrentThread.CurrentCulture = New CultureInfo(name)
                Assert.Equal("1234.5", Dokumentation360.DoubleToString(1234.5))
                Assert.Equal("-0.25", Dokumentation360.DoubleToString(-0.25))
                Assert.Equal("""y"" : 2.75,", Dokumentation360.AddJsonValue("y", 2.75, Nothing, ","))
            Next
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    Private Shared Sub AssertValidJavaScript(file As String)
        ' node --check only parses the file, and node must be on the PATH. Standard error is read
        ' to the end before WaitForExit so a full pipe cannot block both processes, and its text
        ' becomes the failure message.
        Dim p = Process.Start(New ProcessStartInfo("node", "--check """ & file & """") With {.UseShellExecute = False, .RedirectStandardError = True})
        Dim errors = p.StandardError.ReadToEnd
        p.WaitForExit()
        Assert.True(p.ExitCode = 0, errors)
    End Sub

    <Fact>
    Public Sub BuildersLeaveValidJavaScriptAfterTheirTrims()
        ' The sample export's files are checked first, then the smallest case: one scene without
        ' hotspots and a plan without features, whose end methods must still leave valid syntax
        ' after their trims.
        Dim dest = Sample.Export()
        AssertValidJavaScript(Dokumentation360.File360_Data(dest))
        AssertValidJavaScript(Dokumentation360.FilePlan_Data(dest))
        ' A scene without hotspots and a plan without features.
        Dim ds As TORTERIODataSource = Nothing
        Sample.DesktopInfo(ds)
        Dim cam = New Cam360(CType(XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects("K3"), ISHGBase))
        Dim scenes = New StringBuilder(Dokumentation360.GetScenesJsStart(K3, 0, 0, 100))
        Dokumentation360.AddSceneStartToScenesJs(ds, scenes, cam, 0, 1, Now, "Lager", "Foto000", XMLDocument.XMLDoc.CurrentXMLDoc, New BauFoto360("", "", 13, K3, ""))
        Dokumentation360.AddSceneEndToSencesJs(scenes)
        Dokumentation360.End360_ScenesJS(scenes)
        Dim fotos = New StringBuilder
        Dokumentation360.AddFotoTo360FotoJs(fotos, "Foto000", "/a.jpg")
        Dim data = New StringBuilder(Dokumentation360.Get360_DataJsStart)
        Dokumentation360.End360_DataJS(data, fotos, scenes)
        Dim plan = New StringBuilder(Dokumentation360.GetOfflinePlanDataStart)
        Dokumentation360.EndOfflinePlanData(plan)
        Dim js = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".js")
        ' Both builders go into one temporary file, so the data part followed by the plan part
        ' must parse as a whole.
        File.WriteAllText(js, data.ToString & plan.ToString)
        AssertValidJavaScript(js)
        Assert.Equal("{}", Dokumentation360.GetSymbolData(New List(Of String)))
    End Sub

    ''' <summary>
    ''' The triangle lies at y 20 to 21 and x to x + 1, away from the sample's rooms; RKVId equals
    ''' the key, so lookups return the key.
    ''' </summary>
    Private Shared Sub AddArea(doc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument, key As String, gewerk As Integer, x As Double)
        doc.AddPolyLine(key, {New TORTERIOPoint(x, 20), New TORTERIOPoint(x + 1, 20), New TORTERIOPoint(x + 1, 21)})
        Dim area = CType(doc.GraphObjects(key), ISHGPolyLine)
        area.RKVId = key
        area.GewerkID = gewerk
    End Sub

    <Fact>
    Public Sub GetRkvIdByPointTakesRoomSelectionFloorSiteAndDin277InThatOrder()
        Dim ds As TORTERIODataSource = Nothing
        Dim info = Sample.DesktopInfo(ds)
        Dim doc = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
        AddArea(doc, "G61", 61, 30)
        AddArea(doc, "L62", 62, 40)
        AddArea(doc, "O88", 88, 50)
        Dim outside = New TORTERIOPoint(20, 8)
        ' With all four flags on, the lookup tries the selected room, then areas of kind 61, 62
        ' and 88; each is removed in turn below.
        Dim lookup = Function() Base.GetRkvIdByPoint(info, outside, Nothing, True, True, True, True)
        ' Without flags, a point outside every room gives an empty id and no kind.
        Assert.Equal(("", CType(Nothing, Integer?)), Base.GetRkvIdByPoint(info, outside))
        Assert.Equal((R1, CType(2, Integer?)), Base.GetRkvIdByPoint(info, New TORTERIOPoint(1, 1), Nothing, True, True, True, True))
        CType(doc.GraphObjects("R2"), ISHGBase).Selected = True
        ' A selected room is used only after a Yes to the "selektierter Raum ..." question, which
        ' DialogAnswer gives.
        Using answer = New DialogAnswer("Yes")
            Assert.Equal((R2, CType(2, Integer?)), lookup())
            Assert.Equal({"selektierter Raum ..."}, answer.Titles)
        End Using
        CType(doc.GraphObjects("R2"), ISHGBase).Selected = False
        ' The point (20, 8) lies in none of the areas, which sit at x 30 to 51, yet each is found.
        Assert.Equal(("G61", CType(61, Integer?)), lookup())
        doc.RemoveGraphObject("G61")
        Assert.Equal(("L62", CType(62, Integer?)), lookup())
        doc.RemoveGraphObject("L62")
        Assert.Equal(("O88", CType(88, Integer?)), lookup())
        ' A jump point's position wins over the point.
        Assert.Equal(R1, Base.GetRoomRkvIdByPoint(info, outside, New Cam360(New TORTERIOPoint(1, 1))))
    End Sub

    <Fact>
    Public Sub GetPolyFromGewerkTakesTheAreaWithTheNearestCorner()
        Dim ds As TORTERIODataSource = Nothing
        Sample.DesktopInfo(ds)
        Dim doc = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
        ' Gives Nothing when no area of the kind exists; a single area is taken however far away
        ' it is.
        Assert.Null(Base.GetPolyFromGewerk(New TORTERIOPoint(0, 0), doc, TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Geschossflaechen))
        AddArea(doc, "G1", 61, 30)
        Assert.Same(doc.GraphObjects("G1"), Base.GetPolyFromGewerk(New TORTERIOPoint(0, 0), doc, TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Geschossflaechen))
        AddArea(doc, "G2", 61, 40)
        ' From (42, 21) the nearest corner is G2's (41, 21) at distance 1, against G1's (31, 21)
        ' at distance 11, so G2 wins.
        Assert.Same(doc.GraphObjects("G2"), Base.GetPolyFromGewerk(New TORTERIOPoint(42, 21), doc, TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Geschossflaechen))
    End Sub

    <Fact>
    Public Sub ExportKeepsOnlyPhotosInTheDateRange()
        ' The start lies one second after the capture date Job7 reads from k1_2023.jpg, so that
        ' photo falls out and one scene remains.
        Dim dest = Sample.Export(Sub(info)
                                     info.ExportFotoStart = #2023-06-01 10:00:01#
                                     info.ExportFotoEnd = #2024-02-10 08:00:00#
                                 End Sub)
        Dim data = File.ReadAllText(Dokumentation360.File360_Data(dest))
        Assert.Equal(1, Sample.Count(data, """panorama"" : Foto"))
        Assert.Equal({"11_k1_2024.jpg"}, Directory.GetFiles(Path.Combine(dest, "package.nw", "images")).Select(Function(f) Path.GetFileName(f)))
        ' Cameras without a photo in the range still stand on the plan.
        Dim plan = File.ReadAllText(Dokumentation360.FilePlan_Data(dest))
        ' Camera entries in the plan data are written as "id":{ without spaces.
        Assert.Contains("""" & K3 & """:{", plan)
        Assert.Contains("""" & K2 & """:{", plan)
    End Sub

    <Fact>
    Public Sub PhotoPathNamesAndAngleCorrection()
        ' The path mixes separators; the directory names keep them as given, and
        ' FotoBaudokuDirName is the rest after the root "/srv".
        Dim foto = New BauFoto360("/srv\Baudokumentation/R1/a.ISHTHUMB.jpg", "/srv", -1, K1, R1)
        Assert.False(foto.IsDoc)
        Assert.Equal("a.ISHTHUMB.jpg", foto.FotoName)
        Assert.Equal("a.jpg", foto.FotoNameWihtoutThumb)
        Assert.Equal("/srv\Baudokumentation/R1", foto.FotoDirNameWihtoutThumb)
        Assert.Equal("\Baudokumentation/R1", foto.FotoBaudokuDirName)
        Assert.Equal("a.jpg", foto.OriginalFotoNameWihtoutThumb)
        Dim ds As TORTERIODataSource = Nothing
        Sample.WebInfo(ds)
        ' The first FotoInfo column is left DBNull; the row matches K1, the directory and the
        ' name, so its 15 is the correction.
        ds.Data.Tables("FotoInfo").Rows.Add(DBNull.Value, K1, "\Baudokumentation/R1", "a.jpg", 15)
        Assert.Equal(15, foto.GetWinkelKorrektur(ds))
        foto.OriginalFotoPath = "/orig/b.ISHTHUMB.jpg"
        Assert.Equal("b.jpg", foto.OriginalFotoNameWihtoutThumb)
        Assert.Equal("/orig", foto.OriginalFotoBaudokuDirName)
        ' Once OriginalFotoPath points to b, no FotoInfo row matches and the correction falls to
        ' 0.
        Assert.Equal(0, foto.GetWinkelKorrektur(ds))
        ' 11 as the third argument marks a documentation picture, whose correction is expected as
        ' 10.
        Dim doc = New BauFoto360("", "", 11, K1, R1)
        Assert.True(doc.IsDoc)
        Assert.Equal(10, doc.GetWinkelKorrektur(ds))
    End Sub

End Class
