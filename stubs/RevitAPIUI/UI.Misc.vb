' Stand-in for Revit (Autodesk.Revit.UI external events, commands, task dialogs, theme): only the
' members that CyviZo calls, plus the host's side (TaskDialog.NextResult/LastShown).
Imports Autodesk.Revit.UI.Events

Namespace Autodesk.Revit.UI

    Public Enum ExternalEventRequest
        Accepted = 0
        Pending = 1
        Denied = 2
        TimedOut = 3
    End Enum

    ''' <summary>Raise only queues the handler; UIControlledApplication.Idle runs it.</summary>
    Public Class ExternalEvent
        Private Shared ReadOnly pending As New List(Of ExternalEvent)
        Friend ReadOnly Handler As IExternalEventHandler

        Private Sub New(handler As IExternalEventHandler)
            Me.Handler = handler
        End Sub

        Public Shared Function Create(handler As IExternalEventHandler) As ExternalEvent
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            Return New ExternalEvent(handler)
        End Function

        Public Function Raise() As ExternalEventRequest
            SyncLock pending
                If pending.Contains(Me) Then Return ExternalEventRequest.Pending
                pending.Add(Me)
            End SyncLock
            Return ExternalEventRequest.Accepted
        End Function

        Friend Shared Function TakePending() As List(Of ExternalEvent)
            SyncLock pending
                Dim l = pending.ToList()
                pending.Clear()
                Return l
            End SyncLock
        End Function
    End Class

    Public Enum PostableCommand
        ElementKeynote = 1
        MaterialKeynote = 2
        UserKeynote = 3
        KeynotingSettings = 4
    End Enum

    ''' <summary>A command by its internal name; a postable command has the name of the same command.</summary>
    Public Class RevitCommandId
        Private Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String

        Public Shared Function LookupCommandId(name As String) As RevitCommandId
            ' Any non-empty name gives an id here, whereas Revit returns Nothing for a name it
            ' does not know.
            Return If(String.IsNullOrEmpty(name), Nothing, New RevitCommandId(name))
        End Function

        Public Shared Function LookupPostableCommandId(postableCommand As PostableCommand) As RevitCommandId
            Select Case postableCommand
                Case PostableCommand.ElementKeynote : Return New RevitCommandId("ID_KEYNOTE_ELEMENT")
                Case PostableCommand.MaterialKeynote : Return New RevitCommandId("ID_KEYNOTE_MATERIAL")
                Case PostableCommand.UserKeynote : Return New RevitCommandId("ID_KEYNOTE_USER")
                Case Else : Return New RevitCommandId("ID_SETTINGS_KEYNOTING")
            End Select
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is RevitCommandId AndAlso CType(obj, RevitCommandId).Name = Name
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Name.GetHashCode()
        End Function
    End Class

    Public Class AddInCommandBinding
        Friend Sub New(commandId As RevitCommandId)
            RevitCommandId = commandId
        End Sub
        Public ReadOnly Property RevitCommandId As RevitCommandId
        Public Event BeforeExecuted As EventHandler(Of BeforeExecutedEventArgs)
        Friend Sub OnBeforeExecuted(sender As Object, e As BeforeExecutedEventArgs)
            RaiseEvent BeforeExecuted(sender, e)
        End Sub
    End Class

    Public Enum UITheme
        Light = 0
        Dark = 1
    End Enum

    Public NotInheritable Class UIThemeManager
        Private Sub New()
        End Sub
        ''' <summary>
        ''' Always Light here, whereas in Revit it follows the theme the user has chosen.
        ''' </summary>
        Public Shared ReadOnly Property CurrentTheme As UITheme = UITheme.Light
    End Class

    Public Enum TaskDialogIcon
        TaskDialogIconNone = 0
        TaskDialogIconWarning = 1
        TaskDialogIconError = 2
        TaskDialogIconInformation = 3
        TaskDialogIconShield = 4
    End Enum

    <Flags>
    Public Enum TaskDialogCommonButtons
        None = 0
        Ok = 1
        Yes = 2
        No = 4
        Cancel = 8
        Retry = 16
        Close = 32
    End Enum

    Public Enum TaskDialogResult
        None = 0
        Ok = 1
        Cancel = 2
        Retry = 4
        Yes = 6
        No = 7
        Close = 8
    End Enum

    ''' <summary>Show answers the host's NextResult if set, else the DefaultButton (as Enter would),
    ''' else the first common button.</summary>
    Public Class TaskDialog
        Public Sub New(title As String)
            Me.Title = title
        End Sub

        Public Property Title As String
        Public Property TitleAutoPrefix As Boolean = True
        Public Property Id As String
        Public Property MainIcon As TaskDialogIcon
        Public Property MainInstruction As String
        Public Property MainContent As String
        Public Property CommonButtons As TaskDialogCommonButtons
        Public Property DefaultButton As TaskDialogResult

        ''' <summary>Host side: the answer of the next Show (then reset to None).</summary>
        Public Shared Property NextResult As TaskDialogResult
        ''' <summary>Host side: the last dialog shown.</summary>
        Public Shared Property LastShown As TaskDialog

        ''' <summary>Accepted; this stand-in shows no "do not show again" box.</summary>
        Public Sub EnableDoNotShowAgain(dialogId As String, enable As Boolean, text As String)
        End Sub

        ''' <summary>
        ''' Nothing is displayed, unlike Revit's modal dialog; with no NextResult or DefaultButton,
        ''' buttons Yes Or No answer Yes, and Close alone or no buttons answer Close.
        ''' </summary>
        Public Function Show() As TaskDialogResult
            LastShown = Me
            Dim r = NextResult
            NextResult = TaskDialogResult.None
            If r <> TaskDialogResult.None Then Return r
            If DefaultButton <> TaskDialogResult.None Then Return DefaultButton
            For Each b In {TaskDialogCommonButtons.Ok, TaskDialogCommonButtons.Yes, TaskDialogCommonButtons.No, TaskDialogCommonButtons.Cancel, TaskDialogCommonButtons.Retry}
                If CommonButtons.HasFlag(b) Then Return CType([Enum].Parse(GetType(TaskDialogResult), b.ToString()), TaskDialogResult)
            Next
            Return TaskDialogResult.Close
        End Function

        Public Shared Function Show(title As String, mainInstruction As String) As TaskDialogResult
            Return New TaskDialog(title) With {.MainInstruction = mainInstruction, .CommonButtons = TaskDialogCommonButtons.Close}.Show()
        End Function

        Public Shared Function Show(title As String, mainInstruction As String, buttons As TaskDialogCommonButtons) As TaskDialogResult
            Return New TaskDialog(title) With {.MainInstruction = mainInstruction, .CommonButtons = buttons}.Show()
        End Function
    End Class

End Namespace
