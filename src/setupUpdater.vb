' Registers the tag updater, only when its id is not yet registered, so that it runs whenever a
' keynote tag is added. Errors are logged instead of raised.
Imports Autodesk.Revit.DB

Module setupUpdater
    Public Sub setUpUpdater()
        Try
            Dim KNUpdater As KNTagsUpdater = New KNTagsUpdater
            Dim id As UpdaterId = KNUpdater.GetUpdaterId()
            If Not UpdaterRegistry.IsUpdaterRegistered(id) Then
                UpdaterRegistry.RegisterUpdater(KNUpdater, True)
                ' Marking it optional lets documents open without an updater warning when the
                ' add-in is absent.
                UpdaterRegistry.SetIsUpdaterOptional(id, True)
                Dim f As ElementCategoryFilter = New ElementCategoryFilter(BuiltInCategory.OST_KeynoteTags)
                UpdaterRegistry.AddTrigger(id, f, Element.GetChangeTypeElementAddition())
            End If
        Catch ex As Exception
            Logger(ex.Message.ToString & ex.StackTrace.ToString)
        End Try
    End Sub
End Module
