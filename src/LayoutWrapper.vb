''' <summary>
''' Places form controls left to right, in rows.
''' </summary>
Public NotInheritable Class LayoutWrapper

    ''' <summary>
    ''' The point one gap to the right of a control at location with the given size, where the
    ''' layout loops place the next control. The loops themselves move a control that would pass
    ''' formWidth to the next row, so the point is returned as it is even past that edge.
    ''' Example: (5,5), 100x20, gap 5 gives (110,5).
    ''' </summary>
    Public Shared Function NextLocation(ByVal location As Point, ByVal size As Size, ByVal formWidth As Integer, ByVal gap As Integer) As Point
        Return New Point(location.X + size.Width + gap, location.Y)
    End Function

End Class
