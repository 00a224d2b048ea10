' Code-behind for a settings window that shares the application view model as its data context and
' logs the user in when its confirm button is pressed. The credential editors set credChanged on
' any edit, so an already logged in user is only logged in again if something was edited first.
' LogUserIn posts the credentials to the accounts endpoint and blocks for the reply. On success it
' stores the session key, restores a tab and writes the credentials and key, each passed through
' EncryptStr, to a file under application data. Every other outcome clears LoggedIn, selects tab 0
' and shows the error in _errorMsg.
Imports System.Net.Http.Json

Public Class Settings
    ''' <summary>
    ''' Set by TextEdit_EditValueChanged and never reset, so one edit makes every later confirm in
    ''' this window log in again.
    ''' </summary>
    Private credChanged As Boolean = False

    ''' <summary>
    ''' Tab selected when the window opened; a successful login returns to it unless it was -1.
    ''' </summary>
    Private _existingSelTabIndex As Integer

    Private Sub Settings_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Try

            Me.DataContext = SharedCode.SharedVM
            _existingSelTabIndex = SharedCode.SharedVM.SelectedTabIndex
            If SharedCode.SharedVM.LoggedIn Then
                ' The window is taller when logged in than when not.
                Me.Height = 497
            Else
                Me.Height = 350
            End If

            lbl_version.Content = "MasterKey Version: " & Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

        Catch ex As Exception
            ' Errors here only show a message box with the stack trace; the window still opens.
            MsgBox(ex.Message & vbCrLf & ex.StackTrace.ToString)
        End Try
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim exceptionsForm As New frm_Exceptions
        exceptionsForm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Logged in with no edits closes at once; otherwise a login runs and the window closes only on
    ''' success, so a failure stays visible with its error text.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        If SharedCode.SharedVM.LoggedIn Then
            If credChanged Then
                'here i will login and get the session key
                'and save the credentails to a file if succesful

                If LogUserIn() Then Me.Close()
            Else
                Me.Close()

            End If
        Else
            'here i will login and get the session key
            'and save the credentails to a file if succesful
            If LogUserIn() Then
                Me.Close()
            End If


        End If


    End Sub

    ''' <summary>
    ''' Returns True only for HTTP 200 with state "1" and a written credentials file; every other
    ''' path returns False after setting the error message and tab 0.
    ''' </summary>
    Private Function LogUserIn() As Boolean
        Try
            Using client As New Net.Http.HttpClient
            Dim my_credentials As New Account

            my_credentials.grant_type = "password"
            my_credentials.username = SharedCode.SharedVM.Mk_Credentials.UserEmail
            my_credentials.password = SharedCode.SharedVM.Mk_Credentials.UserPassword
            my_credentials.userStatCADDesc = "string"
            my_credentials.userStatOS = "string"

            ' .Result blocks the calling thread until the reply arrives.
            Using response As Net.Http.HttpResponseMessage = client.PostAsJsonAsync(Of Account)(SharedCode.mkAPIAddress & "/mk3/accounts", my_credentials).Result

            ' Check the response status code
            If response.StatusCode = Net.HttpStatusCode.OK Then
                'means its successful
                'deserialise it 
                Dim my_raw_results = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Account_Ret)(response.Content.ReadAsStringAsync().Result)
                ' State is compared as the string "1".
                If my_raw_results.state = "1" Then
                    SharedCode.SharedVM.Mk_Credentials.SessionToken = my_raw_results.data.sessionkey
                    SharedCode.SharedVM.Mk_Credentials.Message = ""
                    SharedCode.SharedVM.LoggedIn = True



                    ' An error from setting the tab is swallowed, so the credentials are still
                    ' saved.
                    Try
                        ' Example: opened with tab 3 selected, login returns to tab 3; opened with
                        ' -1, tab 1 is chosen.
                        If SharedCode.SharedVM.SelectedTabIndex = -1 Then
                            SharedCode.SharedVM.SelectedTabIndex = 1
                        Else
                            SharedCode.SharedVM.SelectedTabIndex = _existingSelTabIndex 'if i was in a previous tab go back to it
                        End If
                    Catch ex As Exception

                    End Try

                    'save it for next time
                    Dim sssw As New IO.StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Masterkey\activationR3.txt", False)
                    ' If the Masterkey folder is missing, StreamWriter throws and the outer
                    ' handler sets LoggedIn back to False and returns False.
                    Dim cryp As New EncryptStr("MasterKey")
                    ' One line of four fields joined by "|##|": user name, email, password,
                    ' session key; False above overwrites the file.
                    sssw.WriteLine(cryp.EncryptData(Environment.UserName) & "|##|" &
                           cryp.EncryptData(SharedCode.SharedVM.Mk_Credentials.UserEmail) & "|##|" &
                           cryp.EncryptData(SharedCode.SharedVM.Mk_Credentials.UserPassword) & "|##|" & cryp.EncryptData(my_raw_results.data.sessionkey))
                    sssw.Close()
                    Return True
                Else
                    SharedCode.SharedVM.LoggedIn = False
                    SharedCode.SharedVM.Mk_Credentials.Message = my_raw_results.message.title & vbCrLf & vbCrLf & my_raw_results.message.display.content
                    SharedCode.SharedVM.SelectedTabIndex = 0
                    _errorMsg.Text = my_raw_results.message.title

                End If
            Else
                ' StatusCode.ToString gives the enum name, e.g. a 401 reply shows "Unauthorized"
                ' under "Error".
                SharedCode.SharedVM.Mk_Credentials.Message = "Error" & vbCrLf & vbCrLf & response.StatusCode.ToString
                SharedCode.SharedVM.LoggedIn = False
                SharedCode.SharedVM.SelectedTabIndex = 0
                _errorMsg.Text = "Error" & vbCrLf & vbCrLf & response.StatusCode.ToString
            End If
            End Using
            End Using


            ' Reached after any non-200 reply or a state other than "1".
            Return False
        Catch ex As Exception
            ' Network, parsing or file errors read as a failed login, with the error shown.
            SharedCode.SharedVM.Mk_Credentials.Message = "Error" & vbCrLf & vbCrLf & ex.Message
            SharedCode.SharedVM.LoggedIn = False
            SharedCode.SharedVM.SelectedTabIndex = 0
            _errorMsg.Text = "Error" & vbCrLf & vbCrLf & ex.Message
            Return False
        End Try

    End Function

    Private Sub TextEdit_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        credChanged = True
    End Sub
End Class
