' A menu entry that carries the command, event class, handler, source and plug-in it was made for,
' so a click reaches the selected element with all of them attached. The constructor wires Click
' to the owning uiContextMenu's On_Click. Items built for a plug-in are also owner-drawn:
' On_MeasureItem sizes them, and On_DrawItem paints the plug-in's icon in a left column and the
' caption from x = 30. Both handlers use only the caption text before its first comma.
Imports System.Drawing.Drawing2D

Public Class uiMenuItem
    Inherits MenuItem

    Dim moEventClass As uiEventClass
    Dim moEventHandler As uiEventHandler
    Dim meMode As eUiMenuCommand 'what is it for eg. new,save
    Dim mbTopLevel As Boolean 'top level menu command
    Dim moPlugIn As uiPlugInClass
    Dim moContextMenu As uiContextMenu
    Dim msfMenuItem As StringFormat
    Dim meCommandSource As eCommandSource

    ''' <summary>
    ''' An empty caption takes GetCaption's. Only items of a plug-in are drawn by this class, with
    ''' the plug-in's icon.
    ''' </summary>
    Public Sub New(ByVal oContextMenu As uiContextMenu, ByVal oEventClass As uiEventClass, ByVal oEventHandler As uiEventHandler, ByVal eMode As eUiMenuCommand, ByVal eSource As eCommandSource, ByVal bTopLevel As Boolean, ByVal oPlugIn As uiPlugInClass, ByVal sCaption As String)
        moContextMenu = oContextMenu
        moEventClass = oEventClass
        moEventHandler = oEventHandler
        meMode = eMode
        meCommandSource = eSource
        mbTopLevel = bTopLevel
        moPlugIn = oPlugIn
        If sCaption = "" Then sCaption = GetCaption(eMode, oPlugIn, eSource)
        Text = sCaption
        ' Every item, nested or top-level, reports its clicks to the same context menu.
        AddHandler Click, AddressOf oContextMenu.On_Click
        If oPlugIn IsNot Nothing Then
            OwnerDraw = True
            AddHandler MeasureItem, AddressOf On_MeasureItem
            AddHandler DrawItem, AddressOf On_DrawItem
        End If
    End Sub

    ''' <summary>
    ''' A plug-in name takes precedence. Without one, clipboard and file sources get fixed captions
    ''' and every other command gets its tidied enum name; the &amp; marks the access-key letter.
    ''' </summary>
    Public Shared Function GetCaption(ByVal eUiMenuCommand As eUiMenuCommand, ByRef oPlugIn As uiPlugInClass, ByVal eCommandSource As eCommandSource) As String
        If oPlugIn Is Nothing Then
            If eCommandSource = eCommandSource.clipboard Then Return "&Paste from Clipboard"
            If eCommandSource = eCommandSource.file Then Return "&Load from File"
            Return gfInterface.Utils.TidyString(gfInterface.Utils.GetEnumName(eUiMenuCommand))
        Else
            Return gfInterface.Utils.TidyString(oPlugIn.Name)
        End If
    End Function

    Public ReadOnly Property FromFile() As Boolean
        Get
            FromFile = (meCommandSource = eCommandSource.file)
        End Get
    End Property
    ''' <summary>
    ''' Read from the owning menu, so all items of one menu share the same value.
    ''' </summary>
    Public ReadOnly Property NearestTask() As uiTask
        Get
            NearestTask = moContextMenu.NearestTask
        End Get
    End Property
    Public ReadOnly Property FromClipboard() As Boolean
        Get
            FromClipboard = (meCommandSource = eCommandSource.clipboard)
        End Get
    End Property
    Public ReadOnly Property FromPlugin() As Boolean
        Get
            FromPlugin = (meCommandSource = eCommandSource.plugin)
        End Get
    End Property

    ''' <summary>
    ''' Builds the text layout used for owner drawing: left-aligned, vertically centred, with the
    ''' letter after &amp; underlined as the access key.
    ''' </summary>
    Private ReadOnly Property sfMenuItem() As StringFormat
        Get
            If sfMenuItem Is Nothing Then
                sfMenuItem = New StringFormat
                sfMenuItem.Alignment = StringAlignment.Near
                sfMenuItem.LineAlignment = StringAlignment.Center
                sfMenuItem.FormatFlags = StringFormatFlags.DisplayFormatControl
                sfMenuItem.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
            End If
            Return sfMenuItem
        End Get
    End Property

    Public ReadOnly Property Mode() As eUiMenuCommand
        Get
            Return meMode
        End Get
    End Property

    ''' <summary>
    ''' An item made without a plug-in falls back to whatever plug-in is being dropped on its menu,
    ''' which may be Nothing.
    ''' </summary>
    Public ReadOnly Property PlugIn() As uiPlugInClass
        Get
            If moPlugIn Is Nothing Then
                Return moContextMenu.DroppedPlugIn
            Else
                Return moPlugIn
            End If
        End Get
    End Property


    Public ReadOnly Property TopLevel() As Boolean
        Get
            TopLevel = mbTopLevel
        End Get
    End Property

    Public ReadOnly Property EventClass() As uiEventClass
        Get
            Return moEventClass
        End Get
    End Property

    Public ReadOnly Property EventHandler() As uiEventHandler
        Get
            Return moEventHandler
        End Get
    End Property

    ''' <summary>
    ''' The width is the first comma part, with &amp; removed, measured in the menu font, plus 30
    ''' pixels for the icon column, so text 70 pixels wide gives 100. A "-" caption becomes a
    ''' 3-pixel separator; every other item is 22 pixels high.
    ''' </summary>
    Public Sub On_MeasureItem(ByVal sender As Object, ByVal e As MeasureItemEventArgs)
        Dim oItem As MenuItem = CType(sender, MenuItem)
        Dim sText As String = oItem.Text
        Dim asText() As String = sText.Split(","c)
        Dim sz As SizeF
        sz = e.Graphics.MeasureString(asText(0).Replace("&", ""), SystemInformation.MenuFont)
        e.ItemWidth = CType(sz.Width + 30, Integer)
        If oItem.Text = "-" Then
            e.ItemHeight = 3
        Else
            e.ItemHeight = 22
        End If
    End Sub

    Public Sub On_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs)
        ' Any statement that fails is skipped, and painting continues with the next one.
        On Error Resume Next
        Dim oItem As MenuItem = CType(sender, MenuItem)
        Dim sText As String = oItem.Text
        ' Each paint builds a fresh icon bitmap from the plug-in image and disposes of it before
        ' returning.
        Dim bmSource As Bitmap = New Bitmap(moPlugIn.Image)
        Dim bm As Bitmap = New Bitmap(18, 18)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim oImage As Image
        Dim oForeBrush As Brush 'point brush
        Dim rf As RectangleF

        ' The icon is scaled onto the 18 by 18 canvas at 19 by 19, so it reaches the canvas edges.
        g.DrawImage(bmSource, 0, 0, bm.Width + 1, bm.Height + 1) '21.17.2001 +1
        g.Dispose()
        bmSource.Dispose()
        oImage = bm

        'overlay with grey if disabled '17/12/2001
        'fill background with textbox colour
        Dim asText() As String = sText.Split(","c)

        ' The text box starts 30 pixels in, past the icon column, and keeps the item's full
        ' height.
        rf = New RectangleF(30, e.Bounds.Top, e.Bounds.Width - 30, e.Bounds.Height)

        ' The highlighted look is used only for an item that is both selected and enabled.
        If (CInt(e.State) And DrawItemState.Selected) = DrawItemState.Selected And (CInt(e.State) And DrawItemState.Disabled) <> DrawItemState.Disabled Then
            e.Graphics.FillRectangle(ui.task_box_brush, e.Bounds)
            oForeBrush.Dispose()
            e.Graphics.DrawRectangle(SystemPens.Highlight, e.Bounds.X, e.Bounds.Y, e.Bounds.Width - 1, e.Bounds.Height - 1)
            ' A grey copy drawn 4 pixels in, beneath the normal icon drawn at 2 pixels, leaves a
            ' shadow offset by 2 pixels.
            ControlPaint.DrawImageDisabled(e.Graphics, oImage, e.Bounds.Left + 4, e.Bounds.Top + 4, SystemColors.InactiveCaptionText)
            e.Graphics.DrawImage(oImage, e.Bounds.Left + 2, e.Bounds.Top + 2)
        Else
            ' The 22-pixel icon strip and the rest of the item are filled separately with the same
            ' brush.
            e.Graphics.FillRectangle(ui.task_box_brush, e.Bounds.Left, e.Bounds.Top, 22, e.Bounds.Height)
            e.Graphics.FillRectangle(ui.task_box_brush, e.Bounds.Left + 22, e.Bounds.Top, e.Bounds.Width, e.Bounds.Height)
            ' A separator gets a single line starting at x = 30, with no icon or text.
            If (oItem.Text = "-") Then
                e.Graphics.DrawLine(SystemPens.ControlDark, 30, e.Bounds.Top + 1, e.Bounds.Right, e.Bounds.Top + 1)
                bm.Dispose()
                Exit Sub
            End If

            If (CInt(e.State) And DrawItemState.Disabled) <> DrawItemState.Disabled Then
                e.Graphics.DrawImage(oImage, e.Bounds.Left + 3, e.Bounds.Top + 3)
            Else
                ControlPaint.DrawImageDisabled(e.Graphics, oImage, e.Bounds.Left + 3, e.Bounds.Top + 3, SystemColors.InactiveCaptionText)
            End If
        End If

        ' Disabled items draw their text in GrayText; enabled ones use ControlText.
        If (CInt(e.State) And DrawItemState.Disabled) = DrawItemState.Disabled Then
            oForeBrush = New SolidBrush(SystemColors.GrayText)
            e.Graphics.DrawString(asText(0), SystemInformation.MenuFont, oForeBrush, rf, sfMenuItem)
            oForeBrush.Dispose()
        Else
            e.Graphics.DrawString(asText(0), SystemInformation.MenuFont, SystemBrushes.ControlText, rf, sfMenuItem)
        End If
        bm.Dispose()

    End Sub

End Class
