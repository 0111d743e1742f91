' Polls a Windows performance counter on the trigger's timer and raises counter_fires when the
' counter's value meets a comparison with a threshold. Start stores the settings and passes
' Run_When to RunWhen. OnTimer samples the counter and tests it, and after each firing it pauses
' checks until Recheck_Delay has passed. HandleSettingsGroup edits the same parameters: it builds
' an HTML form of cascading category, instance, counter and operator choices from the machine's
' counters, then writes the picks back into the parameter array by position.
' PerformanceCountersComparer sorts those choices by name.
Imports gfCore
Imports gfInterface
Imports System.Diagnostics
Imports System.ComponentModel

<Group("Machine"), Description("Watch Performance Counters")> _
Public Class performance_counter_changes
    Inherits gfTrigger

    Private msMachine As String
    Private msCategory As String
    Private msInstance As String
    Private msCounter As String
    Private msOperator As String
    ''' <summary>
    ''' Each sampled value is compared with this threshold using the code in msOperator.
    ''' </summary>
    Private msngThreshold As Single
    ''' <summary>
    ''' Duration text such as the default "30s", which CalcNextRunTime_Duration turns into a resume
    ''' time after each firing.
    ''' </summary>
    Private msRecheckDelay As String
    ''' <summary>
    ''' #12:00:00 AM# means that no pause is pending; any other value is the time up to which
    ''' OnTimer skips the counter.
    ''' </summary>
    Private mdResumeChecksAt As Date
    ''' <summary>
    ''' Created on the first tick that checks the counter, then reused on later ticks.
    ''' </summary>
    Private moCounter As PerformanceCounter

    <Description("Raised when performace counter meets the test.")> Public counter_fires As New gfEventClass("counter_fires")

    Public Sub Start(<Description("The Category, as displayed in Performance Monitor"), Handler("PC")> ByVal Category As String, _
        <Description("The Instance, as displayed in Performance Monitor"), Handler("PC")> ByVal Instance As String, _
        <Description("The Counter, as displayed in Performance Monitor"), Handler("PC")> ByVal Counter As String, _
        <Description("EQ = Equals,GT = Greater Than, LT = Less than, NOT = Not equal to"), Handler("PC")> ByVal [Operator] As String, _
        <Description("The threshold that will cause events to fire."), Handler("PC")> ByVal Threshold As Single, _
        <Handler("client-WHEN"), Description("When to check the performance counter")> Optional ByVal Run_When As String = "5s", _
        <Description("Delay before rechecking.")> Optional ByVal Recheck_Delay As String = "30s")
        msCategory = Category
        ' The settings page stores "*" for a category without instances, whose counter takes none.
        msInstance = IIf(Instance = "*", "", Instance)
        msCounter = Counter
        msOperator = [Operator]
        msngThreshold = Threshold
        ' Run_When, "5s" by default, is handed to the base class through RunWhen.
        RunWhen = Run_When
        msRecheckDelay = Recheck_Delay
        ' Clearing the pause lets the first tick after Start check the counter at once.
        mdResumeChecksAt = #12:00:00 AM#
    End Sub


    Public Overrides Sub OnTimer()
        Dim bConditionMet As Boolean
        ' A tick is skipped while Now is at or before the resume time set by the last firing.
        If mdResumeChecksAt = #12:00:00 AM# OrElse Now > mdResumeChecksAt Then

            ' The counter is kept between ticks: a rate counter's first NextValue is always 0.
            If moCounter Is Nothing Then moCounter = New PerformanceCounter(msCategory, msCounter, msInstance)
            Dim nValue As Single = moCounter.NextValue

            ' Codes must match exactly, including case. A code outside these six leaves
            ' bConditionMet False, so the trigger never fires.
            Select Case msOperator
                Case "EQ"
                    ' EQ compares floating-point samples exactly, so a reading of 49.99 does not
                    ' equal a threshold of 50.
                    If nValue = msngThreshold Then bConditionMet = True
                Case "GT"
                    If nValue > msngThreshold Then bConditionMet = True
                Case "GTE"
                    If nValue >= msngThreshold Then bConditionMet = True
                Case "LT"
                    If nValue < msngThreshold Then bConditionMet = True
                Case "LTE"
                    If nValue <= msngThreshold Then bConditionMet = True
                Case "NOT"
                    If nValue <> msngThreshold Then bConditionMet = True
            End Select

            If bConditionMet Then
                Raise_Event(counter_fires)
                ' Each firing is followed by a pause, so a condition that stays true raises the
                ' event once per Recheck_Delay rather than on every tick.
                mdResumeChecksAt = gfInterface.Utils.CalcNextRunTime_Duration(Now, msRecheckDelay)
            End If
        End If
    End Sub


    Public Overrides Sub Stopping()

    End Sub

    ''' <summary>
    ''' Positions of Start's parameters in the oValues array passed to the settings handler, in
    ''' declaration order; they must stay in step with Start's parameter list.
    ''' </summary>
    Enum indexes
        idx_category
        idx_instance
        idx_counter
        idx_operator
        idx_value
        idx_runwhen
        idx_delay
    End Enum

    ''' <summary>
    ''' Routes a settings group to its builder by GroupId. Only "PC", the group named on Start's
    ''' first five parameters, is handled; other ids fall through and return Nothing. Any exception
    ''' becomes a red error line in the returned HTML.
    ''' </summary>
    Public Overrides Function HandleSettingsGroup(ByRef oMessages As gfInterface.gfComInterface.SettingsGroupMessage, ByRef oValues() As Object, ByRef bValid As Boolean) As String
        Try
            Select Case oMessages.GroupId
                Case "PC"
                    Return HandleSettingsGroup_PC(oMessages, oValues, bValid)
            End Select
        Catch ex As Exception
            Return "<font color=red>Error in handler:" & ex.Message & "</font>"
        End Try
    End Function

    ''' <summary>The category's help text, or none where the runtime lacks the call behind it (Mono 6.8).</summary>
    Private Shared Function CategoryHelp(ByVal oCategory As PerformanceCounterCategory) As String
        Try
            Return oCategory.CategoryHelp
        Catch ex As MissingMethodException
            Return ""
        End Try
    End Function

    Private Shared Function HandleSettingsGroup_PC(ByVal oMessages As gfInterface.gfComInterface.SettingsGroupMessage, ByRef oValues() As Object, ByRef bValid As Boolean) As String
        ' Code and label pairs for the operator combo; the codes are the ones OnTimer's Select
        ' Case recognises.
        Dim anOperators(,) As String = _
        {{"EQ", "Equals"}, {"GT", "Greater Than"}, {"GTE", "Greater Than or Equal To"}, {"LT", "Less Than"}, {"LTE", "Less Than or Equal To"}, {"NOT", "Is Not"}}

        Dim oSettings As New gfInterface.SettingsHander(oMessages.ToolId, "PC")
        Dim sCategory As String = oValues(indexes.idx_category)
        Dim sInstance As String = oValues(indexes.idx_instance)
        Dim sCounter As String = oValues(indexes.idx_counter)
        Dim sOperator As String = oValues(indexes.idx_operator)
        Dim sValue As String = oValues(indexes.idx_value)

        ' On "change" or "submit", the values just posted by the form's controls replace the
        ' stored ones, so the form is rebuilt around the latest picks. Other requests show the
        ' stored values.
        If oMessages.Request = "change" Or oMessages.Request = "submit" Then
            For Each oMessage As gfInterface.gfComInterface.SettingsControlMessage In oMessages.malMessages
                With oMessage
                    If .ControlId = "category" Then sCategory = .Value
                    If .ControlId = "instance" Then sInstance = .Value
                    If .ControlId = "counters" Then sCounter = .Value
                    If .ControlId = "operator" Then sOperator = .Value
                    If .ControlId = "value" Then sValue = .Value
                End With
            Next
        End If

        With oSettings
            .writeTableStart("Performace Counter to monitor")

            ' Categories are read from the local machine each time the form is built, then sorted
            ' by name.
            Dim colCategories() As PerformanceCounterCategory = PerformanceCounterCategory.GetCategories
            System.Array.Sort(colCategories, New PerformanceCountersComparer)

            Dim oCategory As PerformanceCounterCategory

            .writeRowStart("Category:")
            .WriteComboStart("category")
            .WriteComboOption("", "Select...")
            For Each oCat As PerformanceCounterCategory In colCategories
                Dim sCategoryName As String = oCat.CategoryName
                ' A True result from WriteComboOption is taken to mean the option matches the
                ' current selection, which is how the chosen category object is found.
                If .WriteComboOption(sCategoryName, sCategoryName, sCategory) Then
                    oCategory = oCat
                End If
            Next
            .WriteComboEnd()
            If Not oCategory Is Nothing Then
                .writePopupText("More Info", CategoryHelp(oCategory))
            End If
            .writeRowEnd()

            If Not oCategory Is Nothing Then
                Dim Instances As String() = oCategory.GetInstanceNames
                Dim bShowInstances As Boolean
                Dim sInstance_Selected As String
                ' A category with no instances skips the instance row and shows its counters
                ' directly. It stores "*", which Start turns back into an empty instance name.
                If Instances.Length = 0 Then
                    bShowInstances = True
                    sInstance = "*"
                Else
                    .writeRowStart("Instance:")
                    .WriteComboStart("instance")
                    .WriteComboOption("", "Select...")
                    System.Array.Sort(Instances)
                    For Each sInst As String In Instances
                        If .WriteComboOption(sInst, sInst, sInstance) Then
                            sInstance_Selected = sInst
                        End If
                    Next
                    .WriteComboEnd()
                    .writeRowEnd()
                    ' When the category has instances, the counter row appears only after one of
                    ' them is selected.
                    bShowInstances = Not sInstance_Selected Is Nothing
                End If

                If bShowInstances Then
                    .writeRowStart("Counter:")
                    .WriteComboStart("counters")
                    .WriteComboOption("", "Select...")
                    Dim pfCounters As System.Diagnostics.PerformanceCounter()
                    ' For a category without instances, sInstance_Selected is still Nothing. In
                    ' Visual Basic, Nothing compares equal to "", so that case uses the
                    ' GetCounters overload that takes no instance.
                    If sInstance_Selected = "" Then
                        pfCounters = oCategory.GetCounters
                    Else
                        pfCounters = oCategory.GetCounters(sInstance_Selected)
                    End If
                    System.Array.Sort(pfCounters, New PerformanceCountersComparer)
                    Dim oCounter As PerformanceCounter

                    For Each pfc As PerformanceCounter In pfCounters
                        Dim sCounterName As String = pfc.CounterName
                        If .WriteComboOption(sCounterName, sCounterName, sCounter) Then
                            oCounter = pfc
                        End If
                    Next

                    .WriteComboEnd()
                    If Not oCounter Is Nothing Then
                        ' The popup shows the counter's help text, its raw value when the form is
                        ' built, and its counter type.
                        .writePopupText("More Info", oCounter.CounterHelp & vbCrLf & "Current value: " & oCounter.RawValue & vbCrLf & "Counter Type: " & oCounter.CounterType.ToString)
                    End If
                    .writeRowEnd()

                    ' The operator and threshold row is shown only once a counter is selected.
                    If Not oCounter Is Nothing Then
                        .writeRowStart("Value:")
                        .WriteComboStart("operator", False, anOperators, sOperator)
                        .writeSpace()
                        .writeTextbox("value", sValue)
                        .writeCellEnd()
                        .writeRowEnd(False)
                    End If
                End If
            End If
            .writeTableEnd()

            ' The picks, including values for rows not shown, are written back by position. bValid
            ' is set True on every path that reaches here.
            oValues(indexes.idx_category) = sCategory
            oValues(indexes.idx_instance) = sInstance
            oValues(indexes.idx_counter) = sCounter
            oValues(indexes.idx_operator) = sOperator
            oValues(indexes.idx_value) = sValue

            bValid = True
            Return .HandlerHTML

        End With
    End Function
End Class

''' <summary>
''' Orders categories by CategoryName and counters by CounterName using String.Compare. Both
''' arguments are cast to the type of x, so an array must hold one kind only; objects of any other
''' type return 0 and compare as equal.
''' </summary>
Public Class PerformanceCountersComparer
    Implements System.Collections.IComparer

    Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        If TypeOf x Is PerformanceCounterCategory Then
            Return String.Compare(CType(x, PerformanceCounterCategory).CategoryName, CType(y, PerformanceCounterCategory).CategoryName)
        ElseIf TypeOf x Is PerformanceCounter Then
            Return String.Compare(CType(x, PerformanceCounter).CounterName, CType(y, PerformanceCounter).CounterName)
        End If
    End Function

End Class
