' Adds a private delegate type to the partial class, with late binding allowed because Option
' Strict is off.
Option Strict Off
Option Explicit On

Imports System.Runtime.CompilerServices

Partial Public Class ClassKabucomE
    Inherits ClassBase

    ''' <summary>
    ''' Callback signature that takes a window handle and a pointer-sized argument and returns
    ''' IntPtr.
    ''' </summary>
    Private Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr


End Class
    '======================================================
    ' ClassKabucomE
    ' カブコムEかんたん注文入力関連プログラム
    '------------------------------------------------------
    ' adapts Kabucom-Easy order frame.
    '======================================================
