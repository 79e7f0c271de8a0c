' A confirmation dialog that can be dismissed only through its two buttons or by Windows shutting
' down, with OK also saving the "no confirm" checkbox for the current user. On load it takes its
' icon from Main's tray icon and calls SysMenuOptions to strip the last two system-menu entries.
' SysMenuOptions wraps user32 calls for editing a window's system menu.
Imports Microsoft.Win32
Public Class ClosingDialog
    ''' <summary>
    ''' Both buttons set this just before calling Me.Close, so FormClosing lets their close through
    ''' while any other non-shutdown close is cancelled.
    ''' </summary>
    Dim canclose As Boolean = False

    Private Sub Close_Button_Click(sender As Object, e As EventArgs) Handles Close_Button.Click
        canclose = True
        ' CreateSubKey opens the key if it already exists or creates it otherwise; SetValue stores
        ' the Boolean as the string "True" or "False".
        Dim regkey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\System Functions\Reboot-To", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        regkey.SetValue("nc", chkNoConfirm.Checked)
        regkey.Close()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        canclose = True
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub ClosingDialog_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A Windows shutdown is always allowed through, so the dialog never holds up ending the
        ' session.
        If e.CloseReason <> CloseReason.WindowsShutDown Then
            If canclose = False Then
                e.Cancel = True
            End If
        Else
            e.Cancel = False
        End If
    End Sub

    Private Sub ClosingDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SysMenuOptions.RemoveCloseButton(Me)
        Me.Icon = Main.NotifyIcon.Icon
    End Sub
End Class

Public NotInheritable Class SysMenuOptions
    ''' <summary>
    ''' With bRevert False, GetSystemMenu returns the window's own editable copy of its system menu.
    ''' </summary>
    Private Declare Function GetSystemMenu Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
    Private Declare Function GetMenuItemCount Lib "user32.dll" (ByVal hMenu As IntPtr) As Integer
    Private Declare Function DrawMenuBar Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Function RemoveMenu Lib "user32.dll" (ByVal hMenu As IntPtr, ByVal uPosition As UInt32, ByVal uFlags As UInt32) As Boolean
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="EnableMenuItem", CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl)> _
    Private Shared Function EnableMenuItem(ByVal hMenu As IntPtr, ByVal wIDEnableItem As UInt32, ByVal wEnable As UInt32) As IntPtr
    End Function
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="InsertMenuItem", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Private Shared Function InsertMenuItem(ByVal hMenu As IntPtr, ByVal uItem As Integer, ByVal fByPosition As Boolean, ByRef lpmii As MENUITEMINFO) As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Private Shared Function SendMessage(ByVal hWnd As System.Runtime.InteropServices.HandleRef, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    <Flags()> _
    Public Enum MenuFlags As Integer
        MF_BYPOSITION = &H400
        MF_GRAYED = &H1
        SC_CLOSE = &HF060
        MF_REMOVE = &H1000
        MF_SEPARATOR = &H800
        MF_STRING = &H0
    End Enum
    Public Structure MENUITEMINFO
        Public cbSize As Integer
        Public fMask As Integer
        Public fType As Integer
        Public fState As Integer
        Public wID As Integer
        Public hSubMenu As IntPtr
        Public hbmpChecked As IntPtr
        Public hbmpUnchecked As IntPtr
        Public dwItemData As IntPtr
        Public dwTypeData As String
        Public cch As Integer
        Public hbmpItem As IntPtr
    End Structure
    ''' <summary>
    ''' Items are removed by position from the end. With 7 items, positions 6 and then 5 are
    ''' removed.
    ''' </summary>
    Public Shared Sub RemoveCloseButton(ByVal frm As Form)
        Dim hMenu As IntPtr = GetSystemMenu(frm.Handle, False)
        If hMenu <> IntPtr.Zero Then
            Dim n As Integer = GetMenuItemCount(hMenu)
            If n > 0 Then
                ' The last item goes first, so position n - 2 still points at the original
                ' second-to-last item.
                RemoveMenu(hMenu, n - 1, MenuFlags.MF_REMOVE Or MenuFlags.MF_BYPOSITION)
                RemoveMenu(hMenu, n - 2, MenuFlags.MF_REMOVE Or MenuFlags.MF_BYPOSITION)
                ' Redraws the title bar so the edited menu shows at once.
                DrawMenuBar(frm.Handle)
            End If
        End If
    End Sub
End Class
