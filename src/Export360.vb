' Builds an offline 360° documentation package. ExportDoku copies a template folder into
' Destination, collects the plan's 360 cameras with their photos, Mangel and Dox hotspots, and
' writes plan, scene, symbol, Mangel and info files through Dokumentation360. The shared Get*
' functions build hotspots for one camera in three steps: take plan elements, measure their angle
' and distance from the camera, then filter them with WhereInfoPoint. WhereInfoPoint decides by a
' distance limit or by crossing the line of sight with room outlines. GetDoorNavPoint and
' GetPannellumCams add door navigation, and CopyPannellumImage gathers and date-filters photos.
' SourceFolder, Destination and DokuInfo must be set before ExportDoku runs.
Imports Baudokumentation
Imports TORTERIO.Bll.Baudoku
Imports TORTERIO.Bll
Imports TORTERIO.BLL.Documents
Imports TORTERIO.Bll.Doku360Info
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports DOX.Framework.Core
Imports TORTERIO.BLL.Baudoku.Base
Imports RKVView.Bll.CadApi.Base


''' <summary>
''' Holds the template folder, the export destination and the export settings. ExportDoku reads all
''' three and writes logo paths, the export date and the rotation flag back into DokuInfo before
''' serializing it at the end.
''' </summary>
Public Class Export360
  ''' <summary>
  ''' SourceFolder is the template copied as a whole into Destination; ExportDoku stops with a
  ''' message box when it does not exist.
  ''' </summary>
  Public Property SourceFolder As String
  Public Property Destination As String
  Public Property DokuInfo As TORTERIO.BLL.Doku360Info

  ''' <summary>
  ''' Leaves all three properties at Nothing; they must be assigned before ExportDoku, which
  ''' dereferences DokuInfo without a check.
  ''' </summary>
  Public Sub New()

  End Sub

  Public Sub New(source As String, dest As String)
    Me.New
    Me.SourceFolder = source
    Me.Destination = dest
  End Sub

  ''' <summary>
  ''' Chains to the two-argument constructor, which chains to the parameterless one, so all three
  ''' properties end up set.
  ''' </summary>
  Public Sub New(source As String, dest As String, dokuInfo As TORTERIO.BLL.Doku360Info)
    Me.New(source, dest)
    Me.DokuInfo = dokuInfo
  End Sub

  ''' <summary>
  ''' Runs the whole export in a fixed order: template copy, plan view info, camera list, images,
  ''' per-camera scenes, plan-only hotspots, then the output files. Any exception is caught at the
  ''' end and shown through LogHandler.ShowError, so files already written stay in Destination. ds
  ''' supplies documents, web config values and Mangel data throughout.
  ''' </summary>
  Public Sub ExportDoku(ds As TORTERIO.XMLStructure.TORTERIODataSource)
    Try
      'Vorlage prüfen und kopieren
      If Not IO.Directory.Exists(SourceFolder) Then
        MsgBox("Es wurde keine Vorlage für die 360° Dokumentation gefunden!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "360° Dokumentation...")
        Return
      End If
      ' CopyDirectory with overwrite True merges the template into Destination and replaces
      ' same-named files of an earlier export. The existence check below covers a copy that did
      ' not produce the folder.
      My.Computer.FileSystem.CopyDirectory(SourceFolder, Destination, True)
      If Not System.IO.Directory.Exists(Destination) Then
        MsgBox("Der Zielordner konnte nicht gefunden werden!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "360° Dokumentation...")
        Return
      End If

      Dim xmlDoc = TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc
      Dim graphDoc = xmlDoc.GraphDoc
      ' The default plan view info is kept only when no web plan folder exists for this block;
      ' otherwise it is replaced by the one read from the copied folder.
      Dim pVi = PlanViewInfo.GetDefaultPlanViewInfo()
      Dim mainFolder = Dokumentation360.FolderMain(Destination)
      ' blockName names the plan folder and the entry in the plan list file. With underscores
      ' turned into hyphens, it also becomes the view info's RKVID.
      Dim blockName = TORTERIO.XMLStructure.XMLDocument.XMLDoc.GetFilenameWithoutExtension(Path.GetFileNameWithoutExtension(xmlDoc.XMLPath))
      Dim planWebFolder = Path.Combine(TORTERIO.BLL.Baudoku.Base.WebPlaenePath, blockName)
      Dim planFolder As String = Path.Combine(Dokumentation360.FolderPlan(Destination), blockName)
      Dim imgFolder = Dokumentation360.FolderImg(Destination)
      Dim planData = Dokumentation360.FilePlanJson(Destination)
      Dim docFolder = Dokumentation360.FolderDoc(Destination)

      ' Mangeljsons
      Dim mangelsJson As JsonMaengel = New JsonMaengel()
      ' Additional Mangel info is fetched up front with -1 arguments and written unchanged to its
      ' own file at the end.
      Dim additionalMangelInfo = TORTERIO.BLL.FMBauDoku.GetJsonMangelAdditionalInfo(ds, Nothing, -1, -1)
      Dim mangelPosJson = New JsonMaengelPosition()

      ' Kopiere die aktuellen Planpunkte und Mangelpositionen
      Dim viewInfoFile As String = Path.Combine(planFolder, Dokumentation360.FileNameViewInfoJson)

      ' Copying the web plan folder brings existing plan points into the export. If
      ' ReadPlanViewInfo returns Nothing, the block below is skipped, no view info is written, and
      ' later GetPlanPoint calls receive Nothing as pVi.
      If Directory.Exists(planWebFolder) Then
        My.Computer.FileSystem.CopyDirectory(planWebFolder, planFolder, True)
        pVi = Dokumentation360.ReadPlanViewInfo(viewInfoFile)
      End If

      If pVi IsNot Nothing Then
        pVi.FillAdditionalInfo(xmlDoc)
        If pVi.viewInfo IsNot Nothing Then
          ' Example: a block named 123_45 gives the RKVID 123-45.
          pVi.viewInfo.RKVID = blockName.Replace("_", "-")
        End If
        ' The plan folder does not exist yet when no web plan folder was copied, so it is created
        ' before the view info is written.
        If Not Directory.Exists(planFolder) Then
          Directory.CreateDirectory(planFolder)
        End If
        Dokumentation360.WritePlanViewInfo(pVi, viewInfoFile)
      End If

      'planDateien für JS
      IO.File.WriteAllText(planData, "{""plaene"":[""" & blockName & """]}")

      ' Keeps cameras whose GewerkID equals 1001 and whose block name passes
      ' Check360KameraBlockName, limited to DokuInfo.Cams when that list is set. The order key is
      ' 0 for the start camera (compared case-insensitively) and 1 for all others. OrderBy is
      ' stable, so the start camera moves to the front while the rest keep their order; the first
      ' camera then opens the scenes file.
      Dim cams = Base.GetAllPlan360Cams(DokuInfo).Where(Function(basePanoPoint As Cam360) (basePanoPoint.GewerkID = 1001 And TORTERIO.BLL.Baudoku.Base.Check360KameraBlockName(basePanoPoint.BlockName)) And (DokuInfo.Cams Is Nothing OrElse DokuInfo.Cams.Contains(basePanoPoint.RKVID))).OrderBy(Function(basePanoPoint) If(DokuInfo.StartCam IsNot Nothing AndAlso basePanoPoint.RKVID.ToLower = DokuInfo.StartCam.ToLower, 0, 1)).ToList

      'OfflinePlanData Start
      Dim offlinePlanData As New StringBuilder(Dokumentation360.GetOfflinePlanDataStart())
      ' processedIds collects camera RKVIDs already written to the offline plan data and is also
      ' handed to AddHotSpotToScenesJS. processedSymbols gathers the symbols for the symbol data
      ' file written at the end.
      Dim processedIds As New List(Of String)()
      Dim processedSymbols As New List(Of String)()
      ' Maps a document ID to its exported URL. Each document linked to a Dox element is then
      ' downloaded once across all cameras and the plan-only pass.
      Dim processedJumpPoints As New Dictionary(Of Integer, String)
      Dim logoLeft As String = ""
      Dim logoRight As String = ""

      ' Both image helpers run before the DokuInfo paths below are set; they return absolute paths
      ' inside the export, or an empty string when nothing was found.
      Dim liegImage = CopyLiegImage(ds, Destination, cams)
      CopyHeaderImages(Destination, logoLeft, logoRight)
      ' Paths become relative to the main folder with forward slashes: with mainFolder C:\exp\main
      ' and logo C:\exp\main\start\logoleft.png the result is start/logoleft.png. The ?. operator
      ' together with If turns a Nothing path into an empty string.
      DokuInfo.LogoLeft = If(logoLeft?.Replace(mainFolder, "").TrimStart("\").Replace("\", "/"), "")
      DokuInfo.LogoRight = If(logoRight?.Replace(mainFolder, "").TrimStart("\").Replace("\", "/"), "")
      DokuInfo.LiegFoto = If(liegImage?.Replace(mainFolder, "").TrimStart("\").Replace("\", "/"), "")
      DokuInfo.ExportDate = Now
      ' RotationBlock comes from the web config key PlanView_RotationBlockButton and defaults to
      ' False.
      DokuInfo.RotationBlock = TORTERIO.BLL.FMWebLayer.GetWebConfigBoolean(ds, "PlanView_RotationBlockButton", False)

      ' The scenes and 360 data file are built and written only when at least one camera passed
      ' the filter; the plan data, symbol and Mangel files below are written in either case.
      If cams?.Count > 0 Then
        Dim foto360JsonData As New StringBuilder
        ' The scenes file starts with the first camera's RKVID together with the configured start
        ' pitch, yaw and hfov.
        Dim scenesJsonData As New StringBuilder(Dokumentation360.GetScenesJsStart(cams(0).RKVID, DokuInfo.StartPitch, DokuInfo.StartYaw, DokuInfo.StartHfov))
        Dim data360JsonData As New StringBuilder(Dokumentation360.Get360_DataJsStart)
        ' fotoCounter runs across all cameras, so photo IDs are unique in the whole export. It
        ' also advances for photos with an empty path, which leaves gaps in the numbering.
        Dim fotoCounter As Integer = 0
        For Each cam In cams
          Dim roomId = Base.ZuRaumIdFromElement(DokuInfo, cam, False, False, False)
          Dim titleText = Dokumentation360.GetTitleFrom360Kamera(DokuInfo.Rooms, roomId)
          ' Photos come back already filtered by ExportFotoStart and ExportFotoEnd, each paired
          ' with its date. The list is empty rather than Nothing when the camera has none, which
          ' the fotos.Count checks below rely on.
          Dim fotos As List(Of System.Tuple(Of DateTime, BauFoto360)) = CopyPannellumImage(DokuInfo, ds, cam, IO.Path.Combine(Destination, Dokumentation360.FolderNameMain, Dokumentation360.FolderName360Images), DokuInfo.ExportFotoStart, DokuInfo.ExportFotoEnd)
          ' hotSpots holds the camera-level hotspots: other cameras, door links and Dox elements.
          ' They are written into every scene of this camera.
          Dim hotSpots As New List(Of HotSpot)

          Dim doxElements = GetPannellumDoxElements(ds, cam, cams, DokuInfo, False)
          ' Only plan Mangel are loaded at camera level; 360 Mangel depend on the photo and are
          ' fetched per photo below.
          Dim mangelElements = GetPannellumMaengelElements(cam, Nothing, DokuInfo, False, True, False)
          ' Passing the filtered camera list limits navigation hotspots and door targets to
          ' cameras that are exported.
          Dim elements As List(Of HotSpot) = GetPannellumCams(cam, DokuInfo, cams)

          If elements?.Count > 0 Then
            hotSpots.AddRange(elements)
          End If
          If doxElements?.Count > 0 Then
            ' For each Dox element, every document selected by HID and the export keyword is
            ' downloaded into the doc folder and renamed with its ID as prefix, e.g. 42_plan.pdf.
            ' The element's URL then becomes doc/42_plan.pdf. When an element has several
            ' documents, its URL ends up as the last one's.
            For Each doxItem In doxElements
              If doxItem?.doxElement IsNot Nothing Then
                Dim dtDoc = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.Dox_HID, doxItem.doxElement.HID.ToString, Dokumentation360.DocExportSchlagwort)
                If dtDoc?.Rows.Count > 0 Then
                  For Each row As DataRow In dtDoc.Rows
                    Dim docId = row("ID")
                    ' A document already exported for another element or camera reuses the stored
                    ' URL instead of being downloaded again.
                    If processedJumpPoints.ContainsKey(CInt(docId)) Then
                      doxItem.URL = processedJumpPoints(CInt(docId))
                    Else
                      Dim outputPath = DocumentHelper.TempDownloadDocument(CInt(docId), ds, False, docFolder, True, False)
                      If File.Exists(outputPath) Then
                        Dim renameOutput = IO.Path.Combine(IO.Path.GetDirectoryName(outputPath), docId.ToString & "_" & IO.Path.GetFileName(outputPath))
                        ' An older file with the target name is deleted first because File.Move
                        ' throws when the destination file exists.
                        If File.Exists(renameOutput) Then File.Delete(renameOutput)
                        File.Move(outputPath, renameOutput)
                        doxItem.URL = "doc/" & IO.Path.GetFileName(renameOutput)
                        ' Only downloads that produced a file are cached; a document without
                        ' output is tried again the next time it is referenced.
                        processedJumpPoints.Add(CInt(docId), doxItem.URL)
                      End If
                    End If
                  Next
                End If
              End If
            Next
            hotSpots.AddRange(doxElements)
          End If


          ' One scene is written per photo. Photos with an empty Dokumentation360FilePath produce
          ' no scene and only advance the counter.
          For i As Integer = 0 To fotos.Count - 1
            Dim foto = fotos(i).Item2
            Dim dest360ImagePath = foto.Dokumentation360FilePath
            Dim dest360ImageName = String.Empty
            Dim exportedSymbols = New Dictionary(Of TORTERIO.TORTERIOGeometrics.TORTERIOPoint, String)
            ' ToString("000") pads to three digits: counter 7 gives Foto007, and counter 1234
            ' gives Foto1234.
            Dim fotoId = "Foto" & fotoCounter.ToString("000")
            If dest360ImagePath <> String.Empty Then
              ' Stripping the 360 image folder prefix and turning backslashes into slashes leaves
              ' a path relative to that folder for the foto data.
              dest360ImagePath = dest360ImagePath.Replace(IO.Path.Combine(Destination, Dokumentation360.FolderNameMain, Dokumentation360.FolderName360Images), "").Replace("\", "/")

              Dokumentation360.AddFotoTo360FotoJs(foto360JsonData, fotoId, dest360ImagePath)
              Dokumentation360.AddSceneStartToScenesJs(ds, scenesJsonData, cam, i, fotos.Count, fotos(i).Item1, titleText, fotoId, xmlDoc, foto)

              'Mangelliste zu Foto ermitteln
              Dim fotoMangel = GetPannellumMaengelElements(cam, foto, DokuInfo, True, False, False)
              If fotoMangel Is Nothing Then
                fotoMangel = New List(Of HotSpot)
              End If
              If mangelElements?.Count > 0 Then
                fotoMangel.AddRange(mangelElements)
              End If

              ' Each Mangel and each position enters the web data once: the first hotspot with a
              ' given MANGEL_UID or POS_UID wins. Later duplicates are skipped, and so are the row
              ' updates below.
              If fotoMangel?.Count > 0 Then
                For Each mangelSpot In fotoMangel
                  If mangelSpot.dataRow IsNot Nothing Then
                    'Hier Mangelliste und Mangelpositionsliste fürs Web vorbereiten
                    If Not mangelsJson.Maengel.ContainsKey(mangelSpot.dataRow("MANGEL_UID").ToString) Then
                      mangelsJson.Maengel.Add(mangelSpot.dataRow("MANGEL_UID").ToString, New JsonMangel(mangelSpot.dataRow))
                    End If
                    If Not mangelPosJson.Positions.ContainsKey(mangelSpot.dataRow("POS_UID").ToString) Then
                      Dim x = 0.0
                      Dim y = 0.0
                      ' For positions other than Cam_360_Pos the row is rewritten for the web. The
                      ' original X and Y are kept in x and y; X and Y then receive the hotspot's
                      ' angle and pitch, Zu_Rkv_ID the current camera, and the photo columns the
                      ' current photo. Each column is written only if the table has it.
                      If mangelSpot.mangelType <> TORTERIO.BLL.FMBauDoku.MangelPosRefType.Cam_360_Pos Then
                        If mangelSpot.dataRow.Table.Columns.Contains("X") Then
                          x = CDbl(mangelSpot.dataRow("X"))
                          mangelSpot.dataRow("X") = mangelSpot.angle
                        End If
                        If mangelSpot.dataRow.Table.Columns.Contains("Y") Then
                          y = CDbl(mangelSpot.dataRow("Y"))
                          mangelSpot.dataRow("Y") = mangelSpot.pitch
                        End If
                        If mangelSpot.dataRow.Table.Columns.Contains("Zu_Rkv_ID") Then
                          mangelSpot.dataRow("Zu_Rkv_ID") = cam.RKVID
                        End If
                        'Das aktuell verknüpfte Foto an der Mangelposition eintragen
                        If foto.IsDoc Then
                          If mangelSpot.dataRow.Table.Columns.Contains("DOC_ID") Then
                            mangelSpot.dataRow("DOC_ID") = foto.DocId
                          End If
                        Else
                          If mangelSpot.dataRow.Table.Columns.Contains("DATEIPATH") AndAlso mangelSpot.dataRow.Table.Columns.Contains("DATEINAME") Then
                            mangelSpot.dataRow("DATEIPATH") = foto.OriginalFotoBaudokuDirName
                            mangelSpot.dataRow("DATEINAME") = foto.OriginalFotoNameWihtoutThumb
                          End If
                        End If
                      End If
                      ' Plan points take their coordinates from GetPlanPoint instead of the row,
                      ' so x and y end up in plan view coordinates.
                      If mangelSpot.mangelType = TORTERIO.BLL.FMBauDoku.MangelPosRefType.Plan_Punkt Then
                        Dim ppCoords = TORTERIO.BLL.ViewInfo.GetPlanPoint(mangelSpot.point, xmlDoc, pVi)
                        x = ppCoords.X
                        y = ppCoords.Y
                      End If
                      ' The position entry receives the updated row, the hotspot's Fade flag, the
                      ' Mangel type and x and y.
                      mangelPosJson.Positions.Add(mangelSpot.dataRow("POS_UID").ToString, New JsonMangelPosition(mangelSpot.dataRow, False, mangelSpot.Fade, mangelSpot.mangelType, x, y))
                    End If
                  End If
                Next
              End If

              'Hotspots in die Szene schreiben
              If hotSpots?.Count > 0 OrElse fotoMangel.Count > 0 Then
                For Each item In hotSpots.Concat(fotoMangel)
                  Dokumentation360.AddHotSpotToScenesJS(ds, scenesJsonData, processedSymbols, item, imgFolder, pVi, processedIds, xmlDoc, offlinePlanData, exportedSymbols, dest360ImageName, foto)
                Next
              End If
              ' The scene is closed even when it received no hotspots, so every started scene has
              ' an end.
              Dokumentation360.AddSceneEndToSencesJs(scenesJsonData)

              ' A camera enters the offline plan data once, with the symbols of its first photo
              ' that has a path; later photos only add scenes.
              If Not processedIds.Contains(cam.RKVID) Then
                Dim camPoint = TORTERIO.BLL.ViewInfo.GetPlanPoint(cam, xmlDoc, pVi)
                Dokumentation360.AddCamToOfflinePlanData(offlinePlanData, camPoint, cam, exportedSymbols, dest360ImageName, titleText)
                processedIds.Add(cam.RKVID)
              End If
            End If
            fotoCounter += 1
          Next
          ' Cameras without photos still appear on the offline plan, without symbols and without
          ' an image name; they are not recorded in processedIds.
          If fotos.Count = 0 Then
            'Wenn kein Foto für die Kamera vorhanden ist, wird die Kamera explizit exportiert.
            Dim camPoint = TORTERIO.BLL.ViewInfo.GetPlanPoint(cam, xmlDoc, pVi)
            Dokumentation360.AddCamToOfflinePlanData(offlinePlanData, camPoint, cam, Nothing, String.Empty, titleText)
          End If
        Next
        ' Scenes are closed first and then combined with the foto data into the single 360 data
        ' file.
        Dokumentation360.End360_ScenesJS(scenesJsonData)
        Dokumentation360.End360_DataJS(data360JsonData, foto360JsonData, scenesJsonData)

        Dim file360_Data = Dokumentation360.File360_Data(Destination)
        IO.File.WriteAllText(file360_Data, data360JsonData.ToString)
      End If

      'Hotspots, die nur auf dem Plan stehen
      Dim allHotspots As New List(Of HotSpot)
      ' In the plan-only pass, baseCam is Nothing and onlyPlanMangel is True, so every plan Mangel
      ' is taken without the visibility check and no 360 Mangel are loaded. Dox elements are
      ' gathered the same way with onlyPlan True.
      Dim mangelHotspots As List(Of HotSpot) = GetPannellumMaengelElements(Nothing, Nothing, DokuInfo, False, True, True)
      Dim mangelDoxHotspots = GetPannellumDoxElements(ds, Nothing, cams, DokuInfo, True)

      ' Same document export as in the camera loop. processedJumpPoints carries over, so documents
      ' already exported for a scene are not downloaded again.
      If mangelDoxHotspots?.Count > 0 Then
        For Each doxItem In mangelDoxHotspots
          If doxItem?.doxElement IsNot Nothing Then
            Dim dtDoc = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.Dox_HID, doxItem.doxElement.HID.ToString, Dokumentation360.DocExportSchlagwort)
            If dtDoc?.Rows.Count > 0 Then
              For Each row As DataRow In dtDoc.Rows
                Dim docId = row("ID")
                If processedJumpPoints.ContainsKey(CInt(docId)) Then
                  doxItem.URL = processedJumpPoints(CInt(docId))
                Else
                  Dim outputPath = DocumentHelper.TempDownloadDocument(CInt(docId), ds, False, docFolder, True, False)
                  If File.Exists(outputPath) Then
                    Dim renameOutput = IO.Path.Combine(IO.Path.GetDirectoryName(outputPath), docId.ToString & "_" & IO.Path.GetFileName(outputPath))
                    If File.Exists(renameOutput) Then File.Delete(renameOutput)
                    File.Move(outputPath, renameOutput)
                    doxItem.URL = "doc/" & IO.Path.GetFileName(renameOutput)
                    processedJumpPoints.Add(CInt(docId), doxItem.URL)
                  End If
                End If
              Next
            End If
          End If
        Next
        allHotspots.AddRange(mangelDoxHotspots)
      End If

      ' Like the camera loop, except that Zu_Rkv_ID and the photo columns stay untouched because
      ' no camera or photo is involved. Positions already added during the camera loop are skipped
      ' by the POS_UID check.
      If mangelHotspots?.Count > 0 Then
        For Each mangelSpot In mangelHotspots
          If mangelSpot.dataRow IsNot Nothing Then
            'Hier Mangelliste und Mangelpositionsliste fürs Web vorbereiten
            If Not mangelsJson.Maengel.ContainsKey(mangelSpot.dataRow("MANGEL_UID").ToString) Then
              mangelsJson.Maengel.Add(mangelSpot.dataRow("MANGEL_UID").ToString, New JsonMangel(mangelSpot.dataRow))
            End If
            If Not mangelPosJson.Positions.ContainsKey(mangelSpot.dataRow("POS_UID").ToString) Then
              Dim x = 0.0
              Dim y = 0.0
              If mangelSpot.mangelType <> TORTERIO.BLL.FMBauDoku.MangelPosRefType.Cam_360_Pos Then
                If mangelSpot.dataRow.Table.Columns.Contains("X") Then
                  x = CDbl(mangelSpot.dataRow("X"))
                  mangelSpot.dataRow("X") = mangelSpot.angle
                End If
                If mangelSpot.dataRow.Table.Columns.Contains("Y") Then
                  y = CDbl(mangelSpot.dataRow("Y"))
                  mangelSpot.dataRow("Y") = mangelSpot.pitch
                End If
              End If
              If mangelSpot.mangelType = TORTERIO.BLL.FMBauDoku.MangelPosRefType.Plan_Punkt Then
                Dim ppCoords = TORTERIO.BLL.ViewInfo.GetPlanPoint(mangelSpot.point, xmlDoc, pVi)
                x = ppCoords.X
                y = ppCoords.Y
              End If
              mangelPosJson.Positions.Add(mangelSpot.dataRow("POS_UID").ToString, New JsonMangelPosition(mangelSpot.dataRow, False, mangelSpot.Fade, mangelSpot.mangelType, x, y))
            End If
          End If
        Next

        allHotspots.AddRange(mangelHotspots)
      End If

      If allHotspots?.Count > 0 Then
        For Each item In allHotspots
          ' A Nothing scenes builder and Nothing symbol map send these hotspots only to the
          ' offline plan data.
          Dokumentation360.AddHotSpotToScenesJS(ds, Nothing, processedSymbols, item, imgFolder, pVi, processedIds, xmlDoc, offlinePlanData, Nothing, Nothing, Nothing)
        Next
      End If

      ' The files are written only after all loops because the builders and dictionaries are
      ' filled across every camera and the plan-only pass.
      Dokumentation360.EndOfflinePlanData(offlinePlanData)
      Dim file360_Plan = Dokumentation360.FilePlan_Data(Destination)
      IO.File.WriteAllText(file360_Plan, offlinePlanData.ToString())

      Dim fileSymbol_Data = Dokumentation360.FileSymbol_Data(Destination)
      IO.File.WriteAllText(fileSymbol_Data, Dokumentation360.GetSymbolData(processedSymbols))

      Dokumentation360.WriteMaengelJson(mangelsJson, Dokumentation360.FileMangel(Destination))
      Dokumentation360.WriteMaengelPositionsJson(mangelPosJson, Dokumentation360.FileMangelPositions(Destination))
      Dokumentation360.WriteMaengelAdditionalInfoJson(additionalMangelInfo, Dokumentation360.FileMaengelAdditionalInfo(Destination))
      Dokumentation360.WriteDoku360InfoJson(DokuInfo, Dokumentation360.FileDoku360Info(Destination))

    Catch ex As Exception
      'Wenn ein Fehler beim Erstellen der Dokumentation aufgetreten ist, so wird dieser angezeigt
      TORTERIO.LogHandler.ShowError(GetType(Export360), "Fehler beim Erstellen der Offline-Dokumentation.", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Returns Dox hotspots seen from baseCam, farthest first. An element listed by GetDoxJumpPoints
  ''' becomes a DoxJumpPoint hotspot for its camera, but only when that camera is in cams; otherwise
  ''' the element is dropped. All other elements become plain Dox hotspots. With onlyPlan and no
  ''' camera, a default Cam360 is the origin and WhereInfoPoint is skipped. With baseCam Nothing and
  ''' onlyPlan False, the result is empty.
  ''' </summary>
  Public Shared Function GetPannellumDoxElements(ds As TORTERIO.XMLStructure.TORTERIODataSource, baseCam As Cam360, cams As List(Of Cam360), dokuInfo As TORTERIO.BLL.Doku360Info, Optional onlyPlan As Boolean = False) As List(Of HotSpot)
    Dim items As New List(Of HotSpot)
    If onlyPlan AndAlso baseCam Is Nothing Then
      baseCam = New Cam360
    End If

    If baseCam IsNot Nothing Then
      ' With ElementsFromSameRoom set, only elements whose room, found by position, equals the
      ' camera's room are kept. The angle is measured from the plan x-axis in degrees and later
      ' becomes yaw 90 - angle: a target along +x gets yaw 90, and one along +y gets yaw 0.
      Dim baseRaumId As String = Base.GetRoomRkvIdByPoint(dokuInfo, baseCam.Position, Nothing, False, False, False, False)
      'alle für Punktnavigation gedachten Dox-Elemente
      Dim pointDist = Base.GetAllPlanDoxElements(dokuInfo).
                 Where(Function(baseDoxPoint As Cam360) Not dokuInfo.ElementsFromSameRoom OrElse (dokuInfo.ElementsFromSameRoom AndAlso baseRaumId = Base.GetRoomRkvIdByPoint(dokuInfo, baseDoxPoint.Position, Nothing, False, False, False, False))).
                 Select(Function(baseDoxPoint As Cam360) New With {baseDoxPoint,
                                                                   .angle = TORTERIO.TORTERIO2DEngine.Math.Math.AngleFromXAxis(baseCam.Position, baseDoxPoint.Position) / Math.PI * 180,
                                                                   .distance = TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(baseCam.Position, baseDoxPoint.Position),
                                                                   baseDoxPoint.Z,
                                                                   .Element = DOX.Framework.Core.DataElements.SelectElement(ds, New DOX.Framework.Core.HID(baseDoxPoint.HID), "")}).
                 Where(Function(o) If(Not onlyPlan, WhereInfoPoint(baseCam, o.baseDoxPoint, dokuInfo, dokuInfo.CombinedRooms, o.distance, dokuInfo.Rooms, Nothing, False, False, False), True))
      ' Ordering by descending distance fixes the order of the returned hotspots as farthest
      ' first.
      Dim allDoxElements = pointDist.OrderByDescending(Function(o) o.distance)
      If allDoxElements?.Count > 0 Then
        ' hashPoints maps Dox HIDs to camera RKVIDs. camDictionary keys cams by RKVID and keeps
        ' the first camera of any duplicate, so ToDictionary cannot fail on a repeated RKVID.
        Dim hashPoints = FMBauDokuCore.GetDoxJumpPoints(ds)

        Dim camDictionary = cams.GroupBy(Function(x) x.RKVID).ToDictionary(Function(t1) t1.First.RKVID,
                                                                           Function(t1) t1.First)
        For Each tuple In allDoxElements
          ' The pitch in degrees comes from the height difference (element Z minus DoxHeight minus
          ' camera Z) over the horizontal distance. A difference equal to the distance gives 45,
          ' and equal heights give 0.
          Dim tuplePitch = Math.Atan2(tuple.Z - Dokumentation360.DoxHeight - baseCam.Z, tuple.distance) / Math.PI * 180
          'Sprungpunkte werden als Kamera übergeben
          Dim doxHotspot As HotSpot = Nothing
          If hashPoints.ContainsKey(tuple.baseDoxPoint.HID) Then
            Dim rkvID = hashPoints(tuple.baseDoxPoint.HID)
            If camDictionary.ContainsKey(rkvID) Then
              doxHotspot = New HotSpot(camDictionary(rkvID), tuple.Element.Name, 90.0 - tuple.angle, tuplePitch, HotSpotType.DoxJumpPoint, "")
              doxHotspot.key = tuple.baseDoxPoint.HID
              doxHotspot.BaseJumpPoint = tuple.baseDoxPoint
            End If
          Else
            doxHotspot = New HotSpot(tuple.baseDoxPoint, tuple.Element.Name, 90.0 - tuple.angle, tuplePitch, HotSpotType.Dox, "")
            doxHotspot.key = tuple.baseDoxPoint.HID
          End If

          If doxHotspot IsNot Nothing Then
            'DoxElement original zwischenspeichern, damit auch spätere GBase-Punkte skaliert werden können
            doxHotspot.doxElement = tuple.Element
            ' Scale starts as the point's own scale and is replaced by the size-based scale when
            ' the point has a graphic object.
            doxHotspot.Scale = tuple.baseDoxPoint.Scale
            If tuple.baseDoxPoint.GBase IsNot Nothing Then
              doxHotspot.Scale = GetDoxElementScale(tuple.baseDoxPoint.GBase)
            End If

            items.Add(doxHotspot)
          End If
        Next
      End If
    End If
    Return items
  End Function

  ''' <summary>
  ''' Returns 1 unless four conditions hold: the tag is a generic script tag, its palette item is a
  ''' group instance, a group definition exists for that instance, and the definition holds objects.
  ''' The scale is then the larger side of the definition's extents times ScaleX or ScaleY, clamped
  ''' to MinImagScale..MaxImagScale. Example: extents 0..2 by 0..1 with ScaleX 1.5 and ScaleY 1 give
  ''' 3 by 1, so 3 before clamping.
  ''' </summary>
  Public Shared Function GetDoxElementScale(baseDox As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase) As Double
    Dim scale As Double = 1
    Dim xmlDoc = TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc

    If baseDox.Tag IsNot Nothing AndAlso TypeOf CType(baseDox, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGScriptIcon).Tag Is DOX.Module.Common.GenericScriptIconHandler.TagDataGenericScript Then
      Dim tdg = CType(baseDox.Tag, DOX.Module.Common.GenericScriptIconHandler.TagDataGenericScript)
      If TypeOf tdg.PaletteItemInstance Is TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGGroupInstance Then
        Dim basisGroup = CType(tdg.PaletteItemInstance, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGGroupInstance)
        'Bestimme die Größe der Gruppe
        If xmlDoc.GraphDoc.GeomGroupDefinitions.ContainsKey(basisGroup.BlockName) Then
          Dim basisGroupDefinition = CType(xmlDoc.GraphDoc.GeomGroupDefinitions(basisGroup.BlockName), TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGGroupDefinition)
          If basisGroupDefinition.GraphObjects.Count > 0 Then
            Dim objDx = basisGroupDefinition.Extents(1).X - basisGroupDefinition.Extents(0).X
            Dim objDy = basisGroupDefinition.Extents(1).Y - basisGroupDefinition.Extents(0).Y
            objDx *= basisGroup.ScaleX
            objDy *= basisGroup.ScaleY
            If objDx > objDy Then
              scale = objDx
            Else
              scale = objDy
            End If
            If scale > Dokumentation360.MaxImagScale Then scale = Dokumentation360.MaxImagScale
            If scale < Dokumentation360.MinImagScale Then scale = Dokumentation360.MinImagScale
          End If
        End If
      End If

    End If

    Return scale
  End Function

  ''' <summary>
  ''' Collects Mangel hotspots for a camera and, optionally, a photo. load360Mangel adds the photo's
  ''' 360 positions, and loadPlanMangel adds Mangel placed on the plan. MangelView None returns an
  ''' empty list at once. With onlyPlanMangel and no camera, a default Cam360 is the origin and the
  ''' visibility filter is skipped.
  ''' </summary>
  Public Shared Function GetPannellumMaengelElements(baseCam As Cam360, foto As BauFoto360, dokuInfo As Doku360Info, Optional load360Mangel As Boolean = True, Optional loadPlanMangel As Boolean = True, Optional onlyPlanMangel As Boolean = False) As List(Of HotSpot)
    If dokuInfo.MangelView = TORTERIO.BLL.FMBauDoku.MangelView.None Then Return New List(Of HotSpot)
    Dim items As New List(Of HotSpot)
    If onlyPlanMangel AndAlso baseCam Is Nothing Then
      baseCam = New Cam360
    End If

    If baseCam IsNot Nothing Then
      Dim baseRaumId As String = Base.GetRoomRkvIdByPoint(dokuInfo, baseCam.Position, Nothing, False, False, False, False)
      ' Get360MangelHotSpots needs both camera and photo, so a call with foto Nothing adds nothing
      ' here.
      If load360Mangel Then
        Dim fotoMangel = Get360MangelHotSpots(baseCam, foto, dokuInfo)
        If fotoMangel?.Count > 0 Then
          items.AddRange(fotoMangel)
        End If
      End If
      ' Only points whose tag is TagDataMangelScriptBase carry a data row; the rest get
      ' mangelTagData Nothing and are dropped in the loop below.
      If loadPlanMangel Then
        'Liste aller für Punktnavigation gedachten Mängelelemente
        Dim pointDist = Base.GetAllPlanMaengel(dokuInfo).
                          Where(Function(basePanoPoint As Cam360) Not dokuInfo.ElementsFromSameRoom OrElse (dokuInfo.ElementsFromSameRoom AndAlso baseRaumId = Base.GetRoomRkvIdByPoint(dokuInfo, basePanoPoint.Position, Nothing, False, False, False, False))).
                          Select(Function(basePanoPoint As Cam360) New With {basePanoPoint,
                                                                             .angle = TORTERIO.TORTERIO2DEngine.Math.Math.AngleFromXAxis(baseCam.Position, basePanoPoint.Position) / Math.PI * 180,
                                                                             .distance = TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(baseCam.Position, basePanoPoint.Position),
                                                                             basePanoPoint.Z,
                                                                             .mangelTagData = If(TypeOf basePanoPoint.Tag Is TagDataMangelScriptBase, CType(basePanoPoint.Tag, TagDataMangelScriptBase), Nothing)}).
                          Where(Function(o) If(Not onlyPlanMangel, WhereInfoPoint(baseCam, o.basePanoPoint, dokuInfo, dokuInfo.CombinedRooms, o.distance, dokuInfo.Rooms, Nothing, False, False, False), True))
        ' ToList runs the query once, so the room lookups and the visibility check happen a single
        ' time per point.
        Dim pointMangel = pointDist.OrderByDescending(Function(o) o.distance).ToList

        'Wenn Mängelpunkte vorhanden sind, so werden diese hier berücksichtigt.
        If pointMangel?.Count > 0 Then
          For Each tuple In pointMangel
            ' Same pitch formula as for Dox elements, with MangelHeight in place of DoxHeight.
            Dim tuplePitch = Math.Atan2(tuple.Z - Dokumentation360.MangelHeight - baseCam.Z, tuple.distance) / Math.PI * 180
            Dim mangelRow As DataRow = Nothing
            If tuple.mangelTagData IsNot Nothing Then
              mangelRow = tuple.mangelTagData.Row
            End If
            'Ausnahme: Ein Mangel, der als 360-Mangel am Foto ausgegeben wird, wird hier übersprungen.
            If mangelRow IsNot Nothing AndAlso (IsDBNull(mangelRow("Is360")) OrElse Not mangelRow("Is360")) Then
              Dim mangelText = mangelRow.Item("MANGEL_TEXT").ToString
              ' Enum.GetName returns Nothing for a STATUS value without a MangelStatus member,
              ' which leaves the description as "Status: ".
              Dim status = [Enum].GetName(GetType(TORTERIO.BLL.FMBauDoku.MangelStatus), mangelRow.Item("STATUS"))
              Dim desc = "Status: " & status

              Dim hs As New HotSpot(tuple.basePanoPoint, mangelText, 90.0 - tuple.angle, tuplePitch, HotSpotType.Mangel, desc)
              ' The key combines the HID with the text Plan_Punkt, keeping plan hotspots apart
              ' from 360 hotspots, which are keyed by POS_UID.
              hs.key = tuple.basePanoPoint.HID & "_" & TORTERIO.BLL.FMBauDoku.MangelPosRefType.Plan_Punkt.ToString
              hs.dataRow = mangelRow
              hs.mangelType = TORTERIO.BLL.FMBauDoku.MangelPosRefType.Plan_Punkt
              items.Add(hs)
            End If
          Next
        End If
      End If
    End If
    Return items
  End Function

  ''' <summary>
  ''' Converts 360 positions in fotoPos, whose X and Y hold yaw and pitch in degrees, into plan
  ''' coordinates. A ray is cast from the camera and stops at the room wall, floor or ceiling,
  ''' whichever comes first. A row is kept only when its ZU_RKV_ID camera is on the plan and the
  ''' camera's room is a plan room; all other rows are deleted, and with no plan rooms every row is
  ''' cleared. AcceptChanges at the end commits these changes.
  ''' </summary>
  Public Shared Sub Maengel360ToPlanPunkte(dokuInfo As Doku360Info, fotoPos As DataTable)
    Dim planRooms = Base.GetRoomsFromCurrentPlan(dokuInfo)
    If planRooms?.Count > 0 Then
      Dim camList = Base.GetAllPlan360Cams(dokuInfo)
      Dim camDict As New Dictionary(Of String, Cam360)

      ' Duplicate RKVIDs keep the first camera.
      For Each cam As Cam360 In camList
        If Not camDict.ContainsKey(cam.RKVID) Then
          camDict.Add(cam.RKVID, cam)
        End If
      Next

      For Each pRow As DataRow In fotoPos.Rows
        Dim camRkvId As String = pRow("ZU_RKV_ID").ToString
        Dim deleteRow As Boolean = True

        'Hier die Kamera suchen
        If camDict.ContainsKey(camRkvId) Then
          Dim cam As Cam360 = camDict(camRkvId)
          Dim camRaumID = Base.ZuRaumIdFromElement(dokuInfo, cam, False, False, False)
          ' The camera's room id must differ from that fixed id string and be a key of planRooms;
          ' otherwise the row stays marked for deletion.
          If camRaumID <> "000000-000-000-000-000" AndAlso planRooms.ContainsKey(camRaumID) Then
            Dim camRaum As Room = planRooms(camRaumID)
            Dim points = camRaum.Points
            ' X is negated before conversion to radians, while Y is converted as it is; both are
            ' read late-bound from the row.
            Dim radAngle = TORTERIO.TORTERIO2DEngine.Math.Math.DegreeToRad(0 - pRow("X"))
            Dim radPhi = TORTERIO.TORTERIO2DEngine.Math.Math.DegreeToRad(pRow("Y"))
            ' mRadius becomes the distance to the farthest room vertex. The ray is one unit longer
            ' than that, so its end lies outside the room and must cross the outline.
            Dim mRadius = 0.0 'Radius zur größten Entfernung ermitteln
            Dim startPoint = New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(cam.X, cam.Y)
            For Each p In points
              Dim dist As Double = TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(startPoint, p)
              If mRadius < dist Then
                mRadius = dist
              End If
            Next

            'Schnittpunkt des Blickvektors mit dem Raum ermitteln
            Dim endPoint = TORTERIO.TORTERIO2DEngine.Math.Math.PointNormalDist(startPoint, radAngle, mRadius + 1)
            ' IntersectionWithArea gives the wall point where the view ray leaves the room
            ' polygon.
            Dim intersect = TORTERIO.TORTERIO2DEngine.Math.Math.IntersectionWithArea(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint() {startPoint, endPoint}, points.ToArray)

            'Die minimale Entfernung zwischen Schnittpunkt und Blickrichtung (Kamerahöhe 1,5 Meter) ermitteln
            Dim dist2 As Double = TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(startPoint, intersect)
            ' The tangent of the pitch turns a height difference into a horizontal distance.
            ' Pitch zero gives tanPhi 0 and is skipped to avoid dividing by zero, so the wall hit
            ' stays.
            Dim tanPhi = Math.Abs(Math.Tan(radPhi))
            ' Looking down, the ray hits the floor at CamHeight / tanPhi horizontally. At pitch
            ' -45, tanPhi is 1 and the floor point lies CamHeight away; it replaces the wall point
            ' only when it is closer.
            If radPhi < 0 AndAlso tanPhi <> 0 Then
              'Blick nach unten: Schnittpunkt mit dem Boden ermitteln
              Dim dist3 = Dokumentation360.CamHeight / tanPhi
              If dist3 < dist2 Then
                intersect = TORTERIO.TORTERIO2DEngine.Math.Math.PointNormalDist(startPoint, radAngle, dist3)
              End If
            End If

            ' The ceiling counts only when GetRaumHoeheFromElement returns a positive height, and
            ' the vertical distance is that height minus CamHeight. Example: height 3 and
            ' CamHeight 1.5 at pitch 45 put the hit 1.5 away horizontally.
            If radPhi > 0 AndAlso tanPhi <> 0 Then
              'Blick nach oben: Schnittpunkt mit der Decke ermitteln
              Dim rHeight = Base.GetRaumHoeheFromElement(camRaum)
              If rHeight > 0 Then
                Dim dist3 = (rHeight - Dokumentation360.CamHeight) / tanPhi
                If dist3 < dist2 Then
                  intersect = TORTERIO.TORTERIO2DEngine.Math.Math.PointNormalDist(startPoint, radAngle, dist3)
                End If
              End If
            End If
            ' The row's angles are overwritten with plan coordinates in place; its other columns
            ' stay as they are.
            pRow("X") = intersect.X
            pRow("Y") = intersect.Y

            deleteRow = False
          End If
        End If

        ' For rows that were not newly added, Delete only marks them, and AcceptChanges below
        ' removes them from the table.
        If deleteRow Then
          pRow.Delete()
        End If
      Next
    Else
      'Lösche die Mängelpositionen, wenn keine Raumdaten vorhanden sind
      fotoPos.Rows.Clear()
    End If
    fotoPos.AcceptChanges()
  End Sub

  ''' <summary>
  ''' Returns the 360 Mangel hotspots placed on one photo of a camera, or an empty list when either
  ''' is Nothing. Rows are selected by DocId for document photos and by directory and file name
  ''' otherwise, and get a Fade column defaulting to False. In view AllPosMangelMitPlan the camera's
  ''' other 360 positions are added with Fade True; FotoMangelnMitPlan and None add nothing. Each
  ''' row's X and Y become the hotspot's angle and pitch directly.
  ''' </summary>
  Protected Shared Function Get360MangelHotSpots(baseCam As Cam360, foto As BauFoto360, dokuInfo As Doku360Info) As List(Of HotSpot)
    Dim items As New List(Of HotSpot)
    If baseCam IsNot Nothing AndAlso foto IsNot Nothing Then
      Dim posTable As DataTable = Nothing
      'Erzeuge nur Mängel aus Foto
      If foto.IsDoc Then
        posTable = TORTERIO.BLL.FMBauDoku.MangelPosition.SelectPosition(dokuInfo.DS, baseCam.RKVID, foto.DocId, TORTERIO.BLL.FMBauDoku.MangelPosRefType.Cam_360_Pos, False)
      Else
        posTable = TORTERIO.BLL.FMBauDoku.MangelPosition.SelectPosition(dokuInfo.DS, baseCam.RKVID, foto.OriginalFotoBaudokuDirName, foto.OriginalFotoNameWihtoutThumb, TORTERIO.BLL.FMBauDoku.MangelPosRefType.Cam_360_Pos, False)
      End If
      If posTable IsNot Nothing Then
        Dim fade = New DataColumn("Fade", GetType(System.Boolean)) With {
                      .DefaultValue = False}
        posTable.Columns.Add(fade)
      End If

      Select Case dokuInfo.MangelView
        Case TORTERIO.BLL.FMBauDoku.MangelView.None
        Case TORTERIO.BLL.FMBauDoku.MangelView.AllPosMangelMitPlan
          Dim posAll = TORTERIO.BLL.FMBauDoku.MangelPosition.SelectPosition(dokuInfo.DS, baseCam.RKVID, TORTERIO.BLL.FMBauDoku.MangelPosRefType.Cam_360_Pos, False)
          If posAll IsNot Nothing AndAlso posAll.Rows.Count > 0 Then
            Dim fade = New DataColumn("Fade", GetType(System.Boolean)) With {
                      .DefaultValue = True}
            posAll.Columns.Add(fade)
            If posTable Is Nothing Then
              posTable = posAll
            Else
              'Ergänze fehlende Zeilen aus allen Mangelpositionen der Kamera
              For Each row As DataRow In posAll.Rows
                ' Rows are matched by POS_UID in a DataTable filter, with single quotes doubled so
                ' an ID like a'b becomes 'a''b' and cannot end the string literal. ImportRow
                ' copies Fade True from posAll, so imported positions are faded while the photo's
                ' own stay False.
                If posTable.Select("POS_UID = '" & row("POS_UID").ToString.Replace("'", "''") & "'").Count = 0 Then
                  posTable.ImportRow(row)
                End If
              Next
            End If
          End If
        Case TORTERIO.BLL.FMBauDoku.MangelView.FotoMangelnMitPlan
      End Select

      If posTable IsNot Nothing AndAlso posTable.Rows.Count > 0 Then
        posTable.AcceptChanges()
        'Hole alle Elemente
        For Each row As DataRow In posTable.Rows
          Dim mangelText = row.Item("MANGEL_TEXT").ToString
          Dim status = [Enum].GetName(GetType(TORTERIO.BLL.FMBauDoku.MangelStatus), row.Item("STATUS"))
          Dim desc = "Status: " & status
          ' StandpunktRkvID ties each hotspot to the camera whose photo shows it.
          Dim mangelHotspot = New HotSpot() With {
          .key = row.Item("POS_UID").ToString,
          .point = baseCam,
          .title = mangelText,
          .angle = row.Item("X"),
          .pitch = row.Item("Y"),
          .type = HotSpotType.Mangel,
          .description = desc,
          .dataRow = row,
          .mangelType = TORTERIO.BLL.FMBauDoku.MangelPosRefType.Cam_360_Pos,
          .Fade = row.Item("Fade")}
          With mangelHotspot
            .StandpunktRkvID = baseCam.RKVID
            .key = row.Item("POS_UID").ToString
          End With
          items.Add(mangelHotspot)
        Next
      End If
    End If
    Return items
  End Function

  ''' <summary>
  ''' Builds navigation hotspots from baseCam to other cameras, keyed by RKVID so each target
  ''' appears once. With cams Nothing, every plan camera except baseCam is a candidate and door
  ''' targets are unrestricted; with cams given, door targets are limited to their RKVIDs. Under
  ''' door navigation, door hotspots are added first, and any camera listed behind a door gets no
  ''' direct hotspot. Returns an empty list when baseCam is Nothing.
  ''' </summary>
  Public Shared Function GetPannellumCams(baseCam As Cam360, dokuInfo As TORTERIO.Bll.Doku360Info, Optional cams As List(Of Cam360) = Nothing) As List(Of HotSpot)
    Dim values As New Dictionary(Of String, HotSpot)
    If baseCam IsNot Nothing Then
      Dim baseRkvId As String = baseCam.RKVID
      Dim raumId As String = Base.ZuRaumIdFromElement(dokuInfo, baseCam, False, False, False)
      Dim doorNavElements As Dictionary(Of String, DoorNavElement)
      Dim allowedCams As List(Of String) = Nothing
      Dim combinedRooms As New List(Of String)
      ' Combined rooms of the camera's room count as the same room for the ElementsFromSameRoom
      ' filter.
      If dokuInfo.CombinedRooms.ContainsKey(raumId) Then
        combinedRooms = dokuInfo.CombinedRooms(raumId)
      End If
      If cams Is Nothing Then
        cams = (From basePanoPoint As Cam360 In Base.GetAllPlan360Cams(dokuInfo)
                Where basePanoPoint.RKVID <> baseRkvId).ToList
      Else
        allowedCams = cams.Select(Function(cam) cam.RKVID).ToList
      End If

      ' Candidates must stay within the camera's room or its combined rooms when
      ' ElementsFromSameRoom is set. They must also pass WhereInfoPoint for their distance and
      ' must not be baseCam itself, which matters when cams contains it.
      Dim allPoints = From basePanoPoint As Cam360 In cams
                      Where Not dokuInfo.ElementsFromSameRoom OrElse (dokuInfo.ElementsFromSameRoom AndAlso (raumId = Base.ZuRaumIdFromElement(dokuInfo, basePanoPoint, False, False, False) OrElse combinedRooms?.Contains(Base.ZuRaumIdFromElement(dokuInfo, basePanoPoint, False, False, False))))
                      Select basePanoPoint,
                             angle = TORTERIO.TORTERIO2DEngine.Math.Math.AngleFromXAxis(baseCam.Position, basePanoPoint.Position) / Math.PI * 180,
                             distance = TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(baseCam.Position, basePanoPoint.Position),
                             pointRaumId = Base.ZuRaumIdFromElement(dokuInfo, basePanoPoint, False, False, False)
                      Where WhereInfoPoint(baseCam, basePanoPoint, dokuInfo, dokuInfo.CombinedRooms, distance, dokuInfo.Rooms, Nothing, False, False, False) And basePanoPoint.RKVID <> baseRkvId

      ' Farthest first, as with the Dox and Mangel hotspots.
      Dim pointDist = (From o In allPoints Order By o.distance Descending).ToList

      doorNavElements = Nothing
      If dokuInfo.IsDoorNav Then
        'Weitere Punkte sind Türen, wenn welche verfügbar sind.
        Dim doorDict As New Dictionary(Of String, Room)
        ' doorDict is new on every call, so doors are deduplicated only within this camera.
        doorNavElements = GetDoorNavPoint(baseCam, doorDict, dokuInfo, allowedCams, dokuInfo.ShowCamDescription)
        'Hier Dictionary mit allen Türen füllen
        If doorNavElements?.Count > 0 Then
          For Each dict In doorNavElements
            ' Door hotspots are keyed by the target camera's RKVID, so the loop below skips that
            ' camera.
            dict.Value.HotSpot.key = dict.Key
            values.Add(dict.Key, dict.Value.HotSpot)
          Next
        End If
      End If

      'Hotspots erzeugen
      For Each tuple In pointDist
        If Not values.ContainsKey(tuple.basePanoPoint.RKVID) Then
          ' DoorNavElmentContainsCam looks through the camera lists of all door elements. A camera
          ' reachable through any door gets no direct hotspot, even when it is visible.
          If Not dokuInfo.IsDoorNav OrElse Not DoorNavElmentContainsCam(doorNavElements, tuple.basePanoPoint) Then
            Dim tempHotSpot = Dokumentation360.GetHotSpotFrom360Kamera(baseCam, tuple.basePanoPoint, dokuInfo.Rooms, tuple.pointRaumId, raumId, tuple.angle, tuple.distance, dokuInfo.ShowCamDescription)
            tempHotSpot.key = tuple.basePanoPoint.RKVID
            values.Add(tempHotSpot.key, tempHotSpot)
          End If
        End If
      Next
    End If

    Return values.Values.ToList
  End Function


  ''' <summary>
  ''' Ermittelt für die Durchgangstüren im Raum der aktuellen Kamera jeweils die nächstgelegene Kamera hinter der Tür.
  ''' </summary>
  ''' <param name="currentCam">Die aktuelle Kamera</param>
  ''' <param name="doors">Dictionary, das die verwendeten Türen aufnimmt (wird bei Nothing erzeugt).</param>
  ''' <param name="exportInfo">Exportinfos</param>
  ''' <param name="RkvIdFilter">Erlaubte Kamera-IDs (Nothing = alle Kameras).</param>
  ''' <returns>Die Türelemente, jeweils mit der nächstgelegenen Kamera als Hotspot</returns>
  Public Shared Function GetDoorNavPoint(currentCam As Cam360, ByRef doors As Dictionary(Of String, Room), exportInfo As Doku360Info, Optional RkvIdFilter As List(Of String) = Nothing, Optional showCamDescription As Boolean = True) As Dictionary(Of String, DoorNavElement)
    ' The reachable rooms are the camera's room plus its combined rooms, and their doors are
    ' merged into startDoors by key. For each unused door, the room on the other side is chosen
    ' and the door is checked for visibility. The nearest permitted camera behind the door then
    ' becomes a Door or DoorCorner hotspot. The result is empty when Rooms is Nothing or the
    ' camera's room is unknown.
    Dim values As New Dictionary(Of String, DoorNavElement)
    If exportInfo.Rooms IsNot Nothing Then
      'Raum der aktuellen Kamera ermitteln
      Dim raumId = Base.ZuRaumIdFromElement(exportInfo, currentCam, False, False, False)
      ' Under VB string comparison a Nothing raumId also equals String.Empty, so it fails this
      ' test as well.
      If raumId <> String.Empty AndAlso exportInfo.Rooms.ContainsKey(raumId) Then
        If doors Is Nothing Then
          doors = New Dictionary(Of String, Room)
        End If

        'Die Liste der Räume, von denen aus eine Tür erreicht werden kann
        Dim possibleRoomsForWayToCam As New List(Of String)

        'Hole alle Türen aus dem Raum
        Dim startDoors = GetDoorsFromRoom(exportInfo, exportInfo.Rooms(raumId))

        Dim combinedRooms As New List(Of String)
        ' The ?. operator makes the test False when CombinedRooms is Nothing.
        If exportInfo.CombinedRooms?.ContainsKey(raumId) Then
          combinedRooms = exportInfo.CombinedRooms(raumId)
          'Diese Räume durchlaufen und deren Türen hinzufügen
          For Each extraRaumKey As String In combinedRooms
            possibleRoomsForWayToCam.Add(extraRaumKey)
            If exportInfo.Rooms.ContainsKey(extraRaumKey) Then
              Dim doorsOfRoom = GetDoorsFromRoom(exportInfo, exportInfo.Rooms(extraRaumKey))
              If doorsOfRoom?.Count > 0 Then
                For Each dictItem In doorsOfRoom
                  If Not startDoors.ContainsKey(dictItem.Key) Then
                    startDoors.Add(dictItem.Key, dictItem.Value)
                  End If
                Next
              End If
            End If
          Next
        End If
        ' The camera's own room is added last, so the list covers every room whose doors are in
        ' startDoors.
        If Not possibleRoomsForWayToCam.Contains(raumId) Then
          possibleRoomsForWayToCam.Add(raumId)
        End If
        If startDoors?.Count > 0 Then
          For Each roomDoorKV As KeyValuePair(Of String, Room) In startDoors
            If Not doors.ContainsKey(roomDoorKV.Key) Then
              'Türen durchlaufen und zu jeder Tür den Raum auf der anderen Seite ermitteln
              Dim zuRaumID = Base.ZuRaumIdInnenFromElement(exportInfo, roomDoorKV.Value)
              Dim aussenRaumId = Base.ZuRaumIdAussenFromElement(exportInfo, roomDoorKV.Value)
              Dim otherSideRaumId As String = String.Empty
              ' For a door with equal inner and outer room ids (ignoring case), the door is logged
              ' and Exit For ends the door loop, so doors after it are not examined in this call.
              If zuRaumID.ToLower = aussenRaumId.ToLower Then
                TORTERIO.LogHandler.LogError(GetType(Export360), String.Format("Tür {0} hat gleiche Zu-Raum-Innen- und Zu-Raum-Außen-IDs {1}", roomDoorKV.Key, zuRaumID))
                Exit For
              Else
                ' With the camera in room A, a door with inner A and outer B yields B. A door with
                ' inner B and outer A fails the first test because B is not reachable, then yields
                ' B through the second. When neither side is reachable, no target is set and the
                ' door is skipped.
                If possibleRoomsForWayToCam.Contains(zuRaumID) AndAlso aussenRaumId <> raumId Then
                  otherSideRaumId = aussenRaumId
                Else
                  If possibleRoomsForWayToCam.Contains(aussenRaumId) Then
                    otherSideRaumId = zuRaumID
                  End If
                End If
              End If
              If otherSideRaumId <> String.Empty Then
                Dim targetRooms As New List(Of String)
                Dim annPoint = roomDoorKV.Value.GetAnnPnt
                If annPoint IsNot Nothing Then
                  'Prüfen, ob die Tür von der aktuellen Kamera aus sichtbar ist
                  Dim wayToDoorPointFromCam = False
                  Dim isDoorCorner As Boolean = False

                  ' A copy of Rooms with the door added as a room lets WhereInfoPoint use the door
                  ' key as target room id. The door polygon's vertices are tried first, and one
                  ' visible vertex is enough.
                  Dim dictRooms = New Dictionary(Of String, Room)(exportInfo.Rooms)
                  dictRooms.Add(roomDoorKV.Key, roomDoorKV.Value)
                  For Each point In roomDoorKV.Value.Points
                    If WhereInfoPoint(currentCam, New Cam360(point), exportInfo, exportInfo.CombinedRooms, 0, dictRooms, roomDoorKV.Key, True, False, False) Then
                      wayToDoorPointFromCam = True
                      Exit For
                    End If
                  Next
                  ' Only the annotation point check passes useDoorCorner True and isDoorCorner by
                  ' reference, so a door seen only around a corner can still qualify and is then
                  ' marked DoorCorner.
                  If Not wayToDoorPointFromCam Then
                    'Prüfe noch auf Mittelpunkt
                    wayToDoorPointFromCam = WhereInfoPoint(currentCam, New Cam360(annPoint), exportInfo, exportInfo.CombinedRooms, 0, dictRooms, roomDoorKV.Key, True, isDoorCorner, True)
                  End If

                  If wayToDoorPointFromCam Then
                    ' Combined rooms of the other side widen the target area, but rooms on the
                    ' camera's own side stay excluded.
                    If exportInfo.CombinedRooms?.ContainsKey(otherSideRaumId) Then
                      targetRooms = exportInfo.CombinedRooms(otherSideRaumId)
                    End If

                    'Alle Kameras im Raum hinter der Tür, sortiert nach Entfernung zur Tür
                    Dim allCamSpots = Base.GetAllPlan360Cams(exportInfo).
                      Select(Function(cam As Cam360) New With {.base = cam,
                                                               .angle = TORTERIO.TORTERIO2DEngine.Math.Math.AngleFromXAxis(annPoint, cam.Position) / Math.PI * 180,
                                                               .distance = TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(annPoint, cam.Position),
                                                               .raumid = Base.ZuRaumIdFromElement(exportInfo, cam, False, False, False)}).
                      Where(Function(o) (o.raumid = otherSideRaumId OrElse (targetRooms.Contains(o.raumid) AndAlso o.raumid <> raumId AndAlso Not combinedRooms.Contains(o.raumid))) AndAlso (RkvIdFilter Is Nothing OrElse RkvIdFilter.Contains(o.base.RKVID)))

                    ' Candidates are sorted by distance to the door's annotation point, not to the
                    ' camera. The nearest becomes the target, and all of them are stored as the
                    ' door element's inner cameras.
                    Dim pointDist = allCamSpots.OrderBy(Function(o) o.distance).ToList
                    If pointDist?.Count > 0 Then
                      Dim innerCams As New List(Of Cam360)
                      For Each camSpot In pointDist
                        If camSpot.base IsNot Nothing Then
                          innerCams.Add(camSpot.base)
                        End If
                      Next

                      Dim nearestSpot = pointDist(0)
                      ' When another door already leads to the same nearest camera, this door adds
                      ' nothing and is not recorded in doors.
                      If nearestSpot?.base.RKVID <> String.Empty AndAlso Not values.ContainsKey(nearestSpot.base.RKVID) Then
                        Dim doorDist = TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(currentCam.Position, annPoint)
                        Dim doorPointAngle = TORTERIO.TORTERIO2DEngine.Math.Math.AngleFromXAxis(currentCam.Position, annPoint) / Math.PI * 180
                        Dim raumElementTitle As String = ""
                        ' The pitch aims from the camera height down to Z 0 at the door: a camera
                        ' at Z 1.5 with the door 1.5 away gives -45 degrees.
                        Dim tuplePitch = Math.Atan2(0 - currentCam.Position.Z, doorDist) / Math.PI * 180

                        Dim doorTargetRoomId = Base.ZuRaumIdFromElement(exportInfo, nearestSpot.base, False, False, False)
                        ' The default label is the last three characters of the target room id
                        ' when descriptions are shown, e.g. an id ending in 017 gives 017.
                        Dim doName As String = If(showCamDescription, Right(doorTargetRoomId, 3), String.Empty)
                        raumElementTitle = Dokumentation360.GetTitleFrom360Kamera(exportInfo.Rooms, doorTargetRoomId)

                        If exportInfo?.Rooms?.ContainsKey(otherSideRaumId) AndAlso exportInfo.Rooms(otherSideRaumId).Attributes?.Count > 0 Then
                          ' The web config value Baudoku_TuerFahneFields replaces the label with
                          ' attributes of the other-side room. Entries are split by ; and each
                          ' goes on its own line: Label=Attr yields Label: value, and a plain Attr
                          ' yields the value. Example: Nr=NUMBER;NAME with NUMBER 12 and NAME Lab
                          ' gives "Nr: 12" and "Lab" on two lines. Trailing line breaks are
                          ' trimmed.
                          Dim userdFieldsSetting = TORTERIO.BLL.FMWebLayer.GetWebConfigProperty(exportInfo.DS, "Baudoku_TuerFahneFields", String.Empty)
                          If userdFieldsSetting <> String.Empty Then
                            Dim door = exportInfo.Rooms(otherSideRaumId)
                            Dim fields = userdFieldsSetting.Split(";")
                            doName = ""
                            For Each field In fields
                              If field.Contains("=") Then
                                Dim fields2 = field.Split("=")
                                doName &= fields2(0) & ": "
                                If door.Attributes.ContainsKey(fields2(1)) Then doName &= door.Attributes(fields2(1))
                              Else
                                If door.Attributes.ContainsKey(field) Then doName &= door.Attributes(field)
                              End If
                              doName &= vbNewLine
                            Next
                            doName = doName.TrimEnd(vbNewLine.ToCharArray)
                          End If
                        End If

                        Dim targetType = If(isDoorCorner, HotSpotType.DoorCorner, HotSpotType.Door)
                        Dim doorPointSpot As New HotSpot(nearestSpot.base,
                                                        raumElementTitle, 90.0 - doorPointAngle, tuplePitch, targetType, doName)
                        ' The element stores the target RKVID, the hotspot, all cameras behind the
                        ' door and the corner flag; GetPannellumCams reads the hotspot and the
                        ' camera list.
                        values.Add(nearestSpot.base.RKVID, New DoorNavElement(nearestSpot.base.RKVID, doorPointSpot, innerCams, isDoorCorner))

                        ' Recording the door in doors keeps it from being processed again while
                        ' the same dictionary is in use.
                        doors.Add(roomDoorKV.Key, roomDoorKV.Value)
                      End If
                    End If
                  End If
                End If
              End If
            End If
          Next
        End If
      End If
    End If
    Return values
  End Function

#Region "Zugehörigkeit von Punkt zu Kamera (WhereInfoPoint, DoorNavElmentContainsCam)"
  ''' <summary>
  ''' True when any door element lists cam among its cameras; False for a Nothing or empty
  ''' dictionary or a Nothing camera.
  ''' </summary>
  Public Shared Function DoorNavElmentContainsCam(doorSpots As Dictionary(Of String, DoorNavElement), cam As Cam360) As Boolean
    Dim contains As Boolean = False

    If (doorSpots?.Count > 0) Then
      If cam IsNot Nothing Then
        For Each doorEl In doorSpots.Values
          If doorEl IsNot Nothing Then
            contains = doorEl.ContainsCam(cam)
            If contains Then
              Exit For
            End If
          End If
        Next
      End If
    End If
    Return contains
  End Function

  ''' <summary>
  ''' Returns the plan doors whose inner or outer room id matches the room's RKVID, compared
  ''' case-insensitively. They are keyed by door RKVID, keeping the first of any duplicates; the
  ''' result is empty for a Nothing room.
  ''' </summary>
  Public Shared Function GetDoorsFromRoom(dokuInfo As TORTERIO.Bll.Doku360Info, room As Room) As Dictionary(Of String, Room)
    Dim doors As New Dictionary(Of String, Room)
    If room IsNot Nothing Then
      'Ermittle alle Tür-Elemente des Raums
      Dim doorList As IEnumerable(Of TORTERIO.BLL.Baudoku.Room) = Base.GetAllPlanDoors(dokuInfo).Where(Function(baseDoor As Room) Base.ZuRaumIdInnenFromElement(dokuInfo, baseDoor).ToLower = room.RKVID.ToLower OrElse Base.ZuRaumIdAussenFromElement(dokuInfo, baseDoor).ToLower = room.RKVID.ToLower)
      If doorList IsNot Nothing AndAlso doorList.Count > 0 Then
        For Each door In doorList
          If Not doors.ContainsKey(door.RKVID) Then
            doors.Add(door.RKVID, door)
          End If
        Next
      End If
    End If
    Return doors
  End Function

  ''' <summary>
  ''' Decides whether otherElement counts as reachable from currentCam. Full and any unlisted export
  ''' type use the limit distance &lt; NavDist, and KBlock does the same when currentCam is a 360
  ''' camera block and the target is a door or also such a block. Otherwise the sight line is
  ''' intersected with the outlines of the start room, its combined rooms and, for a different
  ''' uncombined target room, that room; no remaining hit means visible. Returns False when rooms is
  ''' empty or either room id is missing from it.
  ''' </summary>
  Public Shared Function WhereInfoPoint(currentCam As Cam360, otherElement As Cam360, exportInfo As TORTERIO.Bll.Doku360Info, combinedRooms As Dictionary(Of String, List(Of String)), Optional ByVal distance As Double = 0, Optional ByVal rooms As Dictionary(Of String, Room) = Nothing, Optional otherElementId As String = Nothing, Optional isDoor As Boolean = False, Optional ByRef isDoorCorner As Boolean = False, Optional useDoorCorner As Boolean = False) As Boolean
    Select Case exportInfo.ExportType
      Case TORTERIO.BLL.FMBauDoku.Export360Type.Full
        ' distance defaults to 0, so door checks in this mode pass whenever NavDist is positive.
        Return distance < exportInfo.NavDist
      Case TORTERIO.BLL.FMBauDoku.Export360Type.RkvView, TORTERIO.BLL.FMBauDoku.Export360Type.KBlock
        If exportInfo.ExportType = TORTERIO.BLL.FMBauDoku.Export360Type.KBlock AndAlso TORTERIO.BLL.Baudoku.Base.Check360KameraBlockName(currentCam.BlockName) Then
          'Wende die bisherige Logik an, wenn der Startpunkt als KBlock erstellt wurde.
          If isDoor OrElse TORTERIO.BLL.Baudoku.Base.Check360KameraBlockName(otherElement.BlockName) Then
            Return distance < exportInfo.NavDist
          End If
        End If
        If rooms?.Count > 0 Then
          'Räume der beiden Punkte ermitteln
          Dim raumFromID = Base.ZuRaumIdFromElement(exportInfo, currentCam, True, True, True)
          ' An empty room id becomes the fixed id string, which must itself be a key of rooms for
          ' the sight-line check to run.
          If raumFromID = String.Empty Then raumFromID = "000000-000-000-000-000"
          ' A door key passed as otherElementId is used directly as the target room. Nothing
          ' compares equal to String.Empty in VB, so the default falls back to the element's own
          ' room.
          Dim raumToID = otherElementId
          If raumToID = String.Empty Then raumToID = Base.ZuRaumIdFromElement(exportInfo, otherElement, True, True, True)
          If raumToID = String.Empty Then raumToID = "000000-000-000-000-000"

          If raumFromID <> String.Empty AndAlso raumToID <> String.Empty AndAlso rooms.ContainsKey(raumToID) AndAlso rooms.ContainsKey(raumFromID) Then

            Dim raum = rooms(raumFromID)
            Dim allIntersections As Dictionary(Of TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine.TORTERIOSegment, Tuple(Of Room, TORTERIO.TORTERIOGeometrics.TORTERIOPoint))
            allIntersections = New Dictionary(Of TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine.TORTERIOSegment, Tuple(Of Room, TORTERIO.TORTERIOGeometrics.TORTERIOPoint))
            Dim possibleRooms As New List(Of Room)
            ' Combined rooms are added first, and the start room is added last if not already
            ' present.
            If combinedRooms?.ContainsKey(raumFromID) Then
              For Each roomID As String In combinedRooms(raumFromID)
                If roomID <> String.Empty AndAlso rooms.ContainsKey(roomID) Then
                  possibleRooms.Add(rooms(roomID))
                End If
              Next
            End If
            If Not possibleRooms.Contains(raum) Then possibleRooms.Add(raum)

            For Each room In possibleRooms
              For Each segment In room.GetSegments
                ' IntersectionVector tests the camera-to-element segment against each wall, and
                ' every hit is stored under its segment together with the room it belongs to.
                Dim intersection = TORTERIO.TORTERIO2DEngine.Math.Math.IntersectionVector(currentCam.Position, otherElement.Position, segment.Point0, segment.Point1, False, False, True)
                If intersection IsNot Nothing Then
                  allIntersections.Add(segment, New Tuple(Of Room, TORTERIO.TORTERIOGeometrics.TORTERIOPoint)(room, intersection))
                End If
              Next
            Next

            ' When the two room ids differ and are not combined, the target room's walls are
            ' tested too; for combined rooms only the walls gathered above count.
            If raumFromID <> raumToID Then
              Dim possibleDoorRooms As Boolean = True
              If combinedRooms?.ContainsKey(raumFromID) AndAlso combinedRooms(raumFromID).Contains(raumToID) Then
                'Wenn die Punkte zum selben Raum-Bereich passen, so geht es immer nur um eine Tür
                'Diese wird in einem der vorherigen Blöcke überprüft.
                possibleDoorRooms = False
              End If
              If possibleDoorRooms Then
                'Segmente des Zielraums
                Dim nextRoom = rooms(raumToID)
                For Each segment In nextRoom.GetSegments
                  Dim intersection = TORTERIO.TORTERIO2DEngine.Math.Math.IntersectionVector(currentCam.Position, otherElement.Position, segment.Point0, segment.Point1, False, False, True)
                  If intersection IsNot Nothing Then
                    allIntersections.Add(segment, New Tuple(Of Room, TORTERIO.TORTERIOGeometrics.TORTERIOPoint)(nextRoom, intersection))
                  End If
                Next
              End If
            End If

            If allIntersections.Count > 0 Then
              'Delete corners intersections

              For intersectionIndex As Integer = allIntersections.Count - 1 To 0 Step -1
                ' Two hits at the same point within ViewToleranz mean the ray passes a vertex
                ' where two walls meet. The pair is removed when checking a door, when the two
                ' segments share no end point, or when the hit is not at that shared end point.
                ' The bounds test on the inner index keeps ElementAt valid after removals shrink
                ' the dictionary.
                Dim firstIntersection = allIntersections.ElementAt(intersectionIndex)

                For intersectionIndex2 As Integer = allIntersections.Count - 1 To 0 Step -1
                  If intersectionIndex <> intersectionIndex2 Then
                    If intersectionIndex2 < allIntersections.Count Then
                      Dim secondIntersection = allIntersections.ElementAt(intersectionIndex2)
                      If (TORTERIO.TORTERIO2DEngine.Math.Math.CmpPoint(firstIntersection.Value.Item2, secondIntersection.Value.Item2, exportInfo.ViewToleranz)) Then
                        'The corner was detected..
                        Dim secondCutSegmentEndPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = Nothing
                        If secondCutSegmentEndPoint Is Nothing Then
                          If TORTERIO.TORTERIO2DEngine.Math.Math.CmpPoint(firstIntersection.Key.Point0, secondIntersection.Key.Point0, exportInfo.ViewToleranz) OrElse TORTERIO.TORTERIO2DEngine.Math.Math.CmpPoint(firstIntersection.Key.Point0, secondIntersection.Key.Point1, exportInfo.ViewToleranz) Then
                            secondCutSegmentEndPoint = firstIntersection.Key.Point0
                          End If
                        End If
                        If secondCutSegmentEndPoint Is Nothing Then
                          If TORTERIO.TORTERIO2DEngine.Math.Math.CmpPoint(firstIntersection.Key.Point1, secondIntersection.Key.Point0, exportInfo.ViewToleranz) OrElse TORTERIO.TORTERIO2DEngine.Math.Math.CmpPoint(firstIntersection.Key.Point1, secondIntersection.Key.Point1, exportInfo.ViewToleranz) Then
                            secondCutSegmentEndPoint = firstIntersection.Key.Point1
                          End If
                        End If

                        If isDoor OrElse secondCutSegmentEndPoint Is Nothing OrElse (secondCutSegmentEndPoint IsNot Nothing AndAlso Not TORTERIO.TORTERIO2DEngine.Math.Math.CmpPoint(firstIntersection.Value.Item2, secondCutSegmentEndPoint, exportInfo.ViewToleranz)) Then
                          allIntersections.Remove(firstIntersection.Key)
                          allIntersections.Remove(secondIntersection.Key)
                          intersectionIndex = intersectionIndex - 1
                        End If

                      End If
                    End If
                  End If
                Next
              Next
            End If

            ' No remaining hit means nothing blocks the view.
            If allIntersections.Count = 0 Then
              'Kein Schnittpunkt gefunden
              Return True
            Else
              ' With hits left, the target is hidden if useDoorCorner is off, the count is odd, or
              ' the hits come from more than one room. Otherwise the farthest hit from the target
              ' decides: within DoorDist the target counts as a door seen around a corner and
              ' isDoorCorner is set. Example: hits 0.2 and 0.4 from the target with DoorDist 0.5
              ' give True.
              If Not useDoorCorner OrElse allIntersections.Count Mod 2 <> 0 OrElse allIntersections.Where(Function(tIntersection) tIntersection.Value.Item1.RKVID = allIntersections.ElementAt(0).Value.Item1.RKVID).ToList.Count <> allIntersections.Count Then
                Return False
              Else

                'Sortiere die Punkte nach Distanz
                Dim maxDist As Double? = allIntersections.Select(Function(tIntersection) TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(otherElement.Position, tIntersection.Value.Item2)).OrderByDescending(Function(dist) dist).FirstOrDefault

                If maxDist IsNot Nothing Then
                  isDoorCorner = maxDist <= exportInfo.DoorDist
                  Return isDoorCorner
                End If

              End If
            End If
          End If
        End If
      Case Else
        Return distance < exportInfo.NavDist
    End Select
    ' Reached when rooms is empty or either room id is missing from rooms.
    Return False
  End Function

#End Region


  ''' <summary>
  ''' Copies the first logoleft and logoright file from the HeaderImages folder under the plug-in
  ''' AppData path into the start page folder. Their target paths are returned by reference, or
  ''' empty when not found. The Like pattern logoleft.??? needs exactly three extension characters:
  ''' logoleft.png matches and logoleft.jpeg does not. The loop ends once both logos are set.
  ''' </summary>
  Protected Sub CopyHeaderImages(exportFolder As String, ByRef logoLeft As String, ByRef logoRight As String)
    Dim headerImagesFolder = IO.Path.Combine(TORTERIO.PlugInLib.PlugInManager.AppDataPath, "HeaderImages")
    logoLeft = String.Empty
    logoRight = String.Empty
    If IO.Directory.Exists(headerImagesFolder) Then
      Dim images = IO.Directory.GetFiles(headerImagesFolder, "logo*.*")
      Dim imgFolder = Dokumentation360.FolderStartPage(exportFolder)
      If Not IO.Directory.Exists(imgFolder) Then
        IO.Directory.CreateDirectory(imgFolder)
      End If
      For Each img In images

        Dim fImg = IO.Path.GetFileName(img)
        If fImg.ToLower Like "logoleft.???" Then
          If logoLeft = String.Empty Then
            logoLeft = IO.Path.Combine(imgFolder, fImg)
            IO.File.Copy(img, logoLeft, True)
          End If
        ElseIf fImg.ToLower Like "logoright.???" Then
          If logoRight = String.Empty Then
            logoRight = IO.Path.Combine(imgFolder, fImg)
            IO.File.Copy(img, System.IO.Path.Combine(imgFolder, logoRight), True)
          End If
        End If
        If logoLeft <> String.Empty AndAlso logoRight <> String.Empty Then
          Exit For
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Chooses the id for the Lieg image: the first id from GetLiegIds_FromROOMs_Arr if it is not
  ''' empty, else the first exported camera's RKVID, which is the start camera. Any exception is
  ''' logged and an empty path returned.
  ''' </summary>
  Protected Function CopyLiegImage(ds As TORTERIO.XMLStructure.TORTERIODataSource, exportFolder As String, cams As List(Of Cam360)) As String
    Dim imgPath As String = String.Empty
    Try
      Dim liegId As String = Nothing
      Dim arrayLiegIds = TORTERIO.BLL.Common.ObjectKeyProvider.GetLiegIds_FromROOMs_Arr
      If arrayLiegIds?.Length > 0 AndAlso arrayLiegIds(0) <> String.Empty Then
        liegId = arrayLiegIds(0)
      ElseIf cams?.Count > 0 AndAlso cams(0).RKVID <> String.Empty Then
        liegId = cams(0).RKVID
      End If

      If liegId <> String.Empty Then
        ' A String argument selects the private overload below.
        imgPath = CopyLiegImage(ds, Destination, liegId)
      End If
    Catch ex As Exception
      TORTERIO.LogHandler.LogError(GetType(Export360), "Fehler beim Kopieren des Liegenschaftsfotos!", ex)
    End Try
    Return imgPath
  End Function

  ''' <summary>
  ''' Searches documents by the first six characters of the id, e.g. 123456-01 gives 123456. The
  ''' first row is the default, but a row whose Schlagwoerter contains DocExportSchlagwort takes
  ''' precedence, and rows that fail that test are ignored. The chosen document is downloaded into
  ''' the start page folder and its path returned; the path is empty when no document matched.
  ''' </summary>
  Private Function CopyLiegImage(ds As TORTERIO.XMLStructure.TORTERIODataSource, exportFolder As String, liegId As String) As String
    Dim origName As String = String.Empty
    Dim liegIdPrefix As String = liegId 'Immer die ersten 6 Zeichen
    If liegIdPrefix.Length > 6 Then
      liegIdPrefix = Mid(liegIdPrefix, 1, 6)
    End If
    Dim docId As Integer = -1

    Dim imgFolder = Dokumentation360.FolderStartPage(exportFolder)
    Dim dt = TORTERIO.BLL.FMDocuments.SelectDocuments(ds, TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.LiegenschaftsId, liegid:=liegIdPrefix, anlagepart:=10, schlagwoerter:=1755)
    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
      ' Suche nach einem Dokument mit Schlagwortkennung 360°-Dokumentation
      docId = dt.Rows(0).Item("ID")
      For Each row In dt.Rows
        Try
          If row.Item("Schlagwoerter").ToString.Contains(Dokumentation360.DocExportSchlagwort) Then
            docId = row.Item("ID")
            Exit For
          End If
        Catch ex As Exception
        End Try
      Next
    End If

    If docId > 0 Then
      origName = TORTERIO.BLL.Documents.DocumentHelper.TempDownloadDocument(docId, ds, False, imgFolder)
    End If
    Return origName
  End Function

  ''' <summary>
  ''' Gathers a camera's photos from two sources: documents linked to its RKVID, downloaded into
  ''' dest with the document ID prefixed, and jpg files under Base.ImagePath whose names start with
  ''' the RKVID. After ReadImagesAndSort they are walked in reverse order and returned as (date,
  ''' photo) pairs within fotoVon..fotoBis inclusive. Files outside the range are deleted. Returns
  ''' an empty list for an empty RKVID or no photos.
  ''' </summary>
  Protected Function CopyPannellumImage(dokuInfo As Doku360Info, ds As TORTERIO.XMLStructure.TORTERIODataSource, baseCam As Cam360, dest As String, fotoVon As DateTime?, fotoBis As DateTime?) As List(Of Tuple(Of DateTime, BauFoto360))
    Dim fotoList As New List(Of Tuple(Of DateTime, BauFoto360))
    Dim base360CamId As String = baseCam.RKVID

    If base360CamId <> String.Empty Then
      'Holt die Anzeige-Fotos der Kamera
      Dim imgPath = TORTERIO.BLL.Baudoku.Base.ImagePath
      Dim allFotos As New List(Of BauFoto360)

      Dim fotoDt = TORTERIO.BLL.FMDocuments.SelectDocuments(ds, TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.RkvId, base360CamId, 4000, 1, Nothing)
      If fotoDt?.Rows.Count > 0 Then
        ' Hole alle Fotos
        Dim fotoDocIds As New List(Of Integer)
        For Each row In fotoDt.Rows
          fotoDocIds.Add(row.Item("ID"))
        Next

        'hole Exif-Dates
        Dim datesDict As Dictionary(Of Integer, DateTime?) = TORTERIO.BLL.FMBauDoku.GetExifFotoDates(ds, fotoDocIds)

        For Each row In fotoDt.Rows
          Try
            Dim customerOrigin As Boolean = False 'Hier nie das Original holen, sonst wird aus dem Originaldokument ein neues Bild erzeugt und das Thumbnail überschrieben.
            Dim sourcePath As String = TORTERIO.BLL.Documents.DocumentHelper.TempDownloadDocument(CInt(row.Item("ID")), ds, customerOrigin, dest, True, False)
            If sourcePath <> String.Empty AndAlso IO.File.Exists(sourcePath) Then
              'Setze die ID des Dokuments vor den Dateinamen
              Dim origFileInfo = New IO.FileInfo(sourcePath)

              ' Example: document 42 saved as pano.jpg becomes 42_pano.jpg. When that name already
              ' exists, the new download stays where it is and the existing prefixed file is used.
              Dim sourc360Path = IO.Path.Combine(origFileInfo.DirectoryName, row.Item("ID") & "_" & origFileInfo.Name)
              If Not System.IO.File.Exists(sourc360Path) Then
                IO.File.Move(sourcePath, sourc360Path)
              End If

              Dim foto = New BauFoto360(sourc360Path, dest, CInt(row.Item("ID")), base360CamId, Base.GetRoomRkvIdByPoint(dokuInfo, baseCam.Position, Nothing, False, False, False, False), True)
              If datesDict IsNot Nothing AndAlso datesDict.ContainsKey(row.Item("ID")) Then
                foto.FotoDate = datesDict(row.Item("ID"))
              End If

              allFotos.Add(foto)
            End If
          Catch ex As Exception
            TORTERIO.LogHandler.LogError(GetType(Export360), "Fehler beim Laden des Dokuments", ex)
          End Try
        Next
      End If

      If System.IO.Directory.Exists(imgPath) Then
        'Hole alle Fotos
        Dim webFiles As New List(Of String)
        ' Two patterns cover the RKVID with underscores in place of hyphens and the plain RKVID.
        ' Both searches include subfolders; duplicates are removed, and paths containing ISHTHUMB
        ' are dropped.
        Dim fileNames = IO.Directory.GetFiles(imgPath, Replace(base360CamId, "-", "_") & "*.jpg", System.IO.SearchOption.AllDirectories)
        Dim fileNamesSP = IO.Directory.GetFiles(imgPath, base360CamId & "*.jpg", System.IO.SearchOption.AllDirectories)
        If fileNames?.Count > 0 Then
          For Each item In fileNames
            If Not webFiles.Contains(item) Then
              webFiles.Add(item)
            End If
          Next
        End If
        If fileNamesSP?.Count > 0 Then
          For Each item In fileNamesSP
            If Not webFiles.Contains(item) Then
              webFiles.Add(item)
            End If
          Next
        End If

        webFiles = (From tFile In webFiles Select tFile Where Not tFile.Contains("ISHTHUMB")).ToList

        If webFiles?.Count > 0 Then
          If Not imgPath.EndsWith("\") Then
            imgPath &= "\"
          End If

          For Each webFile In webFiles
            ' The grandparent folder name is appended to keep names distinct across folders:
            ' ImagePath\O1\sub\cam_1.jpg is copied as cam_1_O1.jpg. An existing target file is not
            ' overwritten.
            Dim ordnetName = IO.Directory.GetParent(webFile).Parent.Name
            Dim fileName = IO.Path.GetFileNameWithoutExtension(webFile)
            fileName &= "_" & ordnetName & IO.Path.GetExtension(webFile)
            Dim webFilePath = IO.Path.Combine(dest, fileName)
            If Not IO.File.Exists(webFilePath) Then
              IO.File.Copy(webFile, webFilePath)
            End If

            allFotos.Add(New BauFoto360(webFilePath, imgPath, -1, base360CamId, Base.GetRoomRkvIdByPoint(dokuInfo, baseCam.Position, Nothing, False, False, False, False)) With {.OriginalFotoPath = webFile})
          Next
        End If
      End If

      If allFotos.Count > 0 Then
        ' Sortiere die Fotos nach dem Fotodatum

        Dim mobileDir As String = dest & "_mobile"

        ' Thumbnails go to a sibling folder named after dest with _mobile appended.
        If Not System.IO.Directory.Exists(mobileDir) Then
          System.IO.Directory.CreateDirectory(mobileDir)
        End If

        Dim items = Base.ReadImagesAndSort(allFotos, True)
        If items?.Count > 0 Then
          'Neueste Fotos zuerst
          For Each item In items.Reverse

            Dim webFile = item.Value.FotoPath
            Dim webThumbNailPath = IO.Path.Combine(mobileDir, item.Value.FotoName)

            'Zeitraum prüfen
            Dim fotoDate As DateTime = item.Key
            Dim inDateRange As Boolean = True
            ' Both bounds are optional and inclusive. With fotoVon set and fotoBis Nothing, every
            ' photo from that moment on is kept.
            If fotoVon IsNot Nothing Then
              inDateRange = fotoDate >= CDate(fotoVon)
            End If
            If inDateRange AndAlso fotoBis IsNot Nothing Then
              inDateRange = fotoDate <= CDate(fotoBis)
            End If

            If inDateRange Then
              ' Only files directly inside dest (compared case-insensitively) are returned; an
              ' in-range photo whose path points elsewhere is neither returned nor deleted.
              If IO.Path.GetDirectoryName(webFile).ToLower = dest.ToLower Then
                If System.IO.File.Exists(webFile) Then
                  'starte resizer für das thumbnail
                  Try
                    Using p As New System.Diagnostics.Process()
                      ' ImageResizer.exe is looked up two levels above dest and started hidden
                      ' with -src and -dst. A failure to start it is swallowed, so the photo is
                      ' still exported.
                      p.StartInfo.Arguments = "-src """ & webFile & """ -dst """ & webThumbNailPath & """"
                      p.StartInfo.FileName = System.IO.Path.Combine(dest, "..\..\", "ImageResizer.exe")
                      p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                      p.StartInfo.CreateNoWindow = True
                      p.StartInfo.UseShellExecute = False
                      p.Start()
                    End Using

                  Catch ex As Exception
                    'Fehler kann ignoriert werden, das Thumbnail ist optional
                  End Try

                  ' Dokumentation360FilePath is the path ExportDoku turns into the relative scene
                  ' image path.
                  item.Value.Dokumentation360FilePath = webFile
                  fotoList.Add(New Tuple(Of DateTime, BauFoto360)(item.Key, item.Value))
                End If
              End If

            Else
              Try
                ' Out-of-range photos are removed from the export folder, and failures to delete
                ' them are ignored.
                System.IO.File.Delete(webFile)
              Catch ex As Exception
              End Try
            End If
          Next
        End If
      End If
    End If

    Return fotoList
  End Function

End Class
