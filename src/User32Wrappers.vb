''' <summary>
''' Win32 window functions declared for use from .NET, with the flags frmMessageBulle passes.
''' </summary>
Public Class User32Wrappers

    ''' <summary>
    ''' Index passed as nIndex to GetWindowLong and SetWindowLong, with the value the Win32 headers
    ''' define.
    ''' </summary>
    Public Enum GWL As Integer
        ExStyle = -20
    End Enum

    ''' <summary>
    ''' Extended window styles, with the values the Win32 headers define.
    ''' </summary>
    <Flags()> Public Enum WS_EX As Integer
        Transparent = &H20
        Layered = &H80000
    End Enum

    ''' <summary>
    ''' Flags passed as dwFlags to SetLayeredWindowAttributes.
    ''' </summary>
    Public Enum LWA As Integer
        Alpha = &H2
    End Enum

    Public Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" (ByVal hWnd As IntPtr, ByVal nIndex As GWL) As Integer
    Public Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hWnd As IntPtr, ByVal nIndex As GWL, ByVal dwNewLong As WS_EX) As Integer
    Public Declare Function SetLayeredWindowAttributes Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal crKey As Integer, ByVal bAlpha As Byte, ByVal dwFlags As LWA) As Boolean
    Public Declare Function SetWindowRgn Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hRgn As IntPtr, ByVal bRedraw As Boolean) As Integer
End Class
