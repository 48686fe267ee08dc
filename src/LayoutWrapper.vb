''' <summary>
''' Places form controls left to right, in rows.
''' </summary>
Public NotInheritable Class LayoutWrapper

    ''' <summary>
    ''' The point one gap to the right of a control at location with the given size; the layout
    ''' loops place the next control there unless it would pass the form's right edge. A point
    ''' that would start at or past that edge moves to the start of the next row instead.
    ''' Example: (5,5), 100x20, width 450, gap 5 gives (110,5).
    ''' </summary>
    Public Shared Function NextLocation(ByVal location As Point, ByVal size As Size, ByVal formWidth As Integer, ByVal gap As Integer) As Point
        Dim ptNext As New Point(location.X + size.Width + gap, location.Y)
        If ptNext.X >= formWidth Then
            ptNext = New Point(gap, location.Y + size.Height + gap)
        End If
        Return ptNext
    End Function

End Class
