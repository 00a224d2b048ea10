Imports System.Net.Http
Imports System.Web
Imports Autodesk.Revit.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.XtraRichEdit.Import.Html
Imports Newtonsoft.Json
Imports Syncfusion.UI.Xaml.TreeView
Imports System.Text.Json
Imports Microsoft.AspNetCore.SignalR.Client
Imports CyviZo.MKPalette
Imports System.Windows
Imports Microsoft.Web.WebView2.Core

Partial Public Class MKPalette
    Inherits System.Windows.Controls.UserControl
    Implements IDockablePaneProvider
End Class
