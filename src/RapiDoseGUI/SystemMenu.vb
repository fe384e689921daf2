Imports System.Runtime.InteropServices

''' <summary>
''' An exception wich will be thrown if Windows is not returning a values as its supposed to be.
''' </summary>
''' <remarks>This is only a typed exception to allow to catch this exception and not every other üexception</remarks>
Public Class NoSystemMenuException : Inherits Exception
End Class

''' <summary>
''' Wrapper class for the windows user32 SystemMenu
''' </summary>
''' <remarks></remarks>
Public Class SystemMenu

    ''' <summary>
    ''' Only FromForm and FromWindow set this handle, so an instance made with New alone has no menu
    ''' to change.
    ''' </summary>
    Private m_SysMenu As IntPtr = IntPtr.Zero
#Region "API Declarations"
#Region "User32"
    ''' <summary>
    '''  The GetSystemMenu function allows the application to access the window menu (also known as the system menu or the control menu) for copying and modifying.
    ''' </summary>
    ''' <param name="WindowHandle">HWND. Handle to the window that will own a copy of the window menu.</param>
    ''' <param name="bReset">BOOL. Indicates whether the menu is to be reset to its default state.</param>
    ''' <returns>
    '''   If the bRevert parameter is FALSE, the return value is a handle to a copy of the 
    '''   window menu. If the bRevert parameter is TRUE, the return value is NULL.
    '''   <para>
    '''     The window menu is initially identical to the window's system menu. A number of 
    '''     identifiers are defined in <b>User.h</b> and Windows.h for use in processing 
    '''     the WM_SYSCOMMAND message. The system menu is similar to other menus in that it 
    '''     is made up of menu items that are defined when the menu is created. To modify 
    '''     the menu, use GetSystemMenu to retrieve a handle to a copy of the system menu. 
    '''     Initially, the copy and the original are identical. When a window is switched 
    '''     from the standard window-sizing borders to a thin-line border (such as when 
    '''     the window is maximized), the checked state of the system menu's Size item is 
    '''     automatically set.
    '''   </para>
    '''   <para>
    '''     If the bRevert parameter is TRUE, Windows resets the window menu back to the 
    '''     default state. The previous window menu, if any, is destroyed.
    '''   </para>
    '''   <para>
    '''     Alt+SPACEBAR retrieves the system menu, even if the keyboard interface for the  
    '''     application's menu bar has been disabled by the application.
    '''   </para>
    '''   <para>
    '''     The system menu can contain only menu items of the MFT_STRING type. 
    '''   </para>
    '''   <para>
    '''     While the system menu is active, the application should not change the menu 
    '''     thorough the SetMenu function.
    '''   </para>
    ''' </returns>
    ''' <remarks>
    '''   <pre>
    '''     BOOL GetSystemMenu(HWND hWnd, BOOL bRevert)
    '''   </pre>
    '''   <para>
    '''     Requirements<br></br>
    '''     WinNT 3.51 and later<br></br>
    '''     Windows 95 and later<br></br>
    '''     Declared in Winuser.h; include Windows.h<br></br>
    '''     Unicode:  Implemented as ANSI and Unicode versions on Windows NT and Windows 2000, as ANSI on Windows 95 and Windows 98<br></br>
    '''   </para>
    ''' </remarks>
    <DllImport("USER32", EntryPoint:="GetSystemMenu", ExactSpelling:=True, SetLastError:=True, CharSet:=CharSet.Unicode)> _
    Private Shared Function apiGetSystemMenu(ByVal WindowHandle As IntPtr, ByVal bReset As Integer) As IntPtr
    End Function
    ''' <summary>
    '''   The AppendMenu function appends a new item to the end of the specified menu 
    '''   bar, drop-down menu, submenu, or shortcut menu. You can use this function to 
    '''   specify the content, appearance, and behavior of the menu item.
    ''' </summary>
    ''' <param name="MenuHandle">HMENU. Handle to the menu to be changed.</param>
    ''' <param name="Flags">UINT. Menu item flags. This parameter can be one or more of the following values.</param>
    ''' <param name="NewId">UINT_PTR. Application-defined value that identifies the new menu item.</param>
    ''' <param name="Item">LPCTSTR. Pointer to the content of the new menu item.</param>
    ''' <returns>
    '''   If the function succeeds, the return value is TRUE, otherwise FALSE.
    ''' </returns>
    ''' <remarks>
    '''   <para>
    '''     To set extended attributes for the new item, call the SetMenuItemInfo function.
    '''   </para>
    '''   <pre>
    '''     BOOL AppendMenu(HMENU hMenu, UINT uFlags, UINT_PTR uIDNewItem, LPCTSTR lpNewItem)
    ''' </pre>
    '''   <para>
    ''' Requirements<br></br>
    '''   WinNT 3.51 and later<br></br>
    '''   Windows 95 and later<br></br>
    '''   Declared in Winuser.h; include Windows.h<br></br>
    '''   Unicode:  Implemented as ANSI and Unicode versions on Windows NT and Windows 2000, as ANSI on Windows 95 and Windows 98
    '''   </para>
    ''' </remarks>
    <DllImport("USER32", EntryPoint:="AppendMenuW", ExactSpelling:=True, SetLastError:=True, CharSet:=CharSet.Unicode)> _
    Private Shared Function apiAppendMenu(ByVal MenuHandle As IntPtr, ByVal Flags As Integer, ByVal NewID As Integer, ByVal Item As String) As Integer
    End Function
    ''' <summary>
    '''   The InsertMenu function inserts a new menu item into a menu, moving other 
    '''   items down the menu. You can use this function to specify the content, 
    '''   appearance, and behavior of the menu item.
    ''' </summary>
    ''' <param name="hMenu">HMENU. Handle to the menu to be changed.</param>
    ''' <param name="Position">UINT. Menu item before which the new menu item is to be inserted, as determined by the uFlags parameter.</param>
    ''' <param name="Flags">UINT. Controls the interpretation of the uPosition parameter and the content, appearance, and behavior of the new menu item.</param>
    ''' <param name="NewId">UINT_PTR. Menu item identifier of the new menu item or, if the uFlags parameter has the MF_POPUP flag set, a handle to the drop-down menu or submenu.</param>
    ''' <param name="Item">LPCTSTR. Pointer to the content of the new menu item.</param>
    ''' <returns>
    ''' If the function succeeds, the return value is nonzero.
    ''' If the function fails, the return value is zero.
    ''' </returns>
    ''' <remarks>
    ''' To set extended attributes for the new item, call the SetMenuItemInfo function.
    ''' </remarks>
    <DllImport("USER32", EntryPoint:="InsertMenuW", ExactSpelling:=True, SetLastError:=True, CharSet:=CharSet.Unicode)> _
    Private Shared Function apiInsertMenu(ByVal hMenu As IntPtr, ByVal Position As Integer, ByVal Flags As Integer, ByVal NewId As Integer, ByVal Item As String) As Integer
    End Function
#End Region
#End Region
    ''' <summary>
    ''' should contain the handle of the form or window for which the SystemMen was created.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Window As IntPtr = IntPtr.Zero

#Region "PROPERTIES"

    ''' <summary>
    '''   Get the handle of the form or window for which the SystemMen was created.
    ''' </summary>
    ''' <returns>The window handle if defined otherwise the IntPtr.Zerovalue</returns>
    Public ReadOnly Property Handle() As IntPtr
        Get
            ' m_Window is set by FromForm or FromWindow for this instance, so this returns the
            ' window whose menu this instance changes.
            Return m_Window
        End Get
    End Property
#End Region

#Region "METHODS"

#Region "CONSTRUCTOR"

    ''' <summary>
    ''' Basic constructor with nothing special
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub
#End Region

    ''' <summary>
    '''  Insert a Seperator at the given position
    ''' </summary>
    ''' <param name="Pos">the posittion to insert, must be within the menu bounds</param>
    ''' <returns>true it the function was successfull otherwise false</returns>
    ''' <remarks> to call SystemMenu.ResetSystemMenu is recommended pn unload</remarks>
    Public Function InsertSeparator(ByVal Pos As Integer) As Boolean
        ' A separator takes no ID or text, so 0 and an empty string fill those slots. mfByPosition
        ' is included so Pos is read as a position, as in the other InsertMenu overload.
        Return InsertMenu(Pos, (ItemFlags.mfByPosition Or ItemFlags.mfSeparator), 0, "")
    End Function

    ''' <summary>
    '''   Inserts the given Item with the ID to the menu
    ''' </summary>
    ''' <param name="Pos">the position, where the new item will be placed</param>
    ''' <param name="ID">the Id of the item, must be positive greater 0 and less 0xF000</param>
    ''' <param name="Item">the string to be displayed</param>
    ''' <returns>true if the call was successfull , otherwise false</returns>
    ''' <remarks>to call SystemMenu.ResetSystemMenu is recommended pn unload</remarks>
    Public Function InsertMenu(ByVal Pos As Integer, _
                           ByVal ID As Integer, _
                           ByVal Item As String) As Boolean

        ' ID is not checked here. Run it through VerifyItemID first so it stays out of the range
        ' Windows uses for its own system commands.
        Return InsertMenu(Pos, ItemFlags.mfByPosition, ID, Item)

    End Function

    ''' <summary>
    ''' Inserts a menu item with using Falgs at a given position
    ''' </summary>
    ''' <param name="Pos">the position</param>
    ''' <param name="Flags"> the flags used. Notice, that a sub element must not be a seperator</param>
    ''' <param name="ID">the id for a menu item. (invalid for ItemFlags.mfPopup)</param>
    ''' <param name="Item">The item's name to be displayed</param>
    ''' <returns> true if the call was successfull, otherwise false</returns>
    ''' <remarks>to call SystemMenu.ResetSystemMenu is recommended pn unload</remarks>
    Public Function InsertMenu(ByVal Pos As Integer, _
                               ByVal Flags As ItemFlags, _
                               ByVal ID As Integer, _
                               ByVal Item As String) As Boolean
        ' InsertMenuW returns zero on failure. Because SetLastError is set,
        ' Marshal.GetLastWin32Error gives the reason if it is read right after this call.
        Return apiInsertMenu(m_SysMenu, Pos, Flags, ID, Item) <> 0
    End Function

    ''' <summary>
    ''' Appends a seperator to the menu
    ''' </summary>
    ''' <returns>true if the call was successfull, otherwise false</returns>
    ''' <remarks>to call SystemMenu.ResetSystemMenu is recommended pn unload</remarks>
    Public Function AppendSeparator() As Boolean
        ' This calls the three-argument overload with ID 0 and empty text, since a separator shows
        ' no text.
        Return AppendMenu(0, "", ItemFlags.mfSeparator)
    End Function

    ''' <summary>
    ''' Appends an item with an unique id and a name to the menu
    ''' </summary>
    ''' <param name="ID">the ID of the new item</param>
    ''' <param name="Item">the item to be displayed</param>
    ''' <returns>true if successfull, false otherwise</returns>
    ''' <remarks>to call SystemMenu.ResetSystemMenu is recommended pn unload</remarks>
    Public Function AppendMenu(ByVal ID As Integer, _
                           ByVal Item As String) As Boolean
        ' ID is not checked here either. Call VerifyItemID first so a WM_SYSCOMMAND for this item
        ' can be told apart from the system commands.
        Return AppendMenu(ID, Item, ItemFlags.mfUnchecked)
    End Function

    ''' <summary>
    ''' Appends an item with an id,a name and flags to the menu
    ''' </summary>
    ''' <param name="ID">The id of the item</param>
    ''' <param name="Item">the Name to be displayed</param>
    ''' <param name="Flags">the flags to be used. Notice, that a sub element must not be a seperator</param>
    ''' <returns>true if successfull, false otherwise</returns>
    ''' <remarks>to call SystemMenu.ResetSystemMenu is recommended pn unload</remarks>
    Public Function AppendMenu(ByVal ID As Integer, _
                           ByVal Item As String, _
                           ByVal Flags As ItemFlags) As Boolean
        ' Each call adds to the end of the menu copy, so repeated calls on the same window keep
        ' stacking items until ResetSystemMenu restores the default menu.
        Return apiAppendMenu(m_SysMenu, Flags, ID, Item) <> 0
    End Function


    ''' <summary>
    ''' Creates a new SystemMenu object from a form, use this if You've got a System.Windows.Form
    ''' and don't use ShowInTaskBar
    ''' </summary>
    ''' <param name="Frm">the form to load the menu from</param>
    ''' <returns>a new instance of class SystemMenu</returns>
    ''' <remarks>to call SystemMenu.ResetSystemMenu is recommended pn unload</remarks>
    Public Shared Function FromForm(ByVal Frm As Windows.Forms.Form) As SystemMenu
        Dim M As New SystemMenu
        ' Reading Frm.Handle creates the form's window handle if it has none yet. The handle goes
        ' into the new instance, which Handle and ResetSystemMenu use for that instance.
        M.m_Window = Frm.Handle

        ' bReset 0 returns the menu copy that this window shows, so changes made through it appear
        ' in the window's system menu.
        M.m_SysMenu = apiGetSystemMenu(M.m_Window, 0)
        If M.m_SysMenu = IntPtr.Zero Then
            Throw New NoSystemMenuException
        End If

        Return M
    End Function

    ''' <summary>
    ''' Creates a new instance of SystemMenu object for a classic windows type form.
    ''' </summary>
    ''' <param name="Window">The</param>
    ''' <returns></returns>
    ''' <remarks>to call SystemMenu.ResetSystemMenu is recommended pn unload</remarks>
    Public Shared Function FromWindow(ByVal Window As Windows.Window) As SystemMenu

        Dim M = New SystemMenu
        ' The window must already have an HWND, for example once it has been shown. Before that
        ' FromVisual returns Nothing and reading source.Handle throws.
        Dim source As Windows.Interop.HwndSource = Windows.PresentationSource.FromVisual(Window)
        ' This records the window for the new instance only.
        M.m_Window = source.Handle
        M.m_SysMenu = apiGetSystemMenu(source.Handle, 0)
        If M.m_SysMenu = IntPtr.Zero Then
            Throw New NoSystemMenuException
        End If

        Return M
    End Function

    ''' <summary>
    ''' Resets the windows menu back to default.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetSystemMenu()
        ' There is nothing to reset until a factory method has recorded a window.
        If m_Window = IntPtr.Zero Then
            Exit Sub
        End If

        ' bReset 1 makes Windows drop the changed copy and restore the default menu. The return
        ' value carries nothing useful in this mode. Only this instance's window is reset.
        Call apiGetSystemMenu(m_Window, 1)
    End Sub

    ''' <summary>
    '''   Verfies that the Id of an item is within the given range.
    ''' </summary>
    ''' <param name="ID">Id to verify</param>
    ''' <returns>true if the given parameter is within the range of ID, otherwise false</returns>
    ''' <remarks>There is no need to call this function. This call is only for convenience.</remarks>
    Public Shared Function VerifyItemID(ByVal ID As Integer) As Boolean
        ' Valid IDs run from 1 to &HEFFF. Windows keeps &HF000 and above for its own system
        ' commands, and 0 is refused.
        If ID >= &HF000 OrElse ID <= 0 Then
            Return False
        End If
        Return True
    End Function

#End Region
End Class
