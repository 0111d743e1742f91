' Lays out a panel of parameter rows for Windows Forms and reads the entered values back.
' DrawParameters clears the panel, then adds for each parameter a name label, a value textbox, a
' units label and optional Comment and Add Value buttons, stacked 25 pixels apart with optional
' tool headers. Textboxes are named "txtParamValue" plus the parameter's list index, and
' ValidateParameters and UpdateParameters find them by that name, so they need the list in the
' order it was drawn. Button click handlers are attached on creation and detached by name prefix
' before each redraw.
Imports System.collections
Imports System.xml
Imports System.IO
Imports System.Web
Imports System.text


Imports System.Management


Module PropertyUtilsCTRLS

#Region " Parameter drawing "

    Public Sub DrawParameters(ByRef panParams As Panel, _
                              ByRef oParameters As ArrayList, _
                              ByVal bShowHeaders As Boolean, _
                              ByRef oToolTip As ToolTip, _
                              ByRef lblParameters As Label, _
                              ByRef oCommentHandler As System.EventHandler, _
                              ByRef oAddValueHandler As System.EventHandler)

        Dim ParamHandler As uiParameterHandler
        ' iYpos is the top edge of the next row, starting 5 pixels down; iTabIndex is advanced by
        ' AddParameterControls as each row is added.
        Dim iYpos As Integer = 5
        Dim iCount As Integer = 0
        Dim iTabIndex As Integer = 9

        ' Remove any existing parameters/comments/add button handlers
        DisposeParamButtonHandlers(panParams, oCommentHandler, oAddValueHandler)

        ' Then remove all the controls, and dispose them with their tooltips
        Dim aoOldControls(panParams.Controls.Count - 1) As Control
        ' The controls are copied to an array before the panel is cleared so each one can still be
        ' stripped of its tooltip and disposed afterwards.
        panParams.Controls.CopyTo(aoOldControls, 0)
        panParams.Controls.Clear()
        For Each oOldControl As Control In aoOldControls
            oToolTip.SetToolTip(oOldControl, Nothing)
            oOldControl.Dispose()
        Next

        For iCount = 0 To oParameters.Count - 1
            ParamHandler = oParameters.Item(iCount)
            ' if we're drawing in "free mode" then draw the headers as well
            If bShowHeaders Then
                ' A local declared without an initializer inside a loop keeps its value across
                ' iterations in Visual Basic, so a header is written only when a parameter belongs
                ' to a different tool from the previous one.
                Dim oPreviousTool As uiTool
                Dim oTool As uiTool

                oTool = ParamHandler.Parent
                If oTool IsNot oPreviousTool Then
                    ' The header is bold and takes its own 25-pixel row above the tool's
                    ' parameters.
                    panParams.Controls.Add(NewLabel("lblObjectHeader" & iCount, ParamHandler.ParentLabel & " Settings", 1, iYpos, 300, 20, "", iTabIndex, True, oToolTip))
                    iYpos += 25
                    oPreviousTool = oTool
                End If
            End If


            ' Rows are always added in free mode from here.
            AddParameterControls(panParams, ParamHandler, iTabIndex, iCount, iYpos, ui.eTemplateMode.free, oToolTip, oCommentHandler, oAddValueHandler)
            iYpos += 25
        Next
        If Not lblParameters Is Nothing Then lblParameters.Visible = Not bShowHeaders
        ' Example: one header and two rows move iYpos from 5 to 80, so the scrollable height is
        ' 105, one spare row below the last.
        panParams.AutoScrollMinSize = New Size(0, (iYpos + 25))
    End Sub

    ''' <summary>
    ''' Adds one parameter row at iYpos. iTabIndex is passed by reference and advanced by 4 per row
    ''' in free mode: starting at 9, the label gets 9, the textbox 10, the units 11 and both buttons
    ''' 12, and the next row starts at 13.
    ''' </summary>
    Private Sub AddParameterControls(ByRef panParams As Panel, _
                                     ByRef oParamHandler As uiParameterHandler, _
                                     ByRef iTabIndex As Integer, _
                                     ByVal iCount As Integer, _
                                     ByVal iYpos As Integer, _
                                     ByVal eTemplateMode As gfUserInterface.ui.eTemplateMode, _
                                     ByRef oToolTip As ToolTip, _
                                     ByRef oCommentHandler As System.EventHandler, _
                                     ByRef oAddValueHandler As System.EventHandler)

        Dim sGfName As String = oParamHandler.Name
        Dim sDescrip As String = oParamHandler.Description
        Dim sUnits As String = oParamHandler.Units
        Dim sValue As String = oParamHandler.Value
        Dim sTooltip As String = oParamHandler.Comment

        ' Columns sit at fixed x positions: name at 3, value at 160, units at 421, buttons at 450
        ' and 520.
        panParams.Controls.Add(NewLabel("lblParamName" & iCount, sGfName.Replace("_", " ") & ":", 3, iYpos, 150, 20, sDescrip, iTabIndex, False, oToolTip))

        Dim txtParamValue As New TextBox
        txtParamValue.Text = sValue
        txtParamValue.Location = New Point(160, iYpos)
        txtParamValue.Size = New Size(260, 20)
        ' This name is the key ValidateParameters and UpdateParameters use to find the row's
        ' value.
        txtParamValue.Name = "txtParamValue" & iCount
        ' The textbox tooltip shows the parameter's comment, and the units label reuses it.
        oToolTip.SetToolTip(txtParamValue, sTooltip)
        txtParamValue.TabIndex = iTabIndex + 1
        panParams.Controls.Add(txtParamValue)

        ' Add a label for the units
        panParams.Controls.Add(NewLabel("lblParamUnits" & iCount, sUnits, 421, iYpos, 28, 20, sTooltip, iTabIndex + 2, False, oToolTip))

        ' Add the 2 buttons
        If Not oCommentHandler Is Nothing Then panParams.Controls.Add(NewButton("cmdEditComment" & iCount, "Comment", 450, iYpos, 65, 20, "Edit the comment for this Setting", iTabIndex + 3, oCommentHandler, oToolTip))
        If Not oAddValueHandler Is Nothing Then panParams.Controls.Add(NewButton("cmdAddValue" & iCount, "Add Value", 520, iYpos, 65, 20, "Add a Value to this parameter", iTabIndex + 3, oAddValueHandler, oToolTip))

        If eTemplateMode = ui.eTemplateMode.template_editor Then
            ' iYpos is passed by value, so this lower position applies only to the checkbox and
            ' not to the caller's next row.
            iYpos += 25
            'Add checkbox for showing the setting to users
            panParams.Controls.Add(NewCheckbox("lblShow" & iCount, "Show to users", 270, iYpos, 30, 20, "", iTabIndex + 4, oToolTip))
            ' Together with the step below, template editor mode advances the tab index by 7
            ' instead of 4.
            iTabIndex = iTabIndex + 3
        End If
        iTabIndex = iTabIndex + 4

    End Sub

    Private Function NewLabel(ByVal sName As String, ByVal sCaption As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal sTooltip As String, ByVal iTabIndex As Integer, ByVal bHighlight As Boolean, ByRef oToolTip As ToolTip) As Label

        Dim lbl As New Label
        lbl.Text = sCaption
        lbl.Location = New Point(x, y)
        lbl.Size = New Size(w, h)
        ' bHighlight swaps in a bold copy of the label's current font.
        If bHighlight Then lbl.Font = New Font(lbl.Font, FontStyle.Bold)
        lbl.Name = sName
        oToolTip.SetToolTip(lbl, sTooltip)
        lbl.TabIndex = iTabIndex
        Return lbl
    End Function

    Private Function NewCheckbox(ByVal sName As String, ByVal sCaption As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal sTooltip As String, ByVal iTabIndex As Integer, ByRef oToolTip As ToolTip) As CheckBox

        Dim chk As New CheckBox
        chk.Text = sCaption
        chk.Location = New Point(x, y)
        chk.Size = New Size(w, h)
        chk.Name = sName
        oToolTip.SetToolTip(chk, sTooltip)
        chk.TabIndex = iTabIndex
        Return chk
    End Function

    Private Function NewButton(ByVal sName As String, ByVal sCaption As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal sTooltip As String, ByVal iTabIndex As Integer, ByRef oHandler As System.EventHandler, ByRef oToolTip As ToolTip) As Button

        Dim btn As New Button
        btn.Text = sCaption
        btn.Location = New Point(x, y)
        btn.Size = New Size(w, h)
        btn.Name = sName
        btn.Visible = True
        btn.BringToFront()
        oToolTip.SetToolTip(btn, sTooltip)
        btn.TabIndex = iTabIndex

        ' The handler attached here is detached again by DisposeParamButtonHandlers before the
        ' next redraw.
        AddHandler btn.Click, oHandler

        Return btn

    End Function

    ''' <summary>
    ''' Detaches the comment and add-value handlers from buttons recognised by their name prefix; it
    ''' must run while the old buttons are still in the panel.
    ''' </summary>
    Private Sub DisposeParamButtonHandlers(ByRef panParams As Panel, _
                                           ByRef oCommentHandler As System.EventHandler, _
                                           ByRef oAddValueHandler As System.EventHandler)
        Dim oControl As Control

        ' Handle the parameter buttons
        ' Remove and add additional button handlers - needed because the handlers are passed a copy
        For Each oControl In panParams.Controls
            If oControl.Name.StartsWith("cmdEditComment") Then RemoveHandler CType(oControl, Button).Click, oCommentHandler
            If oControl.Name.StartsWith("cmdAddValue") Then RemoveHandler CType(oControl, Button).Click, oAddValueHandler
        Next
    End Sub


    ''' <summary>
    ''' Checks each textbox against its parameter's IsValid and sets or clears an error-provider
    ''' message on it; returns False when any value fails, but keeps going so every row's marker is
    ''' updated.
    ''' </summary>
    Public Function ValidateParameters(ByRef alParameters As ArrayList, _
                                       ByRef panParams As Panel, _
                                       ByRef ep As ErrorProvider) As Boolean


        ' Validate the parameter values present in the xml file
        Dim iIndex As Integer
        Dim txtParam As TextBox
        Dim oParam As uiParameterHandler
        Dim hyValues As New Hashtable
        Dim sValue As String
        Dim sError As String
        Dim bIsValid As Boolean

        ValidateParameters = True

        For iIndex = 0 To alParameters.Count - 1

            oParam = alParameters.Item(iIndex)
            With oParam
                ' The textbox is found by the index-based name given in AddParameterControls.
                txtParam = gfInterface.Utils.FindControl("txtParamValue" & iIndex, panParams)
                sValue = txtParam.Text
                ' Empty text is turned into Nothing, so a blank field is judged as having no
                ' value.
                If sValue.Length = 0 Then sValue = Nothing
                bIsValid = .IsValid(sValue, sError)
                ' highlight the control if it is not valid
                If bIsValid Then
                    ep.SetError(txtParam, "")
                Else
                    ep.SetError(txtParam, sError)
                    ' make note that we're invalid
                    ValidateParameters = False
                End If
            End With
        Next


    End Function

    ''' <summary>
    ''' Copies each textbox's text into its parameter's Value, storing Nothing for blank fields;
    ''' nothing is validated here.
    ''' </summary>
    Public Sub UpdateParameters(ByRef alParameters As ArrayList, _
                                ByRef panParams As Panel)

        ' For each parameter, set it to the value in the textbox

        Dim iIndex As Integer
        Dim oParam As uiParameterHandler
        Dim hyValues As New Hashtable
        Dim sValue As String

        For iIndex = 0 To alParameters.Count - 1
            oParam = alParameters.Item(iIndex)
            With oParam
                sValue = gfInterface.Utils.FindControl("txtParamValue" & iIndex, panParams).Text
                If sValue.Length = 0 Then sValue = Nothing
                .Value = sValue
            End With
        Next


    End Sub
#End Region

End Module
