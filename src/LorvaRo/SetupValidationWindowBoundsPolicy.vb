' Computes on-screen window bounds. GetUsableWorkingArea shrinks a working area by a margin.
' FitWindowBounds raises a preferred size to a minimum, caps it to that usable area and centres
' it. ClampSize limits a size to the range from zero to a maximum. Rectangle.Empty signals that no
' usable area exists.
Imports System.Drawing

Public NotInheritable Class SetupValidationWindowBoundsPolicy
    Private Sub New()
    End Sub

    Public Shared Function GetUsableWorkingArea(workingArea As Rectangle,
                                                Optional margin As Integer = 12) As Rectangle
        ' Zero or negative extents give Rectangle.Empty, which FitWindowBounds passes straight
        ' back.
        If workingArea.Width <= 0 OrElse workingArea.Height <= 0 Then Return Rectangle.Empty
        Dim boundedMargin As Integer = Math.Max(0, margin)
        ' Each margin is capped at (extent - 1) \ 2 so at least one pixel remains. For example,
        ' width 20 with margin 12 gives xMargin 9 and a usable width of 2.
        Dim xMargin As Integer = Math.Min(boundedMargin, Math.Max(0, (workingArea.Width - 1) \ 2))
        Dim yMargin As Integer = Math.Min(boundedMargin, Math.Max(0, (workingArea.Height - 1) \ 2))
        Return Rectangle.FromLTRB(workingArea.Left + xMargin,
                                  workingArea.Top + yMargin,
                                  workingArea.Right - xMargin,
                                  workingArea.Bottom - yMargin)
    End Function

    Public Shared Function FitWindowBounds(preferredSize As Size,
                                           minimumSize As Size,
                                           workingArea As Rectangle,
                                           Optional margin As Integer = 12) As Rectangle
        Dim usableArea = GetUsableWorkingArea(workingArea, margin)
        If usableArea.IsEmpty Then Return Rectangle.Empty
        ' The minimum is clamped to the usable size first, so an oversized minimum cannot push the
        ' window past the area.
        Dim bounded_minimum = ClampSize(minimumSize, usableArea.Size)
        ' Preferred 300, minimum 400 and usable 350 give width 350.
        Dim width As Integer = Math.Min(Math.Max(preferredSize.Width, bounded_minimum.Width),
                                        usableArea.Width)
        Dim height As Integer = Math.Min(Math.Max(preferredSize.Height, bounded_minimum.Height),
                                         usableArea.Height)
        ' Integer division puts an odd leftover pixel after the window. A leftover of 5 gives
        ' offset 2.
        Dim x As Integer = usableArea.Left + (usableArea.Width - width) \ 2
        Dim y As Integer = usableArea.Top + (usableArea.Height - height) \ 2
        Return New Rectangle(x, y, width, height)
    End Function

    Public Shared Function ClampSize(size As Size, maximumSize As Size) As Size
        ' Negative values on either side become zero, so the result is never negative.
        Return New Size(Math.Min(Math.Max(0, size.Width), Math.Max(0, maximumSize.Width)),
                        Math.Min(Math.Max(0, size.Height), Math.Max(0, maximumSize.Height)))
    End Function

End Class
