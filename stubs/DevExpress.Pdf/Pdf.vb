' Stand-in for DevExpress.Pdf: only the members that CyviZo calls (Frm_CloudIssue.processPDF/AddURL).
' The words and their boxes come from PdfPig; the link annotations are added and saved with PDFsharp.
Imports System.Drawing
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf.IO
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.WordExtractor
Imports Pig = UglyToad.PdfPig
Imports Sharp = PdfSharp.Pdf

Namespace DevExpress.Pdf

    Public Enum PdfTextSearchStatus
        Found
        NotFound
        Finished
    End Enum

    ''' <summary>Axis-aligned rectangle in PDF user space (origin bottom-left, points).</summary>
    Public Class PdfRectangle
        Public ReadOnly Property Left As Double
        Public ReadOnly Property Bottom As Double
        Public ReadOnly Property Right As Double
        Public ReadOnly Property Top As Double

        Public Sub New(left As Double, bottom As Double, right As Double, top As Double)
            Me.Left = left : Me.Bottom = bottom : Me.Right = right : Me.Top = top
        End Sub

        Public ReadOnly Property Width As Double
            Get
                Return Right - Left
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Top - Bottom
            End Get
        End Property
    End Class

    ''' <summary>Rectangle of found text: (Left, Top) is its top-left corner, Angle its counterclockwise rotation in radians.</summary>
    Public Class PdfOrientedRectangle
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property Angle As Double
        Public Property BoundingRectangle As PdfRectangle
    End Class

    Public Class PdfPageTreeObject
        Public Property CropBox As PdfRectangle
    End Class

    Public Class PdfPage
        Inherits PdfPageTreeObject
        Friend Index As Integer
    End Class

    Public Class PdfTextSearchParameters
        Public Property CaseSensitive As Boolean
        Public Property WholeWords As Boolean
    End Class

    Public Class PdfTextSearchResults
        Public Property Status As PdfTextSearchStatus
        Public Property Page As PdfPage
        Public Property Rectangles As IList(Of PdfOrientedRectangle) = New List(Of PdfOrientedRectangle)
    End Class

    Public Class PdfDocumentProcessor
        Implements IDisposable
        Private _pig As Pig.PdfDocument
        Friend Doc As Sharp.PdfDocument
        Private _pages As List(Of PdfPage)
        Private ReadOnly _words As New Dictionary(Of Integer, IList(Of Pig.Content.Word))
        Private _searchKey As String
        Private _hits As List(Of PdfTextSearchResults)
        Private _next As Integer

        ''' <summary>Reads the whole file into memory, so SaveDocument may write over the same path.</summary>
        Public Sub LoadDocument(path As String)
            Dispose()
            Dim bytes = File.ReadAllBytes(path)
            _pig = Pig.PdfDocument.Open(bytes)
            Doc = PdfReader.Open(New MemoryStream(bytes), PdfDocumentOpenMode.Modify)
            _pages = New List(Of PdfPage)
            For i = 1 To _pig.NumberOfPages
                Dim b = _pig.GetPage(i).CropBox.Bounds
                _pages.Add(New PdfPage With {.Index = i - 1, .CropBox = New PdfRectangle(b.Left, b.Bottom, b.Right, b.Top)})
            Next
        End Sub

        ''' <summary>Returns the next occurrence of the text on each call with the same text and parameters.</summary>
        Public Function FindText(text As String, parameters As PdfTextSearchParameters) As PdfTextSearchResults
            Dim key = text & ChrW(0) & parameters.CaseSensitive & parameters.WholeWords
            If key <> _searchKey OrElse _hits Is Nothing Then
                _searchKey = key : _next = 0 : _hits = Search(text, parameters)
            End If
            If _next < _hits.Count Then
                _next += 1
                Return _hits(_next - 1)
            End If
            Dim status = If(_hits.Count = 0, PdfTextSearchStatus.NotFound, PdfTextSearchStatus.Finished)
            _hits = Nothing
            Return New PdfTextSearchResults With {.Status = status}
        End Function

        Private Function Search(text As String, p As PdfTextSearchParameters) As List(Of PdfTextSearchResults)
            Dim hits As New List(Of PdfTextSearchResults)
            If String.IsNullOrEmpty(text) Then Return hits
            Dim cmp = If(p.CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For Each page In _pages
                If Not _words.ContainsKey(page.Index) Then _words(page.Index) = _pig.GetPage(page.Index + 1).GetWords(NearestNeighbourWordExtractor.Instance).ToList()
                For Each w In _words(page.Index)
                    ' Matches are searched inside one extracted word at a time, so a phrase that
                    ' crosses a word break (for example text with a space in it) is never found
                    ' and each hit has exactly one rectangle, unlike DevExpress FindText, which
                    ' matches phrases across words and can return several rectangles for one hit.
                    Dim at = w.Text.IndexOf(text, cmp)
                    While at >= 0
                        ' A whole word may only have punctuation or symbols glued on either side.
                        If Not p.WholeWords OrElse (IsGlue(w.Text.Substring(0, at)) AndAlso IsGlue(w.Text.Substring(at + text.Length))) Then
                            Dim r As New PdfTextSearchResults With {.Status = PdfTextSearchStatus.Found, .Page = page}
                            r.Rectangles.Add(Box(w, at, text.Length))
                            hits.Add(r)
                        End If
                        at = w.Text.IndexOf(text, at + 1, cmp)
                    End While
                Next
            Next
            Return hits
        End Function

        Private Shared Function IsGlue(s As String) As Boolean
            Return s.All(Function(c) Char.IsPunctuation(c) OrElse Char.IsSymbol(c))
        End Function

        ''' <summary>Box of the letters that make up characters start..start+length-1 of the word, in the word's direction.</summary>
        Private Shared Function Box(w As Pig.Content.Word, start As Integer, length As Integer) As PdfOrientedRectangle
            Dim deg = w.BoundingBox.Rotation
            If Math.Abs(deg) < 0.000001 Then deg = 0
            Dim a = deg * Math.PI / 180, cos = Math.Cos(a), sin = Math.Sin(a)
            Dim minU = Double.MaxValue, maxU = Double.MinValue, minV = Double.MaxValue, maxV = Double.MinValue
            Dim pos = 0
            For Each l In w.Letters
                If pos + l.Value.Length > start AndAlso pos < start + length Then
                    Dim b = l.BoundingBox
                    For Each pt In {b.TopLeft, b.TopRight, b.BottomLeft, b.BottomRight}
                        Dim u = pt.X * cos + pt.Y * sin, v = -pt.X * sin + pt.Y * cos
                        minU = Math.Min(minU, u) : maxU = Math.Max(maxU, u) : minV = Math.Min(minV, v) : maxV = Math.Max(maxV, v)
                    Next
                End If
                pos += l.Value.Length
            Next
            Dim xs = {minU * cos - maxV * sin, maxU * cos - maxV * sin, minU * cos - minV * sin, maxU * cos - minV * sin}
            Dim ys = {minU * sin + maxV * cos, maxU * sin + maxV * cos, minU * sin + minV * cos, maxU * sin + minV * cos}
            Return New PdfOrientedRectangle With {.Left = xs(0), .Top = ys(0), .Width = maxU - minU, .Height = maxV - minV, .Angle = a,
                .BoundingRectangle = New PdfRectangle(xs.Min, ys.Min, xs.Max, ys.Max)}
        End Function

        Public Function CreateGraphics() As PdfGraphics
            Return New PdfGraphics(Me)
        End Function

        Public Sub SaveDocument(path As String)
            Doc.Save(path)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _pig?.Dispose() : _pig = Nothing
            Doc?.Dispose() : Doc = Nothing
            _words.Clear() : _hits = Nothing : _searchKey = Nothing
        End Sub
    End Class

    ''' <summary>Collects links in page units (top-left origin, y down from CropBox.Height) and adds them to a page.</summary>
    Public Class PdfGraphics
        Implements IDisposable
        Private ReadOnly _owner As PdfDocumentProcessor
        Private ReadOnly _links As New List(Of KeyValuePair(Of RectangleF, Uri))

        Friend Sub New(owner As PdfDocumentProcessor)
            _owner = owner
        End Sub

        Public Sub AddLinkToUri(rect As RectangleF, uri As Uri)
            _links.Add(New KeyValuePair(Of RectangleF, Uri)(rect, uri))
        End Sub

        ''' <summary>Adds the collected links to the page as URI link annotations; dpi gives the units per inch of the rectangles.</summary>
        Public Sub AddToPageForeground(page As PdfPage, dpiX As Single, dpiY As Single)
            Dim sx = 72 / dpiX, sy = 72 / dpiY, h = page.CropBox.Height
            Dim target = _owner.Doc.Pages(page.Index)
            For Each link In _links
                Dim r = link.Key
                target.AddWebLink(New Sharp.PdfRectangle(New XPoint(r.Left * sx, h - r.Bottom * sy), New XPoint(r.Right * sx, h - r.Top * sy)), link.Value.OriginalString)
            Next
            _links.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _links.Clear()
        End Sub
    End Class

End Namespace
