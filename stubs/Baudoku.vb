' Stand-in of the absent host's construction-documentation layer (TORTERIO.BLL.Baudoku): the plug-in
' base class and the plan elements, rooms and hotspots that the plug-in works on.
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIO.BLL.Baudoku

    Public Class Base
        ''' <summary>Folder of the plans published for the web (one folder per plan block).</summary>
        Public Shared Property WebPlaenePath As String = ""
        ''' <summary>Folder of the Baudokumentation photos.</summary>
        Public Shared Property ImagePath As String = ""

        ''' <summary>360° camera blocks carry "KAMERA360" in their block name.</summary>
        Public Shared Function Check360KameraBlockName(name As String) As Boolean
            Return name IsNot Nothing AndAlso name.ToUpper.Contains("KAMERA360")
        End Function
    End Class

    Public MustInherit Class BaseElement
        Public Property GBase As ISHGBase
        Public Property Attributes As Dictionary(Of String, String)
        Public Property RKVID As String = ""
        Public Property GewerkID As Integer
        Public MustOverride ReadOnly Property Position As TORTERIOPoint

        ''' <summary>The row's filled columns as attributes.</summary>
        Friend Shared Function RowAttributes(row As DataRow) As Dictionary(Of String, String)
            Return row.Table.Columns.Cast(Of DataColumn).Where(Function(c) Not IsDBNull(row(c))).ToDictionary(Function(c) c.ColumnName, Function(c) row(c).ToString)
        End Function
    End Class

    ''' <summary>A point element of the plan: a 360° camera, a data element or a defect.</summary>
    Public Class Cam360
        Inherits BaseElement

        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Property OffsetX As Double
        Public Property OffsetY As Double
        Public Property OffsetZ As Double
        Public Property BlockName As String = ""
        Public Property HID As String = ""
        Public Property Scale As Double = 1
        Public Property Tag As Object

        ''' <summary>The camera's point moved by the photo's offset.</summary>
        Public Overrides ReadOnly Property Position As TORTERIOPoint
            Get
                Return New TORTERIOPoint(X + OffsetX, Y + OffsetY, Z + OffsetZ)
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(point As TORTERIOPoint)
            X = point.X
            Y = point.Y
            Z = point.Z
        End Sub

        Public Sub New(gBase As ISHGBase)
            Me.New(gBase.InsertPoint)
            Me.GBase = gBase
            RKVID = gBase.RKVId
            GewerkID = gBase.GewerkID
            BlockName = gBase.BlockName
            Tag = gBase.Tag
            If Not gBase.AttachedObjects.ThemeFieldValColl.TryGetValue("HID", HID) Then HID = gBase.RKVId
        End Sub

        ''' <summary>A camera or element row (RKVID, HID, X, Y, Z, BLOCKNAME, GEWERK_ID, SCALE); the other columns become attributes.</summary>
        Public Sub New(row As DataRow, Optional type As HotSpotType = HotSpotType.Cam)
            Attributes = RowAttributes(row)
            Dim v As String = Nothing
            If Attributes.TryGetValue("RKVID", v) Then RKVID = v
            HID = If(Attributes.TryGetValue("HID", v), v, RKVID)
            If RKVID = "" Then RKVID = HID
            If Attributes.TryGetValue("X", v) Then X = row("X")
            If Attributes.TryGetValue("Y", v) Then Y = row("Y")
            If Attributes.TryGetValue("Z", v) Then Z = row("Z")
            If Attributes.TryGetValue("BLOCKNAME", v) Then BlockName = v
            If Attributes.TryGetValue("GEWERK_ID", v) Then GewerkID = row("GEWERK_ID")
            If Attributes.TryGetValue("SCALE", v) Then Scale = row("SCALE")
        End Sub
    End Class

    ''' <summary>An area of the plan: a room, a door or another kind of area.</summary>
    Public Class Room
        Inherits BaseElement

        Public Property Points As New List(Of TORTERIOPoint)

        Public Sub New()
            Attributes = New Dictionary(Of String, String)
        End Sub

        Public Sub New(poly As ISHGPolyLine)
            GBase = poly
            RKVID = poly.RKVId
            GewerkID = poly.GewerkID
            Points = poly.Points
            Attributes = New Dictionary(Of String, String)(poly.AttachedObjects.ThemeFieldValColl)
        End Sub

        Public Overrides ReadOnly Property Position As TORTERIOPoint
            Get
                Return GetAnnPnt()
            End Get
        End Property

        ''' <summary>The area's annotation point: the mean of its corners; Nothing without points.</summary>
        Public Function GetAnnPnt() As TORTERIOPoint
            Dim corners = Points.Where(Function(p, i) i < Points.Count - 1 OrElse Not p.Equals(Points(0))).ToList
            If corners.Count = 0 Then Return Nothing
            Return New TORTERIOPoint(corners.Average(Function(p) p.X), corners.Average(Function(p) p.Y))
        End Function

        ''' <summary>The outline's segments, closed back to the first point.</summary>
        Public Function GetSegments() As List(Of ISHGPolyLine.TORTERIOSegment)
            Dim result As New List(Of ISHGPolyLine.TORTERIOSegment)
            For i = 0 To Points.Count - 1
                Dim [next] = Points((i + 1) Mod Points.Count)
                If Not [next].Equals(Points(i)) Then result.Add(New ISHGPolyLine.TORTERIOSegment With {.Point0 = Points(i), .Point1 = [next]})
            Next
            Return result
        End Function
    End Class

    Public Enum HotSpotType
        Room
        Cam360
        Cam = Cam360
        Door
        DoorCorner
        DoxElement
        Dox = DoxElement
        DoxInfo
        DoxJumpPoint = DoxInfo
        Mangel
    End Enum

    Public Class HotSpot
        Public Property key As String
        Public Property point As Cam360
        Public Property BaseJumpPoint As Cam360
        Public Property title As String = ""
        Public Property description As String = ""
        Public Property URL As String = ""
        Public Property angle As Double
        Public Property pitch As Double
        Public Property Scale As Double = 1
        Public Property type As HotSpotType
        Public Property Fade As Boolean
        Public Property dataRow As DataRow
        Public Property mangelType As FMBauDoku.MangelPosRefType
        Public Property StandpunktRkvID As String
        Public Property doxElement As DOX.Framework.Core.DataElement

        Public Sub New()
        End Sub

        Public Sub New(point As Cam360, title As String, angle As Double, pitch As Double, type As HotSpotType, description As String)
            Me.point = point
            Me.title = title
            Me.angle = angle
            Me.pitch = pitch
            Me.type = type
            Me.description = description
        End Sub
    End Class

    ''' <summary>Tag data of a defect's script icon: the defect row joined with its position.</summary>
    Public Class TagDataMangelScriptBase
        Public Property Row As DataRow
    End Class

End Namespace
