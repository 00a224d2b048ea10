' Holds the options for a cloud issue of a specification and sends them to a server as a snapshot
' request. Each property keeps a user choice, and most of them raise PropertyChanged so bound
' controls stay in step. generateSnapshot reads all of these choices and builds a SpecSnapshot
' from them and from the shared session. It then posts that snapshot with the session key header
' and reports progress through StatusTxt and PBarVisibility. On success the returned link is kept
' in the snapshot URL field.
Imports CyviZo.NS_SnapshotResponse
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json
Imports Newtonsoft.Json
Imports CyviZo.SharedCode
Public Class VM_CloudIssue
    Implements INotifyPropertyChanged

    Private _selectedWorkSections As ObservableCollection(Of WorkSection)


    ''' <summary>
    ''' Starts False, and nothing in this class changes it except the setter.
    ''' </summary>
    Private _BtnContinue As Boolean = False

    Private _cloudIssueName As String

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so the comma split in generateSnapshot gives
    ''' an empty access list by default.
    ''' </summary>
    Private _emailAddresses As String = ""

    ''' <summary>
    ''' generateSnapshot sets this directly from the server reply, so the property setter and any
    ''' change notice are skipped.
    ''' </summary>
    Private _snapShotURL As String = ""

    Private _pdfPrintSetPath As String

    Private _includeContractAppendix As Boolean

    Private _includeManufacturersAppendix As Boolean

    ''' <summary>
    ''' Starts True, but generateSnapshot never reads it; only RestrictedCloudIssue decides the
    ''' access type sent.
    ''' </summary>
    Private _publicCloudIssue As Boolean = True

    Private _restrictedCloudIssue As Boolean = False

    Private _statusTxt As String

    ''' <summary>
    ''' Performance, Installation, Maintenance, Warranty and Environmental all start True, and they
    ''' count only when IncludeManufacturersAppendix is set.
    ''' </summary>
    Private _performance As Boolean = True

    Private _installation As Boolean = True

    Private _maintenance As Boolean = True

    Private _warranty As Boolean = True

    Private _Environmental As Boolean = True

    Private _Worksections As ObservableCollection(Of WorkSection)

    Private _pBarVisibility As Boolean = False

    ''' <summary>
    ''' Both collections start as the same instance, so every work section counts as selected until
    ''' SelectedWorksections is replaced.
    ''' </summary>
    Public Sub New()
        Worksections = WorkSection.GetList()
        SelectedWorksections = Worksections
    End Sub

    ''' <summary>
    ''' The string passed here must match the property name exactly, or bound controls will not
    ''' refresh.
    ''' </summary>
    Private Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property EmailAddresses As String
        Get
            Return _emailAddresses
        End Get
        Set(value As String)
            If _emailAddresses <> value Then
                _emailAddresses = value
                RaisePropertyChanged("EmailAddresses")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other setters, this one raises no PropertyChanged, so a bound view will not see
    ''' changes.
    ''' </summary>
    Public Property snapShotURL As String
        Get
            Return _snapShotURL
        End Get
        Set(value As String)
            If _snapShotURL <> value Then
                _snapShotURL = value
            End If
        End Set
    End Property

    Public Property CloudIssueName As String
        Get
            Return _cloudIssueName
        End Get
        Set(value As String)
            If _cloudIssueName <> value Then
                _cloudIssueName = value
                RaisePropertyChanged("CloudIssueName")
            End If
        End Set
    End Property

    Public Property PdfPrintSetPath As String
        Get
            Return _pdfPrintSetPath
        End Get
        Set(value As String)
            If _pdfPrintSetPath <> value Then
                _pdfPrintSetPath = value
                RaisePropertyChanged("PdfPrintSetPath")
            End If
        End Set
    End Property

    Public Property IncludeContractAppendix As Boolean
        Get
            Return _includeContractAppendix
        End Get
        Set(value As Boolean)
            If _includeContractAppendix <> value Then
                _includeContractAppendix = value
                RaisePropertyChanged("IncludeContractAppendix")
            End If
        End Set
    End Property

    Public Property IncludeManufacturersAppendix As Boolean
        Get
            Return _includeManufacturersAppendix
        End Get
        Set(value As Boolean)
            If _includeManufacturersAppendix <> value Then
                _includeManufacturersAppendix = value
                RaisePropertyChanged("IncludeManufacturersAppendix")
            End If
        End Set
    End Property

    Public Property PublicCloudIssue As Boolean
        Get
            Return _publicCloudIssue
        End Get
        Set(value As Boolean)
            If _publicCloudIssue <> value Then
                _publicCloudIssue = value
                RaisePropertyChanged("PublicCloudIssue")
            End If
        End Set
    End Property

    Public Property RestrictedCloudIssue As Boolean
        Get
            Return _restrictedCloudIssue
        End Get
        Set(value As Boolean)
            If _restrictedCloudIssue <> value Then
                _restrictedCloudIssue = value
                RaisePropertyChanged("RestrictedCloudIssue")
            End If
        End Set
    End Property

    Public Property StatusTxt As String
        Get
            Return _statusTxt
        End Get
        Set(value As String)
            If _statusTxt <> value Then
                _statusTxt = value
                RaisePropertyChanged("StatusTxt")
            End If
        End Set
    End Property

    Public Property Performance As Boolean
        Get
            Return _performance
        End Get
        Set(value As Boolean)
            If _performance <> value Then
                _performance = value
                RaisePropertyChanged("Performance")
            End If
        End Set
    End Property


    Public Property Installation As Boolean
        Get
            Return _installation
        End Get
        Set(value As Boolean)
            If _installation <> value Then
                _installation = value
                RaisePropertyChanged("Installation")
            End If
        End Set
    End Property

    Public Property Maintenance As Boolean
        Get
            Return _maintenance
        End Get
        Set(value As Boolean)
            If _maintenance <> value Then
                _maintenance = value
                RaisePropertyChanged("Maintenance")
            End If
        End Set
    End Property

    Public Property Warranty As Boolean
        Get
            Return _warranty
        End Get
        Set(value As Boolean)
            If _warranty <> value Then
                _warranty = value
                RaisePropertyChanged("Warranty")
            End If
        End Set
    End Property

    Public Property Environmental As Boolean
        Get
            Return _Environmental
        End Get
        Set(value As Boolean)
            If _Environmental <> value Then
                _Environmental = value
                RaisePropertyChanged("Environmental")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This setter raises no PropertyChanged and has no equality check, so swapping the list will
    ''' not refresh bindings.
    ''' </summary>
    Public Property Worksections As ObservableCollection(Of WorkSection)
        Get
            Return _Worksections
        End Get
        Set(value As ObservableCollection(Of WorkSection))
            _Worksections = value
        End Set
    End Property

    Public Property SelectedWorksections As ObservableCollection(Of WorkSection)
        Get
            Return _selectedWorkSections
        End Get
        Set(value As ObservableCollection(Of WorkSection))
            ' The check is by reference, so the change notice fires only when a different
            ' collection object is assigned.
            If _selectedWorkSections IsNot value Then
                _selectedWorkSections = value
                RaisePropertyChanged("SelectedWorksections")
            End If
        End Set
    End Property

    Public Property PBarVisibility As Boolean
        Get
            Return _pBarVisibility
        End Get
        Set(value As Boolean)
            If _pBarVisibility <> value Then
                _pBarVisibility = value
                RaisePropertyChanged("PBarVisibility")
            End If
        End Set
    End Property

    Public Property BtnContinue As Boolean
        Get
            Return _BtnContinue
        End Get
        Set(value As Boolean)
            If _BtnContinue <> value Then
                _BtnContinue = value
                RaisePropertyChanged("BtnContinue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the counts are compared, not the items. If there are no selections, it returns False.
    ''' Since the constructor shares one instance, it returns True until the selection collection is
    ''' replaced with a shorter one.
    ''' </summary>
    Public Function isAllItemsChecked() As Boolean
        If SelectedWorksections.Count = 0 Then
            Return False
        End If
        Return Worksections.Count = SelectedWorksections.Count
    End Function

    Public Async Function generateSnapshot() As Task(Of Boolean)
        ' The progress bar is shown first. Every exit through a Return below hides it again.
        PBarVisibility = True
        StatusTxt = "Please wait while Dortedex generates the specification instance..."
        Dim strAccessType = "1"
        ' Access type 1 is sent unless the restricted option is set, which sends 2.
        If RestrictedCloudIssue = True Then strAccessType = "2"
        ' Stays empty unless IncludeManufacturersAppendix is on. For example, with only
        ' Performance and Warranty checked it becomes "1,4," and then "1,4".
        Dim strAppix = ""
        If IncludeManufacturersAppendix Then
            If Performance Then
                strAppix = strAppix & "1" & ","
            End If
            If Installation Then
                strAppix = strAppix & "2" & ","
            End If
            If Maintenance Then
                strAppix = strAppix & "3" & ","
            End If
            If Warranty Then
                strAppix = strAppix & "4" & ","
            End If
            If Environmental Then
                strAppix = strAppix & "5" & ","
            End If
            If strAppix.EndsWith(",") Then
                ' Trim does nothing here because only digits and commas are appended, so the
                ' untrimmed length still points at the trailing comma.
                strAppix = strAppix.Trim().Remove(strAppix.Length - 1)
            End If
        End If

        Dim accessList As List(Of AccessString) = New List(Of AccessString)()
        For Each email As String In EmailAddresses.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
            Dim accessString = New AccessString() With {
                .email = email,
                .isSend = True
            }
            accessList.Add(accessString)
        Next
        ' Section IDs are joined in collection order, so IDs 3, 7 and 12 give "3,7,12". An empty
        ' selection sends an empty string.
        Dim selectedWorksectionIds As String = ""
        For Each sec In SelectedWorksections
            selectedWorksectionIds = selectedWorksectionIds & sec.ID.ToString() & ","
        Next
        If selectedWorksectionIds.EndsWith(",") Then
            selectedWorksectionIds = selectedWorksectionIds.Trim().Remove(selectedWorksectionIds.Length - 1)
        End If

        ' The specification itself is always included. The spec GUID and version key come from
        ' shared state, so a spec must already be selected and the user must be logged in.
        Dim data As New SpecSnapshot With {
            .specGUID = SharedCode.SharedVM.SelectedSpecGUID,
            .includeSpecification = True,
            .includeContractAppendix = Me.IncludeContractAppendix,
            .includeManfacturerAppendix = Me.IncludeManufacturersAppendix,
            .accessType = CInt(strAccessType),
            .accessString = accessList.ToArray(),
            .snapshotPurpose = strAppix,
            .includeAllWorkSections = isAllItemsChecked(),
            .selectedWorkSections = selectedWorksectionIds,
            .snapshotName = Me.CloudIssueName,
            .versionKey = SharedCode.SharedVM.Mk_Credentials.VersionKey
        }

        ' This Newtonsoft.Json text is used only for logging. The request body is produced
        ' separately by PostAsJsonAsync with System.Text.Json.
        Dim serializeData = JsonConvert.SerializeObject(data)
        Logger("Sending data to the server")
        Logger(serializeData)
        ' A new client is created per call and disposed at End Using. Its only custom header is
        ' the session token.
        Using client = New HttpClient()
            client.DefaultRequestHeaders.Add("sessionKey", SharedCode.SharedVM.Mk_Credentials.SessionToken)
            Dim response As HttpResponseMessage
            Try
                ' The endpoint is mkAPIAddress followed by "/mk3/spec-snapshot". Exceptions from
                ' the send are caught so the user sees the message instead of the call faulting.
                response = Await client.PostAsJsonAsync(mkAPIAddress + "/mk3/spec-snapshot", data)
            Catch ex As Exception
                ' A network failure or timeout is a failure like the others below.
                Logger(ex.Message)
                StatusTxt = "Error: " + ex.Message
                PBarVisibility = False
                Return False
            End Try
            ' An HTTP success status is not enough by itself; the body's state field must also
            ' equal 1.
            If response.IsSuccessStatusCode Then
                Dim resData As SpecSnapshotResponse = Await response.Content.ReadFromJsonAsync(Of SpecSnapshotResponse)()
                If resData IsNot Nothing Then
                    If resData.state = 1 Then
                        StatusTxt = "Snapshot generated successfully"
                        ' The link is stored through the field, so snapShotURL raises no notice;
                        ' callers read it after the True result.
                        _snapShotURL = resData.data.linkURL
                        PBarVisibility = False
                        Return True
                    Else
                        ' The visible error joins the server's display title and content with no
                        ' separator. The full reply is also logged for diagnosis.
                        StatusTxt = "Error: " + resData.message.display.title + resData.message.display.content
                        Logger("Error: " + resData.message.display.title + resData.message.display.content)
                        Logger(response.ReasonPhrase)
                        Logger(response.StatusCode.ToString())
                        Logger(Await response.Content.ReadAsStringAsync())
                        PBarVisibility = False
                        Return False
                    End If
                End If
            Else
                Logger(response.ReasonPhrase)
                Logger(response.StatusCode.ToString())
                Logger(Await response.Content.ReadAsStringAsync())
                StatusTxt = "Error: " + response.ReasonPhrase
                PBarVisibility = False
                Return False
            End If
        End Using

        ' Reached only when a successful reply deserializes to Nothing. StatusTxt then still shows
        ' the waiting message while False is returned.
        PBarVisibility = False
        Return False
    End Function


End Class
