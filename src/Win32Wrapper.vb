''' <summary>
''' Adapts a WPF window to the WinForms IWin32Window interface, capturing its native handle once in
''' the constructor for use where WinForms expects an owner.
''' </summary>
Public Class Win32Wrapper
  Implements System.Windows.Forms.IWin32Window
  Dim mnHandle As IntPtr
  Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
    Get
      Return mnHandle
    End Get
  End Property
  Public Sub New(ByVal oWin As System.Windows.Window)
    Dim helper As New System.Windows.Interop.WindowInteropHelper(oWin)
    mnHandle = helper.Handle
  End Sub
End Class
