' Stand-in of the absent host's business layer (TORTERIO.BLL). Every query reads the tables of the
' stand-in database (TORTERIODataSource); stubs/README.md lists them.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    ''' <summary>
    ''' Answers the plug-in's data queries from the named tables of a `TORTERIODataSource`: a method
    ''' picks rows of `ds.Rows(table)` with a lambda. Most list queries then copy the picked rows
    ''' through `FMBauDoku.ToTable` into a clone of the source table, so a caller gets the table's
    ''' columns even when no row matches. `JoinedRows` merges each position row with its defect row
    ''' by MANGEL_UID, and the position queries filter these merged rows by camera, reference type
    ''' and deletion status. `Doku360Info` exposes its data source only after `SetDatasource`;
    ''' before that `DS` is Nothing. `PlanViewInfo` fills a default `ViewInfo` extent from the
    ''' drawing's polylines, and `ViewInfo` maps drawing points into that window.
    ''' </summary>
    Public Class Doku360Info
        Private _ds As TORTERIODataSource

        Public Sub SetDatasource(ds As TORTERIODataSource)
            _ds = ds
        End Sub

        <JsonIgnore> Public ReadOnly Property DS As TORTERIODataSource
            Get
                Return _ds
            End Get
        End Property

        ''' <summary>The plan's rooms by RKVID, filled by the host.</summary>
        <JsonIgnore> Public Property Rooms As Dictionary(Of String, Room)
        Public Property IsWeb As Boolean
        Public Property ProjectID As Integer
        Public Property DWFName As String = ""
        Public Property UID As Guid
        Public Property CombinedRooms As New Dictionary(Of String, List(Of String))
        Public Property Cams As List(Of String)
        Public Property StartCam As String
        Public Property LogoLeft As String = ""
        Public Property LogoRight As String = ""
        Public Property LiegFoto As String = ""
        Public Property ExportDate As Date
        Public Property RotationBlock As Boolean
        Public Property StartPitch As Double
        Public Property StartYaw As Double
        Public Property StartHfov As Double = 100
        Public Property ExportFotoStart As Date?
        Public Property ExportFotoEnd As Date?
        Public Property ElementsFromSameRoom As Boolean
        Public Property IsDoorNav As Boolean
        Public Property ShowCamDescription As Boolean = True
        Public Property MangelView As FMBauDoku.MangelView = FMBauDoku.MangelView.FotoMangelnMitPlan
        Public Property ExportType As FMBauDoku.Export360Type = FMBauDoku.Export360Type.Full
        Public Property NavDist As Double = 10
        Public Property DoorDist As Double = 0.5
        Public Property ViewToleranz As Double = 0.01
    End Class

    Public Class FMBauDoku

        Public Enum MangelPosRefType
            Plan = 1
            Plan_Punkt = Plan
            Kamera = 2
            Cam_360_Pos = Kamera
            Foto = 3
            Gebaeude = 4
            FT360 = 5
            view = 6
        End Enum

        Public Enum MangelStatus
            Offen = 10
            Erledigt = 20
            Geloescht = 30
        End Enum

        Public Enum MangelView
            None
            AllPosMangelMitPlan
            FotoMangelnMitPlan
        End Enum

        Public Enum Export360Type
            Full
            RkvView
            KBlock
        End Enum

        Public Class MangelPosition

            Public Shared Function DwgFileNameFromPath(filePath As String) As String
                Return Path.GetFileName(filePath)
            End Function

            Public Shared Function DwfFileNameFromPath(filePath As String) As String
                Return Path.GetFileName(filePath)
            End Function

            ''' <summary>Positions of a camera's photo, given by document id.</summary>
            Public Shared Function SelectPosition(ds As TORTERIODataSource, camRkvId As String, docId As Integer,
                                                  refType As MangelPosRefType, includeDeleted As Boolean) As DataTable
                Return SelectPosition(ds, camRkvId, refType, includeDeleted, Function(p) Equals(p("DOC_ID"), docId))
            End Function

            ''' <summary>Positions of a camera's photo, given by its Baudokumentation folder and file name.</summary>
            Public Shared Function SelectPosition(ds As TORTERIODataSource, camRkvId As String, folder As String, fileName As String,
                                                  refType As MangelPosRefType, includeDeleted As Boolean) As DataTable
                Return SelectPosition(ds, camRkvId, refType, includeDeleted,
                                      Function(p) p("DATEIPATH").ToString = folder AndAlso p("DATEINAME").ToString = fileName)
            End Function

            ''' <summary>All positions of a camera.</summary>
            Public Shared Function SelectPosition(ds As TORTERIODataSource, camRkvId As String, refType As MangelPosRefType,
                                                  includeDeleted As Boolean) As DataTable
                Return SelectPosition(ds, camRkvId, refType, includeDeleted, Function(p) True)
            End Function

            Private Shared Function SelectPosition(ds As TORTERIODataSource, camRkvId As String, refType As MangelPosRefType,
                                                   includeDeleted As Boolean, photo As Func(Of DataRow, Boolean)) As DataTable
                Return JoinedRows(ds, Function(p, m) p("Zu_Rkv_ID").ToString = camRkvId AndAlso Equals(p("REF_TYPE"), CInt(refType)) AndAlso
                                                     photo(p) AndAlso (includeDeleted OrElse Not Equals(m("STATUS"), CInt(MangelStatus.Geloescht))))
            End Function

            ''' <summary>The plan defects of a project, each a point whose Tag holds its row.</summary>
            Public Shared Function GetWebPlanMaengel(ds As TORTERIODataSource, projectId As Integer) As List(Of Cam360)
                Dim rows = JoinedRows(ds, Function(p, m) Equals(p("REF_TYPE"), CInt(MangelPosRefType.Plan)) AndAlso Equals(m("PROJECT_ID"), projectId))
                Return rows.Rows.Cast(Of DataRow).Select(
                    Function(r) New Cam360(New TORTERIOPoint(r("X"), r("Y"))) With {
                        .RKVID = r("POS_UID").ToString, .HID = r("POS_UID").ToString, .Tag = New TagDataMangelScriptBase With {.Row = r}}).ToList
            End Function

            ''' <summary>
            ''' Defect rows joined with those of their positions that pass the filter. SCHADEN is
            ''' never DBNull; X, Y, Zu_Rkv_ID, DOC_ID, DATEIPATH and DATEINAME stay writable.
            ''' </summary>
            Friend Shared Function JoinedRows(ds As TORTERIODataSource, filter As Func(Of DataRow, DataRow, Boolean)) As DataTable
                Dim result = ds.Data.Tables("Maengel").Clone
                For Each c As DataColumn In ds.Data.Tables("MangelPositionen").Columns
                    If Not result.Columns.Contains(c.ColumnName) Then result.Columns.Add(c.ColumnName, c.DataType)
                Next
                Dim maengel = ds.Rows("Maengel").ToDictionary(Function(m) CType(m("MANGEL_UID"), Guid))
                For Each p In ds.Rows("MangelPositionen")
                    Dim m As DataRow = Nothing
                    If maengel.TryGetValue(p("MANGEL_UID"), m) AndAlso filter(p, m) Then
                        Dim r = result.NewRow
                        For Each c As DataColumn In m.Table.Columns
                            r(c.ColumnName) = m(c)
                        Next
                        For Each c As DataColumn In p.Table.Columns
                            r(c.ColumnName) = p(c)
                        Next
                        If IsDBNull(r("SCHADEN")) Then r("SCHADEN") = False
                        result.Rows.Add(r)
                    End If
                Next
                Return result
            End Function
        End Class

        Public Shared Function GetCamRow(ds As TORTERIODataSource, camRkvId As String) As DataRow
            Return ds.Rows("Cameras").FirstOrDefault(Function(r) r("RKVID").ToString = camRkvId)
        End Function

        ''' <summary>The cameras of a drawing, less those listed in except.</summary>
        Public Shared Function GetAllCams(ds As TORTERIODataSource, dwgName As String, except As List(Of String)) As DataTable
            Return ToTable(ds, "Cameras", ds.Rows("Cameras").Where(
                           Function(r) r("DWG_NAME").ToString = dwgName AndAlso (except Is Nothing OrElse Not except.Contains(r("RKVID").ToString))))
        End Function

        ''' <summary>The photo's offset to its camera; Guid.Empty when the photo has none.</summary>
        Public Shared Function GetFotoOffset(ds As TORTERIODataSource, camRkvId As String, folder As String, docId As Integer,
                                             fileName As String) As Tuple(Of Guid, TORTERIOPoint)
            Dim row = FotoRow(ds, docId, folder, fileName)
            If row Is Nothing OrElse IsDBNull(row("OFFSET_UID")) OrElse (camRkvId <> "" AndAlso row("CAMERA_RKVID").ToString <> camRkvId) Then
                Return New Tuple(Of Guid, TORTERIOPoint)(Guid.Empty, New TORTERIOPoint)
            End If
            Return New Tuple(Of Guid, TORTERIOPoint)(row("OFFSET_UID"), New TORTERIOPoint(row("OFFSET_X"), row("OFFSET_Y"), row("OFFSET_Z")))
        End Function

        Public Shared Function GetWinkelKorrektur(ds As TORTERIODataSource, docId As Integer) As Double
            Return Winkel(FotoRow(ds, docId, Nothing, Nothing))
        End Function

        Public Shared Function GetWinkelKorrektur(ds As TORTERIODataSource, folder As String, fileName As String) As Double
            Return Winkel(FotoRow(ds, -1, folder, fileName))
        End Function

        Private Shared Function Winkel(row As DataRow) As Double
            Return If(row Is Nothing OrElse IsDBNull(row("WINKELKORREKTUR")), 0.0, CDbl(row("WINKELKORREKTUR")))
        End Function

        Private Shared Function FotoRow(ds As TORTERIODataSource, docId As Integer, folder As String, fileName As String) As DataRow
            Return ds.Rows("FotoInfo").FirstOrDefault(
                Function(r) If(docId > 0, Equals(r("DOC_ID"), docId), r("DATEIPATH").ToString = folder AndAlso r("DATEINAME").ToString = fileName))
        End Function

        ''' <summary>The cameras of a saved 360° documentation (CAMERA_RKVID, IS_START_CAM).</summary>
        Public Shared Function GetDoku360InfoCams(ds As TORTERIODataSource, uid As Guid) As DataTable
            Return ToTable(ds, "Doku360Cams", ds.Rows("Doku360Cams").Where(Function(r) Equals(r("DOKU_UID"), uid)))
        End Function

        ''' <summary>The texts the viewer shows for the defect fields; Nothing or -1 selects all.</summary>
        Public Shared Function GetJsonMangelAdditionalInfo(ds As TORTERIODataSource, artUid As Guid?, firma As Integer, status As Integer) As JsonMangelAdditionalInfo
            Dim info As New JsonMangelAdditionalInfo
            For Each s As MangelStatus In [Enum].GetValues(GetType(MangelStatus))
                If status = -1 OrElse status = s Then info.Status(CInt(s).ToString) = s.ToString
            Next
            For Each r In ds.Rows("MangelArten").Where(Function(a) artUid Is Nothing OrElse Equals(a("ART_UID"), artUid.Value))
                info.Arten(r("ART_UID").ToString) = r("NAME").ToString
            Next
            For Each r In ds.Rows("Firmen").Where(Function(f) firma = -1 OrElse Equals(f("FIRMA"), firma))
                info.Firmen(r("FIRMA").ToString) = r("NAME").ToString
            Next
            Return info
        End Function

        Public Shared Function GetExifFotoDates(ds As TORTERIODataSource, docIds As List(Of Integer)) As Dictionary(Of Integer, Date?)
            Return ds.Rows("Documents").Where(Function(r) docIds.Contains(r("ID"))).ToDictionary(
                Function(r) CInt(r("ID")), Function(r) If(IsDBNull(r("EXIF_DATE")), CType(Nothing, Date?), CDate(r("EXIF_DATE"))))
        End Function

        Friend Shared Function ToTable(ds As TORTERIODataSource, table As String, rows As IEnumerable(Of DataRow)) As DataTable
            Dim result = ds.Data.Tables(table).Clone
            For Each r In rows
                result.ImportRow(r)
            Next
            Return result
        End Function
    End Class

    Public Class FMWebLayer
        Public Shared Function GetWebConfigProperty(ds As TORTERIODataSource, key As String, defaultValue As String) As String
            Dim row = ds.Rows("Settings").FirstOrDefault(Function(r) r("KEY").ToString = key)
            Return If(row Is Nothing OrElse IsDBNull(row("VALUE")), defaultValue, row("VALUE").ToString)
        End Function

        Public Shared Function GetWebConfigBoolean(ds As TORTERIODataSource, key As String, defaultValue As Boolean) As Boolean
            Dim value = GetWebConfigProperty(ds, key, Nothing)
            If value Is Nothing Then Return defaultValue
            Return value = "1" OrElse value.Equals("true", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class FMWebPlan
        ''' <summary>The web plan's areas of one kind (POINTS "x y;x y;…"); the other columns become attributes.</summary>
        Public Shared Function GetAreas(ds As TORTERIODataSource, projectId As Integer, gewerkId As Integer, rkvIds As List(Of String)) As List(Of Room)
            Dim result As New List(Of Room)
            For Each r In ds.Rows("Areas").Where(Function(a) Equals(a("PROJECT_ID"), projectId) AndAlso Equals(a("GEWERK_ID"), gewerkId) AndAlso
                                                             (rkvIds Is Nothing OrElse rkvIds.Contains(a("RKVID").ToString)))
                Dim room = New Room With {.RKVID = r("RKVID").ToString, .GewerkID = gewerkId, .Attributes = Baudoku.BaseElement.RowAttributes(r)}
                For Each p In r("POINTS").ToString.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim xy = p.Trim.Split(" "c)
                    room.Points.Add(New TORTERIOPoint(Double.Parse(xy(0), Globalization.CultureInfo.InvariantCulture),
                                                      Double.Parse(xy(1), Globalization.CultureInfo.InvariantCulture)))
                Next
                result.Add(room)
            Next
            Return result
        End Function

        Public Shared Function GetCam360PointsDt(ds As TORTERIODataSource, projectId As Integer) As DataTable
            Return FMBauDoku.ToTable(ds, "Cameras", ds.Rows("Cameras").Where(Function(r) Equals(r("PROJECT_ID"), projectId)))
        End Function

        Public Shared Function GetCams360(ds As TORTERIODataSource, table As DataTable) As List(Of Cam360)
            Return table.Rows.Cast(Of DataRow).Select(Function(r) New Cam360(r, HotSpotType.Cam)).ToList
        End Function
    End Class

    Public Class FMCommon
        Public Shared Function IsSomething(value As Object) As Boolean
            Return value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso value.ToString <> ""
        End Function

        Public Shared Function FromX14Date(value As String) As Date
            Return Date.ParseExact(value, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Function GetPNRbyUID(ds As TORTERIODataSource, uid As Integer) As Integer
            Dim row = ds.Rows("Persons").FirstOrDefault(Function(r) Equals(r("UID"), uid))
            Return If(row Is Nothing, -1, CInt(row("PNR")))
        End Function

        Public Shared Function GetPerson(ds As TORTERIODataSource, pnr As Integer) As DataRow
            Return ds.Rows("Persons").FirstOrDefault(Function(r) Equals(r("PNR"), pnr))
        End Function
    End Class

    Public Class FMDocuments
        ''' <summary>Documents of a key; -1 or Nothing leaves a filter out.</summary>
        Public Shared Function SelectDocuments(ds As TORTERIODataSource, keyType As Documents.DocumentHelper.DocumentKeyType, liegid As String,
                                               Optional category As Integer = -1, Optional anlagepart As Integer = -1,
                                               Optional schlagwoerter As Object = Nothing) As DataTable
            Return FMBauDoku.ToTable(ds, "Documents", ds.Rows("Documents").Where(
                Function(r) Equals(r("KEY_TYPE"), CInt(keyType)) AndAlso r("KEY_VALUE").ToString = liegid AndAlso
                            (category = -1 OrElse Equals(r("CATEGORY"), category)) AndAlso (anlagepart = -1 OrElse Equals(r("ANLAGEPART"), anlagepart)) AndAlso
                            (schlagwoerter Is Nothing OrElse Equals(r("SCHLAGWORT_ID"), CInt(schlagwoerter)))))
        End Function

        ''' <summary>Documents of a key that carry the keyword.</summary>
        Public Shared Function SelectDocuments(ds As TORTERIODataSource, keyType As Documents.DocumentHelper.DocumentKeyType, key As String,
                                               schlagwort As String) As DataTable
            Return FMBauDoku.ToTable(ds, "Documents", SelectDocuments(ds, keyType, key).Rows.Cast(Of DataRow).Where(
                Function(r) r("Schlagwoerter").ToString.Split(";"c).Contains(schlagwort)))
        End Function
    End Class

    ''' <summary>A view of a plan: the drawing window that the plan view shows.</summary>
    Public Class ViewInfo
        Public Property dwfName As String = ""
        Public Property RKVID As String = ""
        Public Property minX As Double
        Public Property minY As Double
        Public Property width As Double
        Public Property height As Double
        Public Property scale As Double = 1

        ''' <summary>Drawing point to plan-view point; Z and Rotation carry the view's extent.</summary>
        Public Function GetPlanPoint(point As TORTERIOPoint) As TORTERIOPoint
            Return New TORTERIOPoint((point.X - minX) * scale, (point.Y - minY) * scale, width * scale) With {.Rotation = height * scale}
        End Function

        Public Shared Function GetPlanPoint(element As BaseElement, xmlDoc As XMLDocument.XMLDoc, planViewInfo As PlanViewInfo) As TORTERIOPoint
            If planViewInfo?.viewInfo Is Nothing Then
                planViewInfo = PlanViewInfo.GetDefaultPlanViewInfo()
                planViewInfo.FillAdditionalInfo(xmlDoc)
            End If
            Return planViewInfo.viewInfo.GetPlanPoint(element.Position)
        End Function
    End Class

    Public Class PlanViewInfo
        Public Property viewInfo As ViewInfo

        Public Shared Function GetDefaultPlanViewInfo() As PlanViewInfo
            Return New PlanViewInfo With {.viewInfo = New ViewInfo}
        End Function

        ''' <summary>Fills the plan's name and, when not set, its extent from the drawing.</summary>
        Public Sub FillAdditionalInfo(xmlDoc As XMLDocument.XMLDoc)
            If viewInfo Is Nothing Then viewInfo = New ViewInfo
            If viewInfo.dwfName = "" Then viewInfo.dwfName = Path.GetFileName(xmlDoc.XMLPath)
            Dim pts = xmlDoc.GraphDoc.GraphObjects.OfType(Of TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine).SelectMany(Function(p) p.Points).ToList
            If viewInfo.width = 0 AndAlso pts.Count > 0 Then
                viewInfo.minX = pts.Min(Function(p) p.X)
                viewInfo.minY = pts.Min(Function(p) p.Y)
                viewInfo.width = pts.Max(Function(p) p.X) - viewInfo.minX
                viewInfo.height = pts.Max(Function(p) p.Y) - viewInfo.minY
            End If
        End Sub
    End Class

    Public Class JsonMaengel
        Public Property Maengel As New Dictionary(Of String, JsonMangel)
    End Class

    Public Class JsonMangel
        Public Property UID As Guid
        Public Property Text As String
        Public Property Zusatz As String
        Public Property Status As Integer
        Public Property Erstellt As Date?
        Public Property Schaden As Boolean
        Public Property Firma As Integer?
        Public Property ArtUID As Guid?

        Public Sub New()
        End Sub

        Public Sub New(row As DataRow)
            UID = row("MANGEL_UID")
            Text = row("MANGEL_TEXT").ToString
            Zusatz = row("MANGEL_ZUS").ToString
            Status = If(IsDBNull(row("STATUS")), -1, row("STATUS"))
            If Not IsDBNull(row("CRDAT")) Then Erstellt = row("CRDAT")
            Schaden = row("SCHADEN")
            If Not IsDBNull(row("FIRMA")) Then Firma = row("FIRMA")
            If Not IsDBNull(row("ART_UID")) Then ArtUID = row("ART_UID")
        End Sub
    End Class

    Public Class JsonMaengelPosition
        Public Property Positions As New Dictionary(Of String, JsonMangelPosition)
    End Class

    Public Class JsonMangelPosition
        Public Property UID As Guid
        Public Property MangelUID As Guid
        Public Property RefType As FMBauDoku.MangelPosRefType
        Public Property CamRkvID As String
        Public Property X As Double
        Public Property Y As Double
        Public Property PlanX As Double
        Public Property PlanY As Double
        Public Property Fade As Boolean
        Public Property MangelPositionOnSamePlacement As List(Of Guid)

        Public Sub New()
        End Sub

        ''' <summary>With readFade the row's Fade column, where it has one, wins over the fade argument.</summary>
        Public Sub New(row As DataRow, readFade As Boolean, Optional fade As Boolean = False,
                       Optional refType As FMBauDoku.MangelPosRefType = FMBauDoku.MangelPosRefType.FT360,
                       Optional planX As Double = 0, Optional planY As Double = 0)
            UID = row("POS_UID")
            MangelUID = row("MANGEL_UID")
            Me.RefType = refType
            If row.Table.Columns.Contains("Zu_Rkv_ID") Then CamRkvID = row("Zu_Rkv_ID").ToString
            X = row("X")
            Y = row("Y")
            Me.PlanX = planX
            Me.PlanY = planY
            Me.Fade = If(readFade AndAlso row.Table.Columns.Contains("Fade"), row("Fade"), fade)
        End Sub
    End Class

    Public Class JsonMangelAdditionalInfo
        Public Property Status As New Dictionary(Of String, String)
        Public Property Arten As New Dictionary(Of String, String)
        Public Property Firmen As New Dictionary(Of String, String)
    End Class

    ''' <summary>Queries of the online documentation.</summary>
    Public Module BauDokuWebQueries

        ''' <summary>The defects that pass every filter; an empty or missing list is no filter.</summary>
        Public Function SelectMaengelForDokumentation(ds As TORTERIODataSource, atvStatus As List(Of Integer), projectNr As List(Of Integer),
                                                      art As List(Of Guid), firma As List(Of Integer), dateFrom As Date?, dateTo As Date?,
                                                      gefaehrdung As List(Of Guid), createUsers As List(Of Integer),
                                                      showOpen As Boolean, showDeleted As Boolean, showClosed As Boolean, showAusgbldt As Boolean,
                                                      viewInfo As String, additionalMangelUID As Guid) As DataTable
            Dim dwfName = If(viewInfo Is Nothing, Nothing, Path.GetFileName(JsonConvert.DeserializeObject(Of ViewInfo)(viewInfo).dwfName))
            Dim onPlan = ds.Rows("MangelPositionen").Where(Function(p) p("DWF_NAME").ToString = dwfName).Select(Function(p) p("MANGEL_UID")).ToList
            Dim pass = Function(list As IEnumerable, value As Object) list Is Nothing OrElse Not list.Cast(Of Object).Any OrElse
                                                                       (Not IsDBNull(value) AndAlso list.Cast(Of Object).Contains(value))
            Dim status = Function(m As DataRow) Not ((Equals(m("STATUS"), 10) AndAlso Not showOpen) OrElse (Equals(m("STATUS"), 20) AndAlso Not showClosed) OrElse
                                                     (Equals(m("STATUS"), 30) AndAlso Not showDeleted))
            Return FMBauDoku.ToTable(ds, "Maengel", ds.Rows("Maengel").Where(
                Function(m) Equals(m("MANGEL_UID"), additionalMangelUID) OrElse
                            (pass(atvStatus, m("FallbackATVStatus")) AndAlso pass(projectNr, m("PROJECT_ID")) AndAlso pass(art, m("ART_UID")) AndAlso
                             pass(firma, m("FIRMA")) AndAlso pass(gefaehrdung, m("GEFAEHRDUNG_UID")) AndAlso pass(createUsers, m("CRUID")) AndAlso
                             (dateFrom Is Nothing OrElse m("CRDAT") >= dateFrom) AndAlso (dateTo Is Nothing OrElse m("CRDAT") <= dateTo) AndAlso
                             status(m) AndAlso (showAusgbldt OrElse Not Equals(m("AUSGEBLENDET"), True)) AndAlso
                             (dwfName Is Nothing OrElse onPlan.Contains(m("MANGEL_UID"))))))
        End Function

        ''' <summary>The rows of the projects granted to the current user in table Berechtigungen.</summary>
        Public Function GetMangelBerechtigt(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, table As DataTable) As DataTable
            Dim granted = ds.Rows("Berechtigungen").Where(Function(b) Equals(b("USER_ID"), security.CurrentUser.ID)).Select(Function(b) b("PROJECT_ID")).ToList
            Dim result = table.Clone
            For Each r As DataRow In table.Rows
                If granted.Contains(r("PROJECT_ID")) Then result.ImportRow(r)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Positions of the defects: without dwfName those on 360° photos, with it those on that
        ''' plan; refType, when given, names the kind instead.
        ''' </summary>
        Public Function SelectMaengelPos(ds As TORTERIODataSource, mangelIds As HashSet(Of String), Optional refType As FMBauDoku.MangelPosRefType? = Nothing,
                                         Optional dwfName As String = Nothing) As DataTable
            Dim kind = If(refType, If(dwfName Is Nothing, FMBauDoku.MangelPosRefType.Kamera, FMBauDoku.MangelPosRefType.Plan))
            Return FMBauDoku.ToTable(ds, "MangelPositionen", ds.Rows("MangelPositionen").Where(
                Function(p) mangelIds.Contains(p("MANGEL_UID").ToString) AndAlso Equals(p("REF_TYPE"), CInt(kind)) AndAlso
                            (dwfName Is Nothing OrElse p("DWF_NAME").ToString = dwfName)))
        End Function

        ''' <summary>Assignments of one kind (ID1, ID2).</summary>
        Public Function SelectAssign(ds As TORTERIODataSource, assignType As Guid) As DataTable
            Return FMBauDoku.ToTable(ds, "Assigns", ds.Rows("Assigns").Where(Function(r) Equals(r("ASSIGN_TYPE"), assignType)))
        End Function

        ''' <summary>The column's value; DBNull when it is missing or empty.</summary>
        <Extension>
        Public Function ToISHDataRow(row As DataRow, column As String) As Object
            If row Is Nothing OrElse Not row.Table.Columns.Contains(column) OrElse row(column).ToString = "" Then Return DBNull.Value
            Return row(column)
        End Function
    End Module

End Namespace

Namespace TORTERIO.BLL.WebApiBase
    <AttributeUsage(AttributeTargets.Method)>
    Public Class WebFunctionAttribute
        Inherits Attribute

        ''' <summary>name: the web module that serves the function.</summary>
        Public Sub New(name As String)
        End Sub
    End Class
End Namespace

Namespace TORTERIO.BLL.Documents
    Public Class DocumentHelper
        Public Enum DocumentKeyType
            Dox_HID = 1
            LiegenschaftsId = 2
            RkvId = 3
        End Enum

        ''' <summary>
        ''' Copies the stored file (its original when asked and present) into destFolder and returns
        ''' the copy's path; "" when the document has no file.
        ''' </summary>
        Public Shared Function TempDownloadDocument(docId As Integer, ds As TORTERIODataSource, original As Boolean, destFolder As String,
                                                    Optional createFolder As Boolean = True, Optional overwrite As Boolean = True) As String
            Dim row = ds.Rows("Documents").FirstOrDefault(Function(r) Equals(r("ID"), docId))
            If row Is Nothing Then Return ""
            Dim file = If(original AndAlso FMCommon.IsSomething(row("ORIGINAL_PATH")), row("ORIGINAL_PATH"), row("FILE_PATH")).ToString
            If file = "" Then Return ""
            Dim source = Path.Combine(ds.BasePath, file)
            If Not IO.File.Exists(source) Then Return ""
            If createFolder Then Directory.CreateDirectory(destFolder)
            Dim target = Path.Combine(destFolder, Path.GetFileName(source))
            If overwrite OrElse Not IO.File.Exists(target) Then IO.File.Copy(source, target, True)
            Return target
        End Function
    End Class
End Namespace

Namespace TORTERIO.BLL.Common
    Public Class ObjectKeyProvider
        Public Enum GewerkIds
            Waende = 2
            Geschossflaechen = 61
            Liegenschaftsplan = 62
            Flaechen_DIN_277 = 88
        End Enum

        ''' <summary>The site ids (first six characters) of the rooms of the current plan.</summary>
        Public Shared Function GetLiegIds_FromROOMs_Arr() As String()
            Return XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.OfType(Of TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine).
                Where(Function(p) p.GewerkID = 49 AndAlso p.RKVId.Length >= 6).Select(Function(p) p.RKVId.Substring(0, 6)).Distinct.ToArray
        End Function
    End Class
End Namespace
