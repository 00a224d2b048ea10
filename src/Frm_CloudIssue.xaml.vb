' Takes a cloud snapshot through the view model, then adds hyperlinks over keynote text in one PDF
' or in each PDF of a folder. The Continue flag follows the name and path boxes. Once
' generateSnapshot succeeds, snapshotID is set and processPDFs gathers keynote keys from the
' active Revit document. It keeps those that start with a selected worksection number and passes
' the list to processPDF for each file. processPDF links every found key to snapshotID plus the
' matching KeynoteURL, saves over the file, and records any failure in pdfFailed, which run
' reports through cloudIssueSucess.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Drawing
Imports Autodesk.Revit.DB
Imports DevExpress.Pdf
Imports DevExpress.Spreadsheet
Imports MasterKey2022

Public Class Frm_CloudIssue
    Private _VM As VM_CloudIssue
    ''' <summary>
    ''' Set only in Button_Click_1, after a successful snapshot, from pdfFailed; run returns it.
    ''' </summary>
    Dim cloudIssueSucess As Boolean = False
    ''' <summary>
    ''' Set by either PDF method whenever it catches an exception; read once all processing has
    ''' finished.
    ''' </summary>
    Dim pdfFailed As Boolean = False
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim vm = TryCast(DataContext, VM_CloudIssue)
        If vm IsNot Nothing Then _VM = vm

        ' Collapsed height; CheckEdit_Checked raises it to 946 and CheckEdit_Unchecked restores
        ' this value.
        Height = 830
    End Sub

    Public Function run() As Boolean
        Me.ShowDialog()
        ' Stays False when the dialog is cancelled or closed without finishing, or a PDF failed.
        Return cloudIssueSucess
    End Function
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub txtBoxs_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Continue is enabled only when a name is present and the path names an existing file or
        ' folder, e.g. a name with a path to a deleted file disables it. With non-short-circuit
        ' And/Or, every check runs.
        If (txtCloudIssueName.Text <> "" And IO.File.Exists(txtFilePath.Text)) Or (txtCloudIssueName.Text <> "" And IO.Directory.Exists(txtFilePath.Text)) Then
            _VM.BtnContinue = True
        Else
            _VM.BtnContinue = False
        End If
    End Sub

    Private Sub CheckEdit_Checked(sender As Object, e As RoutedEventArgs)
        Height = 946
    End Sub

    Private Sub CheckEdit_Unchecked(sender As Object, e As RoutedEventArgs)
        Height = 830
    End Sub

    Private Sub Label_MouseDown(sender As Object, e As MouseButtonEventArgs)
        MessageBox.Show("MasterKey Cloud Issue – Takes a snapshot of your current specification content and then links that to the nominated pdf drawing set. All keynotes in the pdf drawing set will be hyperlinked through this process to an online specification." & vbNewLine & vbNewLine & "Selecting the keynote text in the cloud issue linked drawing set will take the user to this specification, directly to the specific clause it relates to." & vbNewLine & vbNewLine & "Now constructors and consultants can go from the drawings to the specification clause content in one click. They can then access all of the specification content you nominate in this process below.", "MasterKey 3", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub processPDFs(path As String, isFile As Boolean)
        Try
            Logger("In processPDFs")
            ' Stored before any Revit or PDF work, so it is set even if collection fails.
            SnapShotPDFPath = path

            Dim catFilter = New ElementCategoryFilter(BuiltInCategory.OST_KeynoteTags)
            ' Collects only keynote tag instances, not their types, from the active document.
            Dim knElements = New FilteredElementCollector(SharedUIApplication.ActiveUIDocument.Document).WherePasses(catFilter).WhereElementIsNotElementType().ToElements()
            Dim knNoLstBeingUsed As List(Of String) = New List(Of String)

            For Each e In knElements
                Dim key As Parameter = e.Parameter(BuiltInParameter.KEY_VALUE)
                ' Tags whose key reads "Orphaned" or "Removed" are not linked.
                If key.AsString() <> "Orphaned" And key.AsString() <> "Removed" Then
                    knNoLstBeingUsed.Add(key.AsString())
                End If

            Next
            ' Deduplicated because one search loop already links every occurrence of a key in a
            ' PDF.
            knNoLstBeingUsed = knNoLstBeingUsed.Distinct.ToList()
            Logger("knNoLstBeingUsed => " & knNoLstBeingUsed.Count.ToString)
            Dim knNoLstBeingUsedAndSelected As List(Of String) = New List(Of String)
            ' Keeps a key when it starts with any selected worksection number, e.g. "04 20 00.A1"
            ' is kept if "04 20 00" is selected. Exit For stops at the first match, so each key is
            ' added once.
            For Each k As String In knNoLstBeingUsed
                For Each WorkSec As WorkSection In _VM.SelectedWorksections
                    If k.StartsWith(WorkSec.Number) Then
                        knNoLstBeingUsedAndSelected.Add(k)
                        Exit For
                    End If
                Next
            Next
            Logger("knNoLstBeingUsedAndSelected => " & knNoLstBeingUsedAndSelected.Count.ToString)
            ' For a folder, only its top-level files with a .pdf extension, in any letter case,
            ' are processed.
            If isFile Then
                Logger("1")
                processPDF(path, knNoLstBeingUsedAndSelected)
            Else
                Logger("2")
                Dim dir = New DirectoryInfo(path)
                For Each fi In dir.GetFiles
                    If fi.Extension.ToLower() = ".pdf" Then
                        processPDF(fi.FullName, knNoLstBeingUsedAndSelected)
                    End If
                Next
            End If

        Catch ex As Exception
            ' An exception here ends the run for all remaining PDFs and marks the issue as failed.
            Logger(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
            pdfFailed = True
        End Try


    End Sub


    Private Sub processPDF(path As String, knNoLstBeingUsedAndSelected As List(Of String))
        Logger("In processPDF2")

        Try
            Using processor As New PdfDocumentProcessor()

                ' Load a document.
                Logger("here")
                processor.LoadDocument(path)
                ' Searches are case-sensitive and whole-word, so a key such as "A1" is not matched
                ' inside "A10".
                Logger("here2")
                ' Create find options.
                Dim searchParameters As New PdfTextSearchParameters() With {
                        .CaseSensitive = True,
                        .WholeWords = True
                    }

                Logger("###knNoLstBeingUsedAndSelected => " & knNoLstBeingUsedAndSelected.Count.ToString)

                Dim iCount As Integer = 1
                ' Links are built in memory and written over the source file only after every key
                ' is handled; an exception before saving leaves that file unchanged.
                For Each keynoteNo In knNoLstBeingUsedAndSelected
                    Logger("Finding Keynote " & keynoteNo & ". - " & iCount.ToString & " of " & knNoLstBeingUsedAndSelected.Count.ToString)

                    Logger("###Processing WOrd => " & keynoteNo)

                    ' Perform the search.
                    Dim findResults As PdfTextSearchResults = processor.FindText(keynoteNo, searchParameters)
                    Logger("### Found? => " & findResults.Status.ToString)
                    ' Add URL for each result found.
                    While findResults.Status = PdfTextSearchStatus.Found
                        Try
                            ' First throws if no row has this key; the catch below skips linking
                            ' this occurrence and the search goes on.
                            Dim matches = From row In kn_NextGenDoc Where row.KeynoteNo = keynoteNo Select row
                            Dim uri = snapshotID & "/" & matches.First.KeynoteURL

                            ' A new graphics object per match is drawn onto the page by AddURL and
                            ' then disposed.
                            Using graphics As PdfGraphics = processor.CreateGraphics()
                                AddURL(graphics, findResults, uri)
                            End Using

                        Catch ex As Exception
                            Logger("Failed with assigning URL to word => " & keynoteNo)
                        End Try
                        findResults = processor.FindText(keynoteNo, searchParameters)
                    End While
                    iCount += 1
                Next
                ' Save the document back to the same file.
                processor.SaveDocument(path)
            End Using
        Catch ex As Exception
            ' A load or save failure ends only this file; processPDFs continues with the next
            ' file.
            Logger(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
            pdfFailed = True
        End Try

    End Sub
    ''' <summary>
    ''' A match can cover several rectangles, and each gets its own link to the same URL before the
    ''' graphics are drawn onto the match's page.
    ''' </summary>
    Public Shared Sub AddURL(graphics As PdfGraphics, result As PdfTextSearchResults, url As String)
        For i As Integer = 0 To result.Rectangles.Count - 1
            Dim pageRectangleWidth As Single = CType(result.Rectangles(i).Width, Single)
            Dim pageRectangleHeight As Single = CType(result.Rectangles(i).Height, Single)

            Dim rectangleF As RectangleF
            ' PDF tops are measured from the page bottom, so y is the crop box height minus top;
            ' with height 842 and top 800, y is 42.
            If result.Rectangles(i).Angle = 0 Then
                ' Create an F-type rectangle from the found text rectangle.
                rectangleF = New RectangleF(New PointF(CType(result.Rectangles(i).Left, Single), CType(result.Page.CropBox.Height, Single) - CType(result.Rectangles(i).Top, Single)), New SizeF(pageRectangleWidth, pageRectangleHeight))
            Else
                ' Create an F-type rectangle from the bounding rectangle if 
                ' text has a rotation angle. 
                rectangleF = ConvertRectangle(result.Page, result.Rectangles(i).BoundingRectangle)
            End If
            graphics.AddLinkToUri(rectangleF, New Uri(url))
        Next i

        ' 72 DPI makes one graphics unit equal one PDF point, so the rectangles above keep their
        ' page coordinates.
        graphics.AddToPageForeground(result.Page, 72, 72)
    End Sub
    'Creates an F-type rectangle based on the given PDF Page and rectangle 
    Private Shared Function ConvertRectangle(page As PdfPage, rect As PdfRectangle) As RectangleF
        ' Applies the same vertical flip to the box that encloses rotated text.
        Return New RectangleF(CType(rect.Left, Single), CType(CType(page, PdfPageTreeObject).CropBox.Height, Single) - CType(rect.Top, Single), CType(rect.Width, Single), CType(rect.Height, Single))
    End Function

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Dim fileDialog As New Forms.OpenFileDialog
        fileDialog.Filter = "PDF Files|*.pdf"
        If fileDialog.ShowDialog = Forms.DialogResult.OK Then
            _VM.PdfPrintSetPath = fileDialog.FileName
        End If

    End Sub
    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        Dim folderDialog As New Forms.FolderBrowserDialog
        If folderDialog.ShowDialog = Forms.DialogResult.OK Then
            _VM.PdfPrintSetPath = folderDialog.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' If the snapshot fails, nothing is processed and the dialog stays open.
    ''' </summary>
    Private Async Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        If Await _VM.generateSnapshot() Then
            ' Must be set before processing, since processPDF builds every link URL from it.
            snapshotID = _VM.snapShotURL
            ' A path cannot be both a file and a folder, so at most one of these branches runs.
            If IO.File.Exists(txtFilePath.Text) Then
                processPDFs(txtFilePath.Text, True)
            End If
            If IO.Directory.Exists(txtFilePath.Text) Then
                processPDFs(txtFilePath.Text, False)
            End If
            ' processPDFs and processPDF log their errors and set pdfFailed, so a failed PDF
            ' is not reported as a successful issue.
            cloudIssueSucess = Not pdfFailed
            Close()
        End If
    End Sub
End Class
