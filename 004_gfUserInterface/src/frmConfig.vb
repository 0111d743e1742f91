Option Strict On
Option Explicit On 
Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms

'''<summary>Config screen to adjust visual settings in NorroFenWin</summary>
Public Class frmConfig

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    '''<remarks>Intended parent form</remarks>
    Public moParent As frmMain

    Private Sub cmdApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdApply.Click
        Try
            ApplyChanges()
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    ''<summary>Save and apply new changes to ui settings</summary>
    Private Sub ApplyChanges()
        ' The fonts replaced below are disposed once the workflows are redrawn with the new ones.
        Dim oOldFont As Font = ui.drawFont
        Dim oOldFontBold As Font = ui.drawFontBold
        ' CInt throws on non-numeric or empty text and rounds fractions to the nearest even
        ' number, e.g. "2.5" becomes 2.
        ui.iconWidth = CInt(txtIconWidth.Text)
        ui.iconHeight = CInt(txtIconHeight.Text)

        ui.elementWidth = CInt(txtElementWidth.Text)
        ui.elementHeight = CInt(txtElementHeight.Text)
        ui.elementSpacingX = CInt(txtElementXSpacing.Text)
        ui.elementSpacingY = CInt(txtElementYSpacing.Text)

        ui.taskSpacingY = CInt(txtTaskXSpacing.Text)

        ui.tagWidth = CInt(txtTagWidth.Text)

        ' Assigned only once the new font is made, so a refused size keeps the current font.
        ui.drawFont = New System.Drawing.Font(txtFace.Text, CSng(txtSize.Text))
        ' The bold font is built from the new regular font, so it must come after that font is
        ' assigned.
        ui.drawFontBold = New System.Drawing.Font(ui.drawFont, FontStyle.Bold)

        '-- update visuals
        moParent.RedrawWorkflows(True)
        oOldFont.Dispose()
        oOldFontBold.Dispose()
    End Sub
    ''<summary>Load settings from ui into dialog items</summary>
    Private Sub LoadSettings()
        '-- display keys
        txtIconWidth.Text = CStr(ui.iconWidth)
        txtIconHeight.Text = CStr(ui.iconHeight)

        txtElementWidth.Text = CStr(ui.elementWidth)
        txtElementHeight.Text = CStr(ui.elementHeight)
        txtElementXSpacing.Text = CStr(ui.elementSpacingX)
        txtElementYSpacing.Text = CStr(ui.elementSpacingY)

        txtTaskXSpacing.Text = CStr(ui.taskSpacingY)

        txtTagWidth.Text = CStr(ui.tagWidth)
        txtSize.Text = CStr(ui.drawFont.Size)
        txtFace.Text = ui.drawFont.Name
    End Sub

    Private Sub Settings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            LoadSettings()
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' The dialog closes only when every value converts, so a bad entry keeps it open.
            ApplyChanges()
            Me.Close()
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            ' Values already applied with Apply stay in effect after Cancel.
            Me.Close()
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

End Class
