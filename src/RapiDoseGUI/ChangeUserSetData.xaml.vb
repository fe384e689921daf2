' Edits the user-entered values of a measurement (kV, mA, mAs, time, SSD, location and comment) in
' place, and can undo those edits. The window is its own binding source. Each property setter
' writes straight into the shared measurement object, and the first write to an item saves a clone
' of it so Cancel can put the earlier item back. OK can store the current values as
' application-setting defaults. Both buttons call OnChanged on the measurement and close with a
' DialogResult. A pen input panel is attached to the text boxes on load when a setting enables it.
Imports RapiDoseFoundation
Imports InkInput
Public Class ChangeUserSetData

#Region " Deklarationen "

  ''' <summary>
  ''' The setters change this object immediately, so edits are live before OK is pressed; undoing
  ''' them on Cancel depends on the saved copies below.
  ''' </summary>
  Private _measurement As RapiDoseFoundation.Measurement  ''' Referenz auf Messobject
  ''' <summary>
  ''' Copies of each item as it was before its first change in this dialog; Nothing means the
  ''' property setter never ran for that item.
  ''' </summary>
  Private _orgKv As MeasurementItem = Nothing
  Private _orgMa As MeasurementItem = Nothing
  Private _orgMas As MeasurementItem = Nothing
  Private _orgTime As MeasurementItem = Nothing
  Private _orgSsd As MeasurementItem = Nothing
  Private _orgLocation As MeasurementItem = Nothing
  Private _orgComment As MeasurementItem = Nothing
  ''' <summary>
  ''' Created at most once in the Loaded handler; staying Nothing means the panel is disabled by
  ''' setting or its creation failed.
  ''' </summary>
  Private _textPanel As InkInputPanel = Nothing


#End Region

#Region " Eigenschaften "

  ''' <summary>
  ''' All seven properties follow this pattern. A value that is blank after trimming, e.g. "  ",
  ''' deactivates the item but is still stored unchanged. IsChanged is set on every write, even when
  ''' the value is the same.
  ''' </summary>
  Property kV() As String
    Get
      Return _measurement.UserSetkV.Value
    End Get
    Set(ByVal value As String)
      ' Only the first write clones, so after several edits Cancel still restores the item as it
      ' was when the dialog opened.
      If _orgKv Is Nothing Then _orgKv = _measurement.UserSetkV.Clone
      If value.Trim <> "" Then
        _measurement.UserSetkV.IsActive = True
      Else
        _measurement.UserSetkV.IsActive = False
      End If
      _measurement.UserSetkV.Value = value
      _measurement.UserSetkV.IsChanged = True
    End Set
  End Property

  Property mA() As String
    Get
      Return _measurement.UserSetmA.Value
    End Get
    Set(ByVal value As String)
      If _orgMa Is Nothing Then _orgMa = _measurement.UserSetmA.Clone
      If value.Trim <> "" Then
        _measurement.UserSetmA.IsActive = True
      Else
        _measurement.UserSetmA.IsActive = False
      End If
      _measurement.UserSetmA.Value = value
      _measurement.UserSetmA.IsChanged = True
    End Set
  End Property

  Property mAs() As String
    Get
      Return _measurement.UserSetmAs.Value
    End Get
    Set(ByVal value As String)
      If _orgMas Is Nothing Then _orgMas = _measurement.UserSetmAs.Clone
      If value.Trim <> "" Then
        _measurement.UserSetmAs.IsActive = True
      Else
        _measurement.UserSetmAs.IsActive = False
      End If
      _measurement.UserSetmAs.Value = value
      _measurement.UserSetmAs.IsChanged = True
    End Set
  End Property

  Property Time() As String
    Get
      Return _measurement.UserSetTime.Value
    End Get
    Set(ByVal value As String)
      If _orgTime Is Nothing Then _orgTime = _measurement.UserSetTime.Clone
      If value.Trim <> "" Then
        _measurement.UserSetTime.IsActive = True
      Else
        _measurement.UserSetTime.IsActive = False
      End If
      _measurement.UserSetTime.Value = value
      _measurement.UserSetTime.IsChanged = True
    End Set
  End Property

  Property SSD() As String
    Get
      Return _measurement.UserSetSSD.Value
    End Get
    Set(ByVal value As String)
      If _orgSsd Is Nothing Then _orgSsd = _measurement.UserSetSSD.Clone
      If value.Trim <> "" Then
        _measurement.UserSetSSD.IsActive = True
      Else
        _measurement.UserSetSSD.IsActive = False
      End If
      _measurement.UserSetSSD.Value = value
      _measurement.UserSetSSD.IsChanged = True
    End Set
  End Property

  Property Location() As String
    Get
      Return _measurement.UserLocation.Value
    End Get
    Set(ByVal value As String)
      If _orgLocation Is Nothing Then _orgLocation = _measurement.UserLocation.Clone
      If value.Trim <> "" Then
        _measurement.UserLocation.IsActive = True
      Else
        _measurement.UserLocation.IsActive = False
      End If
      _measurement.UserLocation.Value = value
      _measurement.UserLocation.IsChanged = True
    End Set
  End Property

  Property Comment() As String
    Get
      Return _measurement.UserComment.Value
    End Get
    Set(ByVal value As String)
      If _orgComment Is Nothing Then _orgComment = _measurement.UserComment.Clone
      If value.Trim <> "" Then
        _measurement.UserComment.IsActive = True
      Else
        _measurement.UserComment.IsActive = False
      End If
      _measurement.UserComment.Value = value
      _measurement.UserComment.IsChanged = True
    End Set
  End Property

#End Region

#Region " Konstruktor "

  Public Sub New(ByRef Measurement As RapiDoseFoundation.Measurement)
    InitializeComponent()
    _measurement = Measurement
    ' Bindings inside LayoutRoot resolve against this window's properties, which wrap the
    ' measurement's items.
    LayoutRoot.DataContext = Me
    ' The checkbox starts from the stored setting, so the last choice made on OK carries over.
    CheckBoxDefaultValues.IsChecked = My.Settings.ApplicationSettings.Item("List_UserSetDataIsDefaultForNew").Value
    TextBoxKv.Focus()
  End Sub

#End Region

#Region " Standardereignisse "

  Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    ' Taking focus away from whichever text box holds it happens before the restore below.
    ButtonCancel.Focus()
    ' A field that was never set through its property has no saved copy and is left as it is.
    If _orgKv IsNot Nothing Then
      ' The clone replaces the item object itself rather than copying values back into the
      ' existing one.
      _measurement.UserSetkV = _orgKv
    End If
    If _orgMa IsNot Nothing Then
      _measurement.UserSetmA = _orgMa
    End If
    If _orgMas IsNot Nothing Then
      _measurement.UserSetmAs = _orgMas
    End If
    If _orgTime IsNot Nothing Then
      _measurement.UserSetTime = _orgTime
    End If
    If _orgSsd IsNot Nothing Then
      _measurement.UserSetSSD = _orgSsd
    End If
    If _orgLocation IsNot Nothing Then
      _measurement.UserLocation = _orgLocation
    End If
    If _orgComment IsNot Nothing Then
      _measurement.UserComment = _orgComment
    End If
    DialogResult = False
    ' Listeners are notified after the restore as well, because the items were already changed
    ' while editing.
    _measurement.OnChanged()
    Close()
  End Sub

  Private Sub ButtonOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    ' The checkbox state is saved on every OK, whether checked or not.
    My.Settings.ApplicationSettings.Item("List_UserSetDataIsDefaultForNew").Value = CheckBoxDefaultValues.IsChecked
    ' IsChecked is a nullable Boolean; only a checked box, not Nothing or False, passes this test.
    If CheckBoxDefaultValues.IsChecked = True Then
      ' The measurement's current values are saved as defaults, including blank ones from cleared
      ' fields.
      My.Settings.UserSetData_kV = _measurement.UserSetkV.Value
      My.Settings.UserSetData_Location = _measurement.UserLocation.Value
      My.Settings.UserSetData_mA = _measurement.UserSetmA.Value
      My.Settings.UserSetData_mAs = _measurement.UserSetmAs.Value
      My.Settings.UserSetData_SSD = _measurement.UserSetSSD.Value
      My.Settings.UserSetData_Time = _measurement.UserSetTime.Value
      My.Settings.UserSetData_Comment = _measurement.UserComment.Value
    End If
    DialogResult = True
    _measurement.OnChanged()
    Close()
  End Sub

  Private Sub ChangeUserSetData_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    ' The Nothing check stops a second panel from being built if Loaded fires again.
    If _textPanel Is Nothing And My.Settings.ApplicationSettings.Item("List_UseTabletPCInputPanel").Value Then
      ' Any failure is ignored and the dialog works without the panel. If attaching a box fails,
      ' _textPanel is already set, so no new attempt is made.
      Try
        _textPanel = New InkInputPanel(TextBoxComment, True)
        _textPanel.AddAttachedTextBox(TextBoxKv, True)
        _textPanel.AddAttachedTextBox(TextBoxLocation, True)
        _textPanel.AddAttachedTextBox(TextBoxMa, True)
        _textPanel.AddAttachedTextBox(TextBoxMas, True)
        _textPanel.AddAttachedTextBox(TextBoxSsd, True)
        _textPanel.AddAttachedTextBox(TextBoxTime, True)
      Catch ex As Exception
      End Try
    End If
  End Sub

  Private Sub ButtonClearAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonClearAll.Click
    ' Going through the properties clones each item before its first change and marks it inactive,
    ' so Cancel can still undo the clear.
    Comment = ""
    kV = ""
    Location = ""
    mA = ""
    mAs = ""
    SSD = ""
    Time = ""
    ' These setters raise no change notification, so the text boxes are emptied directly as well.
    TextBoxComment.Text = ""
    TextBoxKv.Text = ""
    TextBoxLocation.Text = ""
    TextBoxMa.Text = ""
    TextBoxMas.Text = ""
    TextBoxSsd.Text = ""
    TextBoxTime.Text = ""
  End Sub

#End Region

End Class
