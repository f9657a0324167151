' Builds the files of an offline 360° tour package. The package holds JavaScript for a Pannellum
' viewer (photo variables, scenes and their hotspots), a script of floor-plan features, a
' symbol-to-image map, and JSON side files under exportPath\package.nw. The JavaScript is
' assembled as text: the Start methods open brackets, the per-photo and per-hotspot methods append
' members, and the End methods trim the trailing separator before closing those brackets.
' AddJsonValue emits every member with a trailing ",\r\n". State shared across calls lives in
' caller-owned builders and collections passed ByRef. planElements keeps plan entries unique,
' doxSymboles records exported symbol images, and fotoMaengel and mangelText360 collect defect
' text that AddCamToOfflinePlanData later writes.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports TORTERIO
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json

''' <summary>
''' All members are Shared and the class keeps no state of its own; everything that must survive
''' between calls is passed in by the caller.
''' </summary>
Public Class Dokumentation360

	''' <summary>
	''' Root folder of the package; every path helper below combines exportPath with this name
	''' first.
	''' </summary>
	Public Const FolderNameMain As String = "package.nw"
	Public Const FolderName360Images As String = "images"
	Public Const FolderNamePlan As String = "plan"
	Public Const FolderNamePlanTiles As String = "tiles"
	Public Const FolderNameImg As String = "img"
	Public Const FolderNameStartPage As String = "startpage"
	Public Const FolderNameDoc As String = "doc"
	Public Const FileName360Data As String = "360_Data.js"
	Public Const FileNamePlanData As String = "Plan_Data.js"
	Public Const FileNameSymbolData As String = "Symbol_Data.json"
	Public Const FileNamePlaeneJson As String = "Plaene.json"
	Public Const FileNameViewInfoJson As String = "viewInfo.json"
	Public Const FileNameMaengelJson As String = "maengel.json"
	Public Const FileNameMaengelPositionJson As String = "maengelPosition.json"
	Public Const FileNameMaengelAdditionalInfoJson As String = "maengelAdditionalInfo.json"
	Public Const FileNameDoku360Info As String = "Doku360Info.json"
	Public Const ExportFolder As String = "360_Rundgang_Export"
	Public Const CloudURLFile As String = "CloudURL.txt"
	Public Const FolderName360Template As String = "360_Rundgang" 'Name des Templates
	Public Const FileNameVersionDate As String = "updatedate.txt"
	Public Const DocExportSchlagwort As String = "360°-Dokumentation"
	''' <summary>
	''' The trailing space lets GetHotSpotClass append a marker class directly.
	''' </summary>
	Public Const HotSpotDefaultClasses As String = "pnlm-hotspot-base pnlm-hotspot pnlm-tooltip "
	''' <summary>
	''' Heights in metres; CamHeight enters the hotspot pitch in GetHotSpotFrom360Kamera, and
	''' MangelHeight is defined as the same value.
	''' </summary>
	Public Const CamHeight As Double = 1.5 '1,5m
	Public Const CamDoorHeight As Double = 1.5 '1,5m
	Public Const MangelHeight As Double = CamHeight '1,5m
	Public Const DoxHeight As Double = 1.5 '1,5m
	Public Const PointCloudHeight As Double = 1.5 '1,5m
	Public Const MaxImagScale As Double = 2
	Public Const MinImagScale As Double = 0.25

	''' <summary>
	''' For exportPath "C:\Exp" this returns "C:\Exp\package.nw\plan\tiles"; FilePlanJson places
	''' Plaene.json inside this tiles folder.
	''' </summary>
	Public Shared Function FolderPlan(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain, FolderNamePlan, FolderNamePlanTiles)
	End Function

	Public Shared Function FolderDoc(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain, FolderNameDoc)
	End Function

	Public Shared Function FolderImg(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain, FolderNameImg)
	End Function

	Public Shared Function FilePlanJson(exportPath As String) As String
		Return Path.Combine(FolderPlan(exportPath), FileNamePlaeneJson)
	End Function

	Public Shared Function FolderStartPage(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain, FolderNameStartPage)
	End Function

	Public Shared Function FolderMain(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain)
	End Function

	Public Shared Function File360_Data(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain, FileName360Data)
	End Function

	Public Shared Function FilePlan_Data(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain, FileNamePlanData)
	End Function

	Public Shared Function FileSymbol_Data(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain, FileNameSymbolData)
	End Function

	Public Shared Function FileMangel(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain, FileNameMaengelJson)
	End Function

	Public Shared Function FileMangelPositions(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain, FileNameMaengelPositionJson)
	End Function

	Public Shared Function FileMaengelAdditionalInfo(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain, FileNameMaengelAdditionalInfoJson)
	End Function

	Public Shared Function FileDoku360Info(exportPath As String) As String
		Return Path.Combine(exportPath, FolderNameMain, FileNameDoku360Info)
	End Function

#Region "Pannellum Json Texte"

	''' <summary>
	''' Beginnt die Beschreibung der Szenen-Konfiguration mit der Startsezne.
	''' </summary>
	Public Shared Function GetScenesJsStart(firstSceneId As String, startPitch As Double, startYaw As Double, startHfov As Double) As String

		' The "default" block ends with hfov, written with a plain newline suffix so the object
		' has no trailing comma. The returned text leaves both the viewer call and the "scenes"
		' object open; End360_ScenesJS closes them with "}" and "});". firstScene must match a
		' scene id produced by GetPictureSceneId.
		Dim Result As String = ""
		Result += "window[""myviewer""] = pannellum.viewer('container', {" & vbNewLine
		Result += """default"": {" & vbNewLine
		Result += AddJsonValue("firstScene", firstSceneId,,, False)
		Result += AddJsonValue("sceneFadeDuration", 1000,,, False)
		Result += AddJsonValue("autoLoad", True,,, False)
		Result += AddJsonValue("compass", False,,, False)
		Result += AddJsonValue("northOffset", 0,,, False)
		Result += AddJsonValue("pitch", startPitch,,, False)
		Result += AddJsonValue("yaw", startYaw,,, False)
		Result += AddJsonValue("hfov", startHfov,, vbNewLine, False)
		Result += "}," + vbNewLine & vbNewLine
		Result += """scenes"": {" & vbNewLine

		Return Result

	End Function

	Public Shared Function GetOfflinePlanDataStart() As String

		' Opens a function and the window["mapfeatures"] object; EndOfflinePlanData trims the last
		' comma and closes both with "};" and "}".
		Dim Result As String = ""
		Result += "function loadMapFeatures(){" & vbNewLine
		Result += "window[""mapfeatures""]={" & vbNewLine

		Return Result

	End Function

	''' <summary>
	''' Beginnt die Beschreibung der Szenen-Konfiguration mit der Startsezne.
	''' </summary>
	Public Shared Function Get360_DataJsStart() As String

		' Opens a load-event handler that End360_DataJS closes with "});" after the photo
		' variables and scenes have been appended.
		Dim Result As String = ""
		Result += "window.addEventListener(""load"", function() {" & vbNewLine

		Return Result

	End Function

	Public Shared Function GetSymbolData(doxSymbols As List(Of String)) As String

		' Maps each symbol name to its PNG file, e.g. ["A","B"] gives {"A" : "A.png",\r\n"B" :
		' "B.png"}. An empty list gives "{}".
		Dim Result As String = "{"

		For Each s As String In doxSymbols
			Result += AddJsonValue(s, s & ".png",,, False)
		Next

		' TrimEnd with a character array strips any trailing commas, CR and LF characters,
		' removing the separator left after the last member.
		Result = Result.TrimEnd(("," & vbNewLine).ToCharArray) & "}"

		Return Result

	End Function

	Public Shared Sub AddFotoTo360FotoJs(ByRef fotosJS As StringBuilder, fotoKey As String, fotoPath As String)
		' Emits a line such as var f1 =  imagePath + "x.jpg". The line references a JavaScript
		' variable imagePath that this class does not emit. The scene's "panorama" member names
		' this variable.
		fotosJS.Append("var ").Append(fotoKey).Append(" =  imagePath + """).Append(fotoPath).AppendLine("""")
	End Sub

	Public Shared Sub AddSceneStartToScenesJs(ds As TORTERIODataSource, ByRef scenesJS As StringBuilder,
											  cam360 As Cam360, fotoIndex As Integer, fotoCount As Integer, fotoDate As Date, sceneTitle As String, fotoKey As String,
											  xmlDoc As XMLDocument.XMLDoc, bauImg As BauFoto360)

		Dim dwgPath = ""
		Dim dwgFile = ""
		Dim dwfPath = ""
		Dim dwffile = ""
		Dim fotoDocId As String = bauImg.DocId
		Dim plaenename As String = ""
		Dim dateiName As String = ""
		Dim dateiPath As String = ""

		' The room id comes from the camera's ZU_RAUM_ID theme field; a failed lookup is logged
		' and leaves the id empty instead of aborting the scene.
		Dim tdRaum = cam360.GBase.AttachedObjects.ThemeFieldValues
		Dim zuRaumID As String = ""
		If Not tdRaum Is Nothing Then
			Try
				zuRaumID = tdRaum("ZU_RAUM_ID").ToString
			Catch ex As Exception
				LogHandler.LogError(GetType(Dokumentation360), "Fehler beim Auslesen der ZU_RAUMK_ID.", ex)
			End Try
		End If

		' File name and directory are filled only for photos that are not documents; for documents
		' both stay empty strings in the scene.
		If bauImg.IsDoc = False Then
			dateiName = bauImg.OriginalFotoNameWihtoutThumb
			dateiPath = bauImg.OriginalFotoBaudokuDirName
		End If

		' Paths are checked for DBNull and emptiness before use, so a document without a DWG or
		' DWF path writes empty strings for both directory and name.
		If Not IsDBNull(xmlDoc.DWGPath) AndAlso xmlDoc.DWGPath <> String.Empty Then
			dwgPath = Path.GetDirectoryName(xmlDoc.DWGPath)
			dwgFile = FMBauDoku.MangelPosition.DwgFileNameFromPath(xmlDoc.DWGPath)
		End If

		If Not IsDBNull(xmlDoc.XMLPath) AndAlso xmlDoc.XMLPath <> String.Empty Then
			dwfPath = Path.GetDirectoryName(xmlDoc.XMLPath)
			dwffile = FMBauDoku.MangelPosition.DwfFileNameFromPath(xmlDoc.XMLPath)
		End If

		'jede Scene bekommt eine json-Config für die Fotos
		scenesJS.AppendLine(String.Format("""{0}"": {{", GetPictureSceneId(cam360, fotoIndex)))

		scenesJS.Append(AddJsonValue("title", sceneTitle))
		scenesJS.Append(AddJsonValue("x", cam360.X))
		scenesJS.Append(AddJsonValue("y", cam360.Y))
		' isProperty True writes fotoKey unquoted, so the viewer reads the JavaScript variable
		' declared by AddFotoTo360FotoJs rather than a literal string.
		scenesJS.Append(AddJsonValue("panorama", fotoKey, Nothing, "," & vbNewLine, True))

		scenesJS.Append(AddJsonValue("displayDate", fotoDate.ToString("yyyy.MM.dd HH:mm:ss")))
		scenesJS.Append(AddJsonValue("dwgPath", dwgPath))
		scenesJS.Append(AddJsonValue("dwgName", dwgFile))
		scenesJS.Append(AddJsonValue("dwfPath", dwfPath))
		scenesJS.Append(AddJsonValue("dwfName", dwffile))
		scenesJS.Append(AddJsonValue("docId", fotoDocId))
		scenesJS.Append(AddJsonValue("dateiName", dateiName.ToString))
		scenesJS.Append(AddJsonValue("RoomRkvID", zuRaumID))
		' The same correction is added to every hotspot yaw in AddHotSpotToScenesJS, so scene and
		' hotspots stay consistent.
		scenesJS.Append(AddJsonValue("Winkelkorrektur", bauImg.GetWinkelKorrektur(ds)))
		scenesJS.Append(AddJsonValue("dateiPath", dateiPath.ToString))
		scenesJS.Append(AddJsonValue("CamRkvid", bauImg.StandpunktRkvId))

		' Neighbouring photos of the same camera are linked. For camera "K1" with fotoCount 3 and
		' fotoIndex 1, right is "K1" and left is "K1-2". The first photo gets no right link and
		' the last gets no left link.
		If fotoIndex > 0 Then
			scenesJS.Append(AddJsonValue("right", GetPictureSceneId(cam360, fotoIndex - 1)))
		End If
		If fotoIndex + 1 < fotoCount Then
			scenesJS.Append(AddJsonValue("left", GetPictureSceneId(cam360, fotoIndex + 1)))
		End If

		' The hotSpots array stays open; hotspot objects are appended next and
		' AddSceneEndToSencesJs closes the array and the scene.
		scenesJS.AppendLine("""hotSpots"": [")

	End Sub

	Public Shared Sub AddSceneEndToSencesJs(ByRef scenesJS As StringBuilder)
		' ByRef is needed because a new builder replaces the caller's. Trimming removes the comma
		' after the last hotspot. With no hotspots, only the newline after "[" goes.
		scenesJS = New StringBuilder(scenesJS.ToString.TrimEnd(("," & vbNewLine).ToCharArray))
		scenesJS.AppendLine("]")
		scenesJS.AppendLine("},")
	End Sub

	Public Shared Sub End360_ScenesJS(ByRef scenesJS As StringBuilder)
		' Removes the comma after the last scene, then closes the "scenes" object and the viewer
		' call opened by GetScenesJsStart.
		scenesJS = New StringBuilder(scenesJS.ToString.TrimEnd(("," & vbNewLine).ToCharArray))
		scenesJS.AppendLine("}")
		scenesJS.AppendLine("});")
	End Sub

	Public Shared Sub EndOfflinePlanData(ByRef offlinePlanData As StringBuilder)
		offlinePlanData = New StringBuilder(offlinePlanData.ToString.TrimEnd(("," & vbNewLine).ToCharArray))
		offlinePlanData.AppendLine("};")
		offlinePlanData.AppendLine("}")
	End Sub

	Public Shared Sub End360_DataJS(ByRef data360JS As StringBuilder, fotos360JS As StringBuilder, scenes360JS As StringBuilder)

		' Photo variable declarations are placed before the scenes, so the variables are assigned
		' before the viewer configuration that references them runs. afterViewerCreation is then
		' called inside the load handler before it closes.
		data360JS.AppendLine(fotos360JS.ToString).Append(scenes360JS)

		data360JS.AppendLine("afterViewerCreation();")
		data360JS.AppendLine("});")

	End Sub

#End Region

	''' <summary>
	''' Types without a case, such as defects, get only the default classes. For example, Door gives
	''' "pnlm-hotspot-base pnlm-hotspot pnlm-tooltip marker_door".
	''' </summary>
	Public Shared Function GetHotSpotClass(hotType As HotSpotType) As String

		Dim Result As String = HotSpotDefaultClasses

		Select Case hotType
			Case HotSpotType.Room
				Result += "marker_room"
			Case HotSpotType.Cam360
				Result += "marker"
			Case HotSpotType.Door
				Result += "marker_door"
			Case HotSpotType.DoorCorner
				Result += "marker_door_corner"
			Case HotSpotType.DoxElement, HotSpotType.DoxInfo
				Result += "dox_element"
		End Select

		Return Result

	End Function

	Public Shared Sub AddCamToOfflinePlanData(ByRef offlinePlanData As StringBuilder, planPoint As TORTERIOPoint, cam360 As Cam360, fotoMaengel As Dictionary(Of TORTERIOPoint, String), ByRef MangelTex360 As String, camTitle As String)

		' The camera's RKVID is the plan feature key; CRLF inside it is replaced by the two
		' characters \n so the key stays on one line.
		offlinePlanData.Append("""").Append(cam360.RKVID.Replace(vbNewLine, "\n")).AppendLine(""":{")
		offlinePlanData.Append(AddJsonValue("x", planPoint.X))
		offlinePlanData.Append(AddJsonValue("y", planPoint.Y))

		' A camera with collected defect text becomes a "cameramangel" feature whose name lists
		' the defects; otherwise it is a plain "camera".
		If Not MangelTex360 = String.Empty Then
			' The chain strips trailing 'n' characters, then backslashes, then whitespace. For
			' text ending in the CRLF that AddHotSpotToScenesJS appends, like "Schaden: Nein\r\n",
			' only the last step removes anything, giving "Schaden: Nein". Because the parameter
			' is ByRef, the caller sees the trimmed text.
			MangelTex360 = MangelTex360.TrimEnd("n").TrimEnd("\").TrimEnd()
			offlinePlanData.Append(AddJsonValue("name", camTitle & " " & vbNewLine & " Mängel:  " & vbNewLine & " " & MangelTex360))
			offlinePlanData.Append(AddJsonValue("type", "cameramangel"))
		Else
			offlinePlanData.Append(AddJsonValue("name", camTitle))
			offlinePlanData.Append(AddJsonValue("type", "camera"))
		End If

		' The plan point's Z and Rotation are written as extendX and extendY; the same mapping is
		' used for every plan feature in this class.
		offlinePlanData.Append(AddJsonValue("extendX", planPoint.Z))
		offlinePlanData.Append(AddJsonValue("extendY", planPoint.Rotation, Nothing, vbNewLine, False))
		offlinePlanData.AppendLine("},")

		' Photo-referenced defects have no id of their own here, so each gets a fresh GUID key;
		' keys therefore differ between exports.
		If fotoMaengel IsNot Nothing Then
			For Each kvp As KeyValuePair(Of TORTERIOPoint, String) In fotoMaengel
				offlinePlanData.Append("""").Append(Guid.NewGuid.ToString.Replace(vbNewLine, "\n")).AppendLine(""":{")
				offlinePlanData.Append(AddJsonValue("x", kvp.Key.X))
				offlinePlanData.Append(AddJsonValue("y", kvp.Key.Y))
				offlinePlanData.Append(AddJsonValue("name", kvp.Value.TrimEnd("n").TrimEnd("\").TrimEnd()))
				offlinePlanData.Append(AddJsonValue("type", "mangel"))
				offlinePlanData.Append(AddJsonValue("extendX", kvp.Key.Z))
				offlinePlanData.Append(AddJsonValue("extendY", kvp.Key.Rotation, Nothing, vbNewLine, False))
				offlinePlanData.AppendLine("},")
			Next
		End If

	End Sub

	''' <summary>
	''' Fasst einen Key-Value-Paar als ein Element für einen JSON-String zusammen.
	''' </summary>
	''' <param name="key">Key des Paares</param>
	''' <param name="value">Value des Paares</param>
	''' <param name="prefix">Präfix für die Zeilenanfang, wenn sie nicht leer ist.</param>
	''' <param name="suffix">Suffix für die Zeilenende, wenn sie nicht leer ist.</param>
	Public Shared Function AddJsonValue(key As String, value As Object, Optional prefix As String = Nothing, Optional suffix As String = "," & vbNewLine, Optional isProperty As Boolean = False) As String

		' Only String, Double, Integer, Guid and Boolean values produce value text. Nothing or any
		' other type leaves just the key and colon, so callers convert to one of these types
		' first. For example, AddJsonValue("x", 12.5) returns "x" : 12.5 followed by ",\r\n".
		Dim Result = $"""{key}"" : "

		If Not value Is Nothing Then

			'Fallunterscheidung der Datentypen
			Select Case value.GetType

				Case GetType(String)
					' Raw output serves JavaScript identifiers such as the photo variable or
					' hotspotCreationFunction; JsonConvert.ToString quotes and escapes ordinary
					' text.
					If isProperty = True Then
						Result += value.ToString
					Else
						Result += JsonConvert.ToString(value.ToString)
					End If
				Case GetType(Double)
					Result += DoubleToString(CDbl(value))
				Case GetType(Integer)
					Result += CInt(value).ToString
				Case GetType(Guid)
					Result += $"""{CType(value, Guid).ToString()}"""
				Case GetType(Boolean)
					' Boolean.ToString gives "True"/"False"; JavaScript needs lower case.
					Result += value.ToString.ToLower

			End Select

		End If

		' A Nothing string compares equal to String.Empty in Visual Basic, so the default prefix
		' adds nothing. Callers pass vbNewLine as suffix for the last member of an object to avoid
		' a trailing comma.
		If prefix <> String.Empty Then
			Result = prefix & Result
		End If

		If suffix <> String.Empty Then
			Result += suffix
		End If

		Return Result

	End Function

	''' <summary>
	''' Wandelt einen Double-Wert in einen JSON-konformen Text um.
	''' </summary>
	''' <param name="value">Double-Wert</param>
	Public Shared Function DoubleToString(value As Double) As String
		' Group separators are removed before the decimal separator becomes '.'. In reverse order,
		' a culture whose group separator is '.' would delete the converted decimal point. Under
		' de-DE, 1234.5 formats as "1234,5" and returns "1234.5".
		Return value.ToString.Replace(NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "").Replace(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ".")
	End Function

	''' <summary>
	''' Erzeugt einen Hotspot aufgrun einer 360-Kamera.
	''' </summary>
	''' <param name="base">Basis-Kamera</param>
	''' <param name="cam360">Darzustellende Kamera</param>
	''' <param name="rooms">Dictionnary der Räume</param>
	''' <param name="cam360ZuRaumID">ID des ZU_RAUM zur links anzuzeigenden Kamera (bzw nächste Zeile in der OBJSET_LST)</param>
	''' <param name="currentZuRamID">ID des ZU_RAUM zur diesen anzuzeigenden Kamera</param>
	''' <param name="camAngle">Winkel der darzustellenden Kamer in den box-Koordinaten.</param>
	''' <param name="camDistance">Distanz der darzustellenden Kamer in den box-Koordinaten.</param>
	''' <param name="useDescription">Falls die Description als title verwendet werden soll</param>
	Public Shared Function GetHotSpotFrom360Kamera(base As Cam360, cam360 As Cam360, rooms As Dictionary(Of String, Room), cam360ZuRaumID As String, currentZuRamID As String, camAngle As Double, camDistance As Double, Optional useDescription As Boolean = True) As HotSpot

		' Pitch in degrees is atan2(target Z − base Z − CamHeight, distance). For two cameras at
		' equal Z and 3 m apart this is atan2(−1.5, 3) ≈ −26.6°, looking down to the target's
		' base. Yaw is 90 − camAngle, so camAngle 0 gives yaw 90. Equal room ids mark the spot as
		' Room, otherwise Cam360.
		Dim title As String = GetTitleFrom360Kamera(rooms, cam360ZuRaumID)
		Dim pitch As Double = Math.Atan2(-CamHeight + cam360.Z - base.Z, camDistance) / Math.PI * 180
		Dim spotType As HotSpotType = If(cam360ZuRaumID = currentZuRamID, HotSpotType.Room, HotSpotType.Cam360)
		Dim description As String = If(useDescription, GetDescriptionFrom360Kamera(cam360), String.Empty)

		Return New HotSpot(cam360, title, 90 - camAngle, pitch, spotType, description)

	End Function

	Public Shared Function GetTitleFrom360Kamera(rooms As Dictionary(Of String, Room), cam360ZuRaumID As String) As String
		Dim Result As String = ""

		' A missing room or room id yields an empty title. Theme fields of the room's geometry are
		' used when it has one; otherwise its Attributes dictionary is used.
		If Not rooms Is Nothing AndAlso rooms.ContainsKey(cam360ZuRaumID) Then
			Dim room As Room = rooms(cam360ZuRaumID)

			If Not room.GBase Is Nothing Then
				If Not room.GBase.AttachedObjects Is Nothing Then
					Dim td As TORTERIOTypeDescriptor = room.GBase.AttachedObjects.ThemeFieldValues
					If Not td Is Nothing Then
						Result &= If(String.IsNullOrWhiteSpace(Result), "", "\n")
						' Door-sign number and room use are joined with a space: "1.05" and "Büro"
						' give "1.05 Büro", and only "Büro" gives "Büro".
						If td("TUERSCHILDNUMMER") <> String.Empty Then
							Result &= td("TUERSCHILDNUMMER").ToString
						End If
						If td("RAUMNUTZUNG") <> String.Empty Then
							Result &= If(String.IsNullOrWhiteSpace(Result), "", " ") & td("RAUMNUTZUNG").ToString
						End If
					End If
				End If
			Else
				If Not room.Attributes Is Nothing Then
					Result &= If(String.IsNullOrWhiteSpace(Result), "", "\n")
					If room.Attributes.ContainsKey("TUERSCHILDNUMMER") AndAlso room.Attributes("TUERSCHILDNUMMER") <> String.Empty Then
						Result &= room.Attributes("TUERSCHILDNUMMER").ToString
					End If
					If room.Attributes.ContainsKey("RAUMNUTZUNG") AndAlso room.Attributes("RAUMNUTZUNG") <> String.Empty Then
						Result &= If(String.IsNullOrWhiteSpace(Result), "", " ") & room.Attributes("RAUMNUTZUNG").ToString
					End If
				End If
			End If
		End If

		Result = Result.Trim
		Return Result

	End Function

	Public Shared Function GetDescriptionFrom360Kamera(cam360 As Cam360) As String
		' Strings.Right returns the whole id when it has fewer than three characters.
		Return Right(cam360.RKVID, 3)
	End Function

	''' <summary>
	''' The first photo of a camera uses the bare RKVID, later photos add "-index", e.g. "K1",
	''' "K1-1", "K1-2". Hotspots that jump by RKVID therefore land on a camera's first photo.
	''' </summary>
	Private Shared Function GetPictureSceneId(cam360 As Cam360, fotoIndex As Integer) As String
		Dim Result As String = cam360.RKVID
		If fotoIndex > 0 Then
			Result &= "-" & fotoIndex
		End If
		Return Result
	End Function

	''' <summary>
	''' A Nothing object writes nothing and leaves an existing file untouched; otherwise
	''' File.WriteAllText replaces the file. The other Write methods follow the same rule.
	''' </summary>
	Public Shared Sub WritePlanViewInfo(planViewInfo As PlanViewInfo, path As String)

		If planViewInfo IsNot Nothing Then
			Dim jsonString As String = JsonConvert.SerializeObject(planViewInfo)
			File.WriteAllText(path, jsonString)
		End If

	End Sub

	Public Shared Sub WriteMaengelJson(maengelJson As JsonMaengel, path As String)

		If maengelJson IsNot Nothing Then
			Dim jsonString As String = JsonConvert.SerializeObject(maengelJson)
			File.WriteAllText(path, jsonString)
		End If

	End Sub

	Public Shared Sub WriteMaengelPositionsJson(maengelPositionsJson As JsonMaengelPosition, path As String)

		If maengelPositionsJson IsNot Nothing Then
			Dim jsonString As String = JsonConvert.SerializeObject(maengelPositionsJson)
			File.WriteAllText(path, jsonString)
		End If

	End Sub

	Public Shared Sub WriteMaengelAdditionalInfoJson(maengelAdditionalInfoJson As JsonMangelAdditionalInfo, path As String)

		If maengelAdditionalInfoJson IsNot Nothing Then
			Dim jsonString As String = JsonConvert.SerializeObject(maengelAdditionalInfoJson)
			File.WriteAllText(path, jsonString)
		End If

	End Sub

	Public Shared Sub WriteDoku360InfoJson(doku360Info As Doku360Info, path As String)

		If doku360Info IsNot Nothing Then
			Dim jsonString As String = JsonConvert.SerializeObject(doku360Info)
			File.WriteAllText(path, jsonString)
		End If

	End Sub

	''' <summary>
	''' Returns Nothing when the file does not exist, via DeserializeJson.
	''' </summary>
	Public Shared Function ReadPlanViewInfo(path As String) As PlanViewInfo
		Return DeserializeJson(Of PlanViewInfo)(path)
	End Function

	Public Shared Function ReadMaengelJson(path As String) As JsonMaengel
		Return DeserializeJson(Of JsonMaengel)(path)
	End Function

	Public Shared Function ReadMaengelAdditionalInfoJson(path As String) As JsonMangelAdditionalInfo
		Return DeserializeJson(Of JsonMangelAdditionalInfo)(path)
	End Function

	Public Shared Function ReadMangelPosJson(path As String) As JsonMangelPosition
		Return DeserializeJson(Of JsonMangelPosition)(path)
	End Function

	Public Shared Function ReadMaengelPosJson(path As String) As JsonMaengelPosition
		Return DeserializeJson(Of JsonMaengelPosition)(path)
	End Function

	Public Shared Function ReaDoku360InfoJson(path As String) As Doku360Info
		Return DeserializeJson(Of Doku360Info)(path)
	End Function

	''' <summary>
	''' A missing file returns the default of T; malformed JSON raises the Newtonsoft exception to
	''' the caller.
	''' </summary>
	Public Shared Function DeserializeJson(Of T)(path As String) As T
		Dim Result As T = Nothing

		If File.Exists(path) Then
			Result = JsonConvert.DeserializeObject(Of T)(File.ReadAllText(path))
		End If

		Return Result

	End Function

	Public Shared Sub Repair360Cams()

	End Sub

	''' <summary>
	''' Adds a "KAMERA" theme with four VarChar fields to the main document when the document has
	''' none, after informing the user by message box.
	''' </summary>
	Private Shared Sub AddTheme()
		If Not XMLDocument.XMLDoc.MainXMLDoc.Themes.ContainsKey("KAMERA") Then
			MsgBox("Thema wird hinzugefügt")
			Dim th As New TORTERIOTheme("KAMERA")
			XMLDocument.XMLDoc.MainXMLDoc.Themes.Add(th, th.ThemeName)
			AddUpdateField(th, "BESCHRIFTUNG", "BESCHRIFTUNG")
			AddUpdateField(th, "BEZEICHNUNG", "BEZEICHNUNG")
			AddUpdateField(th, "INFO", "INFO")
			AddUpdateField(th, "ZU_RAUM_ID", "ZU_RAUM_ID")
		End If
	End Sub


	Private Shared Sub AddUpdateField(theme As TORTERIOTheme, name As String, displayName As String)
		' Only a missing field is added, so repeated calls create no duplicates and an existing
		' field is left as it is.
		If theme.GetField(name) Is Nothing Then
			Dim row As DataRow = theme.FieldTable.NewRow
			row(TORTERIOTheme.ThemeFieldCols.Name) = name
			row(TORTERIOTheme.ThemeFieldCols.DisplayName) = displayName
			row(TORTERIOTheme.ThemeFieldCols.TypeInt) = TORTERIOTheme.ThemeFieldDataTyp.VarChar
			theme.AddField(row)
		End If
	End Sub


	Public Shared Sub GetDokuCams(ByRef doku360Info As Doku360Info)

		' With doku360Info Nothing the comparison yields Nothing, which If treats as False, so
		' both a missing object and an empty UID skip loading.
		If doku360Info?.UID <> Guid.Empty Then

			Dim dt As DataTable = FMBauDoku.GetDoku360InfoCams(doku360Info.DS, doku360Info.UID)

			' Cams is replaced even when no rows come back. StartCam is set to the last flagged
			' row and keeps its previous value when no row is flagged.
			doku360Info.Cams = New List(Of String)
			If dt?.Rows.Count > 0 Then
				For Each dr In dt.Rows
					doku360Info.Cams.Add(dr("CAMERA_RKVID").ToString)
					If dr("IS_START_CAM") Then
						doku360Info.StartCam = dr("CAMERA_RKVID").ToString
					End If
				Next
			End If

		End If

	End Sub

	Public Shared Sub AddHotSpotToScenesJS(ds As TORTERIODataSource, ByRef scenesJS As StringBuilder, ByRef doxSymboles As List(Of String), hotSpot As HotSpot, planImgsDest As String, viewInfo As PlanViewInfo, ByRef planElements As List(Of String), torterioXmlDoc As XMLDocument.XMLDoc, ByRef offlinePlanData As StringBuilder, ByRef fotoMaengel As Dictionary(Of TORTERIOPoint, String), ByRef mangelText360 As String, bauImg As BauFoto360)

		' Non-defect hotspots are written to scenesJS, which may be Nothing when only plan data is
		' wanted. Defects produce no scene JSON. They only add plan features, fotoMaengel entries
		' or camera defect text.
		If Not hotSpot Is Nothing Then
			If hotSpot.type <> HotSpotType.Mangel Then

				scenesJS?.AppendLine("{")
				scenesJS?.Append(AddJsonValue("pitch", hotSpot.pitch))
				scenesJS?.Append(AddJsonValue("yaw", hotSpot.angle + bauImg.GetWinkelKorrektur(ds)))

				Dim hotSpotClass As String = String.Empty

				If hotSpot.URL <> String.Empty Then
					scenesJS?.Append(AddJsonValue("URL", hotSpot.URL))
				End If

				Select Case hotSpot.type
					' Jump hotspots target the camera's RKVID, which is the scene id of its first
					' photo.
					Case HotSpotType.Room, HotSpotType.Cam360, HotSpotType.Door, HotSpotType.DoorCorner
						hotSpotClass = GetHotSpotClass(hotSpot.type)
						scenesJS?.Append(AddJsonValue("type", "scene"))
						scenesJS?.Append(AddJsonValue("sceneId", hotSpot.point.RKVID))
					Case HotSpotType.DoxElement, HotSpotType.DoxInfo

						Dim A360Image As String = ""

						' Without a DOX element, the title and description stay as given, no hid
						' is written, and the CSS class gets an empty symbol name.
						If Not hotSpot.doxElement Is Nothing Then

							Dim objektTypeName As String = ""
							Dim naechstePruefung As String = ""
							Dim letztePruefung As String = ""
							Dim anschaffungsdatum As String = ""

							Dim ot As DOX.Framework.Core.ObjectType = DOX.Framework.Core.DataTypes.SelectObjectType(ds, DOX.Framework.Core.Infrastructure.InfrastructureContainer, hotSpot.doxElement.TypeId)

							Dim userID As Integer = TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID 'Aktueller Benutzer für Abfrage der Berechtigten Objektsymbole


							A360Image = DOX.Framework.Core.DataElementPosition.SelectAssignedMarkupSymbolName(ds, hotSpot.doxElement.TypeId, DOX.Framework.Core.DataSettings.SpecialFunctions.GetSymbRepresentation(ds, DOX.Framework.Core.FixedGUIDs.BAUDOK_AppSpaceUid, userID)) 'A360Image als Objektsymbol aus Objekttyp

							If Not ot Is Nothing Then
								objektTypeName = ot.Name 'Objekt Name
							End If

							' Scale −1 suppresses the scalefactor member further down, which is
							' written only for positive scales.
							If A360Image = String.Empty Then
								hotSpot.Scale = -1
							Else
								' Each symbol thumbnail is saved once as name.png in planImgsDest;
								' doxSymboles lists the ones in planImgsDest, written now or by an
								' earlier export, so GetSymbolData can map them.
								If Not doxSymboles.Contains(A360Image) Then
									Dim pi As Markup.Core.PaletteItem = Markup.Core.Markup.Instance.Paletts.GetPaletItemBySymbolName(A360Image)
									If Not pi Is Nothing AndAlso Not pi.Thumbnail Is Nothing Then
										Dim dest As String = IO.Path.Combine(planImgsDest, A360Image & ".png")

										If Not File.Exists(dest) Then
											pi.Thumbnail.Save(dest)
										End If
										doxSymboles.Add(A360Image)
									End If
								End If
							End If

							Dim dr As DataRow = DOX.Framework.Core.DataElements.SelectFullElement(ds, hotSpot.doxElement) 'detaillierte Objektdaten
							' Only the first ten characters of the acquisition date are kept,
							' dropping any time part of the text.
							If Not dr Is Nothing AndAlso dr.Table.Columns.Contains("Anschaffungsdatum") Then
								Try
									If Not IsDBNull(dr("Anschaffungsdatum")) AndAlso Not dr("Anschaffungsdatum").ToString = String.Empty Then
										anschaffungsdatum = dr("Anschaffungsdatum").ToString
										If anschaffungsdatum.Length > 10 Then anschaffungsdatum = anschaffungsdatum.Substring(0, 10)
									End If
								Catch ex As Exception
									LogHandler.LogError(GetType(Dokumentation360), "Fehler beim Erstellen der Offline-Dokumentation.", ex)
								End Try
							End If

							Dim dt As DataTable = DOX.Framework.Core.ModuleLayers.WI.DBLayerWI.SelectMaintainList(ds, hotSpot.doxElement.TypeId, hotSpot.doxElement.HID.ToString, False, False, False, False, False)
							If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
								Try
									' The first maintenance row with a last-inspection date
									' supplies both dates and ends the loop; rows without one are
									' skipped. A next-inspection date is read only from that row.
									For Each drWi In dt.Rows
										If Not IsDBNull(drWi("INS_DATELAST")) AndAlso drWi("INS_DATELAST").ToString <> String.Empty Then
											letztePruefung = FMCommon.FromX14Date(drWi("INS_DATELAST").ToString).ToString("dd.MM.yyyy")
											If Not IsDBNull(drWi("INS_DATEMT")) AndAlso drWi("INS_DATEMT").ToString <> String.Empty Then
												naechstePruefung = FMCommon.FromX14Date(drWi("INS_DATEMT").ToString).ToString("dd.MM.yyyy")
											End If
											Exit For
										End If
									Next
								Catch ex As Exception
									LogHandler.LogError(GetType(Dokumentation360), "Fehler beim Erstellen der Offline-Dokumentation.", ex)
								End Try
							End If

							'Hotspot-Beschreibung erzeugen
							hotSpot.title = hotSpot.doxElement.Name & vbNewLine
							If hotSpot.doxElement.Desc <> String.Empty Then
								hotSpot.title &= hotSpot.doxElement.Desc & vbNewLine
							End If
							If hotSpot.doxElement.Comment <> String.Empty Then
								hotSpot.title &= hotSpot.doxElement.Comment & vbNewLine
							End If
							If objektTypeName <> String.Empty Then
								hotSpot.title &= "Typ: " & objektTypeName & vbNewLine
							End If
							If letztePruefung <> String.Empty Then
								hotSpot.title &= "Letzte Prüfung: " & letztePruefung & vbNewLine
							End If

							If naechstePruefung <> String.Empty Then
								hotSpot.title &= "Nächste Prüfung: " & naechstePruefung & vbNewLine
							End If
							If anschaffungsdatum <> String.Empty Then
								hotSpot.title &= "Kaufdatum: " & anschaffungsdatum & vbNewLine
							End If

							' The element's HID keeps the plan feature unique, so an element
							' visible from several photos appears once on the plan.
							If Not planElements.Contains(hotSpot.doxElement.HID.ToString) Then
								' DoxInfo hotspots are placed on the plan at their base jump
								' point, other elements at their own point.
								Dim planPoint As TORTERIOPoint = TORTERIO.BLL.ViewInfo.GetPlanPoint(If(hotSpot.type = HotSpotType.DoxInfo, hotSpot.BaseJumpPoint, hotSpot.point), torterioXmlDoc, viewInfo)

								offlinePlanData.Append("""").Append(hotSpot.doxElement.HID.ToString.Replace(vbNewLine, "\n")).AppendLine(""":{")
								offlinePlanData.Append(AddJsonValue("x", planPoint.X))
								offlinePlanData.Append(AddJsonValue("y", planPoint.Y))
								offlinePlanData.Append(AddJsonValue("name", hotSpot.title))
								offlinePlanData.Append(AddJsonValue("type", "element"))
								offlinePlanData.Append(AddJsonValue("symbol", A360Image))
								offlinePlanData.Append(AddJsonValue("extendX", planPoint.Z))
								offlinePlanData.Append(AddJsonValue("extendY", planPoint.Rotation, Nothing, vbNewLine, False))
								offlinePlanData.AppendLine("},")

								planElements.Add(hotSpot.doxElement.HID.ToString)
							End If

							scenesJS?.Append(AddJsonValue("hid", hotSpot.doxElement.HID.ToString))
						End If

						' The symbol name is added as an extra CSS class so the page can style the
						' marker per symbol.
						hotSpotClass = GetHotSpotClass(hotSpot.type) & " " & A360Image
						' DoxInfo hotspots jump to the scene of their point; plain DOX elements
						' only show an info tooltip.
						If hotSpot.type = HotSpotType.DoxInfo Then
							scenesJS?.Append(AddJsonValue("type", "scene"))
							scenesJS?.Append(AddJsonValue("sceneId", hotSpot.point.RKVID))
						Else
							scenesJS?.Append(AddJsonValue("type", "info"))
						End If

					Case Else
						scenesJS?.Append(AddJsonValue("type", "info"))
				End Select

				If hotSpot.Fade Then
					hotSpotClass += " hot-spot-fade"
				End If

				scenesJS?.Append(AddJsonValue("cssClass", hotSpotClass))
				' Written unquoted so the viewer receives the JavaScript function itself.
				scenesJS?.Append(AddJsonValue("createTooltipFunc", "hotspotCreationFunction",,, True))

				scenesJS?.AppendLine("""createTooltipArgs"":{")
				scenesJS?.Append(AddJsonValue("title", hotSpot.title))
				scenesJS?.Append(AddJsonValue("description", hotSpot.description))
				' A scale factor is emitted only for DOX hotspots with a positive Scale.
				If hotSpot.Scale > 0 Then
					If hotSpot.type = HotSpotType.DoxElement OrElse hotSpot.type = HotSpotType.DoxInfo Then
						scenesJS?.Append(AddJsonValue("scalefactor", hotSpot.Scale))
					End If
				End If

				scenesJS?.AppendLine("},")
				scenesJS?.Append(AddJsonValue("targetPitch", "same"))
				scenesJS?.Append(AddJsonValue("targetYaw", "same", Nothing, vbNewLine, False))
				scenesJS?.AppendLine("},")

			Else
				If Not hotSpot.dataRow Is Nothing Then
					' The creator is looked up from CRUID; when no person is found the name stays
					' empty.
					Dim crBy As DataRow = FMCommon.GetPerson(ds, FMCommon.GetPNRbyUID(ds, CInt(hotSpot.dataRow("CRUID"))))
					Dim createdName As String = ""

					If Not crBy Is Nothing Then
						createdName = crBy("IDENT").ToString.Trim
					End If

					hotSpot.title = ""
					hotSpot.title &= hotSpot.dataRow("MANGEL_TEXT") & vbNewLine
					hotSpot.title &= hotSpot.dataRow("MANGEL_ZUS") & vbNewLine
					hotSpot.title &= "Status: " & System.Enum.GetName(GetType(FMBauDoku.MangelStatus), hotSpot.dataRow("STATUS")) & vbNewLine
					hotSpot.title &= "Erstellt: " & createdName & " "
					hotSpot.title &= CDate(hotSpot.dataRow("CRDAT")).ToString("dd.MM.yyyy") & vbNewLine
					hotSpot.title &= "Schaden: " & If(CBool(hotSpot.dataRow("SCHADEN")), "Ja", "Nein")
					' Camera-referenced defects accumulate in mangelText360, which
					' AddCamToOfflinePlanData puts into the camera's plan feature.
					If hotSpot.mangelType = FMBauDoku.MangelPosRefType.Kamera Then
						mangelText360 &= hotSpot.title & vbNewLine
					End If

					' POS_UID keeps defect positions unique across hotspots. Building defects are
					' never added to planElements, and Kamera defects fall through the Select
					' without a plan feature.
					If Not planElements.Contains(hotSpot.dataRow("POS_UID").ToString) Then

						Dim planPoint As TORTERIOPoint = TORTERIO.BLL.ViewInfo.GetPlanPoint(hotSpot.point, torterioXmlDoc, viewInfo)

						Select Case hotSpot.mangelType
							Case FMBauDoku.MangelPosRefType.Gebaeude
							Case FMBauDoku.MangelPosRefType.Plan
								offlinePlanData.Append("""").Append(hotSpot.dataRow("MANGEL_UID").ToString.Replace(vbNewLine, "\n")).AppendLine(""":{")
								offlinePlanData.Append(AddJsonValue("x", planPoint.X))
								offlinePlanData.Append(AddJsonValue("y", planPoint.Y))
								offlinePlanData.Append(AddJsonValue("name", hotSpot.title))
								offlinePlanData.Append(AddJsonValue("type", "mangel"))
								offlinePlanData.Append(AddJsonValue("extendX", planPoint.Z))
								offlinePlanData.Append(AddJsonValue("extendY", planPoint.Rotation, Nothing, vbNewLine, False))
								offlinePlanData.AppendLine("},")

								planElements.Add(hotSpot.dataRow("POS_UID").ToString)
							' Defects on a photo are grouped by plan point: each title is appended
							' with a newline, so several defects at one point become one entry in
							' AddCamToOfflinePlanData.
							Case FMBauDoku.MangelPosRefType.Foto

								If Not fotoMaengel.ContainsKey(planPoint) Then
									fotoMaengel.Add(planPoint, String.Empty)
								End If

								fotoMaengel(planPoint) &= hotSpot.title & vbNewLine

								planElements.Add(hotSpot.dataRow("POS_UID").ToString)
						End Select
					End If
				End If
			End If
		End If

	End Sub

End Class
