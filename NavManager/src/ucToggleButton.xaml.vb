' A two-state switch control: it shows a header, a text reading OnContent or OffContent, and one
' of two buttons, and clicking the visible button flips IsOn. The four values live in dependency
' properties, but the visual work happens in the CLR setters. Header hides or shows the header
' block, and IsOn calls IsOn_Changed to swap the buttons and copy the matching text.
Imports System.Windows

Public Class ucToggleButton
    ''' <summary>
    ''' Each property below is registered with a default value ("Header", then "On", "Off" and
    ''' False) and with AffectsRender, so a change forces a new render pass.
    ''' </summary>
    Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header",
                                                                                              GetType(String),
                                                                                              GetType(ucToggleButton),
                                                                                              New FrameworkPropertyMetadata("Header",
                                                                                                                            FrameworkPropertyMetadataOptions.AffectsRender))
    Public Shared ReadOnly OnContentProperty As DependencyProperty = DependencyProperty.Register("OnContent",
                                                                                                 GetType(String),
                                                                                                 GetType(ucToggleButton),
                                                                                                 New FrameworkPropertyMetadata("On",
                                                                                                                               FrameworkPropertyMetadataOptions.AffectsRender))
    Public Shared ReadOnly OffContentProperty As DependencyProperty = DependencyProperty.Register("OffContent",
                                                                                                 GetType(String),
                                                                                                 GetType(ucToggleButton),
                                                                                                 New FrameworkPropertyMetadata("Off",
                                                                                                                               FrameworkPropertyMetadataOptions.AffectsRender))
    Public Shared ReadOnly IsOnProperty As DependencyProperty = DependencyProperty.Register("IsOn",
                                                                                            GetType(Boolean),
                                                                                            GetType(ucToggleButton),
                                                                                            New FrameworkPropertyMetadata(False,
                                                                                                                          FrameworkPropertyMetadataOptions.AffectsRender))

    Public Property Header As String
        Get
            Return GetValue(HeaderProperty)
        End Get
        Set(value As String)
            SetValue(HeaderProperty, value)
            ' Both Nothing and an empty string collapse the header block, so Header = "" removes
            ' it from layout rather than leaving an empty gap, and any other text makes it
            ' visible.
            If value Is Nothing Then
                txbHeader.Visibility = Visibility.Collapsed
            ElseIf value.Length = 0 Then
                txbHeader.Visibility = Visibility.Collapsed
            Else
                txbHeader.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    Public Property OnContent As String
        Get
            Return GetValue(OnContentProperty)
        End Get
        Set(value As String)
            SetValue(OnContentProperty, value)
        End Set
    End Property
    Public Property OffContent As String
        Get
            Return GetValue(OffContentProperty)
        End Get
        Set(value As String)
            SetValue(OffContentProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The buttons and content text are refreshed only from this setter, so a change has to go
    ''' through IsOn for the display to follow it.
    ''' </summary>
    Public Property IsOn As Boolean
        Get
            Return GetValue(IsOnProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsOnProperty, value)
            ' This runs after SetValue so that IsOn_Changed reads the new value back through the
            ' getter.
            IsOn_Changed()
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ucToggleButton_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Making the control its own DataContext lets bindings without an explicit source resolve
        ' against the control's own properties.
        DataContext = Me
    End Sub

    ''' <summary>
    ''' The on button is visible only while IsOn is True, so clicking it switches to off, and btnOff
    ''' does the reverse.
    ''' </summary>
    Private Sub btnOn_Click(sender As Object, e As RoutedEventArgs) Handles btnOn.Click
        IsOn = False
    End Sub
    Private Sub btnOff_Click(sender As Object, e As RoutedEventArgs) Handles btnOff.Click
        IsOn = True
    End Sub
    ''' <summary>
    ''' Exactly one of the two buttons is visible at a time. The content text is copied at this
    ''' moment, so a later change to OnContent or OffContent does not reach txbContent until IsOn is
    ''' assigned again. For example, setting OnContent = "m" first and then IsOn = True makes the
    ''' text read "m".
    ''' </summary>
    Private Sub IsOn_Changed()
        If IsOn = True Then
            btnOn.Visibility = Visibility.Visible
            btnOff.Visibility = Visibility.Collapsed
            txbContent.Text = OnContent
        Else
            btnOn.Visibility = Visibility.Collapsed
            btnOff.Visibility = Visibility.Visible
            txbContent.Text = OffContent
        End If
    End Sub

End Class
