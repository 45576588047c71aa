Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

Partial Public Class WordTableExporter

    ''' <summary>
    ''' Writes the page size (twips) into the section, with landscape orientation when the page is
    ''' wider than high, and the four margins when OverrideMargins is set. Header, footer and
    ''' gutter distances of the template are kept. Nothing keeps the template's page setup.
    ''' </summary>
    Private Shared Sub ApplyPageSettings(sectionProperties As SectionProperties, pageSettings As WordTableExporter.PageSettings)
        If sectionProperties Is Nothing OrElse pageSettings Is Nothing Then Exit Sub

        Dim pageSize = sectionProperties.GetFirstChild(Of PageSize)()
        If pageSize Is Nothing Then
            pageSize = New PageSize()
            sectionProperties.AddChild(pageSize)
        End If
        Dim width = CUInt(System.Math.Round(pageSettings.PageWidth))
        Dim height = CUInt(System.Math.Round(pageSettings.PageHeight))
        pageSize.Width = width
        pageSize.Height = height
        pageSize.Orient = If(width > height, New EnumValue(Of PageOrientationValues)(PageOrientationValues.Landscape), Nothing)

        If Not pageSettings.OverrideMargins Then Exit Sub

        Dim margin = sectionProperties.GetFirstChild(Of PageMargin)()
        If margin Is Nothing Then
            ' Word requires every margin attribute, so a new element gets the usual header and
            ' footer distance and no gutter.
            margin = New PageMargin() With {.Header = 720UI, .Footer = 720UI, .Gutter = 0UI}
            sectionProperties.AddChild(margin)
        End If
        margin.Top = pageSettings.MarginTop
        margin.Bottom = pageSettings.MarginBottom
        margin.Left = CUInt(System.Math.Max(0, pageSettings.MarginLeft))
        margin.Right = CUInt(System.Math.Max(0, pageSettings.MarginRight))
    End Sub

End Class
