' Does the host's part for the plug-in: opens a plan and its data, builds the Doku360Info and calls
' the plug-in's classes.
Imports Baudokumentation.Core
Imports Newtonsoft.Json
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.XMLStructure

''' <summary>
''' Runs one of three command-line jobs against a data folder and returns 0 on success, or 2 after
''' printing the usage text. `OpenDesktop` and `OpenWeb` both start with `Open`. `Open` sets shared
''' host state (app data path, current user, photo and web-plan folders, symbol palette), hands the
''' data source back through the ByRef `ds` and returns a `Doku360Info` bound to it. The two differ
''' in where `Rooms` comes from. "export" loads the desktop way and writes the export; "hotspots"
''' and "positions" load the web way and print results to the console.
''' </summary>
Public Module Program

    Public Function Main(args() As String) As Integer
        ' With no arguments the empty string matches no Case, so control reaches the usage line.
        Select Case If(args.Length > 0, args(0), "")
            Case "export"
                ' Exit Select with too few arguments skips to the usage text and exit code 2; the
                ' arguments are data folder, template and target.
                If args.Length < 4 Then Exit Select
                Dim ds As TORTERIODataSource = Nothing
                Dim info = OpenDesktop(args(1), ds)
                Dokumentation360.GetDokuCams(info)
                Dim export = New Export360(Path.GetFullPath(args(2)), Path.GetFullPath(args(3)), info)
                export.ExportDoku(ds)
                Return 0
            Case "hotspots"
                If args.Length < 4 Then Exit Select
                Dim ds As TORTERIODataSource = Nothing
                Dim info = OpenWeb(args(1), ds)
                ' `CInt` throws when the photo id is not numeric.
                For Each h As HotSpot In Web.GetHotSpots(ds, args(2), CInt(args(3)), info, Nothing, Nothing, Nothing, Nothing)
                    ' Prints one tab-separated line per hotspot: type, key, angle, pitch, title.
                    ' Angle and pitch get at most two decimals with a culture-independent dot,
                    ' e.g. 90.5 prints "90.5" and 12 prints "12". Line breaks in the title become
                    ' " | " so each hotspot stays on one line.
                    Console.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0}{5}{1}{5}{2:0.##}{5}{3:0.##}{5}{4}",
                                                    h.type, h.key, h.angle, h.pitch, h.title.Replace(vbNewLine, " | "), vbTab))
                Next
                Return 0
            Case "positions"
                If args.Length < 2 Then Exit Select
                Dim ds As TORTERIODataSource = Nothing
                ' The returned info is dropped; the call is still needed for `ds` and for the
                ' shared state `Open` sets.
                OpenWeb(args(1), ds)
                Dim viewInfo = If(args.Length > 2, File.ReadAllText(args(2)), Nothing)
                Dim result = Web.Get360DokuMaengelPositionOnline(ds, TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider, Nothing, Nothing, Nothing,
                                                                 Nothing, Nothing, Nothing, Nothing, Nothing, viewInfo:=viewInfo)
                Console.WriteLine(JsonConvert.SerializeObject(result, Formatting.Indented))
                Return 0
        End Select
        Console.Error.WriteLine("Aufruf: Example.exe export <data> <template> <ziel> | hotspots <data> <kamera> <foto-id> | positions <data> [viewInfo.json]")
        Return 2
    End Function

    ''' <summary>
    ''' The host's start: the data folder's data.xml as data source, its settings
    ''' (Doku360Info.json), HeaderImages, Baudokumentation photos, symbols and signed-in user (1).
    ''' </summary>
    Public Function Open(dataFolder As String, ByRef ds As TORTERIODataSource) As Doku360Info
        ' `ds` is ByRef so the caller receives the same data source that the returned info is
        ' bound to.
        ds = New TORTERIODataSource(Path.Combine(dataFolder, "data.xml"))
        TORTERIO.PlugInLib.PlugInManager.AppDataPath = dataFolder
        TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID = 1
        TORTERIO.BLL.Baudoku.Base.ImagePath = Path.Combine(Path.GetFullPath(dataFolder), "Baudokumentation")
        TORTERIO.BLL.Baudoku.Base.WebPlaenePath = Path.Combine(Path.GetFullPath(dataFolder), "WebPlaene")
        Dim symbols = Markup.Core.Markup.Instance.Paletts.Items
        ' The palette is emptied first, so it holds only the PNGs of the symbols folder, each
        ' named by its file name without extension, e.g. door.png gives "door".
        symbols.Clear()
        If Directory.Exists(Path.Combine(dataFolder, "symbols")) Then
            For Each png In Directory.GetFiles(Path.Combine(dataFolder, "symbols"), "*.png")
                ' `Image.FromFile` keeps each PNG locked while its image is alive.
                symbols.Add(New Markup.Core.PaletteItem With {.SymbolName = Path.GetFileNameWithoutExtension(png), .Thumbnail = Drawing.Image.FromFile(png)})
            Next
        End If
        ' When the reader returns Nothing, a new `Doku360Info` with its default settings is used
        ' instead.
        Dim info = If(Dokumentation360.ReaDoku360InfoJson(Path.Combine(dataFolder, "Doku360Info.json")), New Doku360Info)
        info.SetDatasource(ds)
        Return info
    End Function

    ''' <summary>The desktop: the plan (plan.xml) is the current drawing, its rooms fill Rooms.</summary>
    Public Function OpenDesktop(dataFolder As String, ByRef ds As TORTERIODataSource) As Doku360Info
        Dim info = Open(dataFolder, ds)
        Dim doc = XMLDocument.XMLDoc.Open(Path.Combine(dataFolder, "plan.xml"), ds)
        info.IsWeb = False
        ' Only polylines of Gewerk 49 become rooms, keyed by RKVId; `ToDictionary` throws if two
        ' share an RKVId.
        info.Rooms = doc.GraphDoc.GraphObjects.OfType(Of TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine).
            Where(Function(p) p.GewerkID = 49).ToDictionary(Function(p) p.RKVId, Function(p) New Room(p))
        Baudokumentation.Core.Base.GetRoomsFromCurrentPlan(info)
        Return info
    End Function

    ''' <summary>The web: the project's areas of kind 49 fill Rooms.</summary>
    Public Function OpenWeb(dataFolder As String, ByRef ds As TORTERIODataSource) As Doku360Info
        Dim info = Open(dataFolder, ds)
        info.IsWeb = True
        ' `ProjectID` comes from the settings read in `Open`; areas are keyed by RKVID and a
        ' duplicate RKVID throws.
        info.Rooms = FMWebPlan.GetAreas(ds, info.ProjectID, 49, Nothing).ToDictionary(Function(r) r.RKVID)
        Return info
    End Function

End Module
