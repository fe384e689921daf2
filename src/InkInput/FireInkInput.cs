namespace InkInput {
  using System.Windows;
  using System.Windows.Controls;
  using System.Collections.Generic;
  using System.Collections.ObjectModel;
  using System.Threading;
  using System;
  using PenInputPanelLib;

  /// <summary>
  /// Manages an ink input panel
  /// </summary>
  public class InkInputPanel {
    /// <summary>
    /// Gets an ink panel associated with a particular text box (if any)
    /// </summary>
    /// <param name="tb"></param>
    /// <returns></returns>
    public InkPanelAssociation this[TextBox tb] {
      get {
        // Returns null when the box was never added; callers use this as the "not attached" test.
        return _attachedTextBoxs.Find(val => val.AttachedTextBox == tb);
      }
    }
    /// <summary>
    /// Gets an ink panel associated with a particular index (if any)
    /// </summary>
    /// <param name="index"></param>
    /// <returns></returns>
    public InkPanelAssociation this[int index] {
      get {
        return _attachedTextBoxs[index];
      }
    }
    /// <summary>
    /// Gets a ReadOnlyCollection of all the ink panels associated with this InkInputPanel class
    /// </summary>
    public ReadOnlyCollection<InkPanelAssociation> TextBoxAssociations {
      get { return new ReadOnlyCollection<InkPanelAssociation>(_attachedTextBoxs); }
    }
    /// <summary>
    /// A single COM panel is shared by every InkInputPanel instance, so showing, hiding or moving
    /// it affects whichever box it is currently docked to.
    /// </summary>
    protected static readonly TextInputPanelClass textInput = new TextInputPanelClass();

    /// <summary>
    /// Static, so the indexers, the duplicate check and TextBoxAssociations see associations added
    /// through any instance, not just this one.
    /// </summary>
    protected static readonly List<InkPanelAssociation> _attachedTextBoxs = new List<InkPanelAssociation>();
  
    /// <summary>
    /// Creates a new InkInputPanel
    /// </summary>
    public InkInputPanel() {
    }

    /// <summary>
    /// Creates a new Ink-enabled instance connected to a given textbox
    /// and which displays the panel on focus
    /// </summary>
    /// <param name="tb"></param>
    public InkInputPanel(TextBox tb) : this(tb, true) {
    }

    /// <summary>
    /// Creates a new Ink-enabled instance connected to a given textbox
    /// </summary>
    /// <param name="tb"></param>
    /// <param name="autoShow">True to show the panel when the textbox is focused, False otherwise</param>
    public InkInputPanel(TextBox tb, bool autoShow): this() {
      AddAttachedTextBox(tb, autoShow);
    }

    #region [--internal methods--]
    internal void AttachTextBox(TextBox tb)
    {
      try
      {
        var source = System.Windows.PresentationSource.FromVisual(tb) as System.Windows.Interop.HwndSource;
        // The box has no HwndSource until it is shown in a window, so attaching before then leaves
        // the panel undocked without raising an error.
        if (source != null)
        {
          // IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one; the handle must go to the
          // property matching that width.
          if (IntPtr.Size == 4)
          {
            textInput.AttachedEditWindow32 = source.Handle.ToInt32();
          }
          else {
            textInput.AttachedEditWindow64 = source.Handle.ToInt64();
          }
        }
      }
      catch {
      }
    }

    internal void Show(TextBox tb) {
      if (textInput != null)
      {
        try {
          // 1 shows and 0 hides the in-place panel; COM failures are swallowed so a focus change
          // never throws.
          textInput.SetInPlaceVisibility(1);
        }
        catch { }
      }
    }

    internal void Hide(TextBox tb) {
      if (textInput != null) {
        try {
          textInput.SetInPlaceVisibility(0);
        }
        catch { }
      }
    }

    internal void SetPosition(TextBox tb, int x, int y) {
      SetPosition(tb, x, y, CorrectionPosition.CorrectionPosition_Auto);
    }

    internal void SetPosition(TextBox tb, int x, int y, CorrectionPosition panelPosition) {
      if (textInput != null) {
        textInput.SetInPlacePosition(x, y, panelPosition);
      }
    }
    #endregion
    /// <summary>
    /// Allows you to add a new TextBox to this InkInputPanel instance
    /// </summary>
    /// <param name="tb">TextBox to add</param>
    /// <param name="autoShow">True to display the panel when focused</param>
    public void AddAttachedTextBox(TextBox tb, bool autoShow) {
      // A box already present in the shared list is ignored, so adding it twice keeps the first
      // AutoShow setting and subscribes its focus handlers once.
      if (this[tb] == null) {
        InkPanelAssociation assoc = new InkPanelAssociation(this);
        // AttachedTextBox must be set before AutoShow, because the AutoShow setter returns early
        // and subscribes nothing while the box is null.
        assoc.AttachedTextBox = tb;
        assoc.AutoShow = autoShow;

        AttachTextBox(tb);
        _attachedTextBoxs.Add(assoc);
      }
    }

    /// <summary>
    /// Removes a textbox from this InkInputPanel
    /// </summary>
    /// <param name="tb">Textbox to remove</param>
    public void RemoveAttachedTextBox(TextBox tb) {
      InkPanelAssociation assoc = this[tb];
      if (assoc != null) {
        // AutoShow is cleared first so the box stops showing and hiding the panel after removal.
        assoc.AutoShow = false;
        _attachedTextBoxs.Remove(assoc);
      }
    }
  }

  /// <summary>
  /// Holds information regarding the association between a textbox and an ink panel
  /// </summary>
  public class InkPanelAssociation {
    /// <summary>
    /// Gets or sets the TextBox controlled by this Ink Panel
    /// </summary>
    public TextBox AttachedTextBox { get; set; }

    protected InkInputPanel _inkInputPanel;

    /// <summary>
    /// True to show the panel when this textbox is focused
    /// </summary>
    protected bool _autoShow;
    public bool AutoShow
    {
      get { return _autoShow; }
      set {
        if (AttachedTextBox == null)
          return;

        // Handlers are added or removed only when the value actually changes, so repeated sets
        // never subscribe the same handler twice.
        if (value && _autoShow == false)
        {
          AttachedTextBox.GotFocus += tb_GotFocus;
          AttachedTextBox.LostFocus += tb_LostFocus;
        }

        if (!value && _autoShow == true)
        {
          AttachedTextBox.GotFocus -= tb_GotFocus;
          AttachedTextBox.LostFocus -= tb_LostFocus;
        }

        _autoShow = value;
      }
    }

    public InkPanelAssociation(InkInputPanel panel) {
      _inkInputPanel = panel;
    }

    /// <summary>
    /// Shows the Ink Panel attached to this particular textbox
    /// </summary>
    public void Show() {
      _inkInputPanel.Show(this.AttachedTextBox);
    }

    /// <summary>
    /// Hides the Ink Panel attached to this particular textbox
    /// </summary>
    public void Hide() {
      _inkInputPanel.Hide(this.AttachedTextBox);
    }

    /// <summary>
    /// The tb argument is ignored; the position always applies to this association's own box.
    /// </summary>
    public void SetPosition(TextBox tb, int x, int y) {
      _inkInputPanel.SetPosition(this.AttachedTextBox, x, y);
    }

    public void SetPosition(TextBox tb, int x, int y, CorrectionPosition panelPosition) {
      _inkInputPanel.SetPosition(this.AttachedTextBox, x, y, panelPosition);
    }

    /// <summary>
    /// Handles the LostFocus event
    /// </summary>
    protected void tb_LostFocus(object sender, RoutedEventArgs e) {
      Hide();

      // Blocks the UI thread for 300 ms on every focus loss of this box.
      Thread.Sleep(300);
    }

    /// <summary>
    /// Handles the GotFocus event
    /// </summary>
    protected void tb_GotFocus(object sender, RoutedEventArgs e) {
      Show();
    }
  }
}
