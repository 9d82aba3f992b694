''' <summary>
''' Describes table columns and collects them in named groups. ColumnHeader holds a column's group
''' title, caption, kind, width settings and optional image, plus two StringFormat objects: one for
''' the caption and one for cell content. HeaderCollection creates headers for whichever group name
''' was last given to SetCurrentName. It numbers each new header one past those already under that
''' name, so a group's ColumnIndex values run 1, 2, 3 in the order they were added. GetHeadersNamed
''' reads a group back in that numbered order. SetCurrentName must come before any Add call, and
''' SetDefaultImage before AddCheckHeader.
''' </summary>
Public Class ColumnHeader

    'イメージを挿すことができる

    Enum HeaderKind
        Text = 0
        Caption = 1
        Numeric = 2
        Picture = 3
        Marker = 4
    End Enum

    Private titleText As String
    Private captionText As String
    Private columnNo As Integer
    Private columnWidth As Integer
    Private columnOffset As Integer
    Private columnMaxWidth As Integer
    ''' <summary>
    ''' Caption text is laid out with this format, which the constructor centers vertically, while
    ''' contentFormat keeps the StringFormat defaults.
    ''' </summary>
    Private captionFormat As Drawing.StringFormat
    Private contentFormat As Drawing.StringFormat
    Private kindValue As HeaderKind
    ''' <summary>
    ''' Set only through SetImage; a header that never gets one returns Nothing from GetImage.
    ''' </summary>
    Private headerImage As Drawing.Bitmap 'イメージならば

    Public Sub New()
        captionFormat = New Drawing.StringFormat
        contentFormat = New Drawing.StringFormat
        '基本設定
        captionFormat.LineAlignment = Drawing.StringAlignment.Center
    End Sub


    Public Function GetImage() As Drawing.Bitmap
        GetImage = headerImage
    End Function

    Public Sub SetImage(ByRef image As Drawing.Bitmap)
        headerImage = image
    End Sub


    Public Property Kind() As HeaderKind
        Get
            Kind = kindValue
        End Get
        Set(ByVal value As HeaderKind)
            kindValue = value
        End Set
    End Property

    ''' <summary>
    ''' Maps onto contentFormat, the layout for cell content; CaptionAlignment maps onto
    ''' captionFormat instead.
    ''' </summary>
    Public Property Alignment() As Drawing.StringAlignment
        Get
            Alignment = contentFormat.Alignment
        End Get
        Set(ByVal value As Drawing.StringAlignment)
            contentFormat.Alignment = value
        End Set
    End Property

    Public Property CaptionAlignment() As Drawing.StringAlignment
        Get
            CaptionAlignment = captionFormat.Alignment
        End Get
        Set(ByVal value As Drawing.StringAlignment)
            captionFormat.Alignment = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Title = titleText
        End Get
        Set(ByVal value As String)
            titleText = value

        End Set
    End Property

    Public Property Caption() As String
        Get
            Caption = captionText
        End Get
        Set(ByVal value As String)
            captionText = value

        End Set
    End Property

    ''' <summary>
    ''' One-based position among the headers sharing the same Title, assigned by HeaderCollection;
    ''' GetHeadersNamed relies on these numbers to order a group.
    ''' </summary>
    Public Property ColumnIndex() As Integer
        Get
            ColumnIndex = columnNo
        End Get
        Set(ByVal value As Integer)
            columnNo = value

        End Set
    End Property

    Public Property Width() As Integer
        Get
            Width = columnWidth
        End Get
        Set(ByVal value As Integer)
            columnWidth = value

        End Set
    End Property

    ''' <summary>
    ''' Only the numeric-header builders in HeaderCollection set this, so other kinds keep 0.
    ''' </summary>
    Public Property Offset() As Integer
        Get
            Offset = columnOffset
        End Get
        Set(ByVal value As Integer)
            columnOffset = value

        End Set
    End Property

    Public Property MaxWidth() As Integer
        Get
            MaxWidth = columnMaxWidth
        End Get
        Set(ByVal value As Integer)
            columnMaxWidth = value
        End Set
    End Property

End Class

Public Class HeaderCollection

    ''' <summary>
    ''' A VB Collection holding the headers of all groups together, keyed "Header0", "Header1" and
    ''' so on.
    ''' </summary>
    Private headers As New Collection
    Private currentName As String
    ''' <summary>
    ''' Counts successful adds only, since skipped adds exit before the increment, so keys stay
    ''' unique.
    ''' </summary>
    Private headerCount As Integer = 0
    Private defaultImage As Drawing.Bitmap
    ''' <summary>
    ''' Width given to check headers; it stays 20 until SetDefaultImage changes it.
    ''' </summary>
    Private defaultImageSize As Integer = 20

    Public Sub SetDefaultImage(ByRef image As Drawing.Bitmap, Optional ByVal size As Integer = 20)
        defaultImage = image
        defaultImageSize = size
    End Sub

    Public Sub SetCurrentName(ByVal name As String)
        currentName = name
    End Sub

    ''' <summary>
    ''' Check headers use the default image and size from SetDefaultImage and have no caption.
    ''' </summary>
    Public Sub AddCheckHeader()
        Dim header As New ColumnHeader
        ' In VB an unset (Nothing) string also equals "", so every Add method quietly does nothing
        ' until SetCurrentName has given a non-empty name.
        If currentName = "" Then
            Exit Sub
        End If
        With header
            .Title = currentName
            ' Check headers are stored with kind Caption, taking the default image and size as
            ' they stand at the time of this call.
            .Kind = ColumnHeader.HeaderKind.Caption
            ' Numbers the header after those already under this name: with two "Orders" headers
            ' present, this one becomes 3.
            .ColumnIndex = CountHeaders(currentName) + 1
            .Caption = ""
            .Width = defaultImageSize
            .SetImage(defaultImage)
        End With
        headers.Add(header, "Header" & headerCount)
        headerCount = headerCount + 1
    End Sub

    Public Sub AddTextHeader(ByVal caption As String, ByVal width As Integer, ByVal alignment As Drawing.StringAlignment)
        Dim header As New ColumnHeader
        If currentName = "" Then
            Exit Sub
        End If
        With header
            .Title = currentName
            .Kind = ColumnHeader.HeaderKind.Text
            .ColumnIndex = CountHeaders(currentName) + 1
            ' The alignment argument goes to the caption format here, as in both numeric builders;
            ' only AddImageHeader also sets the content Alignment.
            .CaptionAlignment = alignment
            .Caption = caption
            .Width = width
        End With
        headers.Add(header, "Header" & headerCount)
        headerCount = headerCount + 1
    End Sub

    Public Sub AddNumericHeader(ByVal caption As String, ByVal width As Integer, ByVal alignment As Drawing.StringAlignment)
        Dim header As New ColumnHeader
        If currentName = "" Then
            Exit Sub
        End If
        With header
            .Title = currentName
            .Kind = ColumnHeader.HeaderKind.Numeric
            .ColumnIndex = CountHeaders(currentName) + 1
            .CaptionAlignment = alignment
            .Caption = caption
            .Width = width
            ' This overload fixes MaxWidth at 100 and Offset at 0, while the five-argument
            ' overload lets the caller choose both.
            .MaxWidth = 100
            .Offset = 0
        End With
        headers.Add(header, "Header" & headerCount)
        headerCount = headerCount + 1
    End Sub

    Public Sub AddImageHeader(ByVal caption As String, ByVal width As Integer, ByRef image As Drawing.Bitmap, ByVal alignment As Drawing.StringAlignment, ByVal captionAlignment As Drawing.StringAlignment, ByVal maxWidth As Integer)
        Dim header As New ColumnHeader
        If currentName = "" Then
            Exit Sub
        End If
        With header
            .Title = currentName
            .Kind = ColumnHeader.HeaderKind.Picture
            .ColumnIndex = CountHeaders(currentName) + 1
            .Caption = caption
            .Width = width
            .Alignment = alignment
            .CaptionAlignment = captionAlignment
            .MaxWidth = maxWidth
            .SetImage(image)
        End With
        headers.Add(header, "Header" & headerCount)
        headerCount = headerCount + 1
    End Sub

    Public Sub AddNumericHeader(ByVal caption As String, ByVal width As Integer, ByVal alignment As Drawing.StringAlignment, ByVal maxWidth As Integer, ByVal offset As Integer)
        Dim header As New ColumnHeader
        If currentName = "" Then
            Exit Sub
        End If
        With header
            .Title = currentName
            .Kind = ColumnHeader.HeaderKind.Numeric
            .ColumnIndex = CountHeaders(currentName) + 1
            .CaptionAlignment = alignment
            .Caption = caption
            .Width = width
            .MaxWidth = maxWidth
            .Offset = offset
        End With
        headers.Add(header, "Header" & headerCount)
        headerCount = headerCount + 1
    End Sub

    ''' <summary>
    ''' Marker headers get only a title, index and caption, so width and formats keep their
    ''' defaults.
    ''' </summary>
    Public Sub AddMarkerHeader(ByVal caption As String)
        Dim header As New ColumnHeader
        If currentName = "" Then
            Exit Sub
        End If
        With header
            .Title = currentName
            .Kind = ColumnHeader.HeaderKind.Marker
            .ColumnIndex = CountHeaders(currentName) + 1
            .Caption = caption
        End With
        headers.Add(header, "Header" & headerCount)
        headerCount = headerCount + 1
    End Sub

    ''' <summary>
    ''' Counts the group first, then for each index from 1 to that count takes the first header, in
    ''' adding order, with that Title and ColumnIndex. Result keys are "header1", "header2" and so
    ''' on, so items come back in column order whatever order they were added in. An index with no
    ''' match is skipped, which leaves the result shorter than the count.
    ''' </summary>
    Public Function GetHeadersNamed(ByVal name As String) As Collection
        Dim found As Integer = 0
        Dim result As New Collection
        For Each header As ColumnHeader In headers
            If header.Title = name Then
                found = found + 1
            End If
        Next
        Dim candidate As ColumnHeader
        For i As Integer = 1 To found
            For Each candidate In headers
                If candidate.Title = name AndAlso candidate.ColumnIndex = i Then
                    result.Add(candidate, "header" & i)
                    Exit For
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Does a linear scan comparing titles with VB's = operator, so Nothing and "" count as the
    ''' same title.
    ''' </summary>
    Public Function CountHeaders(ByVal name As String) As Integer
        Dim count As Integer = 0
        Dim header As ColumnHeader
        For Each header In headers
            If header.Title = name Then
                count = count + 1
            End If
        Next
        Return count
    End Function

End Class
