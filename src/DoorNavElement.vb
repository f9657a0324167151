' Describes one door navigation element: a string key, a hotspot, the Cam360 cameras linked to it,
' and whether the door shows normally or behind a corner. Each constructor chains to a shorter one
' and adds fields to it. The ContainsCam overloads all reduce their argument to an RKVID string
' and compare it case-insensitively with the camera list.
Option Strict On
Option Explicit On


Imports TORTERIO.BLL.Baudoku
Imports RKVView.BLL.RKVViewObjects


Public Class DoorNavElement

    Public Enum DoorVisibilityType
        ''' <summary>
        ''' Being zero, this is also the value DoorVisibility has when no constructor sets it.
        ''' </summary>
        [Default] = 0
        BehindCorner = 1
    End Enum

    Public Property Key As String
    Public Property HotSpot As HotSpot
    Public Property Cams As List(Of Cam360)
    Public Property DoorVisibility() As DoorVisibilityType

    Public Sub New()

    End Sub

    Public Sub New(Key As String)
        Me.New()
        Me.Key = Key
    End Sub

    Public Sub New(Key As String, hotSpot As HotSpot)
        Me.New(Key)
        Me.HotSpot = hotSpot
    End Sub
    Public Sub New(Key As String, hotSpot As HotSpot, cams As List(Of Cam360))
        Me.New(Key, hotSpot)
        Me.Cams = cams
    End Sub
    Public Sub New(Key As String, hotSpot As HotSpot, cams As List(Of Cam360), doorVisibility As DoorVisibilityType)
        Me.New(Key, hotSpot)
        Me.Cams = cams
        Me.DoorVisibility = doorVisibility
    End Sub

    Public Sub New(Key As String, hotSpot As HotSpot, cams As List(Of Cam360), isDoorCorner As Boolean)
        Me.New(Key, hotSpot)
        Me.Cams = cams
        ' When false, DoorVisibility keeps its zero value, Default.
        If (isDoorCorner) Then
            Me.DoorVisibility = DoorVisibilityType.BehindCorner
        End If

    End Sub

    Public Function ContainsCam(camRkvId As String) As Boolean
        Dim res As Boolean = False
        ' A Nothing or empty Cams list gives False without any comparison.
        If (Not Me.Cams Is Nothing AndAlso Me.Cams.Count > 0) Then
            For Each c As Cam360 In Me.Cams
                ' Both IDs are lowercased, so "Cam01" matches "cam01"; Nothing entries are
                ' skipped, and the loop stops at the first match.
                If Not c Is Nothing AndAlso c.RKVID.ToLower = camRkvId.ToLower() Then
                    res = True
                    Exit For
                End If
            Next
        End If
        Return res
    End Function

    Public Function ContainsCam(cam As Cam360) As Boolean
        ' A Nothing camera gives False instead of being passed on.
        If Not cam Is Nothing Then
            Return Me.ContainsCam(cam.RKVID)
        Else
            Return False
        End If
    End Function

    Public Function ContainsCam(cam As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase) As Boolean
        If Not cam Is Nothing Then
            ' Matches on the object's RKVId the same way as for a Cam360.
            Return Me.ContainsCam(cam.RKVId)
        Else
            Return False
        End If
    End Function

End Class
