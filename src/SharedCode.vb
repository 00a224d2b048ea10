' Shared state and helpers for a Revit add-in that stores keynote data on element types and
' keynote tags and keeps it in step with a loaded specification. Two extensible-storage schemas
' hold the data: one on ProjectInformation for project identity, and one on elements for
' work-section GUID, clause GUID, key value and key text. Each schema must be built before
' Schema.Lookup can find it by the same GUID in the reads and writes below. LoadKnNextGenDoc
' flattens a specification into kn_NextGenDoc, which getKNInfoFromElement, getKNInfoFromTag and
' reconcileElements then search. reconcileElements rewrites the keynote parameters and stored
' entities of elements the current user owns, and the collectors refill the shared
' UnrelatedKNElements list, gated in part by NewReconcileClicked. SharedUIApplication and SharedVM
' must be set before the document and formatting helpers run, since those helpers reach the active
' document and the user's preferences through them.
Imports CyviZo.NS_SpecData
Imports CyviZo.NS_SpecSummary
Imports CyviZo.Cl_SharedData
Imports Newtonsoft.Json
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports DevExpress.Xpf.Core
Imports Syncfusion.UI.Xaml.TreeView.Engine
Imports System.Windows.Media
Imports System.Windows.Forms

Module SharedCode

    ''' <summary>
    ''' Each field below backs a Public property in the Properties region; as module fields there is
    ''' a single copy shared by every caller in the add-in, and no code here locks them.
    ''' </summary>
    Dim vsnapshotID As String = ""
    ''' <summary>
    ''' Flattened keynote records built by LoadKnNextGenDoc, which replaces the whole list;
    ''' getKNInfoFromElement and getKNInfoFromTag search it by KeynoteNo, reconcileElements by
    ''' KeynoteGUID.
    ''' </summary>
    Dim vkn_NextGenDoc As New List(Of cl_kn_NextGenDoc)
    ''' <summary>
    ''' Filled by reconcileElements from GetElementsWithSchema; reconcileElements also updates an
    ''' entry's KeynoteNo whenever it rewrites that element.
    ''' </summary>
    Dim vRevitMKElements As New List(Of cl_ExistingRevitElements)
    ''' <summary>
    ''' Elements carrying a keynote value but no tracked clause GUID; both
    ''' getExistingMKRevitElements overloads clear and refill it.
    ''' </summary>
    Dim vUnrelatedKNElements As New List(Of cl_ExistingUnrelatedKNRevitElements)
    ''' <summary>
    ''' Public and also wrapped by NewReconcileClicked. While True, the rvtDoc overload of
    ''' getExistingMKRevitElements gathers unrelated keynote elements; reconcileElements sets it
    ''' back to False when it finishes.
    ''' </summary>
    Public vNewReconcileClicked As Boolean = False
    ''' <summary>
    ''' Path read by Logger; nothing is logged until it names a file that already exists.
    ''' </summary>
    Dim vjournalFile As String
    Dim vrevitVer As String = "2025"
    Dim vmkAPIAddress As String = "https://keynotes.example"
    Dim _docOpenedStillBeingProcessed As Boolean = False
    Dim _specGUIDHasChanged As Boolean = False
    Dim vLoggedInDomainEmail As String = ""
    Dim vmkServer As IExternalResourceServer
    ''' <summary>
    ''' Identifies the updater that setUpdaterTriggers attaches its trigger to.
    ''' </summary>
    Dim vupdaterId As UpdaterId
    Dim vManRefresh As Boolean = False
    Dim vShortKeynote As Boolean = True
    Dim vdarkTheme As Theme
    Dim vSnapShotPDFPath As String
    Dim vdarkThemeFailed As Boolean = False
    Public vProcessedUpdaterOnce As Boolean = False
    Public vProcessedIdle As Boolean = False
    Public visKeynoteBeingDropped As Boolean = False
    Public vSearching As Boolean = False
    Dim vAuditlstToProcess As New List(Of String)
    ''' <summary>
    ''' Elements that reconcileElements found with no matching keynote record or a deleted one;
    ''' cleared at the start of each reconcile.
    ''' </summary>
    Dim vmkelementsThatNeedAttention As New List(Of cl_ExistingRevitElements)
    ''' <summary>
    ''' The change-spec, reload-spec and audit handlers and their external events are held here
    ''' through the properties below for other code to raise.
    ''' </summary>
    Dim vExtEventHandler_ChangeSpec As IExternalEventHandler
    Dim vextEventChangeSpec As ExternalEvent
    Dim vExtEventHandler_ReloadSpec As IExternalEventHandler
    Dim vExtEventHandler_Audit As IExternalEventHandler
    Dim vextEventReloadSpec As ExternalEvent
    Dim vextEventAudit As ExternalEvent
    ''' <summary>
    ''' The document helpers reach the active document through this, so it must be set before they
    ''' run; get_cDoc turns a missing value into Nothing.
    ''' </summary>
    Dim _sharedUIApplication As UIApplication
    Dim _sharedVM As VM_Main
    Dim _DraggedDropedNode As Syncfusion.UI.Xaml.TreeView.Engine.TreeViewNode = Nothing


    ''' <summary>
    ''' Applies the user's display exceptions in list order, each to the result of the previous one.
    ''' Every case-insensitive match of an exception's text is replaced by the text as stored, so
    ''' its own casing survives the case conversion done in formatCaseString. The precedingChar code
    ''' picks what must come before the match; codes other than "1", "2" and "3" are ignored.
    ''' </summary>
    Function processExclusions(ByVal inputStr As String) As String
        Dim result As String = inputStr

        For Each eKN As KeynoteDisplayException In SharedVM.Mk_Credentials.KeynoteDisplayExceptions
            Dim precedingText As String = eKN.precedingChar
            Dim exceptionText As String = eKN.exceptionText

            ' Case 1: restore the exception's own case where it follows spaces
            If precedingText = "1" Then
                ' Example: with exception "mm", "PIPE 20 MM" becomes "PIPE 20 mm", since a space
                ' precedes "MM" and a word boundary follows it.
                result = Regex.Replace(result, "(?<=\ +)" & exceptionText & "\b", exceptionText, RegexOptions.IgnoreCase)

                ' Case 2: restore the exception's own case where it follows digits
            ElseIf precedingText = "2" Then
                ' Example: with exception "mm", "100MM" becomes "100mm"; "100 MM" is not matched
                ' here because a space, not a digit, comes directly before it.
                result = Regex.Replace(result, "(?<=\d+)" & exceptionText & "\b", exceptionText, RegexOptions.IgnoreCase)

                ' Case 3: restore the exception's own case where it follows capital letters
            ElseIf precedingText = "3" Then
                ' IgnoreCase applies to the look-behind too, so [A-Z] matches letters of either
                ' case, and no word boundary is required after the match. Example: exception "s"
                ' turns "PIPES" into "PIPEs".
                result = Regex.Replace(result, "(?<=\b[A-Z]+)" & exceptionText, exceptionText, RegexOptions.IgnoreCase)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Strips every " [refer spec]" marker, then applies the user's KeynoteDisplayPrefID: 1 keeps
    ''' the text, 2 capitalizes each word, 3 upper-cases, 4 lower-cases and 5 uses
    ''' ConvertToSentenceCase. Those five then pass through processExclusions, while any other id
    ''' returns the stripped text without exceptions applied. No return type is declared, so the
    ''' result is typed Object.
    ''' </summary>
    Function formatCaseString(ByVal str As String)
        ' Or evaluates both sides, and VB treats Nothing as equal to "". Nothing therefore skips
        ' the block and the function returns Nothing, while an empty string still enters and comes
        ' back empty.
        If str IsNot Nothing Or str <> "" Then
            str = str.Replace(" [refer spec]", "")
            Select Case SharedVM.Mk_Credentials.KeynoteDisplayPrefID
                Case 1
                    Return processExclusions(str)
                Case 2
                    ' the first letter of every word in a text
                    Return processExclusions(CapitalizeWords(str))
                Case 3
                    ' All Uppercase or all capital letters
                    Return processExclusions(str.ToUpper)
                Case 4
                    ' All Lowercase letters
                    Return processExclusions(str.ToLower)
                Case 5
                    Return processExclusions(ConvertToSentenceCase(str))
                Case Else
                    Return str
            End Select
        End If
    End Function

    ''' <summary>
    ''' Title-cases each word: every non-empty word is lower-cased and then passed to the current
    ''' culture's ToTitleCase. Lower-casing first matters because ToTitleCase leaves words that are
    ''' entirely upper case unchanged. Example: "STEEL BEAM" becomes "Steel Beam". Splitting on
    ''' single spaces yields empty entries for repeated spaces; they are skipped and rejoined, so
    ''' the original spacing is kept.
    ''' </summary>
    Public Function ConvertToSentenceCase(sentence As String) As String
        Dim textInfo As TextInfo = CultureInfo.CurrentCulture.TextInfo
        Dim words As String() = sentence.Split(" "c)

        For i As Integer = 0 To words.Length - 1
            If words(i).Length > 0 Then
                words(i) = textInfo.ToTitleCase(words(i).ToLower())
            End If
        Next

        Return String.Join(" ", words)
    End Function

    ''' <summary>
    ''' Upper-cases the first character of each space-separated word and lower-cases the rest with
    ''' the current culture. Example: "hEAVY duty" becomes "Heavy Duty". Empty entries from repeated
    ''' spaces are skipped, so the spacing is preserved.
    ''' </summary>
    Function CapitalizeWords(sentence As String) As String
        Dim words() As String = sentence.Split(" "c) ' Split the sentence into words
        For i As Integer = 0 To words.Length - 1
            If words(i).Length > 0 Then
                ' Capitalize the first letter and concatenate with the rest of the word
                words(i) = Char.ToUpper(words(i)(0)) & words(i).Substring(1).ToLower()
            End If
        Next
        Return String.Join(" ", words) ' Join the words back into a sentence
    End Function

    ''' <summary>
    ''' UseShellExecute lets the operating system open the target with its registered handler, so a
    ''' web address opens in the default browser. On .NET Core and later this property defaults to
    ''' False, and a URL could not be started without it. A failure to start is not caught here.
    ''' </summary>
    Sub RunProcess(url As String)
        Dim l_ProcessStartInfo As ProcessStartInfo = New ProcessStartInfo
        l_ProcessStartInfo.FileName = url
        l_ProcessStartInfo.UseShellExecute = True
        System.Diagnostics.Process.Start(l_ProcessStartInfo)
    End Sub

    ''' <summary>
    ''' Builds the project-data schema with four public string fields. The GUID and field names must
    ''' match those used by writePGUIDData and readPGUIDData. Returns the finished schema; if
    ''' building fails, it shows the message and the stack trace in two boxes and returns Nothing.
    ''' No return type is declared, so callers receive Object.
    ''' </summary>
    Public Function createPDataSchema()
        Try
            Dim schemaBuidler = New SchemaBuilder(New Guid("2ba14d68-2d0b-44ee-b956-1fb29ac696d4"))
            schemaBuidler.SetReadAccessLevel(AccessLevel.Public)
            schemaBuidler.SetWriteAccessLevel(AccessLevel.Public)
            schemaBuidler.SetVendorId("GARRETEC")
            schemaBuidler.SetSchemaName("Masterkeyv3PDSchema")
            Dim fd1 = schemaBuidler.AddSimpleField("PJ_GUID", GetType(String))
            fd1.SetDocumentation("PJ GUID")
            Dim fd2 = schemaBuidler.AddSimpleField("PJ_DocName", GetType(String))
            fd2.SetDocumentation("PJ DocName")
            Dim fd3 = schemaBuidler.AddSimpleField("PJ_PracticeName", GetType(String))
            fd3.SetDocumentation("PJ PracticeName")
            Dim fd4 = schemaBuidler.AddSimpleField("PJ_PracticeGUID", GetType(String))
            fd4.SetDocumentation("PJ PracticeGUID")
            Return schemaBuidler.Finish()
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
            MsgBox(ex.StackTrace.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the element keynote schema that both getExistingMKRevitElements overloads and
    ''' GetElementsWithSchema read and writeElementGUIDData writes. The field names keep the
    ''' spelling "Cluase_" and must be used exactly so elsewhere. The finished schema is not
    ''' returned; later code finds it through Schema.Lookup. Any failure is swallowed without a
    ''' message.
    ''' </summary>
    Sub createDataSchema()
        Try
            Dim schemaBuidler = New SchemaBuilder(New Guid("985ab044-84d9-4a41-9fba-6da7025c8e4e"))
            schemaBuidler.SetReadAccessLevel(AccessLevel.Public)
            schemaBuidler.SetWriteAccessLevel(AccessLevel.Public)
            schemaBuidler.SetVendorId("CALRATO")
            schemaBuidler.SetSchemaName("MasterKey")
            Dim fd1 = schemaBuidler.AddSimpleField("WS_GUID", GetType(String))
            fd1.SetDocumentation("Work Section GUID")
            Dim fd2 = schemaBuidler.AddSimpleField("Cluase_GUID", GetType(String))
            fd2.SetDocumentation("Clause GUID")
            Dim fd3 = schemaBuidler.AddSimpleField("Cluase_KeyValue", GetType(String))
            fd3.SetDocumentation("Clause KeyVale")
            Dim fd4 = schemaBuidler.AddSimpleField("Cluase_KeyText", GetType(String))
            fd4.SetDocumentation("Clause Key Text")
            schemaBuidler.Finish()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Stores project identity on the ProjectInformation element. The caller must have a
    ''' transaction open, since SetEntity changes the document. Any failure, including a schema that
    ''' was never built, is swallowed, and no further fields are written after it.
    ''' </summary>
    Sub writePGUIDData(ByVal PGUID As String, PI As ProjectInfo, ByVal DocName As String, ByVal PracticeGUID As String, ByVal PracticeName As String)
        Try
            Dim pdSchema = Schema.Lookup(New System.Guid("2ba14d68-2d0b-44ee-b956-1fb29ac696d4"))
            Dim pdEntity = New Entity(pdSchema)
            Dim fld = pdSchema.GetField("PJ_GUID")
            pdEntity.[Set](Of String)(fld, PGUID)
            ' SetEntity runs after each field, each time storing the same entity with the fields
            ' set so far. The last call stores all four; if a later step throws, the values stored
            ' by earlier calls stay on the element.
            PI.SetEntity(pdEntity)

            Dim fld2 = pdSchema.GetField("PJ_DocName")
            pdEntity.[Set](Of String)(fld2, DocName)
            PI.SetEntity(pdEntity)

            Dim fld3 = pdSchema.GetField("PJ_PracticeName")
            pdEntity.[Set](Of String)(fld3, PracticeName)
            PI.SetEntity(pdEntity)

            Dim fld4 = pdSchema.GetField("PJ_PracticeGUID")
            pdEntity.[Set](Of String)(fld4, PracticeGUID)
            PI.SetEntity(pdEntity)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Checks only the ProjectInformation element. Non-workshared models always allow editing. In a
    ''' workshared model, a checkout status of OwnedByOtherUser shows an error naming the owner and returns False.
    ''' </summary>
    Public Function doYouHavePermissiontoEditPInfo() As Boolean

        If SharedUIApplication.ActiveUIDocument.Document.IsWorkshared = True Then

            Dim pInfo = SharedUIApplication.ActiveUIDocument.Document.ProjectInformation
            Dim UserName As String = ""
            ' UserName is passed by reference and filled by Revit with the owner's name, which the
            ' message then shows.
            If WorksharingUtils.GetCheckoutStatus(SharedUIApplication.ActiveUIDocument.Document, pInfo.Id, UserName) = CheckoutStatus.OwnedByOtherUser Then

                'The element is editable by others (Owned by others)
                System.Windows.Forms.MessageBox.Show("You currently do not have permission to edit parts of MasterKey keynotes. User " & UserName & " current owns these items and they must 'save to central' to release the keynotes before you are able to edit them.", "Permission Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Return False
            Else
                Return True
            End If

        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Collects element types and keynote tags from the active document, together with its
    ''' IndependentTag instances, and sorts them by their keynote entity. A clause GUID other than
    ''' "" and "custom" puts the element in the returned list with its owner. A "custom" or empty
    ''' GUID adds the element to UnrelatedKNElements when one of its keynote parameters holds a
    ''' value. A failure for one element is shown in a message box, and the loop moves on.
    ''' </summary>
    Public Function getExistingMKRevitElements() As List(Of cl_ExistingRevitElements)

        Dim docCollector1 As FilteredElementCollector = New FilteredElementCollector(get_cDoc)
        Dim l_MasterkeyElements As New List(Of cl_ExistingRevitElements)
        ' Matches element types, or anything in the keynote-tag category; other instances are left
        ' out of this set.
        Dim cats As ElementFilter = New LogicalOrFilter(New ElementIsElementTypeFilter(), New ElementCategoryFilter(BuiltInCategory.OST_KeynoteTags))
        Dim docCollector2 As FilteredElementCollector = New FilteredElementCollector(SharedUIApplication.ActiveUIDocument.Document)

        docCollector2.WherePasses(cats)
        Try
            ' UnionWith adds the tag instances to the types and keynote tags; if it throws, the
            ' scan goes on with the filtered set alone.
            docCollector2.UnionWith(docCollector1.OfClass(GetType(IndependentTag)))
        Catch ex As Exception

        End Try


        ' The shared list is emptied first, so after this call it holds only this pass's unrelated
        ' elements.
        UnrelatedKNElements.Clear()

        For Each elem In docCollector2
            Try
                ' The schema is looked up for each element; Schema.Lookup gives Nothing when no
                ' schema with this GUID is in memory.
                Dim knSchema = Schema.Lookup(New System.Guid("985ab044-84d9-4a41-9fba-6da7025c8e4e"))

                Dim knEntity = elem.GetEntity(knSchema)

                Dim KNWSGUIDData As String = ""
                Dim KNWSClauseGUIDData As String = ""
                Dim KNWSKeyValueData As String = ""
                Dim KNWSKeyTextData As String = ""
                ' Each field is read in its own Try, so a read that throws leaves only that value
                ' as "" and the others still load.
                Try
                    KNWSGUIDData = knEntity.[Get](Of String)(knSchema.GetField("WS_GUID"))
                Catch ex As Exception

                End Try

                Try
                    KNWSClauseGUIDData = knEntity.[Get](Of String)(knSchema.GetField("Cluase_GUID"))
                Catch ex As Exception

                End Try

                Try
                    KNWSKeyValueData = knEntity.[Get](Of String)(knSchema.GetField("Cluase_KeyValue"))
                Catch ex As Exception

                End Try
                Try
                    KNWSKeyTextData = knEntity.[Get](Of String)(knSchema.GetField("Cluase_KeyText"))
                Catch ex As Exception

                End Try


                ' Three cases. A non-empty GUID other than "custom" is a tracked keynote. "custom"
                ' and "" both go to the unrelated-keynote check. A Nothing GUID matches neither
                ' branch, and the element is ignored.
                If KNWSClauseGUIDData IsNot Nothing Then
                    If KNWSClauseGUIDData <> "" Then
                        If KNWSClauseGUIDData <> "custom" Then
                            Dim Username As String = ""
                            ' Non-workshared models have no ownership, so the current user always
                            ' counts as the owner.
                            If SharedUIApplication.ActiveUIDocument.Document.IsWorkshared = False Then
                                Username = SharedUIApplication.Application.Username
                            Else
                                Try

                                    ' Username is filled by reference with the name Revit reports.
                                    ' It is kept only when the status is OwnedByOtherUser, the case
                                    ' doYouHavePermissiontoEditPInfo reports as owned by another
                                    ' user. Any other status replaces it with the current user,
                                    ' and an exception leaves it empty.
                                    If WorksharingUtils.GetCheckoutStatus(SharedUIApplication.ActiveUIDocument.Document, elem.Id, Username) <> CheckoutStatus.OwnedByOtherUser Then
                                        'The element is editable by the current user
                                        Username = SharedUIApplication.Application.Username
                                    End If

                                Catch ex As Exception

                                End Try

                            End If
                            Dim l_elemDetails As New cl_ExistingRevitElements
                            l_elemDetails.ElementName = elem.Name
                            l_elemDetails.ElementID = elem.Id
                            l_elemDetails.KeynoteNo = KNWSKeyValueData
                            l_elemDetails.KeynoteText = KNWSKeyTextData
                            l_elemDetails.KeynoteWSGUID = KNWSGUIDData
                            l_elemDetails.KeynoteClauseGUID = KNWSClauseGUIDData
                            l_elemDetails.OwnerName = Username
                            l_elemDetails.Cat = elem.Category.Name
                            Try
                                ' The cast succeeds only for FamilySymbol elements. For tags and
                                ' other types it throws, the Catch swallows it, and FamilyName
                                ' stays unset.
                                Dim famSymb = CType(elem, FamilySymbol)
                                l_elemDetails.FamilyName = famSymb.FamilyName
                            Catch ex As Exception

                            End Try

                            l_MasterkeyElements.Add(l_elemDetails)
                        Else
                            ' Elements without a category or whose category id equals -2005029
                            ' skip the rest of the loop body through canceledit.
                            If elem.Category Is Nothing OrElse elem.Category.Id.ToString = -2005029 Then
                                GoTo canceledit
                            Else
                                Dim currentKN As String = ""
                                Try
                                    ' The keynote value comes from the first of three parameters
                                    ' that yields text: model keynote, then type specification id,
                                    ' then instance specification id. A missing parameter throws
                                    ' and is skipped. A Nothing from AsString compares equal to
                                    ' "", so the next parameter is tried.
                                    currentKN = elem.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).AsString
                                Catch ex As Exception

                                End Try
                                Try
                                    If currentKN = "" Then currentKN = elem.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_TYPE).AsString
                                Catch ex As Exception

                                End Try
                                Try
                                    If currentKN = "" Then currentKN = elem.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_INST).AsString
                                Catch ex As Exception

                                End Try

                                ' Only elements whose parameter chain yielded some value are
                                ' recorded as unrelated; the rest are ignored.
                                If currentKN <> "" Then
                                    Dim unrelatedKNRevitElement As New cl_ExistingUnrelatedKNRevitElements
                                    unrelatedKNRevitElement.ElementName = elem.Name
                                    Try
                                        Dim famSymb = CType(elem, FamilySymbol)
                                        unrelatedKNRevitElement.familyname = famSymb.FamilyName
                                    Catch ex As Exception

                                    End Try

                                    unrelatedKNRevitElement.ElementID = elem.Id
                                    unrelatedKNRevitElement.KeynoteNo = currentKN
                                    UnrelatedKNElements.Add(unrelatedKNRevitElement)
                                End If

                                End If

                        End If
                    Else
                        If elem.Category Is Nothing OrElse elem.Category.Id.ToString = -2005029 Then
                            GoTo canceledit
                        Else
                            Dim currentKN As String = ""
                            Try
                                currentKN = elem.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).AsString
                            Catch ex As Exception

                            End Try

                            Try
                                If currentKN = "" Then currentKN = elem.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_TYPE).AsString
                            Catch ex As Exception

                            End Try

                            Try
                                If currentKN = "" Then currentKN = elem.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_INST).AsString
                            Catch ex As Exception

                            End Try

                            If currentKN <> "" Then
                                Dim unrelatedKNRevitElement As New cl_ExistingUnrelatedKNRevitElements
                                unrelatedKNRevitElement.ElementName = elem.Name
                                unrelatedKNRevitElement.ElementID = elem.Id
                                unrelatedKNRevitElement.KeynoteNo = currentKN
                                Try
                                    Dim famSymb = CType(elem, FamilySymbol)
                                    unrelatedKNRevitElement.familyname = famSymb.FamilyName
                                Catch ex As Exception

                                End Try
                                ' Only this branch, for an empty clause GUID, also records the
                                ' category name on the unrelated entry.
                                unrelatedKNRevitElement.Cat = elem.Category.Name
                                UnrelatedKNElements.Add(unrelatedKNRevitElement)
                            End If

                            End If

                    End If
                End If

' The GoTo statements jump here, inside the Try, which ends this element's processing without
' reaching the Catch.
canceledit:
            Catch ex As Exception
                ' Any other failure for this element shows a message box with the stack trace,
                ' once per failing element, and the loop continues.
                MsgBox(ex.Message.ToString & vbNewLine & ex.StackTrace)

            End Try
        Next


        Return l_MasterkeyElements

    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing when SharedUIApplication is unset or no document is
    ''' active.
    ''' </summary>
    Function get_cDoc() As Document
        Try
            Return SharedUIApplication.ActiveUIDocument.Document
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes only SpecDataRoot objects, as indented JSON named after the specification GUID in the
    ''' add-in's cache folder under local application data; other types are ignored. The folder is
    ''' created on first use, and an existing file for the same GUID is overwritten. The exact-type
    ''' test means a subclass of SpecDataRoot is not written.
    ''' </summary>
    Sub exportToCache(ob As Object)
        If Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Dortedex\MK3\Cache") = False Then
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Dortedex\MK3\Cache")
        End If

        If ob.GetType = GetType(NS_SpecData.SpecDataRoot) Then
            Dim sp = CType(ob, NS_SpecData.SpecDataRoot)
            Using writer As New StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Dortedex\MK3\Cache\" & sp.data.specData.specification.specGUID & ".json", False)
                writer.Write(JsonConvert.SerializeObject(sp, Formatting.Indented))
                writer.Close()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Reads a whole file from the same cache folder that exportToCache writes to. fileName must
    ''' include the extension, for example a spec GUID followed by ".json", to reach a file
    ''' exportToCache wrote. A missing file gives Nothing rather than an empty string.
    ''' </summary>
    Function readFromCache(fileName As String) As String
        If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Dortedex\MK3\Cache\" & fileName) = True Then
            Dim out As String = ""
            Using reader As New StreamReader(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Dortedex\MK3\Cache\" & fileName)
                out = reader.ReadToEnd
            End Using
            Return out
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Appends one timestamped line to journalFile, but only when that file already exists; Logger
    ''' never creates it. Any I/O failure is swallowed, so a logging failure never reaches the
    ''' caller. The date and time use the current culture's short-date and long-time formats.
    ''' </summary>
    Sub Logger(str As String)

        Try
            If File.Exists(journalFile) = True Then
                Dim writer As System.IO.StreamWriter
                writer = New System.IO.StreamWriter(journalFile, True)
                writer.WriteLine(DateTime.Now.ToShortDateString & " " & DateTime.Now.ToLongTimeString & " -> " & str)
                writer.Close()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the four project-identity fields that writePGUIDData stores. Any exception while
    ''' reading gives Nothing instead of a partial result, so callers must treat Nothing as "no
    ''' stored project data".
    ''' </summary>
    Function readPGUIDData(ByVal doc As Document) As Cl_SelectedProject
        Try
            Dim pInfo = doc.ProjectInformation
            Dim pdSchema = Schema.Lookup(New System.Guid("2ba14d68-2d0b-44ee-b956-1fb29ac696d4"))

            Dim enty = pInfo.GetEntity(pdSchema)
            Dim res As New Cl_SelectedProject
            res.ProjectName = enty.[Get](Of String)(pdSchema.GetField("PJ_DocName"))
            res.CompanyGUID = enty.[Get](Of String)(pdSchema.GetField("PJ_PracticeGUID"))
            res.CompanyName = enty.[Get](Of String)(pdSchema.GetField("PJ_PracticeName"))
            res.ProjectGUID = enty.[Get](Of String)(pdSchema.GetField("PJ_GUID"))
            Return res
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Attaches keynote data to an element through the element keynote schema; the caller must have
    ''' a transaction open, as reconcileElements does around each call. A fresh Entity is built each
    ''' time, so SetEntity replaces any earlier keynote entity on the element. The clause GUID is
    ''' set only when non-empty, so an empty argument leaves that field unset. Failures are logged,
    ''' not raised.
    ''' </summary>
    Sub writeElementGUIDData(ByVal WSGUID As String, ByVal clauseGUID As String, ByVal selFam As Element, ByVal keyValue As String, ByVal keyText As String)
        Try
            Dim knSchema = Schema.Lookup(New System.Guid("985ab044-84d9-4a41-9fba-6da7025c8e4e"))
            Dim knEntity = New Entity(knSchema)
            Dim fld = knSchema.GetField("WS_GUID")
            knEntity.[Set](Of String)(fld, WSGUID)

            If clauseGUID IsNot Nothing Then
                If clauseGUID <> "" Then
                    Dim fld2 = knSchema.GetField("Cluase_GUID")
                    knEntity.[Set](Of String)(fld2, clauseGUID)
                End If
            End If


            Dim fld3 = knSchema.GetField("Cluase_KeyValue")
            knEntity.[Set](Of String)(fld3, keyValue)
            Dim fld4 = knSchema.GetField("Cluase_KeyText")
            knEntity.[Set](Of String)(fld4, keyText)
            selFam.SetEntity(knEntity)
            Logger("Shared Code line 101 -> " & vbNewLine & vbNewLine & "Added GUIDData to Element " & selFam.Name & vbNewLine & " WSGUID -> " & WSGUID & vbNewLine & "ClauseGUId -> " & clauseGUID & vbNewLine & "KeyValue -> " & keyValue & " -" & keyText)
        Catch ex As Exception
            Logger(ex.Message.ToString)
            Logger(ex.StackTrace.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the keynote record for an element by its instance specification id. The marker
    ''' "Orphaned" yields a new record with KeynoteType "Orphaned" and nothing else set here.
    ''' Otherwise exactly one kn_NextGenDoc record with that KeynoteNo is returned; none, several,
    ''' or any exception gives Nothing. Example: two records both numbered "05.10" make the result
    ''' Nothing.
    ''' </summary>
    Public Function getKNInfoFromElement(ByVal id As ElementId, ByVal formdoc As Document) As cl_kn_NextGenDoc
        Try
            Dim elKn = formdoc.GetElement(id)
            Dim elkNStr = elKn.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_INST).AsString

            If elkNStr = "Orphaned" Then
                Dim x As New cl_kn_NextGenDoc
                x.KeynoteType = "Orphaned"
                Return x
            End If

            ' The query is lazy, so Count and the loop each re-run it over the current
            ' kn_NextGenDoc.
            Dim linkedKN = kn_NextGenDoc.Where(Function(vp) vp.KeynoteNo = elkNStr).Select(Function(vp) vp)

            If linkedKN.Count = 0 Then
                Return Nothing
            ElseIf linkedKN.Count = 1 Then
                For Each knt In linkedKN
                    Return knt
                Next
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as getKNInfoFromElement, but it reads the model keynote parameter. It also
    ''' recognises "Removed", the marker reconcileElements writes to that parameter when a keynote
    ''' disappears from the specification.
    ''' </summary>
    Public Function getKNInfoFromTag(ByVal id As ElementId, ByVal formdoc As Document) As cl_kn_NextGenDoc
        Try
            Dim elKn = formdoc.GetElement(id)
            Dim elkNStr = elKn.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).AsString

            If elkNStr = "Orphaned" Then
                Dim x As New cl_kn_NextGenDoc
                x.KeynoteType = "Orphaned"
                Return x
            End If

            If elkNStr = "Removed" Then
                Dim x As New cl_kn_NextGenDoc
                x.KeynoteType = "Removed"
                Return x
            End If

            Dim linkedKN = kn_NextGenDoc.Where(Function(vp) vp.KeynoteNo = elkNStr).Select(Function(vp) vp)

            If linkedKN.Count = 0 Then
                Return Nothing
            ElseIf linkedKN.Count = 1 Then
                For Each knt In linkedKN
                    Return knt
                Next
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every element is either a type or not, so this filter matches all elements, and with any
    ''' change type the updater fires on every element change. updaterId must already hold the
    ''' updater's id.
    ''' </summary>
    Sub setUpdaterTriggers()
        Dim filtert As ElementFilter = New LogicalOrFilter(New ElementIsElementTypeFilter(False), New ElementIsElementTypeFilter(True))
        UpdaterRegistry.AddTrigger(updaterId, filtert, Element.GetChangeTypeAny)
    End Sub

    ''' <summary>
    ''' Sorts elements the same way as the overload without arguments, with three differences. Types
    ''' and keynote tags come from rvtDoc, while tag instances still come from the active document.
    ''' Counts are logged. Unrelated keynote elements are gathered only while NewReconcileClicked is
    ''' True. Failures inside the loop are swallowed without a message, so an element that throws is
    ''' simply left out.
    ''' </summary>
    Public Function getExistingMKRevitElements(ByVal rvtDoc As Document) As List(Of cl_ExistingRevitElements)
        Dim docCollector1 As FilteredElementCollector = New FilteredElementCollector(get_cDoc)
        docCollector1.OfClass(GetType(IndependentTag)).ToElementIds()

        Dim l_MasterkeyElements As New List(Of cl_ExistingRevitElements)
        Dim cats As ElementFilter = New LogicalOrFilter(New ElementIsElementTypeFilter(), New ElementCategoryFilter(BuiltInCategory.OST_KeynoteTags))
        Dim docCollector2 As FilteredElementCollector = New FilteredElementCollector(rvtDoc)
        docCollector2.WherePasses(cats)
        Try
            docCollector2.UnionWith(docCollector1.OfClass(GetType(IndependentTag)))
        Catch ex As Exception

        End Try

        Logger("Dortedex Final Elements count => " & docCollector2.Count.ToString)
        UnrelatedKNElements.Clear()
        Logger("UnrelatedKNElements.Clear")
        For Each elem In docCollector2
            Try
                Dim knSchema = Schema.Lookup(New System.Guid("985ab044-84d9-4a41-9fba-6da7025c8e4e"))

                Dim knEntity = elem.GetEntity(knSchema)

                Dim KNWSGUIDData As String = ""
                Dim KNWSClauseGUIDData As String = ""
                Dim KNWSKeyValueData As String = ""
                Dim KNWSKeyTextData As String = ""
                Try
                    KNWSGUIDData = knEntity.[Get](Of String)(knSchema.GetField("WS_GUID"))
                Catch ex As Exception

                End Try

                Try
                    KNWSClauseGUIDData = knEntity.[Get](Of String)(knSchema.GetField("Cluase_GUID"))
                Catch ex As Exception

                End Try


                Try
                    KNWSKeyValueData = knEntity.[Get](Of String)(knSchema.GetField("Cluase_KeyValue"))
                Catch ex As Exception

                End Try

                Try
                    KNWSKeyTextData = knEntity.[Get](Of String)(knSchema.GetField("Cluase_KeyText"))
                Catch ex As Exception

                End Try

                ' There is no IsNot Nothing test here: VB treats Nothing as equal to "", so a
                ' Nothing clause GUID takes the Else branch like an empty one.
                If KNWSClauseGUIDData <> "" Then
                    If KNWSClauseGUIDData <> "custom" Then
                        Dim Username As String = ""
                        ' Ownership is read from rvtDoc and its application, not from the active
                        ' document.
                        If rvtDoc.IsWorkshared = False Then
                            Username = rvtDoc.Application.Username
                        Else
                            Try

                                If WorksharingUtils.GetCheckoutStatus(rvtDoc, elem.Id, Username) <> CheckoutStatus.OwnedByOtherUser Then
                                    'The element is editable by the current user
                                    Username = rvtDoc.Application.Username
                                End If

                            Catch ex As Exception

                            End Try

                        End If
                        Dim l_elemDetails As New cl_ExistingRevitElements
                        l_elemDetails.ElementName = elem.Name
                        l_elemDetails.ElementID = elem.Id
                        l_elemDetails.KeynoteNo = KNWSKeyValueData
                        l_elemDetails.KeynoteText = KNWSKeyTextData
                        l_elemDetails.KeynoteWSGUID = KNWSGUIDData
                        l_elemDetails.KeynoteClauseGUID = KNWSClauseGUIDData
                        l_elemDetails.OwnerName = Username
                        l_elemDetails.Cat = elem.Category.Name
                        Try
                            Dim famSymb = CType(elem, FamilySymbol)
                            l_elemDetails.FamilyName = famSymb.FamilyName
                        Catch ex As Exception

                        End Try

                        l_MasterkeyElements.Add(l_elemDetails)
                    Else
                        ' Custom-GUID elements are checked only during a reconcile started with
                        ' NewReconcileClicked set.
                        If NewReconcileClicked = True Then
                            ' This overload has no Nothing-category test; an element without a
                            ' category throws here, and the loop's empty Catch drops it.
                            If elem.Category.Id.ToString = -2005029 Then
                                GoTo canceledit
                            Else
                                Dim currentKN As String = ""
                                Try
                                    currentKN = elem.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).AsString
                                Catch ex As Exception

                                End Try
                                Try
                                    If currentKN = "" Then currentKN = elem.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_TYPE).AsString
                                Catch ex As Exception

                                End Try
                                Try
                                    If currentKN = "" Then currentKN = elem.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_INST).AsString
                                Catch ex As Exception

                                End Try
                                If currentKN <> "" Then
                                    Dim unrelatedKNRevitElement As New cl_ExistingUnrelatedKNRevitElements
                                    unrelatedKNRevitElement.ElementName = elem.Name
                                    Try
                                        Dim famSymb = CType(elem, FamilySymbol)
                                        unrelatedKNRevitElement.familyname = famSymb.FamilyName
                                    Catch ex As Exception

                                    End Try
                                    unrelatedKNRevitElement.ElementID = elem.Id
                                    unrelatedKNRevitElement.KeynoteNo = currentKN
                                    UnrelatedKNElements.Add(unrelatedKNRevitElement)
                                End If

                            End If
                        End If
                    End If
                Else
                    If NewReconcileClicked = True Then
                        If elem.Category.Id.ToString = -2005029 Then
                            GoTo canceledit
                        Else
                            Dim currentKN As String = ""
                            Try
                                currentKN = elem.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).AsString
                            Catch ex As Exception

                            End Try

                            Try
                                If currentKN = "" Then currentKN = elem.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_TYPE).AsString
                            Catch ex As Exception

                            End Try

                            Try
                                If currentKN = "" Then currentKN = elem.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_INST).AsString
                            Catch ex As Exception

                            End Try

                            If currentKN <> "" Then
                                Dim unrelatedKNRevitElement As New cl_ExistingUnrelatedKNRevitElements
                                unrelatedKNRevitElement.ElementName = elem.Name
                                unrelatedKNRevitElement.ElementID = elem.Id
                                unrelatedKNRevitElement.KeynoteNo = currentKN
                                Try
                                    Dim famSymb = CType(elem, FamilySymbol)
                                    unrelatedKNRevitElement.familyname = famSymb.FamilyName
                                Catch ex As Exception

                                End Try
                                unrelatedKNRevitElement.Cat = elem.Category.Name
                                UnrelatedKNElements.Add(unrelatedKNRevitElement)
                            End If

                            End If
                    End If
                End If

canceledit:
            Catch ex As Exception

            End Try
        Next


        Return l_MasterkeyElements

    End Function

    ''' <summary>
    ''' Brings every keynote-schema element owned by the current user in line with kn_NextGenDoc,
    ''' matched by clause GUID. No matching record, or a deleted one, marks the element "Removed"; a
    ''' DuplicateWS record marks it "Duplicate WS"; otherwise the keynote number is rewritten when
    ''' it differs. Each parameter write runs in its own Start and Commit of one Transaction object,
    ''' so a failure rolls back only that write and the others stand.
    ''' </summary>
    Public Sub reconcileElements(ByVal doc As Document)

        Logger("In EXTEvent - Reconcile ELements")
        ' Cleared before the scan, so it lists only elements found in this run.
        mkelementsThatNeedAttention.Clear()

        Using superTrans = New Transaction(doc, "Set Keynote")
            Try
                RevitMKElements.Clear()
                ' The old list is cleared before it is replaced, so any code still holding it sees
                ' it empty.
                RevitMKElements = GetElementsWithSchema(doc, New System.Guid("985ab044-84d9-4a41-9fba-6da7025c8e4e"))
                Logger("RevitMK Elements Count => " & RevitMKElements.Count.ToString)
                For Each RevitMKElement In RevitMKElements
                    ' Only elements whose OwnerName equals the current Revit user are reconciled.
                    ' The collectors set OwnerName to the current user unless the checkout status
                    ' is OwnedByOtherUser, and leave it empty if the status check throws, so those elements are
                    ' skipped here.
                    If RevitMKElement.OwnerName = doc.Application.Username Then
                        ' Records whose KeynoteGUID equals the element's stored clause GUID; the
                        ' query is evaluated again by each Count and loop below.
                        Dim SpecKN = kn_NextGenDoc.Where(Function(vp) vp.KeynoteGUID = RevitMKElement.KeynoteClauseGUID).Select(Function(vp) vp)
                        Try
                            Dim hyperL As String = ""
                            For Each kn In SpecKN
                                hyperL &= kn.KeynoteNo & " : " & kn.KeynoteText & vbNewLine
                            Next

                        Catch ex As Exception
                            MsgBox(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
                        End Try


                        ' No record has this clause GUID any more, so the element is flagged. Its
                        ' three keynote parameters are set to "Removed", except any that already
                        ' read "Orphaned".
                        If SpecKN.Count = 0 Then
                            mkelementsThatNeedAttention.Add(RevitMKElement)
                            Dim revitElement = get_cDoc.GetElement(RevitMKElement.ElementID)

                            ' Becomes True if any of the three parameters already holds
                            ' "Orphaned". Example: model keynote "Orphaned", type id "05.10" and
                            ' instance id "05.10" end with both ids set to "Removed", while the
                            ' stored entity and KeynoteNo are left unchanged.
                            Dim isOphan As Boolean = False
                            Try
                                superTrans.Start()
                                ' A missing parameter throws here; the Catch rolls the transaction
                                ' back, and the next parameter is still tried.
                                If revitElement.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).AsString <> "Orphaned" Then
                                    revitElement.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).Set("Removed")
                                    superTrans.Commit()
                                Else
                                    isOphan = True
                                    superTrans.RollBack()
                                End If
                            Catch ex As Exception
                                superTrans.RollBack()
                            End Try

                            Try
                                superTrans.Start()
                                If revitElement.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_TYPE).AsString <> "Orphaned" Then
                                    revitElement.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_TYPE).Set("Removed")
                                    superTrans.Commit()
                                Else
                                    isOphan = True
                                    superTrans.RollBack()
                                End If
                            Catch ex As Exception
                                superTrans.RollBack()
                            End Try

                            Try
                                superTrans.Start()
                                If revitElement.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_INST).AsString <> "Orphaned" Then
                                    revitElement.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_INST).Set("Removed")
                                    superTrans.Commit()
                                Else
                                    isOphan = True
                                    superTrans.RollBack()
                                End If
                            Catch ex As Exception
                                superTrans.RollBack()
                            End Try

                            ' This Start and Commit have no Try of their own, so a failure here
                            ' goes to the outer Catch, which rolls back and ends the reconcile for
                            ' all remaining elements.
                            If isOphan = False Then
                                superTrans.Start()
                                writeElementGUIDData(RevitMKElement.KeynoteWSGUID, RevitMKElement.KeynoteClauseGUID, revitElement, "Removed", "")
                                superTrans.Commit()

                                ' The in-memory entry is updated too, so RevitMKElements matches
                                ' what was written.
                                RevitMKElement.KeynoteNo = "Removed"
                            End If

                        Else
                            Dim isFound As Boolean = False
                            ' Every matching record is applied in turn, so if several share the
                            ' GUID, the last one decides the element's final values.
                            For Each kn_ng As cl_kn_NextGenDoc In SpecKN
                                ' Deletion is tested before duplication, so a deleted keynote in a
                                ' duplicated work section still becomes "Removed".
                                If kn_ng.KeynoteDeleted = True Then
                                    mkelementsThatNeedAttention.Add(RevitMKElement)
                                    Dim revitElement = get_cDoc.GetElement(RevitMKElement.ElementID)
                                    Try
                                        superTrans.Start()
                                        revitElement.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).Set("Removed")
                                        superTrans.Commit()
                                    Catch ex As Exception
                                        superTrans.RollBack()
                                    End Try

                                    Try
                                        superTrans.Start()
                                        revitElement.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_TYPE).Set("Removed")
                                        superTrans.Commit()
                                    Catch ex As Exception
                                        superTrans.RollBack()
                                    End Try

                                    Try
                                        superTrans.Start()
                                        revitElement.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_INST).Set("Removed")
                                        superTrans.Commit()
                                    Catch ex As Exception
                                        superTrans.RollBack()
                                    End Try

                                    superTrans.Start()
                                    ' The WS_GUID field receives the record's KeynoteParant, which
                                    ' LoadKnNextGenDoc sets to a work-section number, a clause
                                    ' number or "Root"; the key text keeps the record's text.
                                    writeElementGUIDData(kn_ng.KeynoteParant, kn_ng.KeynoteGUID, revitElement, "Removed", kn_ng.KeynoteText)
                                    superTrans.Commit()

                                    RevitMKElement.KeynoteNo = "Removed"
                                ElseIf kn_ng.KeynoteStatus = "DuplicateWS" Then
                                    Dim revitElement = get_cDoc.GetElement(RevitMKElement.ElementID)
                                    Try
                                        superTrans.Start()
                                        revitElement.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).Set("Duplicate WS")
                                        superTrans.Commit()
                                    Catch ex As Exception
                                        superTrans.RollBack()
                                    End Try

                                    Try
                                        superTrans.Start()
                                        revitElement.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_TYPE).Set("Duplicate WS")
                                        superTrans.Commit()
                                    Catch ex As Exception
                                        superTrans.RollBack()
                                    End Try

                                    Try
                                        superTrans.Start()
                                        revitElement.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_INST).Set("Duplicate WS")
                                        superTrans.Commit()
                                    Catch ex As Exception
                                        superTrans.RollBack()
                                    End Try
                                    superTrans.Start()
                                    writeElementGUIDData(kn_ng.KeynoteParant, kn_ng.KeynoteGUID, revitElement, "Duplicate WS", kn_ng.KeynoteText)
                                    superTrans.Commit()

                                    RevitMKElement.KeynoteNo = "Duplicate WS"
                                Else

                                    Try
                                        ' This branch reads the element from doc, while the
                                        ' branches above use get_cDoc, the active document.
                                        Dim revitElement = doc.GetElement(RevitMKElement.ElementID)
                                        Dim currentKN As String = ""
                                        Try
                                            ' The current number is read from the parameter named
                                            ' "Keynote"; if that lookup or read throws, the type
                                            ' specification id is used instead.
                                            currentKN = revitElement.LookupParameter("Keynote").AsValueString
                                        Catch ex As Exception
                                            currentKN = revitElement.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_TYPE).AsValueString
                                        End Try


                                        ' Trailing dots are ignored when comparing, and TrimEnd
                                        ' strips all of them. Example: a current "05.10." and a
                                        ' record "05.10" compare equal, so nothing is written.
                                        If currentKN.EndsWith(".") Then
                                            currentKN = currentKN.TrimEnd("."c)
                                        End If

                                        Dim newKN As String = kn_ng.KeynoteNo
                                        If kn_ng.KeynoteNo.EndsWith(".") Then
                                            newKN = kn_ng.KeynoteNo.TrimEnd("."c)
                                        End If

                                        ' Only a changed number is written. The trailing-dot style
                                        ' follows the element's stored key value. Example: stored
                                        ' "05.10." with record "05.20" writes "05.20."; stored
                                        ' "05.10" writes the record's number unchanged.
                                        If currentKN <> newKN Then
                                            Dim knToWrite As String = kn_ng.KeynoteNo
                                            If RevitMKElement.KeynoteNo.EndsWith(".") Then
                                                knToWrite = newKN & "."
                                            End If


                                            Try
                                                superTrans.Start()
                                                revitElement.Parameter(BuiltInParameter.ALL_MODEL_KEYNOTE).Set(knToWrite)
                                                superTrans.Commit()
                                            Catch ex As Exception
                                                superTrans.RollBack()
                                            End Try

                                            Try
                                                superTrans.Start()
                                                revitElement.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_TYPE).Set(knToWrite)
                                                superTrans.Commit()
                                            Catch ex As Exception
                                                superTrans.RollBack()
                                            End Try

                                            Try
                                                superTrans.Start()
                                                revitElement.Parameter(BuiltInParameter.SPECIFICATION_ID_ELEM_INST).Set(knToWrite)
                                                superTrans.Commit()
                                            Catch ex As Exception
                                                superTrans.RollBack()
                                            End Try

                                            superTrans.Start()
                                            writeElementGUIDData(kn_ng.KeynoteParant, kn_ng.KeynoteGUID, revitElement, knToWrite, kn_ng.KeynoteText)
                                            superTrans.Commit()

                                            RevitMKElement.KeynoteNo = knToWrite
                                        End If
                                    Catch ex As Exception
                                        Logger(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
                                    End Try


                                End If

                            Next
                        End If
                    End If
                Next


            Catch ex As Exception
                ' Reached only by failures outside the per-write Try blocks; it ends the loop for
                ' all remaining elements.
                superTrans.RollBack()
                Logger(ex.Message.ToString & vbNewLine & ex.StackTrace.ToString)
            End Try
        End Using
        If NewReconcileClicked = True Then
            Logger("mkelementsThatNeedAttention.Count => " & mkelementsThatNeedAttention.Count.ToString)
            Logger("UnrelatedKNElements.Count  => " & UnrelatedKNElements.Count.ToString)
        End If

        ' Reset on every run, so the next collector pass skips unrelated keynote elements until
        ' the flag is set again.
        NewReconcileClicked = False
        Logger("finished reconcile")
    End Sub

    ''' <summary>
    ''' Returns every scanned element whose valid entity for schemaGuid has a non-empty clause GUID,
    ''' "custom" ones included, with owner and keynote values; an unknown schema gives an empty
    ''' list. Types and keynote tags come from the active document and tag instances from doc.
    ''' Unlike the collectors above, this method leaves UnrelatedKNElements alone and has no Try
    ''' around each element, so an exception outside the field reads reaches the caller.
    ''' </summary>
    Public Function GetElementsWithSchema(ByVal doc As Document, ByVal schemaGuid As Guid) As List(Of cl_ExistingRevitElements)

        Dim l_MasterkeyElements As New List(Of cl_ExistingRevitElements)

        Dim knSchema As Schema = Schema.Lookup(schemaGuid)

        If (knSchema Is Nothing) Then
            Return l_MasterkeyElements
        End If

        'The only way to get elements with a specific schema is to filter throug all the elements in a document
        Dim docCollector1 As FilteredElementCollector = New FilteredElementCollector(doc)

        Dim docCollector2 As FilteredElementCollector = New FilteredElementCollector(SharedUIApplication.ActiveUIDocument.Document)
        Dim cats As ElementFilter = New LogicalOrFilter(New ElementIsElementTypeFilter(), New ElementCategoryFilter(BuiltInCategory.OST_KeynoteTags))

        docCollector2.WherePasses(cats)
        Try
            docCollector2.UnionWith(docCollector1.OfClass(GetType(IndependentTag)))
        Catch ex As Exception

        End Try


        For Each elem In docCollector2
            'get the entity schema of the given guid for the element
            Dim knEntity = elem.GetEntity(knSchema)

            'make sure the entitty is not null or invalid
            If (knEntity IsNot Nothing AndAlso knEntity.IsValid) Then
                'get all of the entities fileds
                Dim KNWSGUIDData As String = ""
                Dim KNWSClauseGUIDData As String = ""
                Dim KNWSKeyValueData As String = ""
                Dim KNWSKeyTextData As String = ""

                Try
                    KNWSGUIDData = knEntity.[Get](Of String)(knSchema.GetField("WS_GUID"))
                Catch ex As Exception

                End Try
                Try
                    KNWSClauseGUIDData = knEntity.[Get](Of String)(knSchema.GetField("Cluase_GUID"))
                Catch ex As Exception

                End Try

                ' Key value and text are read only for elements with a clause GUID; elements
                ' without one are not returned.
                If KNWSClauseGUIDData <> "" Then


                    Try
                        KNWSKeyValueData = knEntity.[Get](Of String)(knSchema.GetField("Cluase_KeyValue"))
                    Catch ex As Exception

                    End Try
                    Try
                        KNWSKeyTextData = knEntity.[Get](Of String)(knSchema.GetField("Cluase_KeyText"))
                    Catch ex As Exception

                    End Try

                    Dim Username As String = ""
                    ' Owner rule as in the collectors: the current user, unless Revit reports
                    ' another user as owner, whose name is then kept. If the status check throws,
                    ' the name stays empty and reconcileElements skips the element.
                    If doc.IsWorkshared = False Then
                        Username = doc.Application.Username
                    Else
                        Try

                            If WorksharingUtils.GetCheckoutStatus(doc, elem.Id, Username) <> CheckoutStatus.OwnedByOtherUser Then
                                'The element is editable by the current user
                                Username = doc.Application.Username
                            End If

                        Catch ex As Exception

                        End Try

                    End If
                    Dim l_elemDetails As New cl_ExistingRevitElements
                    l_elemDetails.ElementName = elem.Name
                    l_elemDetails.ElementID = elem.Id
                    l_elemDetails.KeynoteNo = KNWSKeyValueData
                    l_elemDetails.KeynoteText = KNWSKeyTextData
                    l_elemDetails.KeynoteWSGUID = KNWSGUIDData
                    l_elemDetails.KeynoteClauseGUID = KNWSClauseGUIDData
                    l_elemDetails.OwnerName = Username
                    l_elemDetails.Cat = elem.Category.Name
                    Try
                        Dim famSymb = CType(elem, FamilySymbol)
                        l_elemDetails.FamilyName = famSymb.FamilyName
                    Catch ex As Exception

                    End Try

                    l_MasterkeyElements.Add(l_elemDetails)

                End If

            End If
        Next

        Return l_MasterkeyElements
    End Function

    ''' <summary>
    ''' Sets a tab's text colour. In Revit dark mode a selected tab gets black text and the others
    ''' white; in light mode every tab gets black text. Nothing changes while SharedVM is unset, and
    ''' any error is ignored.
    ''' </summary>
    Public Sub setTabTextColor(tab As DXTabItem, selected As Boolean)
        Try
            If SharedVM IsNot Nothing Then
                If SharedVM.RevitDarkMode = True Then
                    If selected = True Then
                        tab.Foreground = New SolidColorBrush(Colors.Black)
                    Else
                        tab.Foreground = New SolidColorBrush(Colors.White)
                    End If
                Else
                    tab.Foreground = New SolidColorBrush(Colors.Black)
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

#Region "Properties"
        Public Property DraggedDropedNode As Syncfusion.UI.Xaml.TreeView.Engine.TreeViewNode
            Get
                Return _DraggedDropedNode
            End Get
            Set(value As TreeViewNode)
                _DraggedDropedNode = value
            End Set
        End Property

        ''' <summary>
        ''' Must be set before formatCaseString or processExclusions run, since they read the user's
        ''' Mk_Credentials through it; setTabTextColor does nothing while it is Nothing.
        ''' </summary>
        Public Property SharedVM As VM_Main
            Get
                Return _sharedVM
            End Get
            Set(value As VM_Main)
                _sharedVM = value
            End Set
        End Property

        Public Property snapshotID As String
            Get
                Return vsnapshotID
            End Get
            Set(value As String)
                vsnapshotID = value
            End Set
        End Property

        Public Property ProcessedUpdaterOnce As Boolean
            Get
                Return vProcessedUpdaterOnce
            End Get
            Set(value As Boolean)
                vProcessedUpdaterOnce = value
            End Set
        End Property

        Public Property ProcessedIdle As Boolean
            Get
                Return vProcessedIdle
            End Get
            Set(value As Boolean)
                vProcessedIdle = value
            End Set
        End Property

        Public Property isKeynoteBeingDropped As Boolean
            Get
                Return visKeynoteBeingDropped
            End Get
            Set(value As Boolean)
                visKeynoteBeingDropped = value
            End Set
        End Property


        Public Property Searching As Boolean
            Get
                Return vSearching
            End Get
            Set(value As Boolean)
                vSearching = value
            End Set
        End Property

        Public Property AuditlstToProcess As List(Of String)
            Get
                Return vAuditlstToProcess
            End Get
            Set(value As List(Of String))
                vAuditlstToProcess = value
            End Set
        End Property


        Public Property mkelementsThatNeedAttention As List(Of cl_ExistingRevitElements)
            Get
                Return vmkelementsThatNeedAttention
            End Get
            Set(value As List(Of cl_ExistingRevitElements))
                vmkelementsThatNeedAttention = value
            End Set
        End Property

        Public Property extEventChangeSpec As ExternalEvent
            Get
                Return vextEventChangeSpec
            End Get
            Set(value As ExternalEvent)
                vextEventChangeSpec = value
            End Set
        End Property


        Public Property ExtEventHandler_ChangeSpec As IExternalEventHandler
            Get
                Return vExtEventHandler_ChangeSpec
            End Get
            Set(value As IExternalEventHandler)
                vExtEventHandler_ChangeSpec = value
            End Set
        End Property

        Public Property ExtEventHandler_ReloadSpec As IExternalEventHandler
            Get
                Return vExtEventHandler_ReloadSpec
            End Get
            Set(value As IExternalEventHandler)
                vExtEventHandler_ReloadSpec = value
            End Set
        End Property

        Public Property ExtEventHandler_Audit As IExternalEventHandler
            Get
                Return vExtEventHandler_Audit
            End Get
            Set(value As IExternalEventHandler)
                vExtEventHandler_Audit = value
            End Set
        End Property

        Public Property extEventReloadSpec As ExternalEvent
            Get
                Return vextEventReloadSpec
            End Get
            Set(value As ExternalEvent)
                vextEventReloadSpec = value
            End Set
        End Property

        Public Property extEventAudit As ExternalEvent
            Get
                Return vextEventAudit
            End Get
            Set(value As ExternalEvent)
                vextEventAudit = value
            End Set
        End Property

        Public Property SharedUIApplication As UIApplication
            Get
                Return _sharedUIApplication
            End Get
            Set(value As UIApplication)
                _sharedUIApplication = value
            End Set
        End Property


        Public Property SnapShotPDFPath As String
            Get
                Return vSnapShotPDFPath
            End Get
            Set(value As String)
                vSnapShotPDFPath = value
            End Set
        End Property

        Public Property darkTheme As Theme
            Get
                Return vdarkTheme
            End Get
            Set(value As Theme)
                vdarkTheme = value
            End Set
        End Property

        Public Property docOpenedStillProcessed As Boolean
            Get
                Return _docOpenedStillBeingProcessed
            End Get
            Set(value As Boolean)
                _docOpenedStillBeingProcessed = value
            End Set
        End Property

        Public Property SpecGUIDHasChanged As Boolean
            Get
                Return _specGUIDHasChanged
            End Get
            Set(value As Boolean)
                _specGUIDHasChanged = value
            End Set
        End Property

        Public Property LoggedInDomainEmail As String
            Get
                Return vLoggedInDomainEmail
            End Get
            Set(value As String)
                vLoggedInDomainEmail = value
            End Set
        End Property

        Public Property darkThemeFailed As Boolean
            Get
                Return vdarkThemeFailed
            End Get
            Set(value As Boolean)
                vdarkThemeFailed = value
            End Set
        End Property

        ''' <summary>
        ''' Assigning this replaces the list that getKNInfoFromElement, getKNInfoFromTag and
        ''' reconcileElements search.
        ''' </summary>
        Public Property kn_NextGenDoc As List(Of cl_kn_NextGenDoc)
            Get
                Return vkn_NextGenDoc
            End Get
            Set(value As List(Of cl_kn_NextGenDoc))
                vkn_NextGenDoc = value
            End Set
        End Property

        ''' <summary>
        ''' Replaces kn_NextGenDoc with one record per work section (parent "Root"), clause (parent
        ''' its work-section number), keynote (parent its clause number) and project keynote (parent
        ''' "Root"). A work-section number seen before marks that section and all under it
        ''' "DuplicateWS"; keynotes under a soft-deleted clause count as deleted. KeynoteURL is the
        ''' clause GUID for clauses and keynotes, else the record's own GUID. When map is given it
        ''' receives each specification object with its record.
        ''' </summary>
        Friend Sub LoadKnNextGenDoc(ByVal spec As NS_SpecData.SpecDataRoot, Optional ByVal map As Dictionary(Of Object, cl_kn_NextGenDoc) = Nothing)
            Dim lst As New List(Of cl_kn_NextGenDoc)
            Dim sd As NS_SpecData.SpecData = spec?.data?.specData
            Dim seenWS As New HashSet(Of String)
            If sd?.specification?.workSections IsNot Nothing Then
                For Each ws As NS_SpecData.WorkSection In sd.specification.workSections
                    ' A Nothing number becomes "", so all unnumbered work sections share one key
                    ' and every one after the first is marked duplicate.
                    Dim wsNo As String = If(ws.workSectionCBINumber, "")
                    ' HashSet.Add returns False for a number already seen. Example: sections
                    ' numbered "A", "B", "A" get statuses "", "" and "DuplicateWS", and the third
                    ' section's clauses and keynotes inherit that status.
                    Dim status As String = If(seenWS.Add(wsNo), "", "DuplicateWS")
                    addKnRecord(lst, map, ws, wsNo, ws.workSectionTitle, "", "Root", ws.workSectionGUID, ws.workSectionGUID, "WorkSection", status, False)
                    ' A Nothing clause or keynote array is replaced by an empty one, so the loop
                    ' simply does not run.
                    For Each cl As NS_SpecData.Claus In If(ws.clauses, New NS_SpecData.Claus() {})
                        ' isSoftDeleted is compared as trimmed lower-case text: "True", " 1 " and
                        ' "TRUE" mark the clause deleted; any other value, Nothing included, does
                        ' not.
                        Dim softDel As String = If(cl.isSoftDeleted, "").Trim.ToLower
                        Dim clDeleted As Boolean = (softDel = "true" OrElse softDel = "1")
                        addKnRecord(lst, map, cl, cl.clauseNumber, cl.clauseTitle, cl.keynoteText2, wsNo, cl.clauseGUID, cl.clauseGUID, "Clause", status, clDeleted)
                        For Each kn As NS_SpecData.Keynotes In If(cl.keynotes, New NS_SpecData.Keynotes() {})
                            addKnRecord(lst, map, kn, kn.keynoteID_Dortedex, kn.keynoteText, kn.keynoteText2, cl.clauseNumber, kn.keynoteGUID, cl.clauseGUID, "Keynote", status, kn.isDeleted OrElse clDeleted)
                        Next
                    Next
                Next
            End If
            If sd?.keynotes_Custom IsNot Nothing Then
                For Each ck As NS_SpecData.Keynotes_Custom In sd.keynotes_Custom
                    ' Project keynotes always get an empty status, so duplicate work-section
                    ' numbers never affect them.
                    addKnRecord(lst, map, ck, ck.keynoteID_Custom, ck.keynoteText_Custom, ck.keynoteText2_Custom, "Root", ck.keynoteGUID_Custom, ck.keynoteGUID_Custom, "ProjectKeynote", "", ck.isDeleted_Custom)
                Next
            End If
            ' A new list is assigned, so readers still looping over the old one are not disturbed.
            kn_NextGenDoc = lst
        End Sub

        ''' <summary>
        ''' Builds one record and appends it. A Nothing number, text, GUID or URL becomes "", while
        ''' parent, type and status are stored as passed. When map is given, it is keyed by the raw
        ''' specification object, so adding the same object twice keeps only the later record.
        ''' </summary>
        Private Sub addKnRecord(lst As List(Of cl_kn_NextGenDoc), map As Dictionary(Of Object, cl_kn_NextGenDoc), raw As Object, no As String, text As String, text2 As String, parent As String, guid As String, url As String, type As String, status As String, deleted As Boolean)
            Dim rec As New cl_kn_NextGenDoc With {.KeynoteNo = If(no, ""), .KeynoteText = If(text, ""), .KeynoteText2 = If(text2, ""), .KeynoteParant = parent, .KeynoteGUID = If(guid, ""), .KeynoteURL = If(url, ""), .KeynoteType = type, .KeynoteStatus = status, .KeynoteDeleted = deleted}
            lst.Add(rec)
            If map IsNot Nothing Then map(raw) = rec
        End Sub

        Public Property RevitMKElements As List(Of cl_ExistingRevitElements)
            Get
                Return vRevitMKElements
            End Get
            Set(value As List(Of cl_ExistingRevitElements))
                vRevitMKElements = value
            End Set
        End Property

        ''' <summary>
        ''' The collectors clear this list in place rather than assigning a new one, so anyone
        ''' holding the reference sees each refill.
        ''' </summary>
        Public Property UnrelatedKNElements As List(Of cl_ExistingUnrelatedKNRevitElements)
            Get
                Return vUnrelatedKNElements
            End Get
            Set(value As List(Of cl_ExistingUnrelatedKNRevitElements))
                vUnrelatedKNElements = value
            End Set
        End Property

        Public Property NewReconcileClicked As Boolean
            Get
                Return vNewReconcileClicked
            End Get
            Set(value As Boolean)
                vNewReconcileClicked = value
            End Set
        End Property

        Public Property journalFile As String
            Get
                Return vjournalFile
            End Get
            Set(value As String)
                vjournalFile = value
            End Set
        End Property

        Public Property revitVer As String
            Get
                Return vrevitVer
            End Get
            Set(value As String)
                vrevitVer = value
            End Set
        End Property

        Public Property mkAPIAddress As String
            Get
                Return vmkAPIAddress
            End Get
            Set(value As String)
                vmkAPIAddress = value
            End Set
        End Property

        Public Property mkServer As IExternalResourceServer
            Get
                Return vmkServer
            End Get
            Set(value As IExternalResourceServer)
                vmkServer = value
            End Set
        End Property

        Public Property updaterId As UpdaterId
            Get
                Return vupdaterId
            End Get
            Set(value As UpdaterId)
                vupdaterId = value
            End Set
        End Property

        Public Property ManRefresh As Boolean
            Get
                Return vManRefresh
            End Get
            Set(value As Boolean)
                vManRefresh = value
            End Set
        End Property

        Public Property ShortKeynote As Boolean
            Get
                Return vShortKeynote
            End Get
            Set(value As Boolean)
                vShortKeynote = value
            End Set
        End Property

#End Region

End Module
