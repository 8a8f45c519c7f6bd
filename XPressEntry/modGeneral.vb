Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Runtime.CompilerServices

Public Module modGeneral
    Public Const INVALID_ID = -1

    Public g_bRecordWasSaved As Boolean = False


    ''' <summary>
    ''' Returns the index of the first item whose ToString equals sName, compared case-sensitively,
    ''' or -1 when no item matches or the list is empty.
    ''' </summary>
    Public Function GetListIndexFromName(ByVal lst As ListBox, ByVal sName As String) As Integer
        Dim lIndex As Integer
        Dim lRetIndex As Integer = -1

        For lIndex = 0 To lst.Items.Count - 1
            If lst.Items(lIndex).ToString = sName Then
                lRetIndex = lIndex
                Exit For
            End If
        Next

        Return lRetIndex

    End Function


    ''' <summary>
    ''' Only the form's top-left corner is tested, so a form counts as on screen when that corner
    ''' lies in any monitor's working area, even if the rest hangs off the edge. Working areas
    ''' exclude taskbars, so a corner under the taskbar counts as off screen.
    ''' </summary>
    Public Function IsOnScreen(ByVal form As Form) As Boolean
        Dim screens() As Screen = Screen.AllScreens
        Dim scr As Screen
        For Each scr In screens
            Dim formRectangle As New Point(form.Left, form.Top)
            If scr.WorkingArea.Contains(formRectangle) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' sender must be a TextBox or DirectCast throws. Each character of the original text that is
    ''' not in sAllow is stripped, and the caret is moved back by the number of stripped characters
    ''' that sat before it. For example, text "a1b2" with sAllow "ab" and the caret at 4 strips '1'
    ''' at 1 and '2' at 3, leaving "ab" with the caret at 2.
    ''' </summary>
    Public Sub RestrictCharacters(sender As Object, sAllow As String)
        Dim txt As TextBox = DirectCast(sender, TextBox)

        Dim s As String = txt.Text
        Dim t As String
        Dim m As Integer = txt.SelectionStart
        Dim removedChars As Integer
        For x As Integer = 0 To txt.Text.Length - 1
            t = txt.Text.Substring(x, 1)
            If (Not sAllow.Contains(t)) Then
                ' Replace removes every copy of the character at once, but the loop reads the
                ' unchanged txt.Text, so each removed position is still counted once for the caret
                ' shift.
                s = s.Replace(t, String.Empty)
                If x < m Then removedChars += 1
            End If
        Next

        txt.Text = s
        txt.Select(m - removedChars, 0)
    End Sub

    ''' <summary>
    ''' The image goes onto the clipboard as a bitmap. A 30-pixel caption strip is then laid over
    ''' the bottom edge of the picture box, held for one second, and hidden again. Errors are shown
    ''' in a message box, and the strip is hidden whether or not the copy succeeded.
    ''' </summary>
    Public Sub CopyImageToClipboard(ByVal picItem As PictureBox, Optional ByVal txtDataCopy As TextBox = Nothing, Optional ByVal f As Font = Nothing, Optional ByVal sText As String = "Copied")
        If (txtDataCopy Is Nothing) Then txtDataCopy = New TextBox
        Dim img As Image = picItem.Image

        Dim d As New DataObject
        Try
            d.SetData(DataFormats.Bitmap, img)
            Clipboard.SetDataObject(d)

            txtDataCopy.Top = picItem.Top + picItem.Height - 30
            txtDataCopy.Left = picItem.Left
            txtDataCopy.Width = picItem.Width
            txtDataCopy.Height = 30
            ' Update repaints at once, because the wait loop below blocks the UI thread and no
            ' paint messages are processed until it ends.
            txtDataCopy.Update()
            If (f IsNot Nothing) Then
                txtDataCopy.Font = f
            End If
            txtDataCopy.TextAlign = HorizontalAlignment.Center
            txtDataCopy.Text = sText
            txtDataCopy.BringToFront()
            txtDataCopy.Visible = True
            txtDataCopy.Update()

            'wait for one second
            Dim stpw As New Stopwatch
            stpw.Start()
            ' Busy-waits on the calling thread for one second so the caption stays visible,
            ' freezing the UI for that time.
            Do
                'wait
            Loop Until stpw.ElapsedMilliseconds >= 1000
            stpw.Stop()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        txtDataCopy.Visible = False

    End Sub


    ''' <summary>
    ''' \s matches tabs and line breaks too, so any run of two or more whitespace characters becomes
    ''' one space, e.g. "a \t b" becomes "a b". A single tab is left as it is.
    ''' </summary>
    Public Function RemoveMoreThanOneSpace(ByVal myString As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(myString, "\s{2,}", " ")
    End Function


    Public Function GetAppPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    Public Function GetApplicationExecutablePath() As String
        ' Static keeps the value across calls, so the assembly location is looked up only on the
        ' first call and the cached directory is returned after that.
        Static sApplicationExecutablePath As String = ""
        If sApplicationExecutablePath = "" Then
            sApplicationExecutablePath = _
                IO.Path.GetDirectoryName( _
                    System.Reflection.Assembly.GetExecutingAssembly.Location).ToString + "\".Replace("\\", "\").Replace("file:\", "")
        End If
        Return sApplicationExecutablePath
    End Function

    ''' <summary>
    ''' Any assembly name starting with "xpressentry", in any case, is mapped to "XPressEntry", so
    ''' those builds share one data folder under CommonApplicationData. The folder is created on
    ''' first use. With allUsers, the built-in Users group gets Modify rights that subfolders and
    ''' files inherit. InheritOnly means the rule applies to those children, not to the folder entry
    ''' itself. Any failure while creating the folder or setting its rights is swallowed, and the
    ''' path is still returned.
    ''' </summary>
    Public Function GetAndCreateAppDataPath(Optional allUsers As Boolean = True) As String
        Dim sPath As String = ""

        Dim sName As String = My.Application.Info.AssemblyName
        If sName.ToLower.StartsWith("xpressentry") Then
            sName = "XPressEntry"
        End If


        sPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Ralvaria\" + sName + "\".Replace("\\", "\")

        If (Not IO.Directory.Exists(sPath)) Then
            Dim sid As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
            If (Not IO.Directory.Exists(sPath)) Then
                Try
                    Dim DI As IO.DirectoryInfo = IO.Directory.CreateDirectory(sPath)

                    If allUsers Then
                        Dim ds As DirectorySecurity = DI.GetAccessControl()
                        Dim fsar As New FileSystemAccessRule(sid, FileSystemRights.Modify, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow)
                        Dim fRes As Boolean
                        ds.ModifyAccessRule(AccessControlModification.Add, fsar, fRes)
                        DI.SetAccessControl(ds)
                    End If

                Catch ex As Exception

                End Try
            End If
        End If

        Return sPath
    End Function

    ''' <summary>
    ''' The ByRef parameters send the resolved values back to the caller: the log directory, the
    ''' default file name LOG-yyyy-MM-dd.txt (one file per day) and, on failure, the exception
    ''' message. The directory is created when missing. Lines are appended, never overwritten. The
    ''' result is False instead of an exception.
    ''' </summary>
    Public Function AddToLogFile(ByVal sMsg As String, Optional ByRef sFile As String = "", Optional ByRef sDir As String = "", Optional ByRef sErr As String = "", Optional ByRef boolDebugPrint As Boolean = True) As Boolean
        Try
            If sDir = "" Then
                sDir = (Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Ralvaria\" + My.Application.Info.AssemblyName + "\log\").Replace("\\", "\")
            End If
            If (Not System.IO.Directory.Exists(sDir)) Then
                System.IO.Directory.CreateDirectory(sDir)
            End If
            If sFile = "" Then
                sFile = "LOG-" & Format(Now, "yyyy-MM-dd") & ".txt"
            End If
            Using sr As New StreamWriter(sDir + sFile, True)
                sr.WriteLine(sMsg)
                sr.Close()
            End Using
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a plain-text report with a header, the application title and four-part version, the
    ''' frames that led here, and the exception's message and stack trace. If any step throws,
    ''' whatever was built so far is returned.
    ''' </summary>
    Public Function GetExceptionText(ByVal e As Exception, Optional iDepth As Integer = 12) As String
        Dim sExMsg As New StringBuilder
        Try
            sExMsg.AppendLine("--------------------------------------------")
            sExMsg.AppendLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            sExMsg.AppendLine("Please email this file to support@vendor.example")
            sExMsg.AppendLine("along with a description of what you were doing")
            sExMsg.AppendLine("--------------------------------------------")
            sExMsg.AppendLine("------" & My.Application.Info.Title & " v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision & "------")
            sExMsg.AppendLine("---Calling Functions---------------------------")
            sExMsg.AppendLine(GetStackTraceString(iDepth))
            sExMsg.AppendLine("---Exception Message--------------------------")
            sExMsg.AppendLine(e.Message)
            sExMsg.AppendLine("---Exception Stack Trace----------------------")
            sExMsg.AppendLine(e.StackTrace)
        Catch ex As Exception

        End Try
        Return sExMsg.ToString
    End Function


    ''' <summary>
    ''' Frame 0 is this function, so the walk starts at frame 1. The depth check runs after a frame
    ''' is appended, so up to iDepth+1 frames are listed, e.g. frames 1 to 6 for the default 5, and
    ''' fewer when the stack is shorter.
    ''' </summary>
    Public Function GetStackTraceString(Optional iDepth As Integer = 5) As String
        Dim sStackTrace As New StringBuilder
        Try
            Dim st As StackTrace = New StackTrace()
            sStackTrace.AppendLine("-Calling Functions---------------------------")
            For iStack As Integer = 1 To st.FrameCount - 1
                sStackTrace.AppendLine(GetCallingFunction(iStack, st))
                If iStack > iDepth Then Exit For
            Next
            Return sStackTrace.ToString
        Catch ex As Exception
            Return "Error Getting Stack Trace"
        End Try

    End Function

    ''' <summary>
    ''' Only the method name is returned, with no type or line information, padded with two leading
    ''' spaces for indentation.
    ''' </summary>
    Public Function GetCallingFunction(ByVal iDepth As Integer, ByVal stackTrace As StackTrace) As String
        Dim stackFrame = stackTrace.GetFrame(iDepth)
        Dim method = stackFrame.GetMethod
        Return String.Format("  {0} ", method.Name)
    End Function

    ''' <summary>
    ''' Reverses SerializeDatatoB64. An empty Base64 string decodes to zero bytes and returns
    ''' Nothing instead of reaching the formatter. Malformed Base64 throws FormatException to the
    ''' caller.
    ''' </summary>
    Public Function DeSerializeDataFromB64(ByVal sB64 As String) As Object
        Dim binfor As New BinaryFormatter
        Dim mm As New MemoryStream
        Dim data() As Byte = Convert.FromBase64String(sB64)
        If data.Length = 0 Then Return Nothing
        mm.Write(data, 0, data.Length)
        mm.Position = 0
        Return binfor.Deserialize(mm)
    End Function

    ''' <summary>
    ''' The object graph must be serializable by BinaryFormatter, and its bytes are returned as
    ''' Base64 text that DeSerializeDataFromB64 turns back into an object.
    ''' </summary>
    Public Function SerializeDatatoB64(ByVal m_data As Object) As String
        Dim binfor As New BinaryFormatter
        Dim mm As New MemoryStream
        binfor.Serialize(mm, m_data)
        Return Convert.ToBase64String(mm.ToArray)
    End Function

    Public Function NullToBool(ByVal vArg As Object, Optional ByVal bDefault As Boolean = False) As Boolean
        ' If CBool fails, control jumps to the ErrHandler label, so an unconvertible value returns
        ' bDefault just as DBNull does. Nothing is not DBNull and converts to False.
        On Error GoTo ErrHandler
        If vArg IsNot DBNull.Value Then
            NullToBool = CBool(vArg)
        Else
ErrHandler:
            NullToBool = bDefault
        End If
        On Error GoTo 0
    End Function


    Public Function NullToInt(ByVal vArg As Object, Optional ByVal iDefault As Integer = -1) As Integer
        Return NullToInteger(vArg, iDefault)
    End Function

    Public Function NullToString(ByVal vArg As Object, Optional ByVal sDefault As String = "") As String
        NullToString = sDefault
        If vArg Is DBNull.Value OrElse vArg Is Nothing Then
            NullToString = sDefault
        Else
            Try
                ' Relies on late-bound conversion to String, and a failed conversion leaves the
                ' sDefault assigned above.
                NullToString = vArg
            Catch ex As Exception
            End Try

        End If
    End Function

    ''' <summary>
    ''' DBNull, Nothing and values CInt cannot convert all give iDefault. CInt rounds halves to
    ''' even, so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Public Function NullToInteger(ByVal Value As Object, Optional ByVal iDefault As Integer = -1) As Integer
        NullToInteger = iDefault
        Try
            If Not (IsDBNull(Value) Or (Value Is Nothing)) Then
                NullToInteger = CInt(Value)
            End If
        Catch
            NullToInteger = iDefault
        End Try
    End Function

    Public Function NullToDouble(ByVal Value As Object, Optional ByVal dDefault As Double = 0) As Double
        NullToDouble = dDefault
        Try
            If Not (IsDBNull(Value)) Then
                ' Val reads only the leading numeric part of the text, so "12abc" gives 12 and
                ' text that does not start with a number gives 0, not dDefault.
                NullToDouble = Val(Value)
            End If
        Catch
        End Try
    End Function

    Public Function NullToDate(ByVal Value As Object) As Date
        ' The fixed date is returned for DBNull and for any value that CDate cannot convert.
        NullToDate = New Date(1970, 1, 1)
        Try
            If Not (IsDBNull(Value)) Then
                NullToDate = CDate(Value)
            End If
        Catch
        End Try
    End Function

    Public Function NullToBoolean(ByVal Value As Object) As Boolean
        NullToBoolean = False
        Try
            If Not (IsDBNull(Value)) Then
                NullToBoolean = CBool(Value)
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Lines that are empty or only whitespace are skipped, while kept lines are stored untrimmed.
    ''' A missing file makes the StreamReader throw, so callers check for the file first.
    ''' </summary>
    Public Function ReadAllLines(ByVal sFile As String) As List(Of String)
        Dim loColl As New List(Of String)
        Dim sr As New System.IO.StreamReader(sFile)
        Dim sTmp As String
        While Not sr.EndOfStream
            sTmp = sr.ReadLine
            If (sTmp.Trim <> "") Then loColl.Add(sTmp)
        End While
        sr.Close()
        Return loColl
    End Function

    ''' <summary>
    ''' Returns False without touching loColl when the file is missing or cannot be read. On success
    ''' loColl is replaced by the file's non-blank lines.
    ''' </summary>
    Public Function LoadCommandsFromFile(ByVal sFile As String, ByRef loColl As List(Of String)) As Boolean
        LoadCommandsFromFile = False
        If (IO.File.Exists(sFile)) Then
            Try
                If (loColl Is Nothing) Then loColl = New List(Of String)
                loColl = ReadAllLines(sFile)
                LoadCommandsFromFile = True
            Catch ex As Exception
                LoadCommandsFromFile = False
            End Try
        End If
    End Function
End Module
