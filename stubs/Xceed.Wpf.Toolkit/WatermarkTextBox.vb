' Stand-in for the Xceed WPF toolkit's WatermarkTextBox, which no registry serves: a TextBox that shows
' its Watermark while it is empty, mapped to the toolkit's XAML namespace.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>

Namespace Xceed.Wpf.Toolkit
    Public Class WatermarkTextBox
        Inherits TextBox

        Public Shared ReadOnly WatermarkProperty As DependencyProperty =
            DependencyProperty.Register("Watermark", GetType(Object), GetType(WatermarkTextBox),
                                        New PropertyMetadata(Nothing, Sub(d, e) CType(d, WatermarkTextBox).ShowWatermark()))

        Public Property Watermark As Object
            Get
                Return GetValue(WatermarkProperty)
            End Get
            Set(value As Object)
                SetValue(WatermarkProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            ShowWatermark()
        End Sub

        ''' <summary>
        ''' While the box is empty its background shows the watermark in grey; typing restores it.
        ''' </summary>
        Private Sub ShowWatermark()
            If String.IsNullOrEmpty(Text) AndAlso Watermark IsNot Nothing Then
                Dim hint As New TextBlock With {.Text = Watermark.ToString(), .Foreground = Brushes.Gray, .Margin = New Thickness(2, 0, 0, 0)}
                Background = New VisualBrush(hint) With {.Stretch = Stretch.None, .AlignmentX = AlignmentX.Left, .AlignmentY = AlignmentY.Center}
            Else
                ClearValue(BackgroundProperty)
            End If
        End Sub
    End Class
End Namespace
