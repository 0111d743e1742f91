' Backs a properties dialog that edits one element's label and comment and, for tasks, triggers
' and actions, its parameter settings. DisplayElement loads the element into the controls and
' gathers its parameter handlers into malParameters, which PropertyUtils turns into indexed
' controls inside panParams. The per-parameter buttons find their handler again from the digits at
' the end of their own name. cmdAddValue_Click and the lbValues handlers together form a pick list
' that inserts an allowed value into the chosen text box. cmdOK_Click writes the values back only
' after PropertyUtils validates them; both OK and Cancel hide the form rather than closing it, so
' it can be shown again.
Imports gfInterface
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Web.HttpUtility
Imports mshtml
Imports Microsoft.VisualBasic

Public Class frmToolProperties
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The element currently being edited; set by DisplayElement and written back by cmdOK_Click.
    ''' </summary>
    Private moSelectedElement As uiElement
    Private masAllowedValues As ArrayList
    ''' <summary>
    ''' Parameter handlers in display order; a handler's index here is the numeric suffix of its
    ''' generated control names.
    ''' </summary>
    Private malParameters As ArrayList = New ArrayList
    ''' <summary>
    ''' Text box that receives a value picked from lbValues; set by cmdAddValue_Click before the
    ''' list is shown.
    ''' </summary>
    Private moCurrParam As TextBox

    Public Shared dwCookie2 As Integer

    'Client settings handler
    Private moSettingsDoc As mshtml.HTMLDocument

    ''' <summary>
    ''' Left as Nothing unless ui.html_settings is true, but it is still passed to every
    ''' PropertyUtils call.
    ''' </summary>
    Private moClientSettings As ClientSettingsHandler

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        ' malParameters is given to the handler here, so DisplayElement clears this list in place
        ' instead of assigning a new one.
        If ui.html_settings Then
            moClientSettings = New ClientSettingsHandler(wbSettings, Me, malParameters)
        End If
    End Sub

    ''' <summary>
    ''' Fills the dialog for one element and shows it. Tasks get every setting and the Enabled
    ''' checkbox, event handlers get only label and comment, and other tools also fill the
    ''' allowed-values pick list. Errors are reported through PresentError.
    ''' </summary>
    Public Function DisplayElement(ByRef oSelectedElement As uiElement)
        Try
            Me.Cursor = Cursors.WaitCursor

            moSelectedElement = oSelectedElement

            Me.SuspendLayout()
            Me.Show()

            ' Clearing keeps the same list object that was handed to the ClientSettingsHandler
            ' constructor.
            malParameters.Clear()
            lbValues.Visible = False

            'display the selected object's properties
            With moSelectedElement
                txtLabel.Text = .Label
                txtComment.Text = .Comment
                Me.Text = .TypeName & " " & .Label & " Settings"
            End With

            If TypeOf moSelectedElement Is uiTask Then

                'get the parameters
                With CType(moSelectedElement, uiTask)

                    .AppendAllSettings(malParameters)

                    PropertyUtils.DrawParameters(moClientSettings, panParams, malParameters, True, toolTip, lblParameters, AddressOf cmdParamComment_Click, AddressOf cmdAddValue_Click)

                    ' A task is its own ParentTask, so the checkbox shows the Enabled that OK
                    ' writes back.
                    ShowEnabled(True, .ParentTask.Enabled)

                End With

            ElseIf TypeOf moSelectedElement Is uiEventHandler Then

                'Nothing to show
                ShowEnabled(False, False)

            Else 'if it's a trigger or action

                'get the allowed values
                With CType(moSelectedElement, uiTool)
                    ' Anything that is neither a task nor an event handler is treated as a uiTool
                    ' here.
                    .GetAllowedValues(masAllowedValues, Nothing, moSelectedElement, 0)

                    'fill the lbValues listbox
                    lbValues.SuspendLayout()
                    lbValues.Items.Clear()
                    ' Items are uiValueHandler objects, so the list shows their DisplayName
                    ' property.
                    lbValues.DisplayMember = "DisplayName"
                    lbValues.ValueMember = "Name"
                    If Not (masAllowedValues Is Nothing) Then
                        Dim oVal As uiValueHandler
                        For Each oVal In masAllowedValues
                            lbValues.Items.Add(oVal)
                        Next

                    End If
                    lbValues.ResumeLayout()

                    .AppendSettings(malParameters)

                    PropertyUtils.DrawParameters(moClientSettings, panParams, malParameters, False, toolTip, lblParameters, AddressOf cmdParamComment_Click, AddressOf cmdAddValue_Click)

                End With

                ShowEnabled(False, False)

            End If

            wbSettings.Visible = True
            Me.ResumeLayout()
            Me.Focus()
            Me.Cursor = Cursors.Default

        Catch ex As Exception
            PresentError(ex)
        End Try
    End Function

    Private Sub frmToolProperties_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' The checkbox is shown only for tasks; when hidden, its checked state is left untouched.
    ''' </summary>
    Private Sub ShowEnabled(ByVal bShow As Boolean, ByVal bEnabled As Boolean)
        If bShow Then
            chkStatus.Checked = bEnabled
            chkStatus.Visible = True
        Else
            chkStatus.Visible = False
        End If
    End Sub

    Sub cmdParamComment_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Pop up an inputbox for the user to enter the comment
        Try
            If TypeOf (sender) Is Button Then
                Dim cmdButton As Button
                Dim oParam As uiParameterHandler
                Dim iPos As Int32
                Dim sName As String
                Dim oText As TextBox

                cmdButton = CType(sender, Button)
                sName = cmdButton.Name
                ' Relies on the button name being the prefix followed by the parameter index, e.g.
                ' "cmdEditComment3" gives index 3, handler malParameters(3) and text box
                ' "txtParamValue3".
                iPos = Utils.safeCInt(sName.Substring("cmdEditComment".Length))
                oParam = malParameters.Item(iPos)

                'Get new comment
                oParam.Comment = InputBox("Please enter a comment:", "Parameter Comment", oParam.Comment)

                ' The new comment also becomes the tooltip of the matching value box, if that box
                ' exists.
                oText = Utils.FindControl("txtParamValue" & iPos, panParams)
                If Not oText Is Nothing Then
                    toolTip.SetToolTip(oText, oParam.Comment)
                End If
            End If

        Catch ex As Exception
            PresentError(ex)
        End Try
    End Sub

    Sub cmdAddValue_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If TypeOf (sender) Is Button Then
                Dim cmdButton As Button
                Dim oParam As uiParameterHandler
                Dim iPos As Int32
                Dim sName As String

                cmdButton = CType(sender, Button)
                sName = cmdButton.Name
                ' Same name convention as the comment button: "cmdAddValue2" selects
                ' txtParamValue2 as the target.
                iPos = Utils.safeCInt(sName.Substring("cmdAddValue".Length))
                oParam = malParameters.Item(iPos)

                'show allowed values for this parameter in the lbValues list box
                moCurrParam = Utils.FindControl("txtParamValue" & iPos, panParams)
                ' Text box coordinates are relative to panParams, so the panel's Y offset is added
                ' to place the list just below the box; e.g. box Y 40, height 20 and panel Y 100
                ' put the list at Y 160.
                lbValues.Location = New Point(moCurrParam.Location.X, moCurrParam.Location.Y + moCurrParam.Size.Height + panParams.Location.Y)
                lbValues.Visible = True
                lbValues.Focus()
            End If

        Catch ex As Exception
            PresentError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Label, comment and the task's Enabled are assigned before validation, so they stay applied
    ''' even when validation fails and the dialog stays open.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try

            With moSelectedElement
                .Label = Utils.safeCString(txtLabel.Text)
                .Comment = Utils.safeCString(txtComment.Text)
            End With

            If TypeOf moSelectedElement Is uiTask Then
                With CType(moSelectedElement, uiTask)
                    .Enabled = chkStatus.Checked
                End With
            End If

            'validate the parameters            
            If TypeOf moSelectedElement Is uiTask Or TypeOf moSelectedElement Is uiTrigger Or TypeOf moSelectedElement Is uiAction Then
                ' On failure the validation provider marks the bad fields and Exit Sub keeps the
                ' dialog open for correction.
                If Not PropertyUtils.ValidateParameters(moClientSettings, malParameters, panParams, epValidation) Then
                    MsgBox("Some of the settings you entered aren't valid.  Please check them." & vbCrLf & vbCrLf & "Hover the mouse pointer over red mark to find out more information.", MsgBoxStyle.Exclamation, "NORROFEN Properties")
                    Exit Sub

                Else
                    ' Copies the control values into the handlers only after every parameter has
                    ' passed validation.
                    PropertyUtils.UpdateParameters(malParameters, panParams)

                End If
            End If

            ' Hiding keeps this instance and its controls alive for the next DisplayElement call.
            Me.Hide()

        Catch ex As Exception
            PresentError(ex)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            'user clicked X or cancel button, don't save anything
            Me.Hide()

        Catch ex As Exception
            PresentError(ex)
        End Try

    End Sub

    Private Sub lbValues_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbValues.MouseHover
        Try
            Dim ptMouse As Point
            Dim iItem As Int32
            ptMouse = lbValues.PointToClient(Control.MousePosition)
            ' IndexFromPoint returns -1 when the pointer is not over an item, which clears the
            ' tooltip.
            iItem = lbValues.IndexFromPoint(ptMouse)
            If iItem > -1 Then
                toolTip.SetToolTip(lbValues, CType(lbValues.Items(iItem), uiValueHandler).ValueClass.Description)
            Else
                toolTip.SetToolTip(lbValues, "")
            End If

        Catch ex As Exception
            PresentError(ex)
        End Try
    End Sub

    Private Sub lbValues_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbValues.DoubleClick
        Try
            Dim iItem As Int32
            Dim ptMouse As Point
            With moCurrParam
                ptMouse = lbValues.PointToClient(Control.MousePosition)
                iItem = lbValues.IndexFromPoint(ptMouse)
                If iItem > -1 Then
                    ' SelectedText replaces any selection in the target box, or inserts at the
                    ' caret when nothing is selected, so values can be combined with typed text.
                    moCurrParam.SelectedText = CType(lbValues.Items(iItem), uiValueHandler).ValueClass.DisplayName
                End If

                ' The list is hidden and focus returned to the box whether or not an item was hit.
                lbValues.Visible = False
                moCurrParam.Focus()
            End With

        Catch ex As Exception
            PresentError(ex)
        End Try
    End Sub

    Private Sub lbValues_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbValues.LostFocus
        Try
            ' Clicking anywhere else dismisses the pick list without changing the target box.
            lbValues.Visible = False

        Catch ex As Exception
            PresentError(ex)
        End Try
    End Sub

End Class
