' Wraps a raw window handle as an IWin32Window, so a native window can be passed where Windows
' Forms expects an owner.
Imports System.Windows
Imports System.Windows.Forms

Friend Class C_WindowWrapper
  Implements IWin32Window
  Private _hWnd As IntPtr

  Public Sub New(ByVal handle As IntPtr)
    _hWnd = handle
  End Sub

  ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
    Get
      Return _hWnd
    End Get
  End Property

End Class
