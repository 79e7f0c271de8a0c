Imports System.Windows.Forms
Imports System.Runtime.InteropServices

''' <summary>
''' Wraps user32 calls that edit a window's system menu.
''' </summary>
Public NotInheritable Class SysMenuOptions

    ''' <summary>
    ''' Sequential layout keeps the fields in their declared order so the structure matches the
    ''' native one when passed by reference to InsertMenuItem; cbSize must hold the structure's
    ''' size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure MENUITEMINFO
        ' Represents the native MENUITEMINFO structure
        Public cbSize As Integer
        Public fMask As Integer
        Public fType As Integer ' used if MIIM_TYPE (4.0) or MIIM_FTYPE (>4.0)
        Public fState As Integer ' used if MIIM_STATE
        Public wID As Integer ' used if MIIM_ID
        Public hSubMenu As IntPtr ' used if MIIM_SUBMENU
        Public hbmpChecked As IntPtr ' used if MIIM_CHECKMARKS
        Public hbmpUnchecked As IntPtr ' used if MIIM_CHECKMARKS
        Public dwItemData As IntPtr ' used if MIIM_DATA
        Public dwTypeData As String ' used if MIIM_TYPE (4.0) or MIIM_STRING (>4.0)
        Public cch As Integer ' used if MIIM_TYPE (4.0) or MIIM_STRING (>4.0)
        Public hbmpItem As IntPtr
    End Structure

    ''' <summary>
    ''' SC_CLOSE is a system command identifier, while the other members are menu flags that may be
    ''' combined.
    ''' </summary>
    <Flags()> _
    Public Enum MenuFlags
        MF_STRING = &H0
        MF_GRAYED = &H1
        SC_CLOSE = &HF060
        MF_BYPOSITION = &H400
        MF_SEPARATOR = &H800
        MF_REMOVE = &H1000
    End Enum

#Region "Methods"
    ''' <summary>
    ''' Removes the last two system-menu entries by position; in the standard system menu these are
    ''' Close and the separator above it, so the title bar loses its close command.
    ''' </summary>
    Public Shared Sub RemoveCloseButton(frm As Form)
        ' bRevert False returns the window's own copy of the menu so it can be edited, instead of
        ' resetting it to the default.
        Dim hMenu As IntPtr = GetSystemMenu(frm.Handle, False)
        If hMenu <> IntPtr.Zero Then
            Dim n As Integer = GetMenuItemCount(hMenu)
            If n > 0 Then
                ' The last item goes first so position n - 2 still points at the entry before it;
                ' for example, with 7 items, positions 6 and then 5 are removed.
                RemoveMenu(hMenu, n - 1, MenuFlags.MF_REMOVE Or MenuFlags.MF_BYPOSITION)
                RemoveMenu(hMenu, n - 2, MenuFlags.MF_REMOVE Or MenuFlags.MF_BYPOSITION)
                ' Implement the changes immediately
                DrawMenuBar(frm.Handle)
            End If
        End If
    End Sub
#End Region


#Region "DLL Imports"
    Private Declare Function GetSystemMenu Lib "user32.dll" _
    (
    ByVal hWnd As IntPtr,
    ByVal bRevert As Boolean
    ) As IntPtr

    Private Declare Function GetMenuItemCount Lib "user32.dll" _
    (
    ByVal hMenu As IntPtr
    ) As Integer

    Private Declare Function DrawMenuBar Lib "user32.dll" _
    (
    ByVal hWnd As IntPtr
    ) As Boolean

    Private Declare Function RemoveMenu Lib "user32.dll" _
    (
    ByVal hMenu As IntPtr,
    ByVal uPosition As UInteger,
    ByVal uFlags As UInteger
    ) As Boolean

    Private Declare Function EnableMenuItem Lib "user32.dll" _
    (
    ByVal hMenu As IntPtr,
    ByVal wIDEnableItem As UInteger,
    ByVal wEnable As UInteger
    ) As IntPtr

    Private Declare Auto Function InsertMenuItem Lib "user32.dll" _
    ( _
    ByVal hMenu As IntPtr, _
    ByVal uItem As Integer, _
    <MarshalAs(UnmanagedType.Bool)> ByVal fByPosition As Boolean, _
    ByRef lpmii As MENUITEMINFO _
    ) As Boolean

    Private Declare Function SendMessage Lib "user32.dll" _
       (ByVal hWnd As HandleRef, ByVal Msg As UInt32, ByVal wParam As IntPtr, _
        ByVal lParam As IntPtr) As IntPtr
#End Region

End Class
