' Pairs an in-memory Image with the standpoint id and optional date that the base class stores;
' the other two constructors chain through the first one, then set either a document id or a file
' path.
Imports System.Drawing

Public Class BauFoto
    Inherits BauImg

    Public Property Image As Image

    Public Sub New(ByVal image As Image, ByVal standpunktRKVID As String, ByVal imageDate As Date?)
        MyBase.New(standpunktRKVID, imageDate)
        Me.Image = image
    End Sub

    Public Sub New(ByVal image As Image, ByVal docId As Integer, ByVal standpunktRKVID As String, ByVal imageDate As Date?)
        Me.New(image, standpunktRKVID, imageDate)
        ' Any DocId other than the default -1 makes the inherited IsDoc property true.
        Me.DocId = docId
    End Sub

    ''' <summary>
    ''' This overload differs from the previous one only in the type of its second argument, String
    ''' instead of Integer, so the argument's type decides which one runs.
    ''' </summary>
    Public Sub New(ByVal image As Image, ByVal filePath As String, ByVal standpunktRKVID As String, ByVal imageDate As Date?)
        Me.New(image, standpunktRKVID, imageDate)
        Me.FotoPath = filePath
    End Sub

End Class
