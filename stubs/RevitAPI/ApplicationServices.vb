' Stand-in for Revit (Autodesk.Revit.ApplicationServices): only the members that CyviZo calls.
' The host's side (constructor, OpenDocument, ActiveDocument, Raise...) is plain public members.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events

Namespace Autodesk.Revit.ApplicationServices

    ''' <summary>The Revit session. The host creates it, opens documents and raises its events.</summary>
    Public Class Application
        ''' <summary>
        ''' VersionNumber is whatever the host passes, "2025" when it passes nothing, whereas Revit
        ''' reports the release that is actually running.
        ''' </summary>
        Public Sub New(Optional username As String = "User", Optional versionNumber As String = "2025")
            Me.Username = username
            Me.VersionNumber = versionNumber
        End Sub

        Public Property Username As String
        Public ReadOnly Property VersionNumber As String
        ''' <summary>Host side: the document the UI shows (UIApplication.ActiveUIDocument).</summary>
        Public Property ActiveDocument As Document

        Public Event DocumentOpening As EventHandler(Of DocumentOpeningEventArgs)
        Public Event DocumentOpened As EventHandler(Of DocumentOpenedEventArgs)
        ''' <summary>
        ''' There is no Raise method for DocumentClosing, so its handlers never run in this stub,
        ''' unlike Revit, which raises it before each document closes.
        ''' </summary>
        Public Event DocumentClosing As EventHandler(Of DocumentClosingEventArgs)
        Public Event ApplicationInitialized As EventHandler(Of ApplicationInitializedEventArgs)
        Public Event DocumentSynchronizedWithCentral As EventHandler(Of DocumentSynchronizedWithCentralEventArgs)
        Public Event FamilyLoadedIntoDocument As EventHandler(Of FamilyLoadedIntoDocumentEventArgs)

        ''' <summary>Host side: opens a new in-memory document (with its ProjectInfo, active view and
        ''' keynote table) and makes it the active one. Raises no event.</summary>
        Public Function OpenDocument(title As String, Optional isFamilyDocument As Boolean = False, Optional isWorkshared As Boolean = False, Optional pathName As String = Nothing) As Document
            Dim doc As New Document(Me, title, isFamilyDocument, isWorkshared, If(pathName, "C:\Revit\" & title & If(isFamilyDocument, ".rfa", ".rvt")))
            ActiveDocument = doc
            Return doc
        End Function

        Public Sub RaiseDocumentOpening(pathName As String)
            RaiseEvent DocumentOpening(Me, New DocumentOpeningEventArgs(pathName))
        End Sub
        Public Sub RaiseDocumentOpened(doc As Document)
            RaiseEvent DocumentOpened(Me, New DocumentOpenedEventArgs(doc))
        End Sub
        ''' <summary>Raised with this Application as the sender, as Revit does.</summary>
        Public Sub RaiseApplicationInitialized()
            RaiseEvent ApplicationInitialized(Me, New ApplicationInitializedEventArgs())
        End Sub
        Public Sub RaiseDocumentSynchronizedWithCentral(doc As Document)
            RaiseEvent DocumentSynchronizedWithCentral(Me, New DocumentSynchronizedWithCentralEventArgs(doc))
        End Sub
        Public Sub RaiseFamilyLoadedIntoDocument(doc As Document, newFamilyId As ElementId)
            RaiseEvent FamilyLoadedIntoDocument(Me, New FamilyLoadedIntoDocumentEventArgs(doc, newFamilyId))
        End Sub
    End Class

    ''' <summary>The application as an add-in sees it at start-up; its events are the Application's.</summary>
    Public Class ControlledApplication
        Private ReadOnly app As Application

        Public Sub New(app As Application)
            Me.app = app
        End Sub

        Public ReadOnly Property VersionNumber As String
            Get
                Return app.VersionNumber
            End Get
        End Property

        Public Custom Event DocumentOpening As EventHandler(Of DocumentOpeningEventArgs)
            AddHandler(value As EventHandler(Of DocumentOpeningEventArgs))
                AddHandler app.DocumentOpening, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of DocumentOpeningEventArgs))
                RemoveHandler app.DocumentOpening, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As DocumentOpeningEventArgs)
            End RaiseEvent
        End Event

        Public Custom Event DocumentOpened As EventHandler(Of DocumentOpenedEventArgs)
            AddHandler(value As EventHandler(Of DocumentOpenedEventArgs))
                AddHandler app.DocumentOpened, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of DocumentOpenedEventArgs))
                RemoveHandler app.DocumentOpened, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As DocumentOpenedEventArgs)
            End RaiseEvent
        End Event

        Public Custom Event ApplicationInitialized As EventHandler(Of ApplicationInitializedEventArgs)
            AddHandler(value As EventHandler(Of ApplicationInitializedEventArgs))
                AddHandler app.ApplicationInitialized, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of ApplicationInitializedEventArgs))
                RemoveHandler app.ApplicationInitialized, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As ApplicationInitializedEventArgs)
            End RaiseEvent
        End Event

        Public Custom Event DocumentSynchronizedWithCentral As EventHandler(Of DocumentSynchronizedWithCentralEventArgs)
            AddHandler(value As EventHandler(Of DocumentSynchronizedWithCentralEventArgs))
                AddHandler app.DocumentSynchronizedWithCentral, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of DocumentSynchronizedWithCentralEventArgs))
                RemoveHandler app.DocumentSynchronizedWithCentral, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As DocumentSynchronizedWithCentralEventArgs)
            End RaiseEvent
        End Event

        Public Custom Event FamilyLoadedIntoDocument As EventHandler(Of FamilyLoadedIntoDocumentEventArgs)
            AddHandler(value As EventHandler(Of FamilyLoadedIntoDocumentEventArgs))
                AddHandler app.FamilyLoadedIntoDocument, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of FamilyLoadedIntoDocumentEventArgs))
                RemoveHandler app.FamilyLoadedIntoDocument, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As FamilyLoadedIntoDocumentEventArgs)
            End RaiseEvent
        End Event
    End Class

End Namespace
