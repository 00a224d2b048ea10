' Stand-in for the MahApps.Metro icon packs (WPF): only PackIconModern and the one Kind that
' CyviZo uses. The icon is drawn as a plain shape in its Foreground, not the pack's artwork.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media

<Assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/iconpacks", "MahApps.Metro.IconPacks")>

Namespace MahApps.Metro.IconPacks

    Public Enum PackIconModernKind
        None
        AppFavoritesAdd
    End Enum

    ''' <summary>
    ''' An icon control: a square of the size given (16 by default) showing the icon of Kind.
    ''' </summary>
    Public Class PackIconModern
        Inherits Control

        Public Shared ReadOnly KindProperty As DependencyProperty =
            DependencyProperty.Register("Kind", GetType(PackIconModernKind), GetType(PackIconModern),
                                        New FrameworkPropertyMetadata(PackIconModernKind.None, FrameworkPropertyMetadataOptions.AffectsRender))

        Shared Sub New()
            WidthProperty.OverrideMetadata(GetType(PackIconModern), New FrameworkPropertyMetadata(16.0))
            HeightProperty.OverrideMetadata(GetType(PackIconModern), New FrameworkPropertyMetadata(16.0))
        End Sub

        Public Property Kind As PackIconModernKind
            Get
                Return CType(GetValue(KindProperty), PackIconModernKind)
            End Get
            Set(value As PackIconModernKind)
                SetValue(KindProperty, value)
            End Set
        End Property

        ''' <summary>AppFavoritesAdd: a star with a plus sign at its lower right.</summary>
        Protected Overrides Sub OnRender(dc As DrawingContext)
            If Kind = PackIconModernKind.None Then Return
            Dim w = ActualWidth, h = ActualHeight
            Dim star As New StreamGeometry()
            Using g = star.Open()
                For i = 0 To 9
                    Dim r = If(i Mod 2 = 0, 0.4, 0.17), a = Math.PI * (i / 5.0 - 0.5)
                    Dim p As New Point(w * (0.42 + r * Math.Cos(a)), h * (0.45 + r * Math.Sin(a)))
                    If i = 0 Then g.BeginFigure(p, True, True) Else g.LineTo(p, True, False)
                Next
            End Using
            dc.DrawGeometry(Foreground, Nothing, star)
            Dim pen As New Pen(Foreground, Math.Max(1, w / 10))
            dc.DrawLine(pen, New Point(w * 0.82, h * 0.68), New Point(w * 0.82, h))
            dc.DrawLine(pen, New Point(w * 0.67, h * 0.84), New Point(w * 0.97, h * 0.84))
        End Sub
    End Class

End Namespace
