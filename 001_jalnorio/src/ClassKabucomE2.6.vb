Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2

    ''' <summary>
    ''' Win32 child-window enumeration callback shape: window handle plus caller-supplied
    ''' lParam.
    ''' </summary>
    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr

End Class
