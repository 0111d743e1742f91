' Stand-in for the outside ToolboxControl library, which cannot be had here. Written for this
' project from the designer's calls (frmMain, uiPlugInManager): a small working toolbox with
' group tabs holding icon items, tooltips, selection, and dragging of an item, whose drag data
' is a ToolBoxEventArgs carrying the item's object.
Namespace Global.ToolboxControl

    Public Class ToolBoxEventArgs
        Inherits EventArgs

        Public ReadOnly Caption As String
        Public ReadOnly Name As String
        Public ReadOnly ObjectReference As Object

        Public Sub New(ByVal sCaption As String, ByVal sName As String, ByVal oObjectReference As Object)
            Caption = sCaption
            Name = sName
            ObjectReference = oObjectReference
        End Sub
    End Class

    Public Class Toolbox
        Inherits Control

        Private Class ToolboxItem
            Public Caption, Name, ToolTip As String
            Public ImageIndex As Integer
            Public ObjectReference As Object
            Public TextColor As Color
        End Class

        Private Class ToolboxTab
            Public Name As String
            Public Items As New List(Of ToolboxItem)
        End Class

        Private Const TabHeight As Integer = 20
        Private ReadOnly mTabs As New List(Of ToolboxTab)
        Private ReadOnly mToolTip As New ToolTip
        Private miSelectedTab As Integer
        Private moHover, moSelected, moPressed As ToolboxItem
        Private mptPressed As Point

        Public Property ActivateToolTip As Boolean = True
        Public Property AllowItemDrop As Boolean = True
        Public Property AllowSelection As Boolean = True
        Public Property ButtonColor As Color = SystemColors.Control
        Public Property BorderStyle As BorderStyle = BorderStyle.None
        Public Property ImageList As ImageList
        Public Property ItemHooverColor As Color = Color.Olive
        Public Property ItemHoverBorder As Border3DStyle = Border3DStyle.Flat
        Public Property ItemSelectionBorder As Border3DStyle = Border3DStyle.SunkenOuter
        ''' <summary>Kept for the designer's settings; tabs open at once, without animation.</summary>
        Public Property MovementTickInterval As Integer = 20
        Public Property SelectionColor As Color = Color.YellowGreen

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        Public Property SelectedTabIndex As Integer
            Get
                Return miSelectedTab
            End Get
            Set(ByVal value As Integer)
                miSelectedTab = value
                Invalidate()
            End Set
        End Property

        Public Sub Clear()
            mTabs.Clear()
            miSelectedTab = 0
            moHover = Nothing
            moSelected = Nothing
            Invalidate()
        End Sub

        ''' <summary>Adds a tab unless one of that name exists; returns its index.</summary>
        Public Function AddTab(ByVal sName As String) As Integer
            Dim iTab As Integer = GetTabByName(sName)
            If iTab = -1 Then
                mTabs.Add(New ToolboxTab With {.Name = sName})
                iTab = mTabs.Count - 1
                Invalidate()
            End If
            Return iTab
        End Function

        Public Function GetTabByName(ByVal sName As String) As Integer
            Return mTabs.FindIndex(Function(t) t.Name = sName)
        End Function

        Public Function ContainsItem(ByVal sName As String) As Boolean
            Return mTabs.Exists(Function(t) t.Items.Exists(Function(i) i.Name = sName))
        End Function

        Public Sub AddItem(ByVal sCaption As String, ByVal sName As String, ByVal sToolTip As String, ByVal iImageIndex As Integer, ByVal iTab As Integer, ByVal oObjectReference As Object, ByVal cTextColor As Color)
            mTabs(iTab).Items.Add(New ToolboxItem With {.Caption = sCaption, .Name = sName, .ToolTip = sToolTip, .ImageIndex = iImageIndex, .ObjectReference = oObjectReference, .TextColor = cTextColor})
            Invalidate()
        End Sub

        ' An item row fits its icon.
        Private ReadOnly Property RowHeight As Integer
            Get
                Return If(ImageList Is Nothing, TabHeight, Math.Max(TabHeight, ImageList.ImageSize.Height + 4))
            End Get
        End Property

        ' The tabs stand as a column of buttons; the items of the selected tab are listed under its
        ' button. Rows yields each row's place and what it holds.
        Private Iterator Function Rows() As IEnumerable(Of KeyValuePair(Of Rectangle, Object))
            Dim iY As Integer = 0
            For iTab As Integer = 0 To mTabs.Count - 1
                Yield New KeyValuePair(Of Rectangle, Object)(New Rectangle(0, iY, Width, TabHeight), iTab)
                iY += TabHeight
                If iTab = miSelectedTab Then
                    For Each oItem As ToolboxItem In mTabs(iTab).Items
                        Yield New KeyValuePair(Of Rectangle, Object)(New Rectangle(0, iY, Width, RowHeight), oItem)
                        iY += RowHeight
                    Next
                End If
            Next
        End Function

        Private Function RowAt(ByVal pt As Point) As Object
            For Each oRow In Rows()
                If oRow.Key.Contains(pt) Then Return oRow.Value
            Next
            Return Nothing
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            For Each oRow In Rows()
                Dim rc As Rectangle = oRow.Key
                If TypeOf oRow.Value Is Integer Then
                    Using oBrush As New SolidBrush(ButtonColor)
                        e.Graphics.FillRectangle(oBrush, rc)
                    End Using
                    ControlPaint.DrawBorder3D(e.Graphics, rc, Border3DStyle.Raised)
                    TextRenderer.DrawText(e.Graphics, mTabs(CInt(oRow.Value)).Name, Font, rc, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                Else
                    Dim oItem As ToolboxItem = oRow.Value
                    If oItem Is moSelected OrElse oItem Is moHover Then
                        Using oBrush As New SolidBrush(If(oItem Is moSelected, SelectionColor, ItemHooverColor))
                            e.Graphics.FillRectangle(oBrush, rc)
                        End Using
                        ControlPaint.DrawBorder3D(e.Graphics, rc, If(oItem Is moSelected, ItemSelectionBorder, ItemHoverBorder))
                    End If
                    If ImageList IsNot Nothing AndAlso oItem.ImageIndex >= 0 AndAlso oItem.ImageIndex < ImageList.Images.Count Then
                        e.Graphics.DrawImage(ImageList.Images(oItem.ImageIndex), rc.X + 2, rc.Y + 2)
                    End If
                    TextRenderer.DrawText(e.Graphics, oItem.Caption, Font, New Rectangle(rc.X + RowHeight, rc.Y, rc.Width - RowHeight, rc.Height), oItem.TextColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
                End If
            Next
            If BorderStyle <> BorderStyle.None Then ControlPaint.DrawBorder3D(e.Graphics, ClientRectangle, If(BorderStyle = BorderStyle.Fixed3D, Border3DStyle.Sunken, Border3DStyle.Flat))
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Dim oRow As Object = RowAt(e.Location)
            If TypeOf oRow Is Integer Then
                SelectedTabIndex = oRow
            ElseIf oRow IsNot Nothing Then
                moPressed = oRow
                mptPressed = e.Location
                If AllowSelection Then moSelected = moPressed
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            moPressed = Nothing
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If moPressed IsNot Nothing AndAlso e.Button = MouseButtons.Left AndAlso AllowItemDrop _
                AndAlso (Math.Abs(e.X - mptPressed.X) > SystemInformation.DragSize.Width OrElse Math.Abs(e.Y - mptPressed.Y) > SystemInformation.DragSize.Height) Then
                Dim oItem As ToolboxItem = moPressed
                moPressed = Nothing
                DoDragDrop(New ToolBoxEventArgs(oItem.Caption, oItem.Name, oItem.ObjectReference), DragDropEffects.All)
                Return
            End If
            Dim oHover As ToolboxItem = TryCast(RowAt(e.Location), ToolboxItem)
            If oHover IsNot moHover Then
                moHover = oHover
                mToolTip.SetToolTip(Me, If(ActivateToolTip AndAlso oHover IsNot Nothing, oHover.ToolTip, Nothing))
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            MyBase.OnMouseLeave(e)
            moHover = Nothing
            Invalidate()
        End Sub

    End Class

End Namespace
