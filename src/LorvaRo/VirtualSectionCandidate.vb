''' <summary>
''' Описание кандидата, который можно применить к абстрактному подразделу-вместилищу
''' или вместимому разделу с общим архивом.
''' </summary>
Public NotInheritable Class VirtualSectionCandidate

    ''' <summary>
    ''' Идентификатор абстрактного подраздела-вместилища или вместимого раздела с общим архивом.
    ''' </summary>
    Public Property NodeId As String = ""

    ''' <summary>
    ''' Идентификатор родительского узла.
    ''' </summary>
    Public Property ParentNodeId As String = ""

    ''' <summary>
    ''' Конечный номер раздела из EAES mapping.
    ''' </summary>
    Public Property SectionNumber As String = ""

    ''' <summary>
    ''' Код EAES-документа/папки.
    ''' </summary>
    Public Property EaesDocCode As String = ""

    ''' <summary>
    ''' Имя папки EAES.
    ''' </summary>
    Public Property EaesFolderName As String = ""

    ''' <summary>
    ''' Вычисленный DefaultId раздела.
    ''' </summary>
    Public Property DefaultId As String = ""

    ''' <summary>
    ''' Ключ шаблона по номеру раздела.
    ''' </summary>
    Public Property TemplateKey As String = ""

    ''' <summary>
    ''' Отображаемое имя раздела в дереве.
    ''' </summary>
    Public Property DisplayName As String = ""

    ''' <summary>
    ''' Контракт требуемых атрибутов раздела.
    ''' </summary>
    Public Property Attributes As String = ""

    ''' <summary>
    ''' Blank parts are skipped. For example, "3.2" and "Control" give "3.2 Control", and a blank
    ''' number gives just the name.
    ''' </summary>
    Public ReadOnly Property SectionDisplayText As String
        Get
            Return String.Join(" ", {SectionNumber, DisplayName}.Where(Function(value) Not String.IsNullOrWhiteSpace(value))).Trim()
        End Get
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            Dim sectionText = SectionDisplayText
            If String.IsNullOrWhiteSpace(Attributes) Then
                Return sectionText
            End If

            ' Attributes are appended after an em dash only when they are non-blank.
            Return sectionText & " — " & Attributes
        End Get
    End Property

    ''' <summary>
    ''' Text shown for this object wherever it is converted to a string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DisplayText
    End Function
End Class
