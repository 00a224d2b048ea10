Imports Autodesk.Revit.DB

' This File Contain procesdure using which we can load and maintain the Keynotes Database 
' on to multiple Keytable
'***************************************************************************************
Friend NotInheritable Class KeynotesDatabase
    Private Sub New()
    End Sub

    ' Define the version of the Keynotes Database. E.g. Product Version + timestamp. 
    ' Change this property using  smart versioning scheme of your own choice
    Shared ReadOnly Property CurrentVersion As String
        Get
            ' The version is the current local time in the current culture's format, so it differs
            ' between reads at different times.
            Return Date.Now.ToString
        End Get
    End Property


    ' Valiadte the prersented key.
    ' Having ability to have more than one Key to stores to the same database could add 
    ' another level of complicity/flexibility. For this simple case when data base contains 
    ' keynotes for one table we do not manipulate with it.
    Public Shared Function IsValidDBKey(ByVal key As String) As Boolean
        ' Any key names the one table, so only a missing or empty key is refused.
        Return Not String.IsNullOrEmpty(key)
    End Function

    ' Retrieve keynote entries that compells the provided key
    ' The parameter key indicates keynote table KeyBasedTreeEntriesLoadContent object
    ' ByRef is used for the perfrommance reasons to avoid copy of the entire dataset
    Public Shared Sub LoadKeynoteEntries(ByVal key As String, ByRef entriesContent As KeyBasedTreeEntriesLoadContent)
        Try
            If Not IsValidDBKey(key) Then
                Throw New ArgumentOutOfRangeException("key", key, "The specified key cannot be found in the database")
            End If
            If entriesContent Is Nothing Then Throw New ArgumentNullException("entriesContent")
            ' Records with status "DuplicateWS" or marked deleted never reach the table. A parent
            ' of "Root" makes a top-level entry, and any other parent nests the entry under it.
            For Each rec As cl_kn_NextGenDoc In kn_NextGenDoc
                ' A record that fails to convert is skipped silently so the remaining records
                ' still load.
                Try
                    If rec.KeynoteStatus <> "DuplicateWS" Then
                        If rec.KeynoteDeleted = True Then Continue For
                        If rec.KeynoteParant = "Root" Then
                            entriesContent.AddEntry(New KeynoteEntry(rec.KeynoteNo, rec.KeynoteText))
                        Else
                            entriesContent.AddEntry(New KeynoteEntry(rec.KeynoteNo, rec.KeynoteParant, rec.KeynoteText))
                        End If
                    Else
                        Continue For
                    End If

                Catch ex As System.Exception

                End Try

            Next
        Catch ex As System.Exception
            ' Failures of the key or argument checks are shown here rather than propagated to
            ' Revit.
            MsgBox(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString)
        End Try

    End Sub
End Class
