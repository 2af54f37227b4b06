' Keeps the latest position for each id in one dictionary shared across the process. Save adds or
' overwrites a point and find reads one back, both under a lock on that dictionary. Ids are
' lowercased, so "Car1" and "car1" share an entry.
Imports System.Collections.Generic

Public Class GPSpoint
    Public lat, lng As Decimal
End Class

Public Class GPS
    Private Shared points As Dictionary(Of String, GPSpoint) = New Dictionary(Of String, GPSpoint)

    Public Shared Sub save(ByVal id As String, ByVal lat As String, ByVal lng As String)
        Dim str As String = id.ToLower()
        SyncLock points
            If points.ContainsKey(str) Then
                ' Updates the existing object in place, so a point returned earlier by find sees
                ' the new values.
                points(str).lat = CDec(lat)
                points(str).lng = CDec(lng)
            Else
                Dim pt As New GPSpoint()
                pt.lat = CDec(lat)
                pt.lng = CDec(lng)
                points.Add(str, pt)
            End If
        End SyncLock

    End Sub

    Public Shared Function find(ByVal id As String) As GPSpoint
        Dim str As String = id.ToLower()
        SyncLock points
            If points.ContainsKey(str) Then
                Return points(str)
            Else
                Return Nothing
            End If
        End SyncLock

    End Function


End Class
