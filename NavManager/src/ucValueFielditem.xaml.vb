' One row of an export-field list: it labels one FilesToCsv.AvailableValues member and offers a
' format text box and an m/km unit switch for it. Assigning ValueField runs SetUI, which stores
' the value, picks that field's default format, unit and visibilities, then writes the title,
' format and unit into the controls. FormatString and IsMetric keep backing fields for use before
' the controls exist, but once the controls are built they read back from them, so later reads
' return what the user typed or chose. The two visibility properties route through ToggleChanged
' and FormatChanged, which apply the stored value to the controls.
Imports System.Windows
Imports System.Windows.Controls
Imports NavManagerCommons
Imports NavManagerCommons.FilesToCsv

Public Class ucValueFielditem
    Inherits UserControl
    Implements ComponentModel.INotifyPropertyChanged

#Region "Class fields"
    ''' <summary>
    ''' Set only inside SetUI, which is the single path that changes the selected field.
    ''' </summary>
    Private valueEnum As FilesToCsv.AvailableValues
    Private _FormatString As String
    Private _IsMetric As Boolean
    ''' <summary>
    ''' These are remembered here so the visibility getters answer even before the controls are
    ''' created.
    ''' </summary>
    Private ToggleVis As Visibility
    Private FormatVis As Visibility
#End Region
#Region "Class properties"
    ''' <summary>
    ''' Display name of the current field, for example "Fish layback" for FishLayback.
    ''' </summary>
    Public ReadOnly Property Value As String
        Get
            Return EnumToString(ValueField)
        End Get
    End Property
    Public Property ValueField As FilesToCsv.AvailableValues
        Get
            Return valueEnum
        End Get
        Set(value As FilesToCsv.AvailableValues)
            SetUI(value)
        End Set
    End Property
    Public Property FormatString As String
        Get
            ' The box holds what the user typed, so it is read back once it exists.
            If txtFormat IsNot Nothing Then Return txtFormat.Text
            Return _FormatString
        End Get
        Set(value As String)
            ' The backing field is always updated so the value survives until txtFormat exists.
            _FormatString = value
            If txtFormat IsNot Nothing Then txtFormat.Text = value
        End Set
    End Property
    Public Property IsMetric As Boolean
        Get
            ' Likewise the switch holds the unit the user chose.
            If tgbUnit IsNot Nothing Then Return tgbUnit.IsOn
            Return _IsMetric
        End Get
        Set(value As Boolean)
            _IsMetric = value
            If tgbUnit IsNot Nothing Then tgbUnit.IsOn = value
        End Set
    End Property
    Public Property IsToggleVisible As Visibility
        Get
            Return ToggleVis
        End Get
        Set(value As Visibility)
            ToggleVis = value
            ToggleChanged(value)
        End Set
    End Property
    Public Property IsFormatVisible As Visibility
        Get
            Return FormatVis
        End Get
        Set(value As Visibility)
            FormatVis = value
            FormatChanged(value)
        End Set
    End Property

#End Region
#Region "Class events"
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region


    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The labels are set before IsOn because the switch copies its content text only when IsOn is
    ''' assigned. Loading therefore starts the switch on "m", whatever IsMetric held before.
    ''' </summary>
    Private Sub ucValueFielditem_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        tgbUnit.OnContent = "m"
        tgbUnit.OffContent = "km"
        tgbUnit.IsOn = True
    End Sub

    ''' <summary>
    ''' Members not listed fall through to a placeholder string rather than throwing.
    ''' </summary>
    Private Function EnumToString(value As FilesToCsv.AvailableValues) As String
        Select Case value
            Case FilesToCsv.AvailableValues.TrackName
                Return "Track name"
            Case FilesToCsv.AvailableValues.Time
                Return "Time"
            Case FilesToCsv.AvailableValues.EventNumber
                Return "Event number"
            Case FilesToCsv.AvailableValues.PositionX
                Return "Position X"
            Case FilesToCsv.AvailableValues.PositionY
                Return "Position Y"
            Case FilesToCsv.AvailableValues.PositionZ
                Return "Position Z"
            Case FilesToCsv.AvailableValues.MetricKP
                Return "KP"
            Case FilesToCsv.AvailableValues.DCC
                Return "DCC"
            Case FilesToCsv.AvailableValues.Heading
                Return "Heading"
            Case FilesToCsv.AvailableValues.FishLayback
                Return "Fish layback"
            Case FilesToCsv.AvailableValues.FishOffset
                Return "Fish offset"
            Case FilesToCsv.AvailableValues.FishHeight
                Return "Fish height"
            Case Else
                Return "§§§"
        End Select
    End Function
    Private Sub SetUI(ByVal value As FilesToCsv.AvailableValues)

        valueEnum = value
        ' Only MetricKP shows the unit switch, only TrackName and EventNumber hide the format box,
        ' and every case sets IsMetric to True. For example, ValueField = MetricKP gives format
        ' "0.000", both controls visible and the title "KP", while Time gets the date pattern
        ' "yyyyMMdd-HHmmss".
        Select Case value
            Case AvailableValues.TrackName 'Name
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Collapsed
            Case AvailableValues.Time 'Time
                FormatString = "yyyyMMdd-HHmmss"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.EventNumber 'Event no.
                FormatString = "0"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Collapsed
            Case AvailableValues.PositionX 'X
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.PositionY 'Y
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.PositionZ 'Z
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.MetricKP 'KP
                FormatString = "0.000"
                IsMetric = True
                IsToggleVisible = Visibility.Visible
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.DCC 'DCC
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.Heading 'Heading
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.FishLayback
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.FishOffset
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.FishHeight
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case Else
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
        End Select
        ' Unlike the property setters, these lines use the controls without a Nothing check, so
        ' ValueField must be assigned after the constructor has built them.
        lblTitle.Content = EnumToString(valueEnum)
        txtFormat.Text = FormatString
        tgbUnit.IsOn = IsMetric
    End Sub
    ''' <summary>
    ''' This applies the stored IsToggleVisible and re-pushes the unit. The Nothing check lets the
    ''' property be set before the controls exist.
    ''' </summary>
    Private Sub ToggleChanged(ByVal value As Visibility)
        If tgbUnit IsNot Nothing Then
            tgbUnit.Visibility = IsToggleVisible
            tgbUnit.IsOn = IsMetric
        End If
    End Sub
    ''' <summary>
    ''' The format box follows the same pattern: it applies the stored visibility and rewrites the
    ''' text, skipping both while txtFormat is Nothing.
    ''' </summary>
    Private Sub FormatChanged(ByVal value As Visibility)
        If txtFormat IsNot Nothing Then
            txtFormat.Visibility = IsFormatVisible
            txtFormat.Text = FormatString
        End If
    End Sub

End Class
