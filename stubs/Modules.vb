' Stand-in of the absent host's modules: DOX (data elements), Markup (symbol palette, camera points)
' and Secure (the signed-in user). Their data comes from the stand-in database.
Imports System.Drawing
Imports TORTERIO.XMLStructure

Namespace DOX.Framework.Core

    Public Class HID
        Private ReadOnly value As String

        Public Sub New(value As String)
            Me.value = value
        End Sub

        Public Overrides Function ToString() As String
            Return value
        End Function
    End Class

    ''' <summary>A data element (table Elements).</summary>
    Public Class DataElement
        Public Property HID As HID
        Public Property Name As String
        Public Property Desc As String
        Public Property Comment As String
        Public Property TypeId As Integer
    End Class

    Public Class ObjectType
        Public Property Name As String
    End Class

    Public Class FixedGUIDs
        Public Shared ReadOnly BAUDOK_JumpPointAssignType As New Guid("6a1f3c2e-0b7d-4c59-9e21-3d4f5a6b7c81")
        Public Shared ReadOnly SymbolRepresentation As New Guid("0e9d8c7b-6a5f-4e3d-8c2b-1a0f9e8d7c62")
        Public Shared ReadOnly BAUDOK_AppSpaceUid As New Guid("b4c3d2e1-f0a9-4b8c-8d7e-6f5a4b3c2d13")
    End Class

    ''' <summary>The host's service container; the stand-in's queries need none.</summary>
    Public Class Infrastructure
        Public Shared ReadOnly Property InfrastructureContainer As Object = New Object
    End Class

    Public Class DataElements
        ''' <summary>The element of a HID; Nothing when there is none. language "" is the default text.</summary>
        Public Shared Function SelectElement(ds As TORTERIODataSource, hid As HID, language As String) As DataElement
            Dim row = ds.Rows("Elements").FirstOrDefault(Function(r) r("HID").ToString = hid.ToString AndAlso
                                                                    (Not r.Table.Columns.Contains("LANGUAGE") OrElse r("LANGUAGE").ToString = language))
            If row Is Nothing Then Return Nothing
            Return New DataElement With {.HID = hid, .Name = row("NAME").ToString, .Desc = row("DESC").ToString,
                                         .Comment = row("COMMENT").ToString, .TypeId = row("TYPE_ID")}
        End Function

        Public Shared Function SelectFullElement(ds As TORTERIODataSource, element As DataElement) As DataRow
            Return ds.Rows("Elements").FirstOrDefault(Function(r) r("HID").ToString = element.HID.ToString)
        End Function
    End Class

    Public Class DataElementPosition
        ''' <summary>Positions of the elements on a plan (HID, X, Y, Z, SCALE) for one script and symbol representation.</summary>
        Public Shared Function SelectPositionsByDwfName(ds As TORTERIODataSource, dwfName As String, scriptName As String, representation As Guid) As DataTable
            Return TORTERIO.BLL.FMBauDoku.ToTable(ds, "ElementPositions", ds.Rows("ElementPositions").Where(
                Function(r) r("DWF_NAME").ToString = dwfName AndAlso r("SCRIPT_NAME").ToString = scriptName AndAlso Equals(r("REPRESENTATION"), representation)))
        End Function

        ''' <summary>The symbol of an element type in a representation; "" when none.</summary>
        Public Shared Function SelectAssignedMarkupSymbolName(ds As TORTERIODataSource, typeId As Integer, representation As Guid) As String
            Dim row = ds.Rows("TypeSymbols").FirstOrDefault(Function(r) Equals(r("TYPE_ID"), typeId) AndAlso Equals(r("REPRESENTATION"), representation))
            Return If(row Is Nothing, "", row("SYMBOL_NAME").ToString)
        End Function
    End Class

    Public Class DataTypes
        Public Shared Function SelectObjectType(ds As TORTERIODataSource, container As Object, typeId As Integer) As ObjectType
            Dim row = ds.Rows("ObjectTypes").FirstOrDefault(Function(r) Equals(r("TYPE_ID"), typeId))
            Return If(row Is Nothing, Nothing, New ObjectType With {.Name = row("NAME").ToString})
        End Function
    End Class

End Namespace

Namespace DOX.Framework.Core.DataSettings
    Public Class SpecialFunctions
        ''' <summary>The symbol representation a user chose in an application space; the default one otherwise.</summary>
        Public Shared Function GetSymbRepresentation(ds As TORTERIODataSource, appSpace As Guid, userId As Integer) As Guid
            Dim row = ds.Rows("SymbolRepresentations").FirstOrDefault(Function(r) Equals(r("APP_SPACE"), appSpace) AndAlso Equals(r("USER_ID"), userId))
            Return If(row Is Nothing, FixedGUIDs.SymbolRepresentation, CType(row("REPRESENTATION"), Guid))
        End Function
    End Class
End Namespace

Namespace DOX.Framework.Core.ModuleLayers.WI
    Public Class DBLayerWI
        ''' <summary>Inspection rows of an element (INS_DATELAST, INS_DATEMT as yyyyMMddHHmmss), newest first.</summary>
        Public Shared Function SelectMaintainList(ds As TORTERIODataSource, typeId As Integer, hid As String, onlyOpen As Boolean,
                                                  onlyDue As Boolean, withDocuments As Boolean, withCosts As Boolean, withHistory As Boolean) As DataTable
            Dim rows = ds.Rows("Maintenance").Where(Function(r) Equals(r("TYPE_ID"), typeId) AndAlso r("HID").ToString = hid AndAlso
                                                                (Not onlyOpen OrElse IsDBNull(r("INS_DATELAST"))) AndAlso
                                                                (Not onlyDue OrElse (Not IsDBNull(r("INS_DATEMT")) AndAlso r("INS_DATEMT").ToString <= Now.ToString("yyyyMMddHHmmss"))))
            Return TORTERIO.BLL.FMBauDoku.ToTable(ds, "Maintenance", rows.OrderByDescending(Function(r) r("INS_DATELAST").ToString))
        End Function
    End Class
End Namespace

Namespace DOX.Module.Common
    Public Class GenericScriptIconHandler
        ''' <summary>Tag data of a data element's script icon: the placed symbol.</summary>
        Public Class TagDataGenericScript
            Public Property PaletteItemInstance As Object
        End Class
    End Class
End Namespace

Namespace Markup.Core

    Public Class PaletteItem
        Public Property SymbolName As String
        Public Property Thumbnail As Image
    End Class

    Public Class Palettes
        ''' <summary>The symbols the host has loaded.</summary>
        Public Property Items As New List(Of PaletteItem)

        Public Function GetPaletItemBySymbolName(name As String) As PaletteItem
            Return Items.FirstOrDefault(Function(i) i.SymbolName = name)
        End Function
    End Class

    Public Class Markup
        Public Shared Property Instance As New Markup
        Public Property Paletts As New Palettes
    End Class

    Public Class DBLayer
        ''' <summary>Removes the rows that are no usable camera point: no RKVID, no X/Y, or another project.</summary>
        Public Shared Sub CleanCamPoints(ds As TORTERIODataSource, projectId As Integer, table As DataTable)
            For Each r In table.Rows.Cast(Of DataRow).ToList
                If r("RKVID").ToString = "" OrElse IsDBNull(r("X")) OrElse IsDBNull(r("Y")) OrElse Not Equals(r("PROJECT_ID"), projectId) Then r.Delete()
            Next
            table.AcceptChanges()
        End Sub
    End Class

End Namespace

Namespace Secure.Interface
    Public Class User
        Public Property ID As Integer
    End Class

    ''' <summary>The signed-in user; the host sets it.</summary>
    Public Class SecurityProviderBase
        Public Property CurrentUser As New User
    End Class
End Namespace
