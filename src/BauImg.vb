''' <summary>
''' Base record for photos. It stores path, parent folder, document id, standpoint id, date and tag
''' fields, and derives file names and directory parts from FotoPath or OriginalFotoPath. The
''' parameterless constructor sets DocId to -1, which IsDoc reads as "no document", and sets path
''' and standpoint to empty strings; each other constructor chains into it before overwriting
''' fields. The derived properties treat an empty path as absent and return String.Empty. A
''' ".ISHTHUMB" segment in a name marks a thumbnail and is cut out to get the original file name.
''' </summary>
Public MustInherit Class BauImg

    Public Property FotoParentFolder As String

    Public Property DocId As Integer

    Public ReadOnly Property IsDoc As Boolean
        Get
            ' Only -1 means "not a document"; any other value, including 0, counts as one.
            Return (Me.DocId <> -1)
        End Get
    End Property

    Public Property CanDelete As Boolean

    Public Property StandpunktRkvId As String

    Public Property FotoPath As String

    Public ReadOnly Property FotoBaudokuDirName As String
        Get
            Dim s As String = String.Empty
            If Me.FotoPath <> String.Empty Then
                s = System.IO.Path.GetDirectoryName(Me.FotoPath)
                ' Example: "C:\Data\Baudokumentation\Raum1\a.jpg" gives directory
                ' "C:\Data\Baudokumentation\Raum1", which is cut to "\Baudokumentation\Raum1".
                ' Without the marker, the full directory is returned.
                If s.Contains("\Baudokumentation") Then
                    s = s.Substring(s.IndexOf("\Baudokumentation"))
                End If
            End If
            Return s
        End Get
    End Property

    Public Property OriginalFotoPath As String

    Public ReadOnly Property OriginalFotoBaudokuDirName As String
        Get
            Dim s As String = String.Empty
            Dim p As String = Me.OriginalFotoPath
            ' In VB, = treats Nothing as equal to String.Empty, so an OriginalFotoPath that was
            ' never set falls back to FotoPath.
            If p = String.Empty Then p = Me.FotoPath
            If p <> String.Empty Then
                s = System.IO.Path.GetDirectoryName(p)
                If s.Contains("\Baudokumentation") Then
                    s = s.Substring(s.IndexOf("\Baudokumentation"))
                End If
            End If
            Return s
        End Get
    End Property

    Public ReadOnly Property OriginalFotoNameWihtoutThumb As String
        Get
            Dim p As String = Me.OriginalFotoPath
            If p = String.Empty Then p = Me.FotoPath
            If p <> String.Empty Then
                ' Example: "C:\f\a.ISHTHUMB.jpg" is cut to "C:\f\a", the extension ".jpg" is
                ' appended again, and GetFileName yields "a.jpg".
                If p.Contains("ISHTHUMB") Then
                    p = p.Substring(0, p.IndexOf(".ISHTHUMB")) &
                        System.IO.Path.GetExtension(p)
                End If
                p = System.IO.Path.GetFileName(p)
            End If
            Return p
        End Get
    End Property

    Public Property FotoDate As Date?

    Public ReadOnly Property FotoName As String
        Get
            Dim s As String = String.Empty
            If Me.FotoPath <> String.Empty Then
                s = System.IO.Path.GetFileName(Me.FotoPath)
            End If
            Return s
        End Get
    End Property

    Public ReadOnly Property FotoDirName As String
        Get
            Dim s As String = String.Empty
            If Me.FotoPath <> String.Empty Then
                s = System.IO.Path.GetDirectoryName(Me.FotoPath)
            End If
            Return s
        End Get
    End Property

    ''' <summary>
    ''' Same stripping as OriginalFotoNameWihtoutThumb, but it reads FotoPath only and never falls
    ''' back to OriginalFotoPath.
    ''' </summary>
    Public ReadOnly Property FotoNameWihtoutThumb() As String
        Get
            Dim s As String = String.Empty
            If Me.FotoPath <> String.Empty Then
                s = Me.FotoPath
                If Me.FotoPath.Contains("ISHTHUMB") Then
                    s = Me.FotoPath.Substring(0, Me.FotoPath.IndexOf(".ISHTHUMB")) & IO.Path.GetExtension(Me.FotoPath)
                End If
                s = System.IO.Path.GetFileName(s)
            End If
            Return s
        End Get
    End Property

    Public ReadOnly Property FotoDirNameWihtoutThumb() As String
        Get
            Dim s As String = String.Empty
            If Me.FotoPath <> String.Empty Then
                s = Me.FotoPath
                If Me.FotoPath.Contains("ISHTHUMB") Then
                    s = Me.FotoPath.Substring(0, Me.FotoPath.IndexOf(".ISHTHUMB")) & IO.Path.GetExtension(Me.FotoPath)
                End If
                ' The marker is stripped before the directory is taken, so the result equals
                ' FotoDirName whenever the marker appears only in the file name.
                s = System.IO.Path.GetDirectoryName(s)
            End If
            Return s
        End Get
    End Property

    Public Property Dokumentation360FilePath As String


    Public Property ZuRaumId As String

    Public Property Schlagwort As String

    Public Property MD5Hash As String

    ''' <summary>
    ''' FotoParentFolder, OriginalFotoPath and the tag fields keep Nothing here; the path properties
    ''' still work because of VB's Nothing-equals-empty comparison.
    ''' </summary>
    Public Sub New()
        Me.DocId = -1
        Me.CanDelete = False
        Me.StandpunktRkvId = String.Empty
        Me.FotoPath = String.Empty
    End Sub

    Public Sub New(ByVal fotoPath As String, ByVal fotoParentFolder As String)
        Me.New()
        Me.FotoPath = fotoPath
        Me.FotoParentFolder = fotoParentFolder
    End Sub

    Public Sub New(ByVal fotoPath As String, ByVal fotoParentFolder As String, ByVal docId As Integer)
        Me.New(fotoPath, fotoParentFolder)
        Me.DocId = docId
    End Sub

    Public Sub New(ByVal fotoPath As String, ByVal fotoParentFolder As String, ByVal docId As Integer, ByVal standpunktRKVID As String)
        Me.New(fotoPath, fotoParentFolder, docId)
        Me.StandpunktRkvId = standpunktRKVID
    End Sub

    ''' <summary>
    ''' FotoPath stays at the empty default here, so every path-derived property returns
    ''' String.Empty for images built this way.
    ''' </summary>
    Public Sub New(ByVal standpunktRKVID As String, ByVal imageDate As Date?)
        Me.New()
        Me.StandpunktRkvId = standpunktRKVID
        Me.FotoDate = imageDate
    End Sub


End Class
