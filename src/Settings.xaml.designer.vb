Option Strict On
Option Explicit On


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Settings
    Inherits System.Windows.Window

    '''<summary>
    '''_errorMsg Name Field
    '''</summary>
    Friend WithEvents _errorMsg As System.Windows.Controls.TextBox

    '''<summary>
    '''lbl_version Name Field
    '''</summary>
    Friend WithEvents lbl_version As System.Windows.Controls.Label

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.9.0")> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/CyviZo;V2025.24.07.2026;component/settings.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

End Class
