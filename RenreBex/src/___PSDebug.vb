Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Microsoft.Win32

''' <summary>
'''     Class ___PSDebug is used to store and optionally maintain a Debug
'''     Log.  When it is enabled, it creates a log file with a given path,
'''     name and extension at run time.
''' </summary>
''' <remarks>
'''     This class does not use the My.Application.Log class.
'''     This class allows the caller to optionally specify custom details
'''     for the generated log's filename that can be used to describe it.
'''     The log will ALWAYS be named along the lines of
'''         'MyApp.MyCustomText.20090814.log'.  (This indicates that the
'''         log is from 14th August 2009 and is from the application 'MyApp'.
'''         The call will also contain the custom text 'MyCustomText',
'''         allowing one to distinguish it from other logs created by the same
'''         application at around the same time.)
'''         If what comes after the app name and before the date isn't specific
'''         to a log, PLEASE put in some custom text because otherwise, it is
'''         quite possible that two or more logs generated of the same kind will
'''         refer to the same file and merge together since the log file name is
'''         determined by the 'AppName.[Custom].Date.log' mask.
'''
'''     Where is the log created ?
'''         The logs are stored in the path indicated by the DebugPath setting
'''         stored in the 'HKEY_LOCAL_MACHINE\SOFTWARE\PrinoVik' registry key.
'''         The CustomFile part of this call may be set to blank (default) so
'''         instead of having two dots together in the file name, they are removed
'''         in that case.
'''
'''     To enable debugging in an application,
'''         call ___PSDebug.InitDebug() first.
'''
'''         The actual code that generates the log entries is located
'''     in Sub Append().  It opens, writes to and closes the log every time
'''     an entry is made.  This is deliberate as the rationale is that if the
'''     app crashes, whether due to a bug in the code or because the system
'''     itself is at fault, at least all the information up until that is in
'''     the log and the log itself is closed and therefore safe to reference.
'''
'''         In the interests of code speed, before any attempt to write to
'''     a file is made, the Enabled property and the Mode property are
'''     tested.  If the logging mode is set to NORMAL and the line logged
'''     has a mode of VERBOSE, it is not logged.
'''
'''     Time Stamp
'''
'''         When timestamps are applied to each line, the time that
'''     the log entry is WRITTEN is used and not necessarilly the 'true'
'''     time of the event.
'''
'''     Note on Thread Safety
'''
'''         The LOCK OBJECT inside this class is used to place a lock on
'''     all threads aside from the ONE thread that is currently writing to the
'''     log, preventing other threads writing to the log disrupting the sequence
'''     of writes to it from the thread that owns that lock.
''' </remarks>

Class ___PSDebug

    'b_Debug 'performed the same task but I already have enough letters in
    'all this jazz - We don't want to be named after Alf in 'Neighbours',
    'do we ?

    Private Const INDENT_SIZE As Integer = 4

    'MAX_INDENT_SPACES will reset the indent level back to
    'zero if the indent level reaches this value.  Normally
    'this would only happen if there are bugs in the code
    'code that causes Append() to be called with an 'Indent'
    'more times than it is called with an outdent.
    '
    Private Const MAX_INDENT_SPACES As Integer = 25

    'EXCEPTION_DIG_LEVEL represents the number of consecutive
    'Inner Exceptions that should be dug into to extract error
    'messages.
    '
    Private Const EXCEPTION_DIG_LEVEL As Integer = 3

    ''' <summary>
    ''' After InitDebug this holds the log folder plus the assembly name, e.g.
    ''' "C:\DebugFiles\MyApp". Append adds the rest of the file name.
    ''' </summary>
    Private Shared _FilePath As New StringBuilder("")
    Private Shared _IndentLevel As Integer
    Private Shared _DebugEnabled As Boolean = False
    Private Shared _CustomFilePart As String

    'We use a data type to determine how much of the log to write.
    'Only messages whose mode is at or below this mode are written.
    '
    Private Shared _DebugMode As DebugMode = DebugMode.Off

    ''' <summary>
    '''  File path : Datatype: STRING.  Gets the path at which the
    '''  log file can be found or is stored, ending in a \.  This is
    '''  determined when the log is being initialised.
    ''' </summary>
    Public Shared ReadOnly Property DebugPath() As String
        Get
            ' _FilePath is the folder plus the assembly name, so the folder ends at its last \.
            Return _FilePath.ToString.Substring(0, _FilePath.ToString.LastIndexOf("\") + 1)
        End Get
    End Property

    Private Shared mLockObject As Object

    ''' <summary>
    '''  Gets whether logging is enabled.
    ''' </summary>
    Public Shared ReadOnly Property DebugEnabled() As Boolean
        Get
            Return _DebugEnabled
        End Get
    End Property

    Public Shared Property DebugMode() As DebugMode
        Get
            Return _DebugMode
        End Get
        Set(value As DebugMode)
            _DebugMode = value
        End Set
    End Property

    ''' <summary>
    '''  Initialise the Debug log class.  This is the first method that
    '''  the programmer should call, right at the start of Sub Main() or
    '''  the core of the application's code.  If debugging is NOT active,
    '''  no subsequent calls to other methods of ___PSDebug write anything.
    ''' </summary>
    ''' <param name="customFilePart">String.
    '''   If blank the end of the file is always postfixed
    '''   with ".Log".  If not empty, the end of the file name is
    '''   .customFilePart.Log
    ''' </param>
    ''' <param name="bCommandLineDebug">Boolean.
    '''   If set True, logging is switched on in Normal mode.
    ''' </param>
    ''' <param name="forceDebugMode">DebugMode.
    '''   If not Off, this mode is used regardless of other settings.
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Sub InitDebug(ByRef customFilePart As String,
                         Optional ByRef bCommandLineDebug As Boolean = False,
                         Optional forceDebugMode As DebugMode = DebugMode.Off)

        'Now default version is ALWAYS LOCAL MACHINE\SOFTWARE\PrinoVik
        'and has the following optional extra values : DebugMode and DebugPath
        'If DebugMode is present, it must be non-zero to turn logging on.
        'If DebugPath is present AND non-empty, then that is the log path,
        'otherwise \DebugFiles on the Windows Drive is used instead.
        '   PATHS
        'In this class, all paths end in a \, for instance 'C:\MyApp\Logs\'.
        '
        'When creating an instance of this class, the user may specify
        'an extra part for the log file name e.g. in  MyApp.Module.LOG
        'this may be "DeviceLog", "DatabaseLog" etc.  What is specified
        'optionally here is the Module part of MyApp.Module.LOG if you will.

        _FilePath = New StringBuilder()
        Dim lstrFilePath As String = ""
        ' The drive of the Windows folder plus \DebugFiles, e.g. a WINDIR of "C:\Windows" gives
        ' "C:\DebugFiles".
        Dim lstrDefaultPath = Left$(Environment.GetEnvironmentVariable("WINDIR"), 2) + "\DebugFiles"

        ' OpenSubKey returns Nothing when the key is absent, and the checks below then fall back
        ' to defaults.
        Using lrkKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\PrinoVik")

            ' Precedence is the forced mode, then /DEBUG, then the registry value. If none
            ' applies, the mode keeps its current value, which is Off on first use.
            If forceDebugMode <> DebugMode.Off Then

                _DebugMode = forceDebugMode

            ElseIf bCommandLineDebug = True Then

                _DebugMode = DebugMode.Normal

            ElseIf lrkKey IsNot Nothing Then

                ' Val turns a non-numeric value into 0, which leaves logging off.
                _DebugMode = CInt(Val(lrkKey.GetValue("DebugMode", 0)))

            End If

            _DebugEnabled = _DebugMode > DebugMode.Off

            If _DebugEnabled Then

                If lrkKey IsNot Nothing Then

                    lstrFilePath = Trim(lrkKey.GetValue("DebugPath", "").ToString)

                    If String.IsNullOrEmpty(lstrFilePath) Then

                        lstrFilePath = lstrDefaultPath

                    End If

                Else

                    lstrFilePath = lstrDefaultPath

                End If

                'Ensure that the debug pathname always ends with a single \.
                '

                _FilePath.Append(lstrFilePath)

                ' E.g. "D:\Logs" becomes "D:\Logs\", while "D:\Logs\" is kept as it is.
                If Not _FilePath.ToString.EndsWith("\") Then

                    _FilePath.Append("\")

                End If

            End If

        End Using

        ' If the folder cannot be created, logging is switched off for the whole run rather than
        ' failing on each write.
        If (_DebugMode > DebugMode.Off) AndAlso (Not Directory.Exists(_FilePath.ToString)) Then

            Try

                Directory.CreateDirectory(_FilePath.ToString)

            Catch ex As Exception

                _DebugMode = DebugMode.Off
                _DebugEnabled = False

            End Try

        End If

        ' Append calls Trim on this, so callers pass an empty string, not Nothing, when there is
        ' no custom part.
        _CustomFilePart = customFilePart

        If _DebugEnabled Then

            Dim lstrAssemblyName As String = ""

            Try

                ' If both lookups fail, the name stays empty and the file name starts with the
                ' dot that Append adds.
                lstrAssemblyName = New Microsoft.VisualBasic.ApplicationServices.ApplicationBase().Info.AssemblyName

            Catch ex As Exception

                Try
                    lstrAssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                Catch exInner As Exception
                End Try

            End Try

            _FilePath.Append(lstrAssemblyName)

            ' Created only when logging is on. Append returns before its SyncLock whenever logging
            ' is off, so the lock is never Nothing there.
            mLockObject = New Object

        End If

    End Sub

    ''' <summary>
    ''' Writes the exception and its inner exceptions as one entry at the given mode. A null
    ''' exception writes nothing.
    ''' </summary>
    Public Shared Sub AppendException(mode As DebugMode, ByRef ex As Exception)

        'Inner Exceptions can be nested.  Each of these nested
        'Exceptions may be further Exceptions inside them as well.
        'This routine will automatically dig into this.  It will
        'also avoid digs later than EXCEPTION_DIG_LEVEL.  This is
        'normally 3.  This provides up to 4 messages.

        If (_DebugEnabled = False) Or (_DebugMode = DebugMode.Off) Then

            Exit Sub

        ElseIf mode <= _DebugMode Then

            If ex Is Nothing Then

                Exit Sub

            End If

            Dim lnDig As Integer = 1
            Dim lxInner As Exception
            Dim lbuild As New StringBuilder(String.Format("EXCEPTION: {0}{1}{2}{1}",
                                                          ex.Message,
                                                          Environment.NewLine,
                                                          ex.StackTrace))
            lxInner = ex.InnerException

            While lxInner IsNot Nothing

                lbuild.Append(String.Format("INNER EXCEPTION {0}: {1}{2}{3}{2}",
                                            lnDig, lxInner.Message,
                                            Environment.NewLine,
                                            lxInner.StackTrace))

                lnDig = lnDig + 1

                If lnDig > EXCEPTION_DIG_LEVEL Then

                    Exit While

                End If

                lxInner = lxInner.InnerException

            End While

            Append(lbuild.ToString, mode)

        End If

    End Sub

    ''' <summary>
    ''' String.Format is not guarded here, so a message whose placeholders do not match args throws
    ''' FormatException to the caller.
    ''' </summary>
    Public Shared Sub AppendFormat(mode As DebugMode, ByRef message As String, ParamArray args() As Object)
        'Just a controlled way of supporting String.Format

        Append(String.Format(message, args), mode)

    End Sub

    ''' <summary>
    ''' Writes one line per call and opens and closes the file each time. Entries whose mode is
    ''' above the current mode are dropped before any work is done.
    ''' </summary>
    Public Shared Sub Append(ByRef message As String,
                      Optional ByVal mode As DebugMode = DebugMode.Normal,
                      Optional ByVal indent As DebugIndent = DebugIndent.None)
        'Edit : Managed versions of Win32 code tend to produce different results
        ' with ThreadID and IntPtr.  If you absolutely need the managed threads'
        ' ID, use the System.Threading Namespace, Property Thread.CurrentThread.ManagedThreadId
        ' instead.

        If _DebugEnabled = False Then

            Exit Sub

        ElseIf _DebugMode = DebugMode.Off Then

            Exit Sub

        ElseIf mode <= _DebugMode Then

            Dim p As Process = Process.GetCurrentProcess()
            Dim wsbLine As StringBuilder

            ' Outdent and reset apply before the line is written, and Indent after it. A start
            ' line and its matching finish line therefore share the outer level, and everything
            ' between sits one level in.
            Select Case indent

                Case DebugIndent.Outdent

                    ' This check keeps the level from going below zero when outdents outnumber
                    ' indents.
                    Dim lnLevel As Integer

                    Do

                        'Explicitly reduce the indent level in a thread safe way: the decrement
                        'only happens if no other thread changed the level since it was read
                        '
                        lnLevel = _IndentLevel

                    Loop While lnLevel > 0 AndAlso Interlocked.CompareExchange(_IndentLevel, lnLevel - 1, lnLevel) <> lnLevel

                Case DebugIndent.ResetIndent

                    'Explicitly reset to zero in a thread safe way
                    '
                    Interlocked.Exchange(_IndentLevel, 0)

            End Select

            wsbLine = New StringBuilder(Now.ToString("HH:mm:ss.fff"))

            ' Line layout: the time; working set and paged memory in bytes, each right-aligned to
            ' 10 characters; the process thread count zero-padded to 3 digits; the managed thread
            ' ID zero-padded to 4; then 4 spaces per indent level and the message.
            With wsbLine

                'Add thread, RAM and Handle details in the logged text
                '
                .Append(" ")
                .Append(p.WorkingSet64.ToString.PadLeft(10))
                .Append(" ")
                .Append(p.PagedMemorySize64.ToString.PadLeft(10))
                .Append(" ")

                .Append(p.Threads.Count.ToString.PadLeft(3, "0"))
                .Append(" ")

                .Append(Thread.CurrentThread.ManagedThreadId.ToString.PadLeft(4, "0"))
                .Append(" ")

                .Append(Space(_IndentLevel * INDENT_SIZE))
                .Append(message)
                .Append(vbCrLf)

            End With

            ' The date is taken on every call, so a run that crosses midnight continues in a new
            ' file. With "Custom" as the custom part the result is e.g.
            ' "C:\DebugFiles\MyApp.Custom.yyyyMMdd.log".
            Dim lsbPath As New StringBuilder(_FilePath.ToString)

            With lsbPath

                If _CustomFilePart.Trim.Length > 0 Then

                    .Append(".")
                    .Append(_CustomFilePart)

                End If

                .Append(".").Append(Now.ToString("yyyyMMdd")).Append(".log")

            End With

            ' Serialises writers within this process only. Any write error is swallowed, so the
            ' entry is lost without notice.
            Try

                SyncLock mLockObject

                    File.AppendAllText(lsbPath.ToString, wsbLine.ToString)

                End SyncLock

            Catch exCancel As Exception
                'CANCEL this call - the log could not be written to.
            End Try

            If indent = DebugIndent.Indent Then

                Interlocked.Increment(_IndentLevel)

            End If

            ' MAX_INDENT_SPACES counts levels, not spaces: at 26 levels (104 spaces) the indent
            ' restarts at 0.
            If _IndentLevel > MAX_INDENT_SPACES Then

                _IndentLevel = 0

            End If

        End If

    End Sub

    ''' <summary>
    ''' Frame 1 is the direct caller, so this must be called from the method being logged, not from
    ''' a helper. Enter indents and Exit outdents, so each EnterMethod needs a matching ExitMethod.
    ''' </summary>
    Public Shared Sub EnterMethod()
        Dim message As String
        Dim method As System.Reflection.MethodBase

        If _DebugEnabled Then

            method = New StackTrace().GetFrame(1).GetMethod
            message = "Enter " & method.ReflectedType.Name & "." & method.Name
            Append(message, DebugMode.Normal, DebugIndent.Indent)

        End If

    End Sub

    Public Shared Sub EnterMethod(mode As DebugMode)
        Dim message As String
        Dim method As System.Reflection.MethodBase

        If _DebugEnabled Then

            ' Checked here so the stack trace is only built when the entry will be written.
            If _DebugMode >= mode Then

                method = New StackTrace().GetFrame(1).GetMethod
                message = "Enter " & method.ReflectedType.Name & "." & method.Name
                Append(message, mode, DebugIndent.Indent)

            End If

        End If

    End Sub

    Public Shared Sub EnterMethod(ByRef appendMessage As String)
        Dim message As String
        Dim method As System.Reflection.MethodBase

        If _DebugEnabled Then

            method = New StackTrace().GetFrame(1).GetMethod
            message = "Enter " & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
            Append(message, DebugMode.Normal, DebugIndent.Indent)

        End If

    End Sub

    Public Shared Sub EnterMethod(mode As DebugMode, ByRef appendMessage As String)
        Dim message As String
        Dim method As System.Reflection.MethodBase

        If _DebugEnabled Then

            If _DebugMode >= mode Then

                method = New StackTrace().GetFrame(1).GetMethod
                message = "Enter " & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
                Append(message, mode, DebugIndent.Indent)

            End If

        End If

    End Sub

    Public Shared Sub ExitMethod()
        Dim message As String
        Dim method As System.Reflection.MethodBase

        If _DebugEnabled Then

            method = New StackTrace().GetFrame(1).GetMethod
            message = "Exit " & method.ReflectedType.Name & "." & method.Name
            Append(message, DebugMode.Normal, DebugIndent.Outdent)

        End If

    End Sub

    Public Shared Sub ExitMethod(mode As DebugMode)
        Dim message As String
        Dim method As System.Reflection.MethodBase

        If _DebugEnabled Then

            If _DebugMode >= mode Then

                method = New StackTrace().GetFrame(1).GetMethod
                message = "Exit " & method.ReflectedType.Name & "." & method.Name
                Append(message, mode, DebugIndent.Outdent)

            End If

        End If

    End Sub

    Public Shared Sub ExitMethod(ByRef appendMessage As String)
        Dim message As String
        Dim method As System.Reflection.MethodBase

        If _DebugEnabled Then

            method = New StackTrace().GetFrame(1).GetMethod
            message = "Exit " & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
            Append(message, DebugMode.Normal, DebugIndent.Outdent)

        End If

    End Sub

    Public Shared Sub ExitMethod(mode As DebugMode, ByRef appendMessage As String)
        Dim message As String
        Dim method As System.Reflection.MethodBase

        If _DebugEnabled Then

            If _DebugMode >= mode Then

                method = New StackTrace().GetFrame(1).GetMethod
                message = "Exit " & method.ReflectedType.Name & "." & method.Name & " " & appendMessage
                Append(message, mode, DebugIndent.Outdent)

            End If

        End If

    End Sub

    ''' <summary>
    '''     ReportError() writes an error message into the log that
    '''     shows the message received by the System.Exception error
    '''     following a short message that gives the user context.  e.g.
    '''     "There was a problem 'loading your custom fonts' and the error's
    '''     description was reported as : ..."
    '''     The composite message is also returned to the caller.
    ''' </summary>
    ''' <param name="prompt">String - Passed.  This should preferably describe the
    '''   task the application thinks it's carrying out at that point in its
    '''   execution when the error occurs.
    ''' </param>
    ''' <param name="ex">System.Exception - Passed.  This is the exception returned by VB.
    ''' </param>
    ''' <param name="silentMode">
    '''  Boolean - Passed.
    ''' </param>
    ''' <returns>The composite message.</returns>
    Public Shared Function ReportError(ByVal prompt As String,
                                   Optional ByVal ex As Exception = Nothing,
                                   Optional ByVal silentMode As Boolean = False) As String

        ' A missing exception gives the short form of the message.
        If ex IsNot Nothing Then

            ReportError = ReportError2(prompt, ex.Message, silentMode)

        Else

            ReportError = ReportError2(prompt, "", silentMode)

        End If

    End Function

    Public Shared Function ReportError(ByVal prompt As String, ByVal description As String, ByVal silentMode As Boolean) As String

        ReportError = ReportError2(prompt, description, silentMode)

    End Function

    ''' <summary>
    ''' Builds the user message, logs it at Normal mode and returns it. Both prompt and description
    ''' are trimmed, so neither may be Nothing. For example, prompt "loading fonts" with description
    ''' "File not found" gives: There was a problem loading fonts and the error's description was
    ''' reported as : then two line feeds, then "File not found" in quotes.
    ''' </summary>
    Public Shared Function ReportError2(ByVal prompt As String, ByVal description As String, ByVal silentMode As Boolean) As String
        'Templates :
        '    UserMessage is built from the prompt argument and the Description if
        '                    Description is not blank.
        '                    It is preceded by "There was a problem "
        '    UserMessage is built from the prompt argument alone if Description is blank.
        '                    It is preceded by "There was a problem "

        Dim lstrUserMessage As String
        Dim lstrSeperator As String = vbLf

        prompt = prompt.Trim
        description = description.Trim

        ' True for any non-empty string, so only a blank description takes the short form.
        If description > "" Then

            lstrUserMessage = String.Format("There was a problem {0} and the error's description was reported as : {1}{1}""{2}""",
                                            prompt,
                                            lstrSeperator,
                                            description)

        Else

            lstrUserMessage = "There was a problem " & prompt

        End If

        Append(lstrUserMessage)
        ReportError2 = lstrUserMessage

    End Function

End Class

''' <summary>
''' How much ___PSDebug writes. Modes are compared as numbers (a line is written when its mode is
''' at or below the current one) and read from the registry with Val, so Off is 0.
''' </summary>
Public Enum DebugMode
    Off = 0
    Normal = 1
    Verbose = 2
End Enum

''' <summary>
''' How ___PSDebug.Append moves the indent level: Outdent and ResetIndent before the line is
''' written, Indent after it.
''' </summary>
Public Enum DebugIndent
    None = 0
    Indent = 1
    Outdent = 2
    ResetIndent = 3
End Enum
