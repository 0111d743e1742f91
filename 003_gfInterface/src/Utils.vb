''' <summary>
''' Shared helpers for the engine, the plug-ins and the designer: XML attributes and writers,
''' error text, schedules, images and drawing geometry.
''' </summary>
Public Module Utils

    ''' <summary>
    ''' Third state for text that is neither "true" nor "false", so safeCBoolean can report "not a
    ''' boolean" and callers such as safeGetBoolAttribute can fall back to a default.
    ''' </summary>
    Public Enum tristate
        [True]
        [False]
        Other
    End Enum

    ''' <summary>
    ''' Used with vertical_alignment by AlignInRect: left and top add no offset, center and middle
    ''' add half the free space, right and bottom add all of it.
    ''' </summary>
    Public Enum horizontal_alignment
        left
        center
        right
    End Enum

    Public Enum vertical_alignment
        top
        middle
        bottom
    End Enum

    ''' <summary>
    ''' One generator shared by the whole module; RandomNumber locks on it because Random is not
    ''' thread-safe.
    ''' </summary>
    Private moRandom As New Random

#Region "Errors and conversions"

    ''' <summary>
    ''' The outer exception comes first, then each inner exception on its own indented line,
    ''' innermost last; only the outer stack trace is added.
    ''' </summary>
    Public Function FormatError(ByVal ex As Exception) As String
        If ex Is Nothing Then Return ""
        Dim sb As New Text.StringBuilder
        sb.Append(ex.GetType.Name & ": " & ex.Message)
        Dim oInner As Exception = ex.InnerException
        While oInner IsNot Nothing
            sb.Append(vbCrLf & "  Inner " & oInner.GetType.Name & ": " & oInner.Message)
            oInner = oInner.InnerException
        End While
        If ex.StackTrace IsNot Nothing Then sb.Append(vbCrLf & ex.StackTrace)
        Return sb.ToString
    End Function

    Public Function EndlessLease(ByVal lease As Runtime.Remoting.Lifetime.ILease) As Object
        ' For remoting, a zero initial lease time means the object never expires. The lease can
        ' only be changed while it is still in the Initial state.
        If lease IsNot Nothing AndAlso lease.CurrentState = Runtime.Remoting.Lifetime.LeaseState.Initial Then
            lease.InitialLeaseTime = TimeSpan.Zero
        End If
        Return lease
    End Function

    Public Function safeCInt(ByVal o As Object) As Integer
        ' IsNumeric admits strings such as "1.6"; CInt then rounds, giving 2 here, and 2.5 gives 2
        ' by banker's rounding.
        If o Is Nothing OrElse IsDBNull(o) OrElse Not IsNumeric(o) Then Return 0
        Return CInt(o)
    End Function

    Public Function safeCString(ByVal o As Object) As String
        If o Is Nothing OrElse IsDBNull(o) Then Return ""
        Return CStr(o)
    End Function

    Public Function safeCBoolean(ByVal o As Object) As tristate
        ' Trimmed and case-insensitive, so " TRUE " gives True; "yes", "1" and Nothing give Other.
        Select Case safeCString(o).Trim.ToLower
            Case "true" : Return tristate.True
            Case "false" : Return tristate.False
        End Select
        Return tristate.Other
    End Function

    Public Function TestFlag(ByVal i As Long, ByVal flag As Long) As Boolean
        ' Every bit of flag must be set. With i = 6, flag 2 gives True but flag 5 gives False,
        ' because 6 And 5 is 4. A zero flag is always True.
        Return (i And flag) = flag
    End Function

    Public Function RandomNumber(ByVal iMax As Integer) As Integer
        SyncLock moRandom
            ' The upper bound is exclusive, so iMax + 1 makes the range 1 to iMax inclusive; for
            ' example, 6 gives 1..6.
            Return moRandom.Next(1, iMax + 1)
        End SyncLock
    End Function

    Public Function GetCustomAttributeFlag(ByVal mi As Reflection.MemberInfo, ByVal attr As Type) As Boolean
        ' Only attributes declared directly on the member count, because inherit is False.
        Return mi.IsDefined(attr, False)
    End Function

#End Region

#Region "Enums"

    Public Function GetEnumName(ByVal e As [Enum]) As String
        ' Returns Nothing for a value with no single named member, such as a combination of flags.
        Return [Enum].GetName(e.GetType, e)
    End Function

    ''' <summary>Sets e to the member named sName (any case) and returns it.</summary>
    Public Function SetEnumByName(ByRef e As Object, ByVal sName As String) As Object
        ' e must already hold a boxed enum, which fixes the type; an unknown name throws
        ' ArgumentException.
        e = [Enum].Parse(e.GetType, sName, True)
        Return e
    End Function

    Public Sub SetEnumFromAttribute(ByRef e As Object, ByVal oNode As Xml.XmlNode, ByVal sAttribute As String, ByVal eDefault As Object)
        Dim sValue As String = getAttribute(oNode, sAttribute)
        ' IsDefined compares names case-sensitively and ignores numbers, so "Left" or "1" falls
        ' back to eDefault when the member is "left".
        If sValue.Length > 0 AndAlso [Enum].IsDefined(eDefault.GetType, sValue) Then
            e = [Enum].Parse(eDefault.GetType, sValue)
        Else
            e = eDefault
        End If
    End Sub

#End Region

#Region "XML"

    Public Function hasAttribute(ByVal oNode As Xml.XmlNode, ByVal sName As String) As Boolean
        ' Non-element nodes such as text have Attributes Nothing, so they and a Nothing node both
        ' give False.
        Return oNode IsNot Nothing AndAlso oNode.Attributes IsNot Nothing AndAlso oNode.Attributes(sName) IsNot Nothing
    End Function

    Public Function getAttribute(ByVal oNode As Xml.XmlNode, ByVal sName As String) As String
        ' A missing attribute and an empty one both give "".
        Return safeGetStrAttribute(oNode, sName, "")
    End Function

    Public Function safeGetStrAttribute(ByVal oNode As Xml.XmlNode, ByVal sName As String, ByVal sDefault As String) As String
        If Not hasAttribute(oNode, sName) Then Return sDefault
        Return oNode.Attributes(sName).Value
    End Function

    Public Function safeGetBoolAttribute(ByVal oNode As Xml.XmlNode, ByVal sName As String, ByVal bDefault As Boolean) As Boolean
        ' Anything but true or false, in any case, returns bDefault, including an attribute that
        ' is present but unreadable.
        Select Case safeCBoolean(safeGetStrAttribute(oNode, sName, ""))
            Case tristate.True : Return True
            Case tristate.False : Return False
        End Select
        Return bDefault
    End Function

    Public Sub addAttribute(ByVal oNode As Xml.XmlNode, ByVal sName As String, ByVal oValue As Object)
        ' Overwrites an existing attribute, so the node never ends up with the name twice. oNode
        ' must belong to a document, because OwnerDocument is used to create the attribute.
        Dim oAttribute As Xml.XmlAttribute = oNode.Attributes(sName)
        If oAttribute Is Nothing Then
            oAttribute = oNode.OwnerDocument.CreateAttribute(sName)
            oNode.Attributes.Append(oAttribute)
        End If
        oAttribute.Value = CStr(oValue)
    End Sub

    Public Function GetInMemoryXMLWriter() As Xml.XmlTextWriter
        ' No byte-order mark is written, so the string read back by ConvertXmlTextWriterToString
        ' has no leading BOM character that LoadXml would reject.
        Return New Xml.XmlTextWriter(New IO.MemoryStream, New Text.UTF8Encoding(False))
    End Function

    Public Function ConvertXmlTextWriterToString(ByVal oWriter As Xml.XmlTextWriter) As String
        ' Flush pushes buffered output into the stream; ToArray then takes all bytes whatever the
        ' stream position. The writer must come from GetInMemoryXMLWriter, or the cast fails.
        oWriter.Flush()
        Dim oStream As IO.MemoryStream = CType(oWriter.BaseStream, IO.MemoryStream)
        Return New Text.UTF8Encoding(False).GetString(oStream.ToArray)
    End Function

    Public Function ConvertXmlTextWriterToXMLDocument(ByVal oWriter As Xml.XmlTextWriter) As Xml.XmlDocument
        Dim oDoc As New Xml.XmlDocument
        ' The text written must be one well-formed document with a single root, or LoadXml throws.
        oDoc.LoadXml(ConvertXmlTextWriterToString(oWriter))
        Return oDoc
    End Function

    Public Sub WriteAttributeIfNotNull(ByVal oWriter As Xml.XmlWriter, ByVal sName As String, ByVal oValue As Object)
        If oValue IsNot Nothing Then oWriter.WriteAttributeString(sName, CStr(oValue))
    End Sub

    ''' <summary>As WriteAttributeIfNotNull, but also skips DBNull and Missing (a ParameterInfo.DefaultValue).</summary>
    Public Sub WriteAttributeIfNotNull2(ByVal oWriter As Xml.XmlWriter, ByVal sName As String, ByVal oValue As Object)
        ' Both are checked before the Nothing test in WriteAttributeIfNotNull, so none of the
        ' three produces an attribute.
        If IsDBNull(oValue) OrElse TypeOf oValue Is Reflection.Missing Then Return
        WriteAttributeIfNotNull(oWriter, sName, oValue)
    End Sub

    Public Sub WriteAttributeEnum(ByVal oWriter As Xml.XmlWriter, ByVal sName As String, ByVal e As [Enum])
        oWriter.WriteAttributeString(sName, GetEnumName(e))
    End Sub

    ''' <summary>Reads a &lt;dir&gt; node written by convertStringArrayToXML back into a list of names.</summary>
    Public Function convertXMLtoStringArray(ByVal oNode As Xml.XmlNode) As ArrayList
        Dim al As New ArrayList
        If oNode IsNot Nothing Then
            ' Only direct children named item are read; a Nothing node gives an empty list.
            For Each oChild As Xml.XmlNode In oNode.SelectNodes("item")
                al.Add(oChild.InnerText)
            Next
        End If
        Return al
    End Function

    ''' <summary>Writes the names as &lt;dir name= alert_count=&gt;&lt;item&gt;..&lt;/item&gt;&lt;/dir&gt; under oParent, replacing an older one.</summary>
    Public Function convertStringArrayToXML(ByVal oParent As Xml.XmlNode, ByVal sName As String, ByVal al As ArrayList, ByVal lAlertCount As Long) As Xml.XmlNode
        ' An XmlDocument has no OwnerDocument, so it supplies itself. IIf evaluates both branches,
        ' which is harmless here.
        Dim oDoc As Xml.XmlDocument = IIf(TypeOf oParent Is Xml.XmlDocument, oParent, oParent.OwnerDocument)
        ' Existing dir children with the same name are removed before the new one is appended
        ' last, so a name appears once.
        For Each oOld As Xml.XmlNode In oParent.SelectNodes("dir")
            If getAttribute(oOld, "name") = sName Then oParent.RemoveChild(oOld)
        Next
        Dim oDir As Xml.XmlNode = oParent.AppendChild(oDoc.CreateElement("dir"))
        addAttribute(oDir, "name", sName)
        addAttribute(oDir, "alert_count", lAlertCount)
        For Each s As Object In al
            oDir.AppendChild(oDoc.CreateElement("item")).InnerText = CStr(s)
        Next
        Return oDir
    End Function

#End Region

#Region "Strings"

    Public Function TidyString(ByVal s As String) As String
        ' For example, "_my_value " becomes "my value" and then "My value"; Nothing gives "".
        s = safeCString(s).Replace("_", " ").Trim
        If s.Length = 0 Then Return s
        Return s.Substring(0, 1).ToUpper & s.Substring(1)
    End Function

    ''' <summary>Lower-cased Like pattern; an empty one matches everything.</summary>
    Public Function ToCaseInsensitiveWildcard(ByVal s As String) As String
        ' Callers lowercase the text they test with Like, so the pattern is lowercased to match.
        If safeCString(s).Length = 0 Then Return "*"
        Return s.ToLower
    End Function

    Public Function PrettySubstring(ByVal s As String, ByVal iMax As Integer) As String
        s = safeCString(s)
        If s.Length <= iMax Then Return s
        ' The result can be up to iMax + 3 characters; "abcdefgh" with 5 gives "abcde...".
        Return s.Substring(0, iMax) & "..."
    End Function

    Public Function checkBracesMatch(ByVal s As String) As Boolean
        s = safeCString(s)
        ' Split gives one more part than there are separators, so equal lengths mean equal brace
        ' counts; only counts are compared, so "}{" gives True.
        Return s.Split("{"c).Length = s.Split("}"c).Length
    End Function

    ''' <summary>"10n" gives "10" and "n".</summary>
    Public Sub SplitInterval(ByVal s As String, ByRef sInterval As String, ByRef sType As String)
        ' Leading digits, then at most one word character. " 5 D" gives "5" and "d"; "10min" gives
        ' "10" and "m"; "abc" gives "" and "a".
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(safeCString(s).Trim, "^(\d*)\s*(\w?)")
        sInterval = m.Groups(1).Value
        sType = m.Groups(2).Value.ToLower
    End Sub

    Public Function ConvertStringArrayToString(ByVal ao As Object()) As String
        ' Nothing elements become empty entries, so {1, Nothing, "x"} gives "1;;x".
        Return String.Join(";", Array.ConvertAll(ao, Function(o) safeCString(o)))
    End Function

    ''' <summary>Lists what is in alOld and not in alNew (deleted), and the reverse (added).</summary>
    Public Sub CompareStringArray(ByVal alOld As ArrayList, ByVal alNew As ArrayList, ByRef alDeleted As ArrayList, ByRef alAdded As ArrayList)
        alDeleted = New ArrayList
        alAdded = New ArrayList
        ' Contains uses Equals. With old {a,b} and new {b,c}, deleted is {a} and added is {c};
        ' repeated items are listed once per occurrence.
        For Each o As Object In alOld
            If Not alNew.Contains(o) Then alDeleted.Add(o)
        Next
        For Each o As Object In alNew
            If Not alOld.Contains(o) Then alAdded.Add(o)
        Next
    End Sub

    ''' <summary>Linear search of a list for the item whose Name matches.</summary>
    Public Function UnsortedSearch(ByVal al As ArrayList, ByVal sName As String) As Object
        For Each o As Object In al
            ' Late-bound: each item must expose Name, or a MissingMemberException is thrown. The
            ' first match wins.
            If o.Name = sName Then Return o
        Next
        Return Nothing
    End Function

#End Region

#Region "Files and schedules"

    ''' <summary>Creates the folders that the file path needs.</summary>
    Public Function CreateAllDirectories(ByVal sFilePath As String) As Boolean
        Try
            ' A relative path is resolved against the current directory; CreateDirectory makes
            ' every missing level and accepts ones that exist. Any exception gives False.
            Dim sDir As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(sFilePath))
            If sDir.Length > 0 Then IO.Directory.CreateDirectory(sDir)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>dFrom plus a duration such as "30s", "10n", "4h", "5d", "2w", "1m", "1q", "1y".</summary>
    Public Function CalcNextRunTime_Duration(ByVal dFrom As Date, ByVal sDuration As String) As Date
        Dim sInterval As String = Nothing, sType As String = Nothing
        SplitInterval(sDuration, sInterval, sType)
        If sInterval.Length = 0 Then Throw New ArgumentException("Cannot read the interval '" & sDuration & "'.")
        ' A digit run too large for Integer throws OverflowException here.
        Dim iCount As Integer = CInt(sInterval)
        Select Case sType
            ' A bare number counts as seconds, so "90" adds 90 seconds.
            Case "s", "" : Return dFrom.AddSeconds(iCount)
            Case "n" : Return dFrom.AddMinutes(iCount)
            Case "h" : Return dFrom.AddHours(iCount)
            Case "d" : Return dFrom.AddDays(iCount)
            Case "w" : Return dFrom.AddDays(7 * iCount)
            ' AddMonths clamps the day, so 31 January plus "1m" gives the last day of February.
            Case "m" : Return dFrom.AddMonths(iCount)
            Case "q" : Return dFrom.AddMonths(3 * iCount)
            Case "y" : Return dFrom.AddYears(iCount)
        End Select
        Throw New ArgumentException("Unknown interval unit '" & sType & "' in '" & sDuration & "'.")
    End Function

    ''' <summary>
    ''' Next run after dLast for a RunWhen string: "EVERY 5n" (or a bare "5n"), "AT 9:30 mon,fri" or
    ''' "AT Mon,Fri 09:30" (no days means every day), "STARTUP" (once). Nothing runs on each tick.
    ''' </summary>
    Public Function CalcNextRunTime(ByVal dLast As Date, ByVal sWhen As String) As Date
        Dim asParts() As String = safeCString(sWhen).Trim.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' An empty schedule runs again two seconds after dLast.
        If asParts.Length = 0 Then Return dLast.AddSeconds(2)
        Select Case asParts(0).ToUpper
            Case "STARTUP"
                ' MaxValue means the next time is never reached, so the task runs only once.
                Return Date.MaxValue
            Case "EVERY"
                ' The remaining parts are joined without spaces, so "EVERY 5 n" reads as "5n".
                Return CalcNextRunTime_Duration(dLast, String.Join("", asParts, 1, asParts.Length - 1))
            Case "AT"
                Dim tTime As TimeSpan = TimeSpan.Zero
                Dim sDays As String = ""
                For Each sPart As String In asParts
                    If sPart.Contains(":") Then
                        ' A part with a colon is the time of day, for example "9:30" as 9 h 30
                        ' min; every other part is kept as a day list such as ",mon,fri".
                        tTime = TimeSpan.Parse(sPart)
                    ElseIf sPart.ToUpper <> "AT" Then
                        sDays &= "," & sPart.ToLower
                    End If
                Next
                Dim dNext As Date = dLast.Date.Add(tTime)
                For i As Integer = 0 To 8
                    ' Days match on the first three letters of the English day name, so "monday"
                    ' also matches. Nine tries cover a full week even when today's time has
                    ' passed. For example, from Wednesday 10:00 with "AT 9:30 fri", Wednesday's
                    ' 9:30 is not later and Thursday is not listed, so Friday 9:30 is returned.
                    If dNext > dLast AndAlso (sDays.Length = 0 OrElse sDays.Contains("," & dNext.DayOfWeek.ToString.Substring(0, 3).ToLower)) Then Return dNext
                    dNext = dNext.AddDays(1)
                Next
                Throw New ArgumentException("No day in the schedule '" & sWhen & "'.")
        End Select
        ' Any other first word makes the whole string a duration, as in "5n".
        Return CalcNextRunTime_Duration(dLast, sWhen)
    End Function

#End Region

#Region "Images"

    ''' <summary>The named image of a resource set, or Nothing if there is none.</summary>
    Public Function getImageFromResx(ByVal sResourceBase As String, ByVal sName As String, ByVal oAssembly As Reflection.Assembly) As Drawing.Image
        Try
            ' A missing resource set throws and gives Nothing; an entry that is not an image also
            ' gives Nothing, through TryCast.
            Return TryCast(New Resources.ResourceManager(sResourceBase, oAssembly).GetObject(sName), Drawing.Image)
        Catch
            Return Nothing
        End Try
    End Function

    Public Function ConvertImageToBase64(ByVal oImage As Drawing.Image) As String
        If oImage Is Nothing Then Return ""
        Using oStream As New IO.MemoryStream
            ' Always saved as PNG, whatever format the image was loaded from.
            oImage.Save(oStream, Drawing.Imaging.ImageFormat.Png)
            Return Convert.ToBase64String(oStream.ToArray)
        End Using
    End Function

    Public Function ConvertBase64ToImage(ByVal s As String) As Drawing.Image
        ' The stream is left open because GDI+ needs it for the whole life of the image. Invalid
        ' Base64 throws FormatException.
        Return Drawing.Image.FromStream(New IO.MemoryStream(Convert.FromBase64String(s)))
    End Function

    ''' <summary>A colour matrix that adds the given amounts to red, green and blue.</summary>
    Public Function BrightenMatrix(ByVal sRed As Single, ByVal sGreen As Single, ByVal sBlue As Single) As Drawing.Imaging.ColorMatrix
        Dim oMatrix As New Drawing.Imaging.ColorMatrix
        ' A new ColorMatrix is the identity; row 4 adds to each channel on a 0 to 1 scale, so 0.1
        ' adds about 25 of 255.
        oMatrix.Matrix40 = sRed
        oMatrix.Matrix41 = sGreen
        oMatrix.Matrix42 = sBlue
        Return oMatrix
    End Function

#End Region

#Region "Geometry and controls"

    Public Function PointToPointF(ByVal pt As Drawing.Point) As Drawing.PointF
        Return New Drawing.PointF(pt.X, pt.Y)
    End Function

    Public Function OffsetPoint(ByVal pt As Drawing.PointF, ByVal ptOffset As Drawing.PointF) As Drawing.PointF
        Return New Drawing.PointF(pt.X + ptOffset.X, pt.Y + ptOffset.Y)
    End Function

    Public Function FuzzyEquals(ByVal a As Integer, ByVal b As Integer, ByVal iTolerance As Integer) As Boolean
        ' For example, 10 and 13 with tolerance 3 give True.
        Return Math.Abs(a - b) <= iTolerance
    End Function

    Public Function PointsToRectangle(ByVal pt1 As Drawing.PointF, ByVal pt2 As Drawing.PointF) As Drawing.RectangleF
        ' Corners in any order give the same rectangle; (5,8) and (2,1) give X 2, Y 1, width 3,
        ' height 7.
        Return Drawing.RectangleF.FromLTRB(Math.Min(pt1.X, pt2.X), Math.Min(pt1.Y, pt2.Y), Math.Max(pt1.X, pt2.X), Math.Max(pt1.Y, pt2.Y))
    End Function

    Public Function calculateLineAngleDeg(ByVal dx As Integer, ByVal dy As Integer) As Single
        ' Atan2 takes dy first and returns -180 to 180 degrees; dx 0 and dy 1 give 90, and 0,0
        ' gives 0.
        Return CSng(Math.Atan2(dy, dx) * 180 / Math.PI)
    End Function

    Public Function GetMidPoint(ByVal rect As Drawing.RectangleF) As Drawing.PointF
        Return New Drawing.PointF(rect.X + rect.Width / 2, rect.Y + rect.Height / 2)
    End Function

    Public Function convertRectangeFtoRectange(ByVal rect As Drawing.RectangleF) As Drawing.Rectangle
        ' X, Y, Width and Height are each rounded on their own.
        Return Drawing.Rectangle.Round(rect)
    End Function

    Public Function GetOffsRectangle(ByVal rect As Drawing.RectangleF, ByVal dx As Single, ByVal dy As Single) As Drawing.RectangleF
        ' RectangleF is a structure passed by value, so the caller's rectangle is unchanged and
        ' only the returned copy moves.
        rect.Offset(dx, dy)
        Return rect
    End Function

    ''' <summary>Where an item of the given size goes to sit aligned inside rect.</summary>
    Public Function AlignInRect(ByVal size As Drawing.SizeF, ByVal rect As Drawing.RectangleF, ByVal eHorizontal As horizontal_alignment, ByVal eVertical As vertical_alignment) As Drawing.PointF
        Dim x As Single = rect.X, y As Single = rect.Y
        ' For a 20x10 item in (0,0,100,50), center and bottom give x 40 and y 40; an item larger
        ' than rect gets a negative offset.
        If eHorizontal = horizontal_alignment.center Then x += (rect.Width - size.Width) / 2
        If eHorizontal = horizontal_alignment.right Then x += rect.Width - size.Width
        If eVertical = vertical_alignment.middle Then y += (rect.Height - size.Height) / 2
        If eVertical = vertical_alignment.bottom Then y += rect.Height - size.Height
        Return New Drawing.PointF(x, y)
    End Function

    ''' <summary>The control named sName inside oParent, searched recursively.</summary>
    Public Function FindControl(ByVal sName As String, ByVal oParent As Windows.Forms.Control) As Windows.Forms.Control
        ' Depth-first: each child is tested before its own children, and the first match in that
        ' order is returned. oParent itself is never tested.
        For Each oControl As Windows.Forms.Control In oParent.Controls
            If oControl.Name = sName Then Return oControl
            Dim oFound As Windows.Forms.Control = FindControl(sName, oControl)
            If oFound IsNot Nothing Then Return oFound
        Next
        Return Nothing
    End Function

#End Region

End Module
