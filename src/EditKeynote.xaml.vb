Option Explicit On

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Runs a modal WPF dialog that adds or edits a keynote held in an EditKeynoteData object. The
''' caller passes the object to editKeynote, which picks the title and editable fields from the
''' isAddKeynote, isCustomKN and isClaus flags, fills the text boxes, attaches TextChanged handlers
''' and blocks in ShowDialog. While the dialog is open, each handler writes reformatted text
''' straight back into that same object, and the number handler also checks the number against
''' pKeynoteNumbers and switches the error labels and OK button. When the window closes,
''' Window_Closing uses the _okBtnClicked flag to decide whether the caller gets the edited object
''' or Nothing.
''' </summary>
Public Class EditKeynote

    ''' <summary>
    ''' Holds the object passed in, which the handlers change in place; it is also the return value,
    ''' cleared to Nothing on cancel.
    ''' </summary>
    Private _KeynoteData As EditKeynoteData
    ''' <summary>
    ''' Holds the number a custom keynote arrived with, so keeping that number is not reported as a
    ''' duplicate.
    ''' </summary>
    Private _passedinNumber As String = ""
    ''' <summary>
    ''' Only OK sets this, so closing the window by any other means, such as the title bar, also
    ''' counts as cancel.
    ''' </summary>
    Private _okBtnClicked As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ' The flag is set before Close because Close raises Window_Closing, which reads it.
        _okBtnClicked = True
        Me.Close()

    End Sub
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        _KeynoteData = Nothing
        Me.Close()
    End Sub

    ''' <summary>
    ''' Blocks until the dialog closes, then returns kd itself with its edits, or Nothing if the
    ''' user did not press OK.
    ''' </summary>
    Public Function editKeynote(kd As EditKeynoteData) As EditKeynoteData
        _KeynoteData = kd
        If kd.isAddKeynote = False Then
            If kd.isCustomKN = True Then
                Me.Title = "Edit Project Keynote"
                txtKeynoteNo.IsEnabled = True
                DetailNote.IsEnabled = False
                _passedinNumber = kd.KeynoteNumber
            ElseIf kd.isClaus = True Then
                Me.Title = "Edit CBI Keynote"
                txtKeynoteNo.IsEnabled = False
                KeynoteNote.IsEnabled = False
                DetailNote.IsEnabled = True
            Else
                txtKeynoteNo.IsEnabled = False
                Me.Title = "Edit Keynote"
            End If
        Else
            If kd.isCustomKN = True Then
                Me.Title = "Add Project Keynote"
                txtKeynoteNo.IsEnabled = True
                ' A new custom keynote starts with OK off until the number handler accepts a
                ' number and the note is not empty.
                btnOK.IsEnabled = False
                DetailNote.IsEnabled = False
                _passedinNumber = kd.KeynoteNumber
            Else
                txtKeynoteNo.IsEnabled = False
                Me.Title = "Add Keynote"
            End If
        End If
        ' The boxes are filled before the handlers are attached, so the starting values are
        ' neither validated nor reformatted.
        txtKeynoteNo.Text = (kd.KeynoteNumber)
        KeynoteNote.Text = (kd.KeynoteText)
        DetailNote.Text = (kd.KeynoteText2)
        AddHandler KeynoteNote.TextChanged, AddressOf KeynoteNote_TextChanged
        AddHandler DetailNote.TextChanged, AddressOf DetailNote_TextChanged
        ' The number handler is attached only for custom keynotes, because in every other mode the
        ' number box is disabled.
        If kd.isCustomKN = True Then AddHandler txtKeynoteNo.TextChanged, AddressOf KeynoteNo_TextChanged

        Me.ShowDialog()
        Return _KeynoteData
    End Function
    Private Sub KeynoteNote_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        ' Assigning Text below raises TextChanged again, so the handler detaches itself first to
        ' avoid recursion and reattaches at the end.
        RemoveHandler KeynoteNote.TextChanged, AddressOf KeynoteNote_TextChanged
        ' A keynote number shown as in error keeps OK off.
        If KeynoteNote.Text <> "" And txtKeynoteNo.Text <> "" And lblError.Visibility <> System.Windows.Visibility.Visible Then
            btnOK.IsEnabled = True
        End If
        ' Replacing Text moves the caret, so the selection is saved here and restored afterwards
        ' to let typing continue in place.
        Dim selectionStartPos As Integer = KeynoteNote.SelectionStart
        Dim selectionLenght As Integer = KeynoteNote.SelectionLength

        KeynoteNote.Text = SharedCode.formatCaseString(KeynoteNote.Text)
        KeynoteNote.SelectionStart = selectionStartPos
        KeynoteNote.SelectionLength = selectionLenght
        KeynoteNote.ToolTip = KeynoteNote.Text
        _KeynoteData.KeynoteText = KeynoteNote.Text
        AddHandler KeynoteNote.TextChanged, AddressOf KeynoteNote_TextChanged
    End Sub
    Private Sub DetailNote_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        RemoveHandler DetailNote.TextChanged, AddressOf DetailNote_TextChanged

        Dim selectionStartPos As Integer = DetailNote.SelectionStart
        Dim selectionLenght As Integer = DetailNote.SelectionLength

        DetailNote.Text = SharedCode.formatCaseString(DetailNote.Text)
        DetailNote.SelectionStart = selectionStartPos
        DetailNote.SelectionLength = selectionLenght

        DetailNote.ToolTip = DetailNote.Text
        _KeynoteData.KeynoteText2 = DetailNote.Text
        AddHandler DetailNote.TextChanged, AddressOf DetailNote_TextChanged
    End Sub
    ''' <summary>
    ''' Returns True for an empty string, since the loop never runs; the caller tests for empty on
    ''' its own.
    ''' </summary>
    Private Function IsAlphaNumeric(ByVal text As String) As Boolean
        For Each chr As Char In text
            If Not Char.IsLetterOrDigit(chr) Then
                Return False
            End If
        Next
        Return True
    End Function
    Private Sub KeynoteNo_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        RemoveHandler txtKeynoteNo.TextChanged, AddressOf KeynoteNo_TextChanged
        ' For example, "A-1" fails here because '-' is not a letter or digit.
        If txtKeynoteNo.Text = "" OrElse Not IsAlphaNumeric(txtKeynoteNo.Text) Then
            lblError.Content = ("Keynote number must")
            lblError2.Content = ("be alphanumeric")
            lblError.Visibility = System.Windows.Visibility.Visible
            lblError2.Visibility = System.Windows.Visibility.Visible
            btnOK.IsEnabled = False
            AddHandler txtKeynoteNo.TextChanged, AddressOf KeynoteNo_TextChanged
            Exit Sub
        End If
        ' Both sides are lowercased. If "a1" was passed in, typing "A1" skips the duplicate search
        ' entirely.
        If txtKeynoteNo.Text.ToLower <> LCase(_passedinNumber) Then
            For Each kn As String In _KeynoteData.pKeynoteNumbers
                If kn.ToLower = txtKeynoteNo.Text.ToLower Then
                    lblError.Content = ("Error:")
                    lblError2.Content = ("Number already in use.")
                    lblError.Visibility = System.Windows.Visibility.Visible
                    lblError2.Visibility = System.Windows.Visibility.Visible
                    btnOK.IsEnabled = False
                    AddHandler txtKeynoteNo.TextChanged, AddressOf KeynoteNo_TextChanged
                    Exit Sub
                End If
            Next
        End If
        lblError.Visibility = System.Windows.Visibility.Hidden
        lblError2.Visibility = System.Windows.Visibility.Hidden

        Dim selectionStartPos As Integer = txtKeynoteNo.SelectionStart
        Dim selectionLenght As Integer = txtKeynoteNo.SelectionLength

        ' The number is reformatted only after it has passed both checks; on failure the text is
        ' left exactly as typed.
        txtKeynoteNo.Text = SharedCode.formatCaseString(txtKeynoteNo.Text)
        txtKeynoteNo.SelectionStart = selectionStartPos
        txtKeynoteNo.SelectionLength = selectionLenght
        ' OK comes back on only when the note is not empty as well.
        If KeynoteNote.Text <> "" Then
            btnOK.IsEnabled = True
        End If
        _KeynoteData.KeynoteNumber = txtKeynoteNo.Text
        AddHandler txtKeynoteNo.TextChanged, AddressOf KeynoteNo_TextChanged
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' Cancel, the title bar and any other close without OK all end here and make editKeynote
        ' return Nothing.
        If _okBtnClicked = False Then
            _KeynoteData = Nothing
        End If
    End Sub
End Class
