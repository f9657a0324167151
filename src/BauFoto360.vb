' Extends the path-based image record with an angle correction, an offset point and a room id.
' GetWinkelKorrektur asks FMBauDoku for the correction and stores the result in Winkelkorretur
' before returning it.
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports TORTERIO.TORTERIOGeometrics

Public Class BauFoto360
    Inherits BauImg

    Public Property Winkelkorretur As Double
    Public Property Offset As TORTERIOPoint

    Public Sub New(ByVal fotoPath As String, ByVal fotoParentFolder As String, ByVal docId As Integer,
                   ByVal standpunktRKVID As String, ByVal roomRkvID As String)
        MyBase.New(fotoPath, fotoParentFolder, docId, standpunktRKVID)
        ' Offset starts at the origin, so it is set and not Nothing right after construction.
        Me.Offset = New TORTERIOPoint(0.0, 0.0, 0.0)
        Me.ZuRaumId = roomRkvID
    End Sub

    Public Sub New(ByVal fotoPath As String, ByVal fotoParentFolder As String, ByVal docId As Integer,
                   ByVal standpunktRKVID As String, ByVal roomRkvID As String, ByVal canDelete As Boolean)
        Me.New(fotoPath, fotoParentFolder, docId, standpunktRKVID, roomRkvID)
        Me.CanDelete = canDelete
    End Sub

    Public Function GetWinkelKorrektur(ds As TORTERIODataSource) As Double
        ' The property is reset first, so it holds 0 rather than an older value if neither lookup
        ' assigns a new one.
        Me.Winkelkorretur = 0
        ' Records with a document id are looked up by that id. Others are looked up by the
        ' directory relative to Baudokumentation and the file name with the thumbnail marker
        ' removed, so a thumbnail path gives the same name as its original.
        If Me.IsDoc Then
            Me.Winkelkorretur = FMBauDoku.GetWinkelKorrektur(ds, Me.DocId)
        Else
            Me.Winkelkorretur = FMBauDoku.GetWinkelKorrektur(ds, Me.OriginalFotoBaudokuDirName, Me.OriginalFotoNameWihtoutThumb)
        End If
        Return Me.Winkelkorretur
    End Function

End Class
