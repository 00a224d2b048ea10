' Stand-in for Revit (Autodesk.Revit.UI applications and documents): only the members that CyviZo
' calls, plus the host's side on UIControlledApplication (Idle, RaiseDialogBoxShowing, ExecuteCommand).
' UI state (events, panes, bindings, ribbon) belongs to the session's Application, so every
' UIApplication made from it shares it.
Imports System.Runtime.CompilerServices
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Events

Namespace Autodesk.Revit.UI

    Public Enum Result
        Failed = -1
        Succeeded = 0
        Cancelled = 1
    End Enum

    Public Interface IExternalApplication
        Function OnStartup(application As UIControlledApplication) As Result
        Function OnShutdown(application As UIControlledApplication) As Result
    End Interface

    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
    End Interface

    Public Interface IExternalEventHandler
        Sub Execute(app As UIApplication)
        Function GetName() As String
    End Interface

    Public Interface IDropHandler
        Sub Execute(document As UIDocument, data As Object)
    End Interface

    Public Class ExternalCommandData
        Public Property Application As UIApplication
    End Class

    Public Class ElementSet
    End Class

    Friend NotInheritable Class UISession
        Private Shared ReadOnly sessions As New ConditionalWeakTable(Of Application, UISession)
        Friend Shared Function [Of](app As Application) As UISession
            Return sessions.GetValue(app, Function(a) New UISession())
        End Function
        Friend Idling As EventHandler(Of IdlingEventArgs)
        Friend DialogBoxShowing As EventHandler(Of DialogBoxShowingEventArgs)
        Friend ReadOnly Panes As New Dictionary(Of Guid, DockablePane)
        Friend ReadOnly Bindings As New Dictionary(Of String, AddInCommandBinding)
        Friend ReadOnly Posted As New List(Of RevitCommandId)
        Friend ReadOnly Tabs As New Dictionary(Of String, List(Of RibbonPanel))
    End Class

    ''' <summary>What an add-in gets at start-up. The host creates it for its Application.</summary>
    Public Class UIControlledApplication
        Private ReadOnly app As Application
        Private ReadOnly session As UISession

        Public Sub New(application As Application)
            app = application
            session = UISession.Of(application)
            ControlledApplication = New ControlledApplication(application)
        End Sub

        Public ReadOnly Property ControlledApplication As ControlledApplication

        Public Custom Event DialogBoxShowing As EventHandler(Of DialogBoxShowingEventArgs)
            AddHandler(value As EventHandler(Of DialogBoxShowingEventArgs))
                session.DialogBoxShowing = CType([Delegate].Combine(session.DialogBoxShowing, value), EventHandler(Of DialogBoxShowingEventArgs))
            End AddHandler
            RemoveHandler(value As EventHandler(Of DialogBoxShowingEventArgs))
                session.DialogBoxShowing = CType([Delegate].Remove(session.DialogBoxShowing, value), EventHandler(Of DialogBoxShowingEventArgs))
            End RemoveHandler
            RaiseEvent(sender As Object, e As DialogBoxShowingEventArgs)
            End RaiseEvent
        End Event

        Public Custom Event Idling As EventHandler(Of IdlingEventArgs)
            AddHandler(value As EventHandler(Of IdlingEventArgs))
                session.Idling = CType([Delegate].Combine(session.Idling, value), EventHandler(Of IdlingEventArgs))
            End AddHandler
            RemoveHandler(value As EventHandler(Of IdlingEventArgs))
                session.Idling = CType([Delegate].Remove(session.Idling, value), EventHandler(Of IdlingEventArgs))
            End RemoveHandler
            RaiseEvent(sender As Object, e As IdlingEventArgs)
            End RaiseEvent
        End Event

        ''' <summary>Throws when the tab already exists.</summary>
        Public Sub CreateRibbonTab(tabName As String)
            If session.Tabs.ContainsKey(tabName) Then Throw New ArgumentException("The tab already exists.")
            session.Tabs.Add(tabName, New List(Of RibbonPanel))
        End Sub

        ''' <summary>Throws when the tab does not exist.</summary>
        Public Function CreateRibbonPanel(tabName As String, panelName As String) As RibbonPanel
            If Not session.Tabs.ContainsKey(tabName) Then Throw New ArgumentException("The tab does not exist.")
            Dim p As New RibbonPanel(panelName)
            session.Tabs(tabName).Add(p)
            Return p
        End Function

        ''' <summary>A panel on the Add-Ins tab.</summary>
        Public Function CreateRibbonPanel(panelName As String) As RibbonPanel
            If Not session.Tabs.ContainsKey("Add-Ins") Then session.Tabs.Add("Add-Ins", New List(Of RibbonPanel))
            Return CreateRibbonPanel("Add-Ins", panelName)
        End Function

        Public Function GetRibbonPanels(tabName As String) As List(Of RibbonPanel)
            Return New List(Of RibbonPanel)(session.Tabs(tabName))
        End Function

        ''' <summary>Host side: Revit goes idle. Runs the raised external events (handler.Execute),
        ''' then the posted commands (ExecuteCommand), then raises Idling.</summary>
        Public Sub Idle()
            Dim ui As New UIApplication(app)
            For Each ev In ExternalEvent.TakePending()
                ev.Handler.Execute(ui)
            Next
            Dim posted = session.Posted.ToList()
            session.Posted.Clear()
            For Each c In posted
                ExecuteCommand(c)
            Next
            session.Idling?.Invoke(ui, New IdlingEventArgs())
        End Sub

        ''' <summary>Host side: the user runs a command. Its binding's BeforeExecuted handlers run first;
        ''' returns False when one of them cancelled it.</summary>
        Public Function ExecuteCommand(commandId As RevitCommandId) As Boolean
            Dim b As AddInCommandBinding = Nothing
            If Not session.Bindings.TryGetValue(commandId.Name, b) Then Return True
            Dim args As New BeforeExecutedEventArgs(app.ActiveDocument)
            b.OnBeforeExecuted(New UIApplication(app), args)
            Return Not args.Cancel
        End Function

        ''' <summary>Host side: Revit is about to show a dialog; returns the result a handler chose
        ''' with OverrideResult (0 when none did).</summary>
        Public Function RaiseDialogBoxShowing(dialogId As String) As Integer
            Dim args As New DialogBoxShowingEventArgs(dialogId)
            session.DialogBoxShowing?.Invoke(New UIApplication(app), args)
            Return args.Result
        End Function
    End Class

    Public Class UIApplication
        Private ReadOnly session As UISession

        Public Sub New(application As Application)
            Me.Application = application
            session = UISession.Of(application)
        End Sub

        Public ReadOnly Property Application As Application

        ''' <summary>The Application's active document, or Nothing.</summary>
        Public ReadOnly Property ActiveUIDocument As UIDocument
            Get
                Return If(Application.ActiveDocument Is Nothing, Nothing, New UIDocument(Application.ActiveDocument))
            End Get
        End Property

        ''' <summary>Calls the provider's SetupDockablePane; throws when the id is already registered.</summary>
        Public Sub RegisterDockablePane(id As DockablePaneId, title As String, provider As IDockablePaneProvider)
            If session.Panes.ContainsKey(id.Guid) Then Throw New ArgumentException("A pane with this id is already registered.")
            Dim data As New DockablePaneProviderData()
            provider.SetupDockablePane(data)
            session.Panes.Add(id.Guid, New DockablePane(id, title, data))
        End Sub

        ''' <summary>Found by GUID value; throws when the pane is unknown.</summary>
        Public Function GetDockablePane(id As DockablePaneId) As DockablePane
            Dim p As DockablePane = Nothing
            If Not session.Panes.TryGetValue(id.Guid, p) Then Throw New InvalidOperationException("The dockable pane has not been registered.")
            Return p
        End Function

        ''' <summary>Throws when the command is already bound.</summary>
        Public Function CreateAddInCommandBinding(revitCommandId As RevitCommandId) As AddInCommandBinding
            If session.Bindings.ContainsKey(revitCommandId.Name) Then Throw New InvalidOperationException("The command is already bound.")
            Dim b As New AddInCommandBinding(revitCommandId)
            session.Bindings.Add(revitCommandId.Name, b)
            Return b
        End Function

        ''' <summary>Queues the command; it runs at the next Idle.</summary>
        Public Sub PostCommand(commandId As RevitCommandId)
            session.Posted.Add(commandId)
        End Sub

        ' Subscribed to by the palette; this stand-in's host never raises them.
        Public Event ViewActivated As EventHandler(Of ViewActivatedEventArgs)
        Public Event ThemeChanged As EventHandler(Of ThemeChangedEventArgs)

        Public Custom Event Idling As EventHandler(Of IdlingEventArgs)
            AddHandler(value As EventHandler(Of IdlingEventArgs))
                session.Idling = CType([Delegate].Combine(session.Idling, value), EventHandler(Of IdlingEventArgs))
            End AddHandler
            RemoveHandler(value As EventHandler(Of IdlingEventArgs))
                session.Idling = CType([Delegate].Remove(session.Idling, value), EventHandler(Of IdlingEventArgs))
            End RemoveHandler
            RaiseEvent(sender As Object, e As IdlingEventArgs)
            End RaiseEvent
        End Event
    End Class

    Public Class UIDocument
        Public Sub New(document As Document)
            Me.Document = document
        End Sub
        Public ReadOnly Property Document As Document
        Public ReadOnly Property Application As UIApplication
            Get
                Return New UIApplication(Document.Application)
            End Get
        End Property
    End Class

End Namespace
