' Collection of EnumWindowsItem wrappers that is read-only to callers. Add wraps each window
' handle in a new item in insertion order, and the indexer casts it back.
Option Strict On
Namespace vbAccelerator.Components.Win32
Public Class EnumWindowsCollection
    Inherits System.Collections.ReadOnlyCollectionBase

    Public Sub Add(ByVal hWnd As IntPtr)
        Dim w As New EnumWindowsItem(hWnd)
        Me.InnerList.Add(w)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) _
     As EnumWindowsItem
        Get
            Return CType(Me.InnerList(index), EnumWindowsItem)
        End Get
    End Property
End Class
End Namespace
