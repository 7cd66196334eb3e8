' Shows a piece of text in a button and copies it to the clipboard when the button is clicked.
' Both the Text dependency property's change callback and the plain Text property write straight
' into the inner CopyText element, which the click handler then reads. The button's tooltip comes
' from a translation lookup made when the control is constructed.
Imports System.Windows
Imports System.Windows.Controls
Imports IXVEVO.SupportFramework.Localization

Namespace Views.UserControls
''' <summary>
''' Interaction logic for CopyButton.xaml
''' </summary>
Partial Public Class CopyButton
    Inherits UserControl

    Public Sub New()
        Me.InitializeComponent

        Me.CopybuttonItem.ToolTip = Translations.Instance.GetTranslationFromKey("GLB_ClickToCopy")

    End Sub

    Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(UserControl), New PropertyMetadata(AddressOf TextPropertyChanged))

    Private Shared Sub TextPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim button = CType(d, CopyButton)
        button.CopyText.Text = CType(e.NewValue, String)
    End Sub

    Public Property Text() As String
        Get
            Return CopyText.Text
        End Get
        Set(value As String)
            CopyText.Text = value
        End Set
    End Property

    Private Sub CopybuttonItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Passing True keeps the copied text on the clipboard even after the application exits.
        System.Windows.Clipboard.SetDataObject(CopyText.Text, True)
    End Sub
End Class
End Namespace
