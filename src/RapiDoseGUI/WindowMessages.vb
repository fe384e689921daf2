''' <summary>Taken from WinUser.h and commctrl.h.files</summary>
Public Enum WindowMessages As Integer
    wmSysCommand = &H112 ' system command
End Enum
