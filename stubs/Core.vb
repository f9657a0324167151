' Stand-in of the absent CAD / facility-management host: its log, EXIF reader, plug-in manager,
' geometry, collections, 2D drawing and XML structure. Only the members the plug-in calls, doing
' their work on the stand-in's own drawing and data.
Imports System.Drawing
Imports System.IO

Namespace TORTERIO

    Public Class LogHandler
        Public Shared Sub LogError(source As Type, message As String, Optional ex As Exception = Nothing)
            Try
                Console.Error.WriteLine("[LOG] " & source?.Name & ": " & message & If(ex Is Nothing, "", " - " & ex.Message))
            Catch
            End Try
        End Sub

        Public Shared Sub ShowError(source As Type, message As String, ex As Exception)
            Console.Error.WriteLine("[FEHLER] " & source?.Name & ": " & message & If(ex Is Nothing, "", vbNewLine & ex.ToString))
        End Sub
    End Class

End Namespace

Namespace TORTERIO.ExifLib

    Public Class ExifReader
        ''' <summary>EXIF DateTimeOriginal (0x9003); the file's last-write time when the image has none.</summary>
        Public Shared Function GetImageDate(path As String) As Date?
            Try
                Using img = Image.FromFile(path)
                    If img.PropertyIdList.Contains(&H9003) Then
                        Dim stamp = System.Text.Encoding.ASCII.GetString(img.GetPropertyItem(&H9003).Value).TrimEnd(ChrW(0))
                        Return Date.ParseExact(stamp, "yyyy:MM:dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                    End If
                End Using
            Catch ex As Exception
                LogHandler.LogError(GetType(ExifReader), "EXIF nicht lesbar: " & path, ex)
            End Try
            Return File.GetLastWriteTime(path)
        End Function
    End Class

End Namespace

Namespace TORTERIO.PlugInLib

    Public Class PlugInManager
        ''' <summary>Folder of the host's application data (HeaderImages\logo*.*).</summary>
        Public Shared Property AppDataPath As String = ""
        Public Shared Property Instance As New PlugInManager
        Public Property SecurityProvider As New Secure.Interface.SecurityProviderBase
    End Class

End Namespace

Namespace TORTERIO.TORTERIOGeometrics

    Public Class TORTERIOPoint
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Property Rotation As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, Optional z As Double = 0)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim p = TryCast(obj, TORTERIOPoint)
            Return p IsNot Nothing AndAlso p.X = X AndAlso p.Y = Y AndAlso p.Z = Z AndAlso p.Rotation = Rotation
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (X, Y, Z, Rotation).GetHashCode()
        End Function
    End Class

End Namespace

Namespace TORTERIO.TORTERIOCollections

    ''' <summary>Keyed collection that enumerates its values in the order they were added.</summary>
    Public Class TORTERIOHashArrayList
        Implements IEnumerable

        Private ReadOnly keys As New List(Of String)
        Private ReadOnly values As New Dictionary(Of String, Object)

        Public ReadOnly Property Count As Integer
            Get
                Return keys.Count
            End Get
        End Property

        Public Function ContainsKey(key As String) As Boolean
            Return values.ContainsKey(key)
        End Function

        Default Public ReadOnly Property Item(key As String) As Object
            Get
                Return values(key)
            End Get
        End Property

        Public Sub Add(value As Object, key As String)
            values.Add(key, value)
            keys.Add(key)
        End Sub

        Public Sub Remove(key As String)
            If values.Remove(key) Then keys.Remove(key)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return keys.Select(Function(k) values(k)).ToList.GetEnumerator
        End Function
    End Class

End Namespace

Namespace TORTERIO.TORTERIO2DEngine

    Public Enum GraphObjectType
        GTPolyLine
        GTGroupInstance
        GTScripticon
    End Enum

End Namespace

Namespace TORTERIO.TORTERIO2DEngine.Math

    Public Module Math
        Private Const Tolerance As Double = 0.000001

        Public Function GetDist2d(p As TORTERIOGeometrics.TORTERIOPoint, q As TORTERIOGeometrics.TORTERIOPoint) As Double
            Return System.Math.Sqrt((q.X - p.X) ^ 2 + (q.Y - p.Y) ^ 2)
        End Function

        ''' <summary>Angle of the line from -> to against the x axis, in radians (-pi..pi).</summary>
        Public Function AngleFromXAxis(from As TORTERIOGeometrics.TORTERIOPoint, [to] As TORTERIOGeometrics.TORTERIOPoint) As Double
            Return System.Math.Atan2([to].Y - from.Y, [to].X - from.X)
        End Function

        Public Function DegreeToRad(degree As Double) As Double
            Return degree / 180 * System.Math.PI
        End Function

        ''' <summary>1 when the point lies inside the polygon, 0 on its border, -1 outside.</summary>
        Public Function PointInArea(p As TORTERIOGeometrics.TORTERIOPoint, polygon() As TORTERIOGeometrics.TORTERIOPoint) As Integer
            Dim inside = False
            Dim j = polygon.Length - 1
            For i = 0 To polygon.Length - 1
                Dim a = polygon(i), b = polygon(j)
                If IntersectionVector(a, b, p, p, False, False, True) IsNot Nothing Then Return 0
                If (a.Y > p.Y) <> (b.Y > p.Y) AndAlso p.X < (b.X - a.X) * (p.Y - a.Y) / (b.Y - a.Y) + a.X Then inside = Not inside
                j = i
            Next
            Return If(inside, 1, -1)
        End Function

        ''' <summary>
        ''' Crossing of segment a1-a2 with segment b1-b2, Nothing when they do not meet. The flags
        ''' extend the first or second segment to a line; withEnds counts touching end points.
        ''' </summary>
        Public Function IntersectionVector(a1 As TORTERIOGeometrics.TORTERIOPoint, a2 As TORTERIOGeometrics.TORTERIOPoint,
                                           b1 As TORTERIOGeometrics.TORTERIOPoint, b2 As TORTERIOGeometrics.TORTERIOPoint,
                                           firstAsLine As Boolean, secondAsLine As Boolean, withEnds As Boolean) As TORTERIOGeometrics.TORTERIOPoint
            Dim rx = a2.X - a1.X, ry = a2.Y - a1.Y, sx = b2.X - b1.X, sy = b2.Y - b1.Y
            Dim denom = rx * sy - ry * sx
            Dim t As Double, u As Double
            If System.Math.Abs(denom) < Tolerance Then
                ' Parallel: only a degenerate second segment (a point) lying on the first counts.
                If sx <> 0 OrElse sy <> 0 OrElse System.Math.Abs((b1.X - a1.X) * ry - (b1.Y - a1.Y) * rx) > Tolerance Then Return Nothing
                Dim len2 = rx * rx + ry * ry
                If len2 = 0 Then Return Nothing
                t = ((b1.X - a1.X) * rx + (b1.Y - a1.Y) * ry) / len2
                u = 0
            Else
                t = ((b1.X - a1.X) * sy - (b1.Y - a1.Y) * sx) / denom
                u = ((b1.X - a1.X) * ry - (b1.Y - a1.Y) * rx) / denom
            End If
            Dim lo = If(withEnds, -Tolerance, Tolerance), hi = If(withEnds, 1 + Tolerance, 1 - Tolerance)
            If Not firstAsLine AndAlso (t < lo OrElse t > hi) Then Return Nothing
            If Not secondAsLine AndAlso (u < lo OrElse u > hi) Then Return Nothing
            Return New TORTERIOGeometrics.TORTERIOPoint(a1.X + t * rx, a1.Y + t * ry)
        End Function

        Public Function CmpPoint(p As TORTERIOGeometrics.TORTERIOPoint, q As TORTERIOGeometrics.TORTERIOPoint, tolerance As Double) As Boolean
            Return p IsNot Nothing AndAlso q IsNot Nothing AndAlso GetDist2d(p, q) <= tolerance
        End Function

        ''' <summary>The point dist away from start in direction angle (radians).</summary>
        Public Function PointNormalDist(start As TORTERIOGeometrics.TORTERIOPoint, angle As Double, dist As Double) As TORTERIOGeometrics.TORTERIOPoint
            Return New TORTERIOGeometrics.TORTERIOPoint(start.X + dist * System.Math.Cos(angle), start.Y + dist * System.Math.Sin(angle))
        End Function

        ''' <summary>Nearest crossing of the line line(0)-line(1) with the polygon's border; line(1) when none.</summary>
        Public Function IntersectionWithArea(line() As TORTERIOGeometrics.TORTERIOPoint, polygon() As TORTERIOGeometrics.TORTERIOPoint) As TORTERIOGeometrics.TORTERIOPoint
            Dim best = line(1)
            For i = 0 To polygon.Length - 1
                Dim hit = IntersectionVector(line(0), line(1), polygon(i), polygon((i + 1) Mod polygon.Length), False, False, True)
                If hit IsNot Nothing AndAlso GetDist2d(line(0), hit) < GetDist2d(line(0), best) Then best = hit
            Next
            Return best
        End Function

        Public Function CmpVal(a As Double, b As Double) As Boolean
            Return System.Math.Abs(a - b) < Tolerance
        End Function
    End Module

End Namespace

Namespace TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects

    Public Class ISHGBase
        Public Property Key As String
        Public Property RKVId As String = ""
        Public Property GewerkID As Integer
        Public Property BlockName As String = ""
        Public Property GraphObjectType As GraphObjectType
        Public Property Selected As Boolean
        Public Property Tag As Object
        Public Property AttachedObjects As New XMLStructure.TORTERIOGraphNode
        ''' <summary>Insert point; for a polyline the first point.</summary>
        Public Property InsertPoint As New TORTERIOGeometrics.TORTERIOPoint
    End Class

    Public Class ISHGPolyLine
        Inherits ISHGBase

        Public Class TORTERIOSegment
            Public Property Point0 As TORTERIOGeometrics.TORTERIOPoint
            Public Property Point1 As TORTERIOGeometrics.TORTERIOPoint
        End Class

        Public Property Points As New List(Of TORTERIOGeometrics.TORTERIOPoint)
        Public Property Closed As Boolean
        Public Property LayerName As String = ""

        Public Sub New()
            GraphObjectType = GraphObjectType.GTPolyLine
        End Sub
    End Class

    Public Class ISHGScriptIcon
        Inherits ISHGBase

        Public Class ScriptHandlerInfo
            Public Property Name As String
        End Class

        Public Property ScriptHandler As New ScriptHandlerInfo

        Public Sub New(scriptName As String)
            GraphObjectType = GraphObjectType.GTScripticon
            ScriptHandler.Name = scriptName
        End Sub
    End Class

    Public Class ISHGGroupInstance
        Inherits ISHGBase

        Public Property ScaleX As Double = 1
        Public Property ScaleY As Double = 1

        Public Sub New()
            GraphObjectType = GraphObjectType.GTGroupInstance
        End Sub
    End Class

    Public Class ISHGGroupDefinition
        Public Property GraphObjects As New TORTERIOCollections.TORTERIOHashArrayList

        ''' <summary>Lower left and upper right corner of the group's polylines.</summary>
        Public ReadOnly Property Extents As TORTERIOGeometrics.TORTERIOPoint()
            Get
                Dim pts = GraphObjects.OfType(Of ISHGPolyLine).SelectMany(Function(p) p.Points).ToList
                If pts.Count = 0 Then Return {New TORTERIOGeometrics.TORTERIOPoint, New TORTERIOGeometrics.TORTERIOPoint}
                Return {New TORTERIOGeometrics.TORTERIOPoint(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y)),
                        New TORTERIOGeometrics.TORTERIOPoint(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y))}
            End Get
        End Property
    End Class

End Namespace

Namespace TORTERIO.TORTERIO2DEngine.TORTERIODocuments

    Public Class Layer
        Public Property Name As String
        Public Property Frozen As Boolean
    End Class

    Public Class LayerManager
        Public Property Layers As New TORTERIOCollections.TORTERIOHashArrayList

        Public Function AddLayer(name As String) As Layer
            Dim l = New Layer With {.Name = name}
            Layers.Add(l, name)
            Return l
        End Function
    End Class

    ''' <summary>The drawing: graph objects by key, layers and group definitions.</summary>
    Public Class ISHGDocument
        Public Property GraphObjects As New TORTERIOCollections.TORTERIOHashArrayList
        Public Property LayerManager As New LayerManager
        Public Property GeomGroupDefinitions As New TORTERIOCollections.TORTERIOHashArrayList
        ''' <summary>Nesting depth of SuspendAE; while above 0 the drawing is not refreshed.</summary>
        Private suspendCount As Integer

        Public Sub SuspendAE()
            suspendCount += 1
        End Sub

        Public Sub ResumeAE()
            suspendCount -= 1
        End Sub

        Public Sub RemoveGraphObject(key As String)
            GraphObjects.Remove(key)
        End Sub

        Public Function AddPolyLine(key As String, points() As TORTERIOGeometrics.TORTERIOPoint) As TORTERIOGraphObjects.ISHGPolyLine
            Dim poly = New TORTERIOGraphObjects.ISHGPolyLine With {.Key = key, .Points = points.ToList, .InsertPoint = points(0)}
            GraphObjects.Add(poly, key)
            Return poly
        End Function

        Public Function GetGraphElementsByType(type As Type, includeDerived As Boolean) As TORTERIOCollections.TORTERIOHashArrayList
            Dim result As New TORTERIOCollections.TORTERIOHashArrayList
            For Each o As TORTERIOGraphObjects.ISHGBase In GraphObjects
                If o.GetType Is type OrElse (includeDerived AndAlso type.IsInstanceOfType(o)) Then result.Add(o, o.Key)
            Next
            Return result
        End Function

        ''' <summary>Drawing units to screen units; the stand-in draws 1:1.</summary>
        Public Function TransformPoint(point As TORTERIOGeometrics.TORTERIOPoint) As Drawing.PointF
            Return New Drawing.PointF(CSng(point.X), CSng(point.Y))
        End Function

        ''' <summary>The closed polylines whose area holds the screen point (border included).</summary>
        Public Function GetGraphElementsByPoint(point As Drawing.PointF, layers As Object, onlyVisible As Boolean,
                                                onlySelectable As Boolean, firstOnly As Boolean, maxCount As Integer) As TORTERIOCollections.TORTERIOHashArrayList
            Dim result As New TORTERIOCollections.TORTERIOHashArrayList
            Dim p = New TORTERIOGeometrics.TORTERIOPoint(point.X, point.Y)
            For Each poly In GraphObjects.OfType(Of TORTERIOGraphObjects.ISHGPolyLine)
                If poly.Closed AndAlso poly.Points.Count > 2 AndAlso Math.PointInArea(p, poly.Points.ToArray) >= 0 Then
                    result.Add(poly, poly.Key)
                    If firstOnly OrElse result.Count = maxCount Then Exit For
                End If
            Next
            Return result
        End Function
    End Class

End Namespace

Namespace TORTERIO.XMLStructure

    Public Class TORTERIOTypeDescriptor
        Private ReadOnly values As Dictionary(Of String, String)

        Public Sub New(values As Dictionary(Of String, String))
            Me.values = values
        End Sub

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim v As String = Nothing
                values.TryGetValue(name, v)
                Return v
            End Get
        End Property
    End Class

    ''' <summary>The theme data attached to a graph object.</summary>
    Public Class TORTERIOGraphNode
        Public Property ThemeFieldValColl As New Dictionary(Of String, String)

        Public ReadOnly Property ThemeFieldValues As TORTERIOTypeDescriptor
            Get
                Return New TORTERIOTypeDescriptor(ThemeFieldValColl)
            End Get
        End Property
    End Class

    Public Class TORTERIOTheme
        Public Enum ThemeFieldCols
            Name
            DisplayName
            TypeInt
        End Enum

        Public Enum ThemeFieldDataTyp
            VarChar
        End Enum

        Public Property ThemeName As String
        Public Property FieldTable As New DataTable

        Public Sub New(name As String)
            ThemeName = name
            FieldTable.Columns.Add("Name")
            FieldTable.Columns.Add("DisplayName")
            FieldTable.Columns.Add("TypeInt", GetType(Integer))
        End Sub

        Public Function GetField(name As String) As DataRow
            Return FieldTable.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) r(ThemeFieldCols.Name).ToString = name)
        End Function

        Public Sub AddField(row As DataRow)
            FieldTable.Rows.Add(row)
        End Sub
    End Class

    ''' <summary>The host's database: a DataSet read from an XML file with inline schema, or built by a test.</summary>
    Public Class TORTERIODataSource
        Public Property Data As DataSet
        ''' <summary>Folder that relative file paths in the data refer to.</summary>
        Public Property BasePath As String

        Public Sub New(data As DataSet, Optional basePath As String = "")
            Me.Data = data
            Me.BasePath = basePath
        End Sub

        Public Sub New(xmlPath As String)
            Me.New(New DataSet, Path.GetDirectoryName(Path.GetFullPath(xmlPath)))
            Data.ReadXml(xmlPath, XmlReadMode.ReadSchema)
        End Sub

        ''' <summary>The rows of a table; none when the table is missing.</summary>
        Public Function Rows(table As String) As IEnumerable(Of DataRow)
            If Not Data.Tables.Contains(table) Then Return New DataRow() {}
            Return Data.Tables(table).Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted)
        End Function
    End Class

End Namespace

Namespace TORTERIO.XMLStructure.XMLDocument

    ''' <summary>An opened plan: its drawing, the file paths and the themes.</summary>
    Partial Public Class XMLDoc
        Public Shared Property CurrentXMLDoc As XMLDoc
        Public Shared Property MainXMLDoc As XMLDoc

        Public Property GraphDoc As New TORTERIO2DEngine.TORTERIODocuments.ISHGDocument
        Public Property XMLPath As String = ""
        Public Property DWGPath As String = ""
        Public Property Themes As New TORTERIOCollections.TORTERIOHashArrayList

        Public Shared Function GetFilenameWithoutExtension(name As String) As String
            Return Path.GetFileNameWithoutExtension(name)
        End Function
    End Class

End Namespace
