Namespace vbAccelerator.Components.Win32
    ''' <summary>
    ''' One window found by an enumeration, held by its handle (EnumWindowsCollection.Add).
    ''' </summary>
    Public Class EnumWindowsItem
        Private mhWnd As IntPtr

        Public Sub New(ByVal hWnd As IntPtr)
            mhWnd = hWnd
        End Sub

        Public ReadOnly Property Handle() As IntPtr
            Get
                Return mhWnd
            End Get
        End Property
    End Class
End Namespace
