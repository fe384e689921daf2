''' <summary>
''' Several members share the value &amp;H0 (mfUnchecked, mfString, mfByCommand), so a HasFlag
''' test on them is always True.
''' </summary>
<Flags()> Public Enum ItemFlags As Integer
    ''' The check mark of the menu item is not shown. This is the default.
    mfUnchecked = &H0
    ''' The menu item is a text string. This is the default.
    mfString = &H0
    ''' The menu item is disabled but not grayed.
    mfDisabled = &H2
    ''' The menu item is disabled and grayed.
    mfGrayed = &H1

    mfChecked = &H8
    ''' The menu item is a submenu.
    mfPopup = &H10
    ''' Content of the item is displayed on a new line.
    mfBarBreak = &H20
    ''' Content of the item is displayed in a new column.
    mfBreak = &H40
    ''' Identifies the item by its position.
    mfByPosition = &H400&
    ''' Identifies the item by its command identifier.
    mfByCommand = &H0

    mfSeparator = &H800
End Enum
