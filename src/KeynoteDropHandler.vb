' Handles a tree node dropped into Revit: it picks short or long keynote text, keeps the document,
' then posts Revit's built-in keynote command for the type the user selected. The shared flags
' isKeynoteBeingDropped, ShortKeynote and ProcessedUpdaterOnce are set first, and PostCommand only
' queues the command until Execute returns, so the flags are in place when it runs.
Imports System
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports Syncfusion.UI.Xaml.TreeView.Engine
Public Class KeynoteDropHandler
    Implements IDropHandler
    Public user As Boolean = False
    Public editMode As Boolean = False
    Public ShortKeynoteMode As Boolean = False
    Public LongKeyNoteMode As Boolean = False
    Dim processIdol As Boolean = False
    Public doc As UIDocument = Nothing

    Public Sub Execute(document As UIDocument, data As Object) Implements IDropHandler.Execute
        isKeynoteBeingDropped = True
        Dim source = (CType(data, TreeViewNode)).Content
        Dim content = CType(source, NodeData_SpecDetail)
        ' With no second line there is nothing to choose, so short is forced; otherwise a preset
        ' mode skips the modal KeynoteChoice dialog.
        If content.LineTwoText <> "" Then
            If Me.LongKeyNoteMode = False And Me.ShortKeynoteMode = False Then
                Dim frm As New KeynoteChoice(content.Title, content.LineTwoText)
                frm.ShowDialog()
            Else
                If Me.ShortKeynoteMode Then ShortKeynote = True
                ' If both modes are set, this line runs last, so long wins.
                If Me.LongKeyNoteMode Then ShortKeynote = False
            End If
        Else
            ShortKeynote = True
        End If
        ProcessedUpdaterOnce = False
        Me.doc = document
        ' Any other type value posts no command, but the flags above stay set.
        If SharedVM.UserSelectedKNType = "Element" Then
            Dim commandId As RevitCommandId = RevitCommandId.LookupPostableCommandId(PostableCommand.ElementKeynote)
            document.Application.PostCommand(commandId)
        ElseIf SharedVM.UserSelectedKNType = "Material" Then
            Dim commandId As RevitCommandId = RevitCommandId.LookupPostableCommandId(PostableCommand.MaterialKeynote)
            document.Application.PostCommand(commandId)
        ElseIf SharedVM.UserSelectedKNType = "User" Then
            Dim commandId As RevitCommandId = RevitCommandId.LookupPostableCommandId(PostableCommand.UserKeynote)
            document.Application.PostCommand(commandId)
        End If
    End Sub
End Class
