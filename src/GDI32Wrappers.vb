''' <summary>
''' Declares the Win32 GDI functions for creating rectangular and rounded-rectangle regions,
''' combining them with CombineRgn and releasing their handles with DeleteObject. The RGN_ constants
''' are the combine modes that CombineRgn takes as nCombineMode.
''' </summary>
Public Class GDI32Wrappers

    Public Const RGN_AND As Integer = 1
    Public Const RGN_COPY As Integer = 5
    Public Const RGN_OR As Integer = 2
    Public Const RGN_XOR As Integer = 3
    Public Const RGN_DIFF As Integer = 4

    Public Declare Function CreateRectRgn Lib "gdi32.dll" (ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As IntPtr
    Public Declare Function CreateRoundRectRgn Lib "gdi32.dll" (ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal EllipseWidth As Integer, ByVal EllipseHeight As Integer) As IntPtr
    Public Declare Function SelectObject Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal hObject As IntPtr) As IntPtr
    Public Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As IntPtr
    Public Declare Function CombineRgn Lib "gdi32.dll" (ByVal hDestRgn As IntPtr, ByVal hSrcRgn1 As IntPtr, ByVal hSrcRgn2 As IntPtr, ByVal nCombineMode As Integer) As Integer
End Class
