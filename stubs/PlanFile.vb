' Stand-in of the absent host: opens a plan file (the stand-in's own small XML format, described
' in stubs/README.md) as the current drawing.
Imports System.IO
Imports System.Xml.Linq
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIO.XMLStructure.XMLDocument

    Partial Public Class XMLDoc

        ''' <summary>Opens the plan as CurrentXMLDoc and MainXMLDoc; defect icons get their rows from ds.</summary>
        Public Shared Function Open(planPath As String, ds As TORTERIODataSource) As XMLDoc
            Dim plan = XDocument.Load(planPath).Root
            Dim doc = New XMLDoc With {.XMLPath = Path.GetFullPath(planPath)}
            If plan.@dwg <> "" Then doc.DWGPath = Path.Combine(Path.GetDirectoryName(doc.XMLPath), plan.@dwg)
            For Each g In plan.Elements("group")
                Dim def = New ISHGGroupDefinition
                For Each p In g.Elements("poly")
                    def.GraphObjects.Add(ReadObject(p, ds), def.GraphObjects.Count.ToString)
                Next
                doc.GraphDoc.GeomGroupDefinitions.Add(def, g.@name)
            Next
            For Each e In plan.Elements.Where(Function(x) x.Name <> "group")
                Dim o = ReadObject(e, ds)
                doc.GraphDoc.GraphObjects.Add(o, o.Key)
            Next
            CurrentXMLDoc = doc
            MainXMLDoc = doc
            Return doc
        End Function

        Private Shared Function ReadObject(e As XElement, ds As TORTERIODataSource) As ISHGBase
            Dim o As ISHGBase
            Dim at = Function(name As String, dflt As Double) If(e.Attribute(name) Is Nothing, dflt, Double.Parse(e.Attribute(name).Value, Globalization.CultureInfo.InvariantCulture))
            Select Case e.Name.LocalName
                Case "poly"
                    Dim poly = New ISHGPolyLine With {.Closed = e.@closed = "true", .LayerName = If(e.@layer, "")}
                    For Each p In e.@points.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim xy = p.Split(","c)
                        poly.Points.Add(New TORTERIOPoint(Double.Parse(xy(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(xy(1), Globalization.CultureInfo.InvariantCulture)))
                    Next
                    poly.InsertPoint = poly.Points(0)
                    o = poly
                Case "block"
                    o = New ISHGGroupInstance With {.BlockName = e.@block, .ScaleX = at("scalex", 1), .ScaleY = at("scaley", 1)}
                Case Else
                    Dim icon = New ISHGScriptIcon(e.@script)
                    If e.@script = "BAUDOKU_MANGEL" Then
                        Dim rows = BLL.FMBauDoku.MangelPosition.JoinedRows(ds, Function(p, m) p("POS_UID").ToString = e.@pos)
                        If rows.Rows.Count > 0 Then icon.Tag = New BLL.Baudoku.TagDataMangelScriptBase With {.Row = rows.Rows(0)}
                    ElseIf e.@group <> "" Then
                        icon.Tag = New DOX.Module.Common.GenericScriptIconHandler.TagDataGenericScript With {
                            .PaletteItemInstance = New ISHGGroupInstance With {.BlockName = e.@group, .ScaleX = at("scalex", 1), .ScaleY = at("scaley", 1)}}
                    End If
                    o = icon
            End Select
            o.Key = If(e.@key, "")
            o.RKVId = If(e.@rkvid, "")
            o.GewerkID = at("gewerk", 0)
            If o.InsertPoint Is Nothing OrElse e.Attribute("x") IsNot Nothing Then o.InsertPoint = New TORTERIOPoint(at("x", 0), at("y", 0), at("z", 0))
            For Each f In e.Elements("field")
                o.AttachedObjects.ThemeFieldValColl(f.@name) = f.@value
            Next
            Return o
        End Function

    End Class

End Namespace
