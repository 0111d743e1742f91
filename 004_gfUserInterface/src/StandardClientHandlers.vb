' Builds the HTML form for a tool's "run when" setting and writes the chosen schedule back into
' the tool's values. The stored value is parsed first, for example "EVERY 5n" or "AT 9:30
' mon,tue". On a change or submit request, the control values the user sent override the parsed
' ones. The form is then written through a SettingsHander and the numeric fields are validated.
' The value is rebuilt only when validation passes, and the generated HTML is returned in every
' case.
Imports gfInterface.gfComInterface
Imports gfInterface
Friend Class StandardClientHandlers

    Public Shared Function HandleSettingsGroup_WHEN(ByVal sCaption As String, _
                        ByVal sDescription As String, _
                        ByRef oMessages As SettingsGroupMessage, _
                        ByRef oValues() As Object, _
                        ByVal iRunWhenIndex As Integer, _
                        ByRef bValid As Boolean) As String

        ' Each pair is a code letter and its label for the interval combo. The selected code
        ' letter becomes the suffix of the stored EVERY value.
        Dim aIntervalTypes(,) As String = {{"s", "Seconds"}, _
                                                {"n", "Minutes"}, _
                                                {"h", "Hours"}, _
                                                {"d", "Days"}, _
                                                {"w", "Weeks"}, _
                                                {"m", "Months"}, _
                                                {"q", "Quarters"}, _
                                                {"y", "Years"}}

        Dim oHandler As SettingsHander = New SettingsHander(oMessages.ToolId, "client-WHEN")
        ' The entry at iRunWhenIndex is both the input schedule and, when the input is valid, the
        ' place the rebuilt schedule is stored.
        Dim sValue As String = CStr(oValues(iRunWhenIndex))
        Dim bEvery As Boolean
        Dim saWhen() As String
        Dim saTimes() As String
        Dim sAtWhen As String
        Dim sInterval As String
        Dim sIntervalType As String
        Dim sHours As String
        Dim sMins As String
        Dim sWeekDay As String
        Dim sFullType As String
        Dim sDays As String

        'Values retrieved

        saWhen = (sValue & "  ").Split(" ")

        ' Two spaces are appended before splitting so that indexes 1 and 2 always exist. For
        ' example, "STARTUP" splits into {"STARTUP", "", "", ""}, and "AT 9:30" gives an empty day
        ' list.
        sFullType = saWhen(0).ToUpper
        sAtWhen = saWhen(1)
        sDays = saWhen(2)
        Select Case sFullType
            ' STARTUP sets nothing, so the form shows AT selected with empty fields.
            Case "STARTUP"
            Case "AT"
                bEvery = False
                ' An AT value with no day list means every day of the week.
                If sDays.Length = 0 Then
                    sDays = "mon,tue,wed,thur,fri,sat,sun"
                End If
                ' "9:30" gives hours "9" and minutes "30". "9" alone leaves the minutes unset.
                saTimes = sAtWhen.Split(":")
                sHours = saTimes(0)
                If saTimes.Length > 1 Then sMins = saTimes(1)
                sWeekDay = sDays
            ' Any first word other than STARTUP or AT, not just EVERY, is treated as an interval.
            ' Utils.SplitInterval fills sInterval and sIntervalType by reference.
            Case Else '"Every"
                bEvery = True
                Utils.SplitInterval(sAtWhen, sInterval, sIntervalType)
        End Select

        ' The override runs after parsing, so values the user submitted replace the stored ones.
        ' Other request types show the stored schedule unchanged.
        If oMessages.Request = "change" Or oMessages.Request = "submit" Then
            For Each vMessage As Object In oMessages.malMessages
                Dim oControlMessage As SettingsControlMessage
                ' Each message is cast to SettingsControlMessage, and its ControlId matches one of
                ' the control names written below.
                oControlMessage = vMessage
                With oControlMessage

                    If .ControlId = "type" Then
                        bEvery = (.Value = "EVERY")
                    End If
                    If .ControlId = "interval" Then
                        sInterval = .Value
                    End If
                    If .ControlId = "intervaltype" Then
                        sIntervalType = .Value
                    End If
                    If .ControlId = "timehours" Then
                        sHours = .Value
                    End If
                    If .ControlId = "timemins" Then
                        sMins = .Value
                    End If
                    If .ControlId = "day" Then
                        sWeekDay = .Value
                    End If
                End With
            Next
        End If

        With oHandler

            ' The flag starts True and is passed to each validateNumeric call below. Its final
            ' value decides whether oValues is updated.
            bValid = True

            .writeTableStart(sCaption, sDescription)


            'Rework the display line with HTML
            .writeRowStart()
            .writeCellStart(, )
            .writeRadio("type", "typeevery", "EVERY", bEvery, "Every")
            .writeCellEnd()
            .writeCellStart(2)
            .writeTextbox("interval", sInterval, 5)
            .WriteComboStart("intervaltype", False, aIntervalTypes, sIntervalType)
            If bEvery Then
                ' The interval is checked only when EVERY is chosen, within 0 to 1000. Hours and
                ' minutes are checked only for AT.
                .validateNumeric(sInterval, "Interval", bValid, 0, 1000)
            End If
            .writeCellEnd()
            .writeRowEnd()
            .writeRowStart()
            .writeCellStart()
            .writeRadio("type", "typeat", "AT", Not (bEvery), "At")
            .writeCellEnd()
            .writeCellStart()
            .writeTextbox("timehours", sHours, 2)
            .writeText(" : ")
            .writeTextbox("timemins", sMins, 2)
            'Ensure data is valid only if AT has been selected, else it will throw an error when selecting EVERY with blank value
            If Not bEvery Then
                .validateNumeric(sHours, "Hours", bValid, 0, 23)
                .validateNumeric(sMins, "Minutes", bValid, 0, 59)
            End If
            .writeText(" each ")
            .writeCellEnd()
            .writeCellStart()

            ' The day checkboxes sit in a nested table inside the current cell, three to a row.
            ' They all use the control name "day", and sWeekDay decides which ones are ticked.
            .writeTableStart()
            .writeRowStart()
            .writeCellStart()
            .writeCheckbox("day", "day", "mon", sWeekDay, "Monday")
            .writeCellEnd()
            .writeCellStart()
            .writeCheckbox("day", "day", "tue", sWeekDay, "Tuesday")
            .writeCellEnd()
            .writeCellStart()
            .writeCheckbox("day", "day", "wed", sWeekDay, "Wednesday")
            .writeCellEnd()
            .writeRowEnd()
            .writeRowStart()
            .writeCellStart()
            .writeCheckbox("day", "day", "thur", sWeekDay, "Thursday")
            .writeCellEnd()
            .writeCellStart()
            .writeCheckbox("day", "day", "fri", sWeekDay, "Friday")
            .writeCellEnd()
            .writeRowEnd()

            .writeRowStart()
            .writeCellStart()
            .writeCheckbox("day", "day", "sat", sWeekDay, "Saturday")
            .writeCellEnd()
            .writeCellStart()
            .writeCheckbox("day", "day", "sun", sWeekDay, "Sunday")
            .writeCellEnd()
            .writeRowEnd()
            .writeTableEnd()

            .writeCellEnd()
            .writeRowEnd()

            .writeTableEnd()

            If bValid Then

                If bEvery Then
                    ' Example: interval "5" with type "n" is stored as "EVERY 5n". An AT choice of
                    ' 9, 30 and "mon,tue" is stored as "AT 9:30 mon,tue", the same form the parser
                    ' above reads.
                    sValue = "EVERY " & Utils.safeCInt(sInterval) & sIntervalType
                Else
                    sValue = "AT " & sHours & ":" & sMins & " " & sWeekDay
                End If

                oValues(iRunWhenIndex) = sValue
            End If


            ' The HTML is returned even when validation fails. In that case oValues keeps its
            ' previous schedule.
            Return .HandlerHTML
        End With
    End Function

End Class
