' Holds the designer's shared drawing and machine settings, which LoadSettings and SaveSettings
' move to and from a registry key under HKLM, plus helpers that pick colours and draw an element's
' icon and label according to whether it is selected, hovered or blinking. The same class finds
' the engine process, natively or under Mono, and can launch it from the executable's folder.
' Registration builds a machine ID from the C: volume serial, encrypts it with a fixed key and IV,
' and checks a stored release code against it to report unregistered, active, expired or clocked
' states, keeping its values in the per-user application registry. PropertyUtils sends parameter
' drawing, validation and update to either the HTML or the control-based implementation according
' to ui.html_settings, so that flag must hold the intended value before those calls.
Imports System.IO
Imports System.Management
Imports System.Security.Cryptography
Imports System.Threading
Imports gfInterface
Imports gfUserInterface.ui

''' <summary>
''' Every member is Shared, so values set by LoadSettings are seen by every drawing call in the
''' process; the class keeps no instance state.
''' </summary>
Public Class ui


    Public Enum eTemplateMode
        free
        template
        template_editor
    End Enum

    ''' <summary>
    ''' Used as the owner window when PresentError shows its dialog; it stays Nothing until the
    ''' caller assigns it.
    ''' </summary>
    Public Shared mainForm As frmMain
    Public Shared version As String = "3.4.1"

    'drawing variables
    Public Enum eEdition
        Desktop
        Server
        Enterprise
    End Enum

    Public Shared edition As eEdition = eEdition.Server
    ''' <summary>
    ''' The layout sizes from here to tagWidth are in pixels; LoadSettings can override each from
    ''' the registry and SaveSettings writes each back under its field name.
    ''' </summary>
    Public Shared iconWidth As Integer = 32
    Public Shared iconHeight As Integer = 32
    Public Shared elementWidth As Integer = 80
    Public Shared elementHeight As Integer = 50
    Public Shared elementSpacingX As Integer = 150
    Public Shared elementSpacingY As Integer = 30
    Public Shared taskSpacingY As Integer = 20
    Public Shared tagWidth As Integer = 10
    ''' <summary>
    ''' LoadSettings rebuilds both fonts from the stored face and size, so drawFontBold always
    ''' follows drawFont after a load.
    ''' </summary>
    Public Shared drawFont As New Font("Microsoft Sans Serif", 7)
    Public Shared drawFontBold As New Font(drawFont, FontStyle.Bold)
    Public Shared taskTitleBarHeight As Integer = 12
    ''' <summary>
    ''' Only trigger_text_color among these colours is persisted, by its Name; the others keep these
    ''' defaults.
    ''' </summary>
    Public Shared trigger_text_color As Color = Color.Olive
    Public Shared action_text_color As Color = Color.Black
    Public Shared selected_text_color As Color = Color.RoyalBlue
    Public Shared hovered_text_color As Color = Color.Purple
    Public Shared unselected_text_color As Color = Color.Green
    Public Shared task_bar_color As Color = Color.FromKnownColor(KnownColor.ActiveCaption)
    ''' <summary>
    ''' Field initialisers run once when the class is first used, so this end colour and the brushes
    ''' below keep the values derived then, even if the start colours change later.
    ''' </summary>
    Public Shared task_bar_color_end As Color = HLSRGB.LightenColor(task_bar_color, 2)
    Public Shared missingimage As Image

    Public Shared task_box_color As Color = HLSRGB.DarkenColor(Color.FromKnownColor(KnownColor.Window), 0.95)
    Public Shared task_box_frame_color As Color = Color.FromKnownColor(KnownColor.ActiveBorder)
    Public Shared task_box_brush As Brush = New SolidBrush(task_box_color)
    Public Shared server_bar_color As Color = Color.FromKnownColor(KnownColor.ActiveCaption)
    Public Shared server_bar_color_end As Color = HLSRGB.LightenColor(server_bar_color, 2)
    Public Shared server_box_color As Color = Color.LightYellow
    Public Shared server_box_frame_color As Color = Color.FromKnownColor(KnownColor.ActiveBorder)
    Public Shared server_box_brush As Brush = New SolidBrush(server_box_color)
    Public Shared exception_handler_colour As Color = Color.Red

    'machine settings
    Public Shared draw_eventhandlers As Boolean = False
    Public Shared autostart As Boolean = False
    ''' <summary>
    ''' Not loaded or saved by the settings routines, so it stays True unless code sets it;
    ''' PropertyUtils reads it on every call to choose the renderer.
    ''' </summary>
    Public Shared html_settings As Boolean = True
    Public Shared scale_factor As Single = 1
    Public Shared arrange_servers_across As Boolean = True

    ''' <summary>
    ''' Returned by GetSelectedMode and InitBrushAndPen; DrawElement recolours the icon only for
    ''' selected.
    ''' </summary>
    Public Enum uiSelectionMode
        none
        hovering
        selected
    End Enum

    ''' <summary>
    ''' This opens HKLM\Software\NORROFEN\settings for writing and creates it if absent. Without
    ''' rights to write under HKLM this throws. The callers swallow the exception, so settings
    ''' silently stay at their defaults or are not saved.
    ''' </summary>
    Private Shared Function getSettingsRegKey() As Microsoft.Win32.RegistryKey
        Dim oReg As Microsoft.Win32.RegistryKey
        oReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\NORROFEN\settings", True)
        If oReg Is Nothing Then
            oReg = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\NORROFEN\settings")
        End If
        getSettingsRegKey = oReg
    End Function

    ''' <summary>
    ''' Each value falls back to its current field value when the registry value is missing, so the
    ''' defaults above survive a first run. Any failure, such as a value that cannot be converted,
    ''' stops loading at that point and leaves the remaining fields unchanged.
    ''' </summary>
    Public Shared Sub LoadSettings()
        Try
            Dim settingsReg As Microsoft.Win32.RegistryKey = getSettingsRegKey()

            iconWidth = CInt(settingsReg.GetValue("iconWidth", iconWidth))
            iconHeight = CInt(settingsReg.GetValue("iconHeight", iconHeight))
            elementWidth = CInt(settingsReg.GetValue("elementWidth", elementWidth))
            elementHeight = CInt(settingsReg.GetValue("elementHeight", elementHeight))
            elementSpacingX = CInt(settingsReg.GetValue("elementSpacingX", elementSpacingX))
            elementSpacingY = CInt(settingsReg.GetValue("elementSpacingY", elementSpacingY))
            taskSpacingY = CInt(settingsReg.GetValue("taskSpacingY", taskSpacingY))
            tagWidth = CInt(settingsReg.GetValue("tagWidth", tagWidth))
            taskTitleBarHeight = CInt(settingsReg.GetValue("taskTitleBarHeight", taskTitleBarHeight))
            Dim sFaceName As String = CStr(settingsReg.GetValue("FontFace", drawFont.Name))
            ' The size goes through CInt, which rounds half to even, so a saved size of 7.5 comes
            ' back as 8 and 8.5 also comes back as 8.
            Dim lFontSize As Integer = CInt(settingsReg.GetValue("FontSize", drawFont.Size))
            drawFont = New Font(sFaceName, lFontSize)
            drawFontBold = New Font(drawFont, FontStyle.Bold)
            ' The colour is read back by the same Name string that SaveSettings writes.
            trigger_text_color = Color.FromName(CStr(settingsReg.GetValue("TriggerTextColor", trigger_text_color.Name)))
            arrange_servers_across = CBool(settingsReg.GetValue("arrange_servers_across", arrange_servers_across))
            draw_eventhandlers = CBool(settingsReg.GetValue("draw_eventhandlers", draw_eventhandlers))
            autostart = CBool(settingsReg.GetValue("Autostart", autostart))
            scale_factor = CSng(settingsReg.GetValue("ScaleFactor", scale_factor))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes under the same names LoadSettings reads, including the renamed ones (Autostart,
    ''' FontFace, FontSize, ScaleFactor, TriggerTextColor). html_settings, the edition and the other
    ''' colours are not written. If opening the key fails nothing is saved, and a failure partway
    ''' leaves the earlier values already written.
    ''' </summary>
    Public Shared Sub SaveSettings()
        Try
            Dim settingsReg As Microsoft.Win32.RegistryKey
            settingsReg = getSettingsRegKey()

            settingsReg.SetValue("iconWidth", iconWidth)
            settingsReg.SetValue("iconHeight", iconHeight)
            settingsReg.SetValue("elementWidth", elementWidth)
            settingsReg.SetValue("elementHeight", elementHeight)
            settingsReg.SetValue("elementSpacingX", elementSpacingX)
            settingsReg.SetValue("elementSpacingY", elementSpacingY)
            settingsReg.SetValue("taskSpacingY", taskSpacingY)
            settingsReg.SetValue("tagWidth", tagWidth)
            settingsReg.SetValue("taskTitleBarHeight", taskTitleBarHeight)
            settingsReg.SetValue("draw_eventhandlers", draw_eventhandlers)
            settingsReg.SetValue("Autostart", autostart)
            settingsReg.SetValue("FontFace", drawFont.Name)
            settingsReg.SetValue("FontSize", drawFont.Size)
            settingsReg.SetValue("ScaleFactor", scale_factor)
            settingsReg.SetValue("TriggerTextColor", trigger_text_color.Name)
            settingsReg.SetValue("arrange_servers_across", arrange_servers_across)


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The executable's folder as a full path; GetLibraryDirectory and StartEngine build their
    ''' paths on it.
    ''' </summary>
    Public Shared Function ApplicationPath() As String
        Return IO.Path.GetFullPath(IO.Path.GetDirectoryName(Application.ExecutablePath))
    End Function
    ''' <summary>
    ''' Creates the library folder beside the executable on first use, so callers can count on it
    ''' existing; a failure to create it is not caught and reaches the caller.
    ''' </summary>
    Public Shared Function GetLibraryDirectory() As String
        Dim sLibraryDir As String
        sLibraryDir = IO.Path.Combine(ApplicationPath(), "library")
        If Not IO.Directory.Exists(sLibraryDir) Then IO.Directory.CreateDirectory(sLibraryDir)
        GetLibraryDirectory = sLibraryDir
    End Function

    ''' <summary>
    ''' An empty sMessage is replaced by a generic lead-in plus the exception's message. If the
    ''' extended dialog itself throws, a plain MsgBox with Utils.FormatError of the original
    ''' exception is shown instead, so the error is still reported.
    ''' </summary>
    Public Shared Sub PresentError(ByVal oEx As Exception, Optional ByVal sMessage As String = "", Optional ByVal sHint As String = "")

        Try
            If sMessage = "" Then sMessage = "The following error was detected:" & vbCrLf & oEx.Message
            ExtendedErrorHandler.ShowError("NORROFEN Detected an Error", sMessage, sHint, oEx, mainForm, "helpdesk@vendor.example")
        Catch ex As Exception
            MsgBox("The following error occured:" & vbCrLf & Utils.FormatError(oEx))
        End Try
    End Sub

    ''' <summary>
    ''' Selection wins over hover: an element that is both selected and hovered reports selected. A
    ''' task or server also counts as selected or hovered when the selected or hovered element
    ''' belongs to it, so a whole container lights up. E.g. with oSelected an action whose
    ''' ParentTask is task T, GetSelectedMode(T, action, Nothing) returns selected, while for any
    ''' other task it returns none.
    ''' </summary>
    Public Shared Function GetSelectedMode(ByVal oTest As uiElement, ByVal oSelected As uiElement, ByVal oHovered As uiElement) As uiSelectionMode
        Dim uiSelected As uiSelectionMode = uiSelectionMode.none

        If Not oSelected Is Nothing Then
            If oSelected Is oTest Then Return uiSelectionMode.selected
            If TypeOf oTest Is uiTask AndAlso oSelected.ParentTask Is oTest Then Return uiSelectionMode.selected
            If TypeOf oTest Is uiServer AndAlso oSelected.ParentServer Is oTest Then Return uiSelectionMode.selected
        End If
        If Not oHovered Is Nothing Then
            If oHovered Is oTest Then Return uiSelectionMode.hovering
            If TypeOf oTest Is uiTask AndAlso oHovered.ParentTask Is oTest Then Return uiSelectionMode.hovering
            If TypeOf oTest Is uiServer AndAlso oHovered.ParentServer Is oTest Then Return uiSelectionMode.hovering
        End If
        Return uiSelected
    End Function

    ''' <summary>
    ''' Unlike GetSelectedMode this compares only the element itself, not its children. Text colour
    ''' goes by precedence: selected, then hovered, then by type, with exception event handlers in
    ''' exception_handler_colour, triggers in trigger_text_color, actions in action_text_color and
    ''' anything else unselected_text_color. A blinking element is always drawn GreenYellow,
    ''' whatever its state. A Nothing element gets the unselected colour and state none.
    ''' </summary>
    Public Shared Function InitBrushAndPen(ByRef oCurrent As uiElement, ByRef oSelected As uiElement, ByRef oHovered As uiElement, ByRef oPen As Pen, ByRef penOutliner As Pen, ByRef oBrush As Brush, ByRef oFont As Font) As uiSelectionMode
        Dim textcolor As Color
        Dim uiSelected As uiSelectionMode
        Dim textoutlinecolor As Color

        If oCurrent Is Nothing Then
            textcolor = unselected_text_color
            uiSelected = uiSelectionMode.none
            textoutlinecolor = Color.White
        Else
            If oSelected Is oCurrent Then
                textcolor = selected_text_color
                uiSelected = uiSelectionMode.selected
            ElseIf oHovered Is oCurrent Then
                textcolor = hovered_text_color
                uiSelected = uiSelectionMode.hovering
            Else
                textcolor = unselected_text_color
                If TypeOf oCurrent Is uiEventHandler Then
                    Dim oEventHandler As uiEventHandler = CType(oCurrent, uiEventHandler)
                    If Not oEventHandler Is Nothing Then
                        If Not oEventHandler.EventClass Is Nothing Then
                            ' Only handlers whose event class reports IsException get the
                            ' exception colour; a handler with no EventClass keeps the unselected
                            ' colour.
                            If oEventHandler.EventClass.IsException Then
                                textcolor = exception_handler_colour
                            End If
                        End If
                    End If
                ElseIf TypeOf oCurrent Is uiTrigger Then
                    textcolor = trigger_text_color
                ElseIf TypeOf oCurrent Is uiAction Then
                    textcolor = action_text_color
                End If
                uiSelected = uiSelectionMode.none
            End If
        End If

        oFont = drawFont
        ' A Nothing element is treated as not blinking.
        If oCurrent Is Nothing OrElse Not oCurrent.IsBlinked Then
            oBrush = New SolidBrush(textcolor)
        Else
            oBrush = New SolidBrush(Color.GreenYellow)
        End If
        ' The pen is 3 pixels wide and drawn with the same brush, so it always matches the text
        ' colour.
        oPen = New Pen(oBrush, 3)
        Return uiSelected
    End Function

    ''' <summary>
    ''' The image is centred horizontally at the top of rectElement, and the label goes into the
    ''' same rectangle centred horizontally and aligned to the bottom (Far), so icon and text share
    ''' one box without a computed split.
    ''' </summary>
    Public Shared Sub DrawElement(ByRef oCanvas As Graphics, ByVal rectElement As RectangleF, ByVal oImage As Image, ByVal sLabel As String, ByVal oMe As uiElement, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
        Dim oBrush As Brush
        Dim oPen As Pen
        Dim oBoxPen As Pen
        Dim oFont As Font
        Dim rectString As RectangleF
        Dim selectionState As uiSelectionMode

        'get drawing variables (brush, pen)
        selectionState = InitBrushAndPen(oMe, oSelected, oHovered, oPen, oBoxPen, oBrush, oFont)
        'calculate area for drawing the string
        rectString = rectElement
        ' Antialiasing is switched off for the image and label and is not restored here, so later
        ' drawing on this Graphics also runs without it.
        oCanvas.SmoothingMode = Drawing2D.SmoothingMode.None
        If Not oImage Is Nothing Then
            Dim ia As New Imaging.ImageAttributes()

            ' Only the selected state recolours the icon, through Utils.BrightenMatrix; hovered
            ' and unselected icons are drawn with empty ImageAttributes, unchanged.
            If selectionState = uiSelectionMode.selected Then
                ia.SetColorMatrix(Utils.BrightenMatrix(-0.3, 0.2, 0.2), Imaging.ColorMatrixFlag.Default, Imaging.ColorAdjustType.Bitmap)
            End If
            Dim imgwidth As Integer = oImage.Width
            Dim imgheight As Integer = oImage.Height
            Dim location As PointF = Utils.AlignInRect(oImage.Size, rectString, Utils.horizontal_alignment.center, Utils.vertical_alignment.top)
            ' GetBounds gives a rectangle at the image's own origin; offsetting it by the aligned
            ' location moves it into place, and rounding snaps it to whole pixels for DrawImage.
            Dim rectImage As RectangleF = oImage.GetBounds(GraphicsUnit.Pixel)
            rectImage.Offset(location)
            oCanvas.DrawImage(oImage, Rectangle.Round(rectImage), 0, 0, imgwidth, imgheight, GraphicsUnit.Pixel, ia)
        End If

        'draw label
        UIutils.DrawStringOutlined(sLabel, rectString, oCanvas, oBrush, oBoxPen, oFont, StringAlignment.Center, StringAlignment.Far)

    End Sub

#Region "general utils"


    ''' <summary>
    ''' Shows a wait cursor on frm while every process is scanned, and returns at the first match.
    ''' Like with a pattern that has no wildcards is an exact comparison of the lower-cased process
    ''' name.
    ''' </summary>
    Public Shared Function IsEngineRunning(ByVal frm As Form) As Boolean
        Dim bIsEngineRunning As Boolean = False
        Dim oProcess As Process
        Dim aoProcesses As Process()
        frm.Cursor = Cursors.WaitCursor
        aoProcesses = Process.GetProcesses()
        For Each oProcess In aoProcesses
            If oProcess.ProcessName.ToLower Like ("norrofenengine") OrElse IsEngineUnderMono(oProcess) Then
                bIsEngineRunning = True
                frm.Cursor = Cursors.Default
                Return bIsEngineRunning
            End If
        Next
        frm.Cursor = Cursors.Default
        Return bIsEngineRunning

    End Function

    ''' <summary>
    ''' Under Mono the engine's process is mono itself; its command line names the engine's exe.
    ''' </summary>
    Private Shared Function IsEngineUnderMono(ByVal oProcess As Process) As Boolean
        Try
            ' This path exists only on systems with a /proc file system; elsewhere File.Exists is
            ' false and the check gives False. Any read failure, such as the process exiting
            ' mid-scan, also gives False.
            Dim sCmdLine As String = "/proc/" & oProcess.Id & "/cmdline"
            Return oProcess.ProcessName.StartsWith("mono") AndAlso IO.File.Exists(sCmdLine) _
                AndAlso IO.File.ReadAllText(sCmdLine).ToLower.Contains("norrofenengine.exe")
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as Process.Start returns without throwing, not once the engine is
    ''' ready. It returns False when the engine executable is absent from the application folder or
    ''' the start throws. The engine runs with no arguments and the application folder as its
    ''' working directory.
    ''' </summary>
    Public Shared Function StartEngine() As Boolean
        Dim oProcess As Process
        Dim psi As ProcessStartInfo
        Dim bStarted As Boolean = False

        Try
            Dim sEngine As String = IO.Path.Combine(ApplicationPath(), "NorrofenEngine.exe")
            If IO.File.Exists(sEngine) Then

                psi = New ProcessStartInfo()
                psi.FileName = sEngine
                psi.Arguments = Nothing
                psi.WorkingDirectory = ApplicationPath()
                oProcess = Process.Start(psi)
                bStarted = True
            End If
        Catch ex As Exception

        End Try
        Return bStarted

    End Function
    '******************************************************************************
    'set the name of an application thread name
    '******************************************************************************
    Shared Function SetThreadName(ByVal sName As String) As Object
        Try
            Threading.Thread.CurrentThread.Name = sName
        Catch ex As Exception

        End Try
    End Function

#End Region
End Class

''' <summary>
''' Values live in Application.UserAppDataRegistry, a per-user key built from the application's
''' product information, so a release code and the first-run date are kept separately for each user.
''' </summary>
Public Class Registration

    Enum eRegistrationState
        unregistered
        expired
        active
        clocked
    End Enum

    ''' <summary>
    ''' Calls getRegistrationState, which records a first-run date when none exists, so producing a
    ''' report can write to the registry.
    ''' </summary>
    Public Shared Function Report() As String
        Dim status As Registration.eRegistrationState
        Dim release As DateTime
        status = getRegistrationState(release)
        Report = "Registration" & vbCrLf & " Registration state:" & _
            Utils.GetEnumName(CType(status, System.Enum)) & vbCrLf & " Expires: " & release.ToString & vbCrLf & " ID: " & GetHDserialnumber()
    End Function


    ''' <summary>
    ''' The same key and the fixed 16-byte IV below serve both encryption and decryption; both
    ''' routines pad or cut the key string to 32 ASCII characters.
    ''' </summary>
    Private Shared msEncryptionKey As String = "<encryption-key>"
    Private Shared msReleaseCode As String = "release_code"
    Private Shared msFirstDate2 As String = "server_poll"
    ''' <summary>
    ''' msReleaseCode names the stored release code and msFirstDate the encrypted first-run date.
    ''' </summary>
    Private Shared msFirstDate As String = "server_poll_id"
    ''' <summary>
    ''' Sentinel for no date: passed to GenerateReleaseCode it means no expiry, and
    ''' getRegistrationState hands it back for an unlimited licence.
    ''' </summary>
    Private Const null_date As DateTime = #1/1/1900#
    Private Shared bytIV As Byte() = {&H79, &HF1, &HA, &H1, &H84, &H4A, &HB, _
     &H27, &HFF, &H5B, &H2D, &H4E, &HE, &HD3, &H16, &H3E}

    ''' <summary>
    ''' The result is the host name, a colon, then the encrypted volume serial. GenerateReleaseCode
    ''' feeds its argument straight to Base64 decoding, so the host prefix up to and including the
    ''' colon must be removed before passing it on.
    ''' </summary>
    Public Shared Function GetRegistrationCode() As String
        Dim sKeyCode As String = GetHDserialnumber()
        Dim sHost As String = System.Net.Dns.GetHostName
        GetRegistrationCode = sHost & ":" & EncryptString128Bit(sKeyCode, msEncryptionKey)
    End Function

    ''' <summary>
    ''' The release code encrypts the machine serial followed by either OK for no expiry or the
    ''' expiry date as yyyy-MM-dd. E.g. a serial S with an expiry date becomes S plus a
    ''' ten-character date, which getRegistrationState later splits at S's length.
    ''' </summary>
    Public Shared Function GenerateReleaseCode(ByVal sRegCode As String, _
     Optional ByVal dExpiresOn As DateTime = null_date) As String
        Dim ID As String = DecryptString128Bit(sRegCode, msEncryptionKey)
        Dim sExpires As String
        If dExpiresOn = null_date Then
            sExpires = ID & "OK"
        Else
            sExpires = ID & dExpiresOn.ToString("yyyy-MM-dd")
        End If

        GenerateReleaseCode = EncryptString128Bit(sExpires, msEncryptionKey)
    End Function

    ''' <summary>
    ''' Stores the code as given; nothing checks it until getRegistrationState runs.
    ''' </summary>
    Public Shared Sub setReleaseCode(ByVal sReleaseCode As String)
        Dim oReg As Microsoft.Win32.RegistryKey = _
            Application.UserAppDataRegistry

        oReg.SetValue(msReleaseCode, sReleaseCode)
        Return
    End Sub


    ''' <summary>
    ''' The first call for a user stores today's date, encrypted, as the start date, so that call
    ''' itself starts the period. A start date later than now gives clocked. With no release code
    ''' the state stays unregistered and dExpiresOn becomes start plus 32 days. Otherwise the
    ''' decrypted code must begin with this machine's volume serial; the rest is OK for an unlimited
    ''' active licence, or a date that decides expired or active. A code for another machine leaves
    ''' the state unregistered.
    ''' </summary>
    Public Shared Function getRegistrationState(Optional ByRef dExpiresOn As DateTime = null_date) As eRegistrationState
        Dim eStatus As eRegistrationState = eRegistrationState.unregistered
        Dim oReg As Microsoft.Win32.RegistryKey = _
         Application.UserAppDataRegistry
        Dim sReleaseCode As String = CStr(oReg.GetValue(msReleaseCode))
        Dim dStartedOn As DateTime
        Dim sStarted As String = CStr(oReg.GetValue(msFirstDate))
        oReg.SetValue(msFirstDate2, "//54ckslvx33DDA312+5cc//")

        If (sStarted = Nothing) Then  'never started have I
            dStartedOn = Now
            Dim sNow As String = EncryptString128Bit(dStartedOn.ToString("yyyy-MM-dd"), msEncryptionKey)
            oReg.SetValue(msFirstDate, sNow)
        Else
            sStarted = DecryptString128Bit(sStarted, msEncryptionKey)
            ' The stored text was written as yyyy-MM-dd, and CType parses it with the current
            ' culture's date rules.
            dStartedOn = CType(sStarted, Date)
        End If
        If dStartedOn > Now Then
            eStatus = eRegistrationState.clocked
        ElseIf sReleaseCode Is Nothing Then
            dExpiresOn = dStartedOn.AddDays(32)
        Else
            Dim sExpire As String = DecryptString128Bit(sReleaseCode, msEncryptionKey)
            Dim sHost As String = GetHDserialnumber()
            ' Substring throws when the decrypted text is shorter than the serial; nothing here
            ' catches it, so the exception reaches the caller.
            If (sExpire.Substring(0, sHost.Length) = sHost) Then
                Dim sDate As String = sExpire.Substring(sHost.Length)
                If sDate = "OK" Then
                    eStatus = eRegistrationState.active
                    dExpiresOn = null_date
                Else
                    dExpiresOn = Convert.ToDateTime(sDate)
                    ' One day of grace: for an expiry date D, D.AddDays(1) is the midnight after
                    ' D, so the licence stays active throughout D and is expired from that
                    ' midnight on.
                    If Now > (dExpiresOn.AddDays(1)) Then
                        eStatus = eRegistrationState.expired
                    Else
                        eStatus = eRegistrationState.active
                    End If
                End If
            End If
        End If
        Return eStatus
    End Function


    ''' <summary>
    ''' Uses RijndaelManaged with its default 128-bit block, CBC mode and PKCS7 padding, a 32-byte
    ''' key taken from the ASCII key string, and the fixed IV, then returns the ciphertext as
    ''' Base64. Null characters are stripped and the text is encoded as ASCII, so any non-ASCII
    ''' character becomes '?' before encryption.
    ''' </summary>
    Private Shared Function EncryptString128Bit(ByVal vstrTextToBeEncrypted As String, _
             ByVal vstrEncryptionKey As String) As String

        Dim bytValue() As Byte
        Dim bytKey() As Byte
        Dim bytEncoded() As Byte
        Dim lngLength As Integer
        Dim lngPaddingLength As Integer
        Dim csCrypto As CryptoStream
        Dim msMemory As MemoryStream = New MemoryStream()

        ' Make sure the values passed in are at least something
        ' before processing them.
        vstrTextToBeEncrypted = StripNullCharacters(vstrTextToBeEncrypted)
        bytEncoded = System.Text.Encoding.ASCII.GetBytes(vstrTextToBeEncrypted.ToCharArray)

        ' Make sure the value passed in is AT LEAST as long as the key length
        ' Here the key length is 32 bytes.
        lngLength = Len(vstrEncryptionKey)
        ' E.g. a 20-character key gets 12 'X' characters appended, while a 40-character key is cut
        ' to its first 32, giving the 32-byte key either way.
        If lngLength >= 32 Then
            vstrEncryptionKey = Left(vstrEncryptionKey, 32)
        Else
            lngLength = Len(vstrEncryptionKey)
            lngPaddingLength = 32 - lngLength
            vstrEncryptionKey = vstrEncryptionKey & StrDup(lngPaddingLength, "X")
        End If

        ' Create the key byte array from the encryption key
        ' which was passed in.
        bytKey = System.Text.Encoding.ASCII.GetBytes(vstrEncryptionKey.ToCharArray)

        Dim objRyndael As System.Security.Cryptography.RijndaelManaged = New System.Security.Cryptography.RijndaelManaged
        Try
            'Encrypt the value into the memory stream.
            csCrypto = New CryptoStream(msMemory, objRyndael.CreateEncryptor(bytKey, bytIV), CryptoStreamMode.Write)
            csCrypto.Write(bytEncoded, 0, bytEncoded.Length)
            csCrypto.FlushFinalBlock()
            bytValue = msMemory.ToArray()
            msMemory.Close()
            csCrypto.Close()
        Catch
        End Try

        Return (Convert.ToBase64String(bytValue))

    End Function

    ''' <summary>
    ''' Reverses EncryptString128Bit with the same key shaping and IV. Invalid Base64 throws from
    ''' FromBase64String before the Try and reaches the caller.
    ''' </summary>
    Private Shared Function DecryptString128Bit(ByVal vstrStringToBeDecrypted As String, _
                ByVal vstrDecryptionKey As String) As String

        Dim bytDataToBeDecrypted() As Byte
        Dim bytTemp() As Byte
        Dim bytDecryptionKey() As Byte
        Dim lngLength As Integer
        Dim lngPaddingLength As Integer
        Dim rm As RijndaelManaged = New RijndaelManaged()
        Dim strDecryptedValue As String = String.Empty
        Dim csCrypto As CryptoStream
        Dim msMemory As MemoryStream

        'Convert base64 encoded string to Byte Array.
        bytDataToBeDecrypted = Convert.FromBase64String(vstrStringToBeDecrypted)

        ' Make sure the value passed in is AT LEAST as long as the key length
        ' Here the key length is 32 bytes.
        lngLength = Len(vstrDecryptionKey)
        If lngLength >= 32 Then
            vstrDecryptionKey = Left(vstrDecryptionKey, 32)
        Else
            lngLength = Len(vstrDecryptionKey)
            lngPaddingLength = 32 - lngLength
            vstrDecryptionKey = vstrDecryptionKey & StrDup(lngPaddingLength, "X")
        End If


        ' Create the key byte array from the decryption key
        ' which was passed in.
        bytDecryptionKey = System.Text.Encoding.ASCII.GetBytes(vstrDecryptionKey.ToCharArray)

        ' ReDim with upper bound n gives n+1 bytes, one more than the ciphertext; since PKCS7
        ' padding only shrinks the plaintext the buffer is large enough, and its unused zero bytes
        ' come back as null characters for StripNullCharacters to remove.
        ReDim bytTemp(bytDataToBeDecrypted.Length)
        msMemory = New MemoryStream(bytDataToBeDecrypted)

        Try
            csCrypto = New CryptoStream(msMemory, rm.CreateDecryptor(bytDecryptionKey, bytIV), CryptoStreamMode.Read)
            csCrypto.Read(bytTemp, 0, bytTemp.Length)

            ' Writes the last block of data to the memory stream
            ' and clears resources.
            csCrypto.FlushFinalBlock()
            msMemory.Close()
            csCrypto.Close()
        Catch
        End Try
        Return (StripNullCharacters((System.Text.Encoding.ASCII.GetString(bytTemp))))

    End Function

    ''' <summary>
    ''' Removes null characters by splicing the text around each position InStr finds. It is applied
    ''' both to plaintext before encryption and to decrypted text, where the zero bytes left over in
    ''' the buffer turn up as nulls.
    ''' </summary>
    Private Shared Function StripNullCharacters(ByVal vstrStringWithNulls As String) As String

        Dim intPosition As Integer
        Dim strStringWithOutNulls As String

        intPosition = 1
        strStringWithOutNulls = vstrStringWithNulls

        Do While intPosition > 0
            intPosition = InStr(intPosition, vstrStringWithNulls, vbNullChar)

            If intPosition > 0 Then
                strStringWithOutNulls = Left$(strStringWithOutNulls, intPosition - 1) & Right$(strStringWithOutNulls, Len(strStringWithOutNulls) - intPosition)
            End If

            If intPosition > strStringWithOutNulls.Length Then
                Exit Do
            End If
        Loop

        Return strStringWithOutNulls
    End Function

    ''' <summary>
    ''' Reads the VolumeSerialNumber of logical disk C: through WMI, so the registration ID is tied
    ''' to that volume; no exception is caught here.
    ''' </summary>
    Private Shared Function GetHDserialnumber() As String
        Dim disk As ManagementObject = New ManagementObject("Win32_LogicalDisk.DeviceID=""C:""")
        Dim lghose As PropertyData = disk.Properties("VolumeSerialNumber")
        GetHDserialnumber = lghose.Value.ToString
    End Function


End Class

''' <summary>
''' html_settings is read on each call, so drawing, validating and updating should all run under the
''' same setting: the HTML path draws into oClientSettings and ignores panParams, while the control
''' path works on panParams.
''' </summary>
Module PropertyUtils
    'if not html_settings views, then call propertyutilsctrls routines
    'otherwise, call PropertyUtilsHTML routines
    Public Sub DrawParameters(ByRef oClientSettings As ClientSettingsHandler,
                            ByRef panParams As Panel,
                            ByRef oParameters As ArrayList, ByVal bShowHeaders As Boolean,
                            ByRef oToolTip As ToolTip,
                            ByRef lblParameters As Label,
                            ByRef oCommentHandler As EventHandler,
                            ByRef oAddValueHandler As EventHandler)
        If html_settings Then
            PropertyUtilsHTML.DrawParameters(oClientSettings, oParameters, bShowHeaders, oToolTip, lblParameters, oCommentHandler, oAddValueHandler)
        Else
            PropertyUtilsCTRLS.DrawParameters(panParams, oParameters, bShowHeaders, oToolTip, lblParameters, oCommentHandler, oAddValueHandler)
        End If
    End Sub

    Public Function ValidateParameters(ByRef oClientSettings As ClientSettingsHandler, ByRef alParameters As ArrayList, ByRef panParams As Panel, ByRef ep As ErrorProvider) As Boolean
        If html_settings Then
            Return PropertyUtilsHTML.ValidateParameters(oClientSettings, alParameters, panParams, ep)
        Else
            Return PropertyUtilsCTRLS.ValidateParameters(alParameters, panParams, ep)
        End If
    End Function

    Public Sub UpdateParameters(ByRef alParameters As ArrayList,
                                ByRef panParams As Panel)
        If html_settings Then
            PropertyUtilsHTML.UpdateParameters(alParameters, panParams)
        Else
            PropertyUtilsCTRLS.UpdateParameters(alParameters, panParams)
        End If
    End Sub


End Module

Module PropertyUtilsHTML
    'draw parameters in a settingspage
    Public Sub DrawParameters(ByRef oClientSettings As ClientSettingsHandler,
                            ByRef oParameters As ArrayList, ByVal bShowHeaders As Boolean,
                            ByRef oToolTip As ToolTip,
                            ByRef lblParameters As Label,
                            ByRef oCommentHandler As EventHandler,
                            ByRef oAddValueHandler As EventHandler)
        ' Parameters are expected grouped by owning tool. Each time the tool changes, its settings
        ' buffer is created, an optional header is written and the group list is reset. Within a
        ' tool, each parameter with an empty group gets its own handler, while a named group's
        ' handler is written once, at its first parameter.
        Dim i As Integer = 0
        Dim oParameter As uiParameterHandler
        Dim oTool As uiTool
        Dim oPreviousTool As uiTool = Nothing
        Dim alGroups As New ArrayList
        Dim sGroup As String
        ' The marker holds only until the first header is written, which lets the separator test
        ' below skip the very first tool.
        Const SeperatorLabel As String = "--"
        Dim LastGroupLabel As String = SeperatorLabel
        With oClientSettings
            .WriteSettingsDocStart()
            For i = 0 To oParameters.Count - 1
                oParameter = oParameters(i)
                oTool = oParameter.Parent
                If oTool IsNot oPreviousTool Then
                    oTool.CreateSettingsBuffer()
                    If bShowHeaders Then
                        If LastGroupLabel <> SeperatorLabel Then
                            oClientSettings.WriteGroupSeperator()
                        End If
                        .WriteLabel(oParameter.ParentLabel & " Settings", True)
                        LastGroupLabel = ""
                    End If
                    oPreviousTool = oTool
                    alGroups.Clear()
                End If
                sGroup = oParameter.SettingsHandlerGroup
                ' E.g. with headers, a tool whose parameters have groups '', '' and 'G': the
                ' header sets LastGroupLabel to '', so neither ungrouped handler gets a separator,
                ' and the one for 'G' does. Without headers the first parameter still sees the
                ' marker and gets a separator.
                If LastGroupLabel <> "" Or sGroup <> "" Then oClientSettings.WriteGroupSeperator()
                'write the group element into the document
                If sGroup = "" Then
                    ' Passes the parameter's position in oParameters, as a string, as the
                    ' handler's first argument.
                    oTool.WriteGroupHandler(CStr(i), "", oClientSettings)
                ElseIf Not alGroups.Contains(sGroup) Then
                    oTool.WriteGroupHandler(CStr(i), sGroup, oClientSettings)
                    alGroups.Add(sGroup) 'add group to ignore list
                End If
                LastGroupLabel = sGroup
            Next
            ' The document is closed and pushed to the view only after every parameter has been
            ' written.
            .WriteSettingsDocEnd()
            .UpdateDocument()
        End With

    End Sub

    ''' <summary>
    ''' SubmitForm returns one message per settings group; each goes to its tool, which reports
    ''' validity and returns HTML that is written back into the document whether or not it was
    ''' valid. Every message is processed even after one fails, and the result is True only when all
    ''' were valid. alParameters, panParams and ep are not used on this path.
    ''' </summary>
    Public Function ValidateParameters(ByRef oClientSettings As ClientSettingsHandler, ByRef alParameters As ArrayList, ByRef panParams As Panel, ByRef ep As ErrorProvider) As Boolean
        Dim alMessages As Hashtable = oClientSettings.SubmitForm
        Dim bIsValid As Boolean = True
        Dim OItem As DictionaryEntry
        Dim oMessage As gfComInterface.SettingsGroupMessage
        Dim oTool As uiTool
        Dim sHTML As String
        Dim bValid As Boolean
        For Each OItem In alMessages
            oMessage = CType(OItem.Value, gfComInterface.SettingsGroupMessage)
            oTool = oClientSettings.GetMessageTool(oMessage)
            sHTML = oTool.ProcessSettingsMessage(oMessage, oClientSettings, bValid)
            If Not bValid Then
                bIsValid = False
            End If
            oClientSettings.updateDocHTML(oMessage, sHTML)
        Next
        Return bIsValid
    End Function

    ''' <summary>
    ''' Copies each tool's buffered settings back through UpdateSettingsFromBuffer, tool by tool as
    ''' the parameters name them; panParams is not used on this path.
    ''' </summary>
    Public Sub UpdateParameters(ByRef alParameters As ArrayList,
                                ByRef panParams As Panel)
        Dim i As Integer = 0
        Dim oParameter As uiParameterHandler
        Dim oTool As uiTool
        Dim oPreviousTool As uiTool = Nothing

        For i = 0 To alParameters.Count - 1
            oParameter = alParameters(i)
            oTool = oParameter.Parent
            If oTool IsNot oPreviousTool Then
                oTool.UpdateSettingsFromBuffer()
            End If
        Next
    End Sub

End Module
