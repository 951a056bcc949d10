Friend Module MELRADEXMsgManager4

#Region "Private Member Variables"
    Dim m_cMELRADEX As MELRADEXCommon = Nothing
    Dim m_TextResourceMgr As Resources.ResourceManager
    Dim m_LockTextResourceMgr As Object = New Object
    Dim m_MELRADEX_MsgEnabled As Boolean = True
    Dim m_EnglishCultureInfo As New System.Globalization.CultureInfo("en-US")
    Dim m_DefaultTransactionTimeout As New TimeSpan(0)
#End Region

#Region "MELRADEX Object Properties"
    Friend Property cMELRADEX As MELRADEXCommon
        Get
            If m_cMELRADEX Is Nothing Then
                ' Lazily creates a default instance with ProductIds.None. Because the setter
                ' ignores later replacements, the real instance has to be assigned before the
                ' first read.
                m_cMELRADEX = New MELRADEXCommon("MELRADEX",
                                       MELRADEXCommon.ProductIds.None,
                                       MELRADEX_ProductVersion(),
                                       MELRADEX_AssemblyFileVersion(),
                                       False,
                                       MELRADEXCommon.MELRADEXProgramIds.Unknown)
            End If

            Return m_cMELRADEX
        End Get

        Set(Value As MELRADEXCommon)
            ' Setting Nothing, or setting when no instance exists yet, is always accepted.
            ' Assigning the same instance again does nothing, and a different instance is logged
            ' and ignored.
            If Value Is Nothing OrElse m_cMELRADEX Is Nothing Then
                m_cMELRADEX = Value
            Else
                If Value IsNot m_cMELRADEX Then
                    m_cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Attempt to change instance of MELRADEXCommon from Instance={0} to {1} ignored. ", m_cMELRADEX.InstanceId.ToString, Value.InstanceId.ToString) & Environment.NewLine & MELRADEXCommon.StackTrace(True, 1),
                                             True, True)
                End If
            End If
        End Set
    End Property

    Friend ReadOnly Property IsMELRADEXCommonInitialized As Boolean
        Get
            Return m_cMELRADEX IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property TextResourceMgr(Optional ByVal ForceInit As Boolean = False) As Resources.ResourceManager
        Get
            Static Initialized As Boolean

            SyncLock m_LockTextResourceMgr
                ' Initialized is shared by every call. After the first scan, a Nothing result is
                ' cached too, and only ForceInit clears the manager and rescans.
                If Initialized Then
                    If ForceInit Then
                        m_TextResourceMgr = Nothing
                    Else
                        Return m_TextResourceMgr
                    End If
                End If
                Initialized = True

                If m_TextResourceMgr Is Nothing Then
                    ' GetCallingAssembly is whoever called this getter, so the resources come from
                    ' the first caller that triggers initialization. The first manifest resource
                    ' ending in ".spitext.resources", compared case-insensitively, wins.
                    For Each resourcename As String In System.Reflection.Assembly.GetCallingAssembly().GetManifestResourceNames()
                        If resourcename.ToLower.EndsWith(".spitext.resources") Then
                            ' Removes the 10 characters of ".resources" to get the base name, e.g.
                            ' "X.MELRADEXText.resources" becomes "X.MELRADEXText".
                            m_TextResourceMgr = New Resources.ResourceManager(resourcename.Substring(0, resourcename.Length - 10),
                                                                              System.Reflection.Assembly.GetCallingAssembly())
                            Exit For
                        End If
                    Next resourcename
                End If
            End SyncLock

            ' This lookup makes the manager open its resource set now. Failures are caught inside
            ' MELRADEX_Msg, and a missing manifest turns MELRADEX_MsgEnabled off.
            MELRADEX_Msg("xlxll") ' make sure the resources are loaded
            Return m_TextResourceMgr
        End Get
    End Property

    Friend Property MELRADEX_MsgEnabled As Boolean
        Get
            ' Once no manager is found, reading this property forces it to False, even after an
            ' earlier Set True.
            If TextResourceMgr Is Nothing Then
                m_MELRADEX_MsgEnabled = False
            End If
            Return m_MELRADEX_MsgEnabled
        End Get

        Set(ByVal value As Boolean)
            m_MELRADEX_MsgEnabled = value
        End Set
    End Property

#End Region

#Region "MELRADEX Object Methods"
    Friend Function MELRADEX_Msg(ByVal Key As String) As String
        Try
            MELRADEX_Msg = TextResourceMgr.GetString(Key)

            If MELRADEX_Msg Is Nothing Then ' wrong name of resource key.
                MELRADEX_Msg = "Undefined Msg: " & Key

            Else
                ' Resource exists. Check if the resource is translated.
                If System.Globalization.CultureInfo.CurrentUICulture.Name <> m_EnglishCultureInfo.Name Then
                    ' Culture is not a parent of English(default), so that the resource might be translated.
                    If m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then    ' SureSync LockDown 3.0 and SPIADSync 2.0
                        m_cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " & Key & "=" & TextResourceMgr.GetString(Key, m_EnglishCultureInfo), True, True)
                    End If
                End If
            End If

        Catch ex As System.Resources.MissingManifestResourceException
            ' AssertErrAttach goes through the cMELRADEX property, which would create a default
            ' instance, so errors are only reported once an instance exists.
            If IsMELRADEXCommonInitialized Then
                MELRADEX_AssertErrAttach(ex)
            End If
            ' Only a missing manifest turns messages off; other failures keep MELRADEX_MsgEnabled
            ' unchanged.
            MELRADEX_MsgEnabled = False
            MELRADEX_Msg = "Undefined Msg: " & Key ' Could not find English resource files, because arguments are not inserted yet.

        Catch ex As Exception
            If IsMELRADEXCommonInitialized Then
                MELRADEX_AssertErrAttach(ex)
            End If
            MELRADEX_Msg = "Undefined Msg: " & Key ' Could not find resource files, because arguments are not inserted yet.
        End Try
    End Function

    Friend Function MELRADEX_Msg(ByVal Key As String, ByVal CultureInfo As Globalization.CultureInfo) As String
        Try
            MELRADEX_Msg = TextResourceMgr.GetString(Key, CultureInfo)

            If MELRADEX_Msg Is Nothing Then ' wrong name of resource key.
                MELRADEX_Msg = "Undefined Msg: " & Key

            Else
                ' Resource exists. Check if the resource is translated.
                If CultureInfo.Name <> m_EnglishCultureInfo.Name Then
                    ' Culture is not a parent of English(default), so that the resource might be translated.
                    If m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then    ' SureSync LockDown 3.0 and SPIADSync 2.0
                        m_cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " & Key & "=" & TextResourceMgr.GetString(Key, m_EnglishCultureInfo), True, True)
                    End If
                End If
            End If

        Catch ex As System.Resources.MissingManifestResourceException
            If IsMELRADEXCommonInitialized Then
                MELRADEX_AssertErrAttach(ex)
            End If
            MELRADEX_MsgEnabled = False
            MELRADEX_Msg = "Undefined Msg: " & Key ' Could not find English resource files, because arguments are not inserted yet.

        Catch ex As Exception
            If IsMELRADEXCommonInitialized Then
                MELRADEX_AssertErrAttach(ex)
            End If
            MELRADEX_Msg = "Undefined Msg: " & Key ' Could not find resource files, because arguments are not inserted yet.
        End Try
    End Function

    Friend Function MELRADEX_Msg(ByVal MsgNumber As Integer, ByVal ParamArray Inserts() As String) As String
        Dim MELRADEX_MsgEng As String = ""
        MELRADEX_Msg = ""

        Try
            MELRADEX_Msg = TextResourceMgr.GetString(MsgNumber.ToString)

            If MELRADEX_Msg Is Nothing Then ' wrong name of resource key.
                MELRADEX_Msg = "Undefined Msg: " & MsgNumber.ToString

            Else
                If System.Globalization.CultureInfo.CurrentUICulture.Name <> m_EnglishCultureInfo.Name Then
                    ' The English text gets the "MELRADEX_Msg 112=" prefix before the inserts are
                    ' applied, so it is formatted together with the prefix. A numeric key adds no
                    ' braces.
                    MELRADEX_MsgEng = "MELRADEX_Msg " & MsgNumber.ToString & "=" & TextResourceMgr.GetString(MsgNumber.ToString, m_EnglishCultureInfo)
                End If
            End If

            ' With braces, the inserts are formatted into place. Without braces they are appended,
            ' e.g. "Copied" with inserts "a", "b" gives "Copied a b".
            If Inserts.Length > 0 Then
                If MELRADEX_Msg.IndexOf("{"c) >= 0 Then
                    ' SureSync AutoUpdate
                    MELRADEX_Msg = String.Format(MELRADEX_Msg, Inserts)
                    If Len(MELRADEX_MsgEng) > 0 Then
                        MELRADEX_MsgEng = String.Format(MELRADEX_MsgEng, Inserts)
                    End If
                Else
                    ' SureSync SyncLockStatus
                    MELRADEX_Msg &= " " & Join(Inserts, " ")
                    If Len(MELRADEX_MsgEng) > 0 Then
                        MELRADEX_MsgEng &= " " & Join(Inserts, " ")
                    End If
                End If
            End If

        Catch ex As FormatException
            ' MELRADEX_Msg includes Invalid format character '{' or '}', so we can infer that there is no parameterized message.
            ' Support Inserts' for SureSync LockDown and Commander messages retained from the past.
            Dim i As Integer = 0
            Dim MELRADEX_MsgAppended As String = ""
            Dim MELRADEX_MsgEngAppended As String = ""
            Dim tmp As String
            ' Fallback when the text has stray braces: each "{i}" is replaced literally, and any
            ' insert whose placeholder is absent is appended instead.
            For Each insertStr In Inserts
                tmp = Replace(MELRADEX_Msg, "{" & i & "}", insertStr)
                If tmp = MELRADEX_Msg Then
                    ' SureSync LockDown message 1001: Replace() does not insert any string because placeholder,{0}, {1}, ..., does not exist.
                    MELRADEX_MsgAppended &= " " & insertStr
                Else
                    MELRADEX_Msg = tmp
                End If
                If Len(MELRADEX_MsgEng) > 0 Then
                    tmp = Replace(MELRADEX_MsgEng, "{" & i & "}", insertStr)
                    If tmp = MELRADEX_MsgEng Then
                        ' SureSync LockDown message 1001: Replace() does not insert any string because placeholder,{0}, {1}, ..., does not exist.
                        MELRADEX_MsgEngAppended &= " " & insertStr
                    Else
                        MELRADEX_MsgEng = tmp
                    End If
                End If
                i += 1
            Next

            MELRADEX_Msg &= MELRADEX_MsgAppended
            If Len(MELRADEX_MsgEng) > 0 Then
                MELRADEX_MsgEng &= MELRADEX_MsgEngAppended
            End If

        Catch ex As System.Resources.MissingManifestResourceException
            ' The string is target of localization, no need to translate.
            If IsMELRADEXCommonInitialized Then
                MELRADEX_AssertErrAttach(ex)
            End If
            MELRADEX_MsgEnabled = False
            MELRADEX_Msg = "Undefined Msg: " & MsgNumber.ToString

        Catch ex As Exception
            ' The string is target of localization, no need to translate.
            If IsMELRADEXCommonInitialized Then
                MELRADEX_AssertErrAttach(ex)
            End If
            MELRADEX_Msg = "Undefined Msg: " & MsgNumber.ToString

        Finally
            ' Sits in Finally so the English line is logged even when formatting failed after it
            ' was built.
            If Len(MELRADEX_MsgEng) > 0 Then
                If m_cMELRADEX IsNot Nothing AndAlso       ' SureSync LockDown 3.0 and SPIADSync 2.0
                    m_cMELRADEX.cMELRADEXLog.LogIsActive Then  ' SureSync 4.0
                    ' Display every string, even if it is translated, on pre-defined two logs,
                    ' in order to make pairing of translated messages and original English message easier.
                    m_cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEX_MsgEng, True, True)
                End If
            End If
        End Try
    End Function

    Friend Function MELRADEX_MsgToken(ByVal Token As Long, Optional ByVal RaiseError As Boolean = True) As Boolean
        Dim shortToken As Long

        Dim publickeytokenBytes() As Byte = System.Reflection.Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken

        ' AssemblyInfo.vb generates Key Token by bitwise OR.
        For i = 0 To 7
            ' Packs the eight token bytes into one Long, first byte most significant: bytes 01 02
            ' 03 04 05 06 07 08 give &H0102030405060708. A first byte of &H80 or more makes the
            ' Long negative, so Token must be passed as the same signed value. An assembly without
            ' a public key token yields fewer than eight bytes, and indexing throws before any
            ' comparison.
            shortToken = shortToken << 8 Or publickeytokenBytes(i)
        Next

        If shortToken <> Token Then
            If RaiseError Then
                Throw New ApplicationException("Assembly has invalid signature. ")
            Else
                Return False
            End If

        Else
            ' PublicKeyToken has been verified. Now ensure that SkipVerification is not trapped by tweaking registry.
            TrapSkipVerifications()
            Return True
        End If
    End Function

    Private Sub TrapSkipVerifications()
        Dim RegKey As Microsoft.Win32.RegistryKey

        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\StrongName\Verification", False)
        If RegKey Is Nothing OrElse RegKey.SubKeyCount = 0 Then
            If RegKey IsNot Nothing Then
                RegKey.Close()
            End If

        Else
            Dim AssemblyNames As New ArrayList
            For Each name As String In RegKey.GetSubKeyNames
                ' Subkey names have the form "name,token"; only the part before the first comma is
                ' kept and compared, case-sensitively, with the simple names of referenced
                ' assemblies.
                AssemblyNames.Add(name.Split(",")(0))
            Next

            RegKey.Close()

            ' Get a list of the referenced assemblies for this assembly.
            For Each reference As System.Reflection.AssemblyName In System.Reflection.Assembly.GetExecutingAssembly().GetReferencedAssemblies()
                ' If the referenced assemblies has been bypassed...
                If AssemblyNames.Contains(reference.Name) Then
                    Throw New ApplicationException("Skip verification is not allowed on dependent assemblies. ")
                End If
            Next
        End If
    End Sub

    Friend Function MELRADEX_ProductVersion() As String
        Try
            ' GetCallingAssembly reports the caller's product version, not this library's. On
            ' failure the text of message 112 is returned instead.
            Return System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetCallingAssembly.Location()).ProductVersion

        Catch ex As Exception
            ' Uses the field, not cMELRADEX, because the cMELRADEX getter calls this function
            ' while building its default instance and would recurse.
            If m_cMELRADEX IsNot Nothing Then
                m_cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False,
                                     MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, ex, "")
            End If
            Return MELRADEX_Msg(112)
        End Try
    End Function

    Friend Function MELRADEX_AssemblyFileVersion() As String
        Try
            ' Reports the file version of this library's own file. Returns an empty string on
            ' failure.
            Return System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location()).FileVersion

        Catch ex As Exception
            ' Uses the field for the same reason as in MELRADEX_ProductVersion.
            If m_cMELRADEX IsNot Nothing Then
                m_cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False,
                                     MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, ex, "")
            End If
            Return ""
        End Try
    End Function

    Friend Sub MELRADEX_AssertErrAttach(ByVal Exception As Exception,
                                   Optional ByVal Desc As String = "", Optional ByVal Suffix As String = "")
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, False, -1, False,
                           MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, Exception, Suffix)
        ' Immediately report the stack trace of exception in the higher exception handling routine, when the execption is severe.
        If cMELRADEX.MELRADEX_ThreadException.EventSeverity >= MELRADEXCommon.EventSeverity.Event_Fatal Then
            cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads()
        End If
    End Sub

    Friend Sub MELRADEX_AssertNotify(ByVal Exception As Exception,
                                Optional ByVal Desc As String = "", Optional ByVal Suffix As String = "",
                                Optional ByVal OptIcon As Microsoft.VisualBasic.MsgBoxStyle = MsgBoxStyle.Critical)
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, False, -1, False,
                           MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, Exception, Suffix)

        ' Immediately report the stack trace of exception in the higher exception handling routine, when the execption is severe.
        If cMELRADEX.MELRADEX_ThreadException.ErrNumber <> 0 Then
            ' Bug 3335: Do not flush buffered lines immediately, when any other error does not occur.
            cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads()
        End If

        ' Invoke a notification window. This sub does not return until the invoked window closed.
        cMELRADEX.MELRADEX_DebugNotify("", OptIcon, False)
    End Sub

    Friend Property DefaultTransactionTimeout As TimeSpan
        Get
            ' Zero ticks means unset, so assigning a zero TimeSpan restores the default on the
            ' next read: 120 seconds, or 30 minutes in debug mode.
            If m_DefaultTransactionTimeout.Ticks = 0 Then
                ' Not initialized, set a default value.
                m_DefaultTransactionTimeout = New TimeSpan(0, 0, 120)

                ' Reads the field directly, so the read never creates the MELRADEXCommon instance.
                If m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.DebugMode Then
                    m_DefaultTransactionTimeout = New TimeSpan(0, 30, 0)
                End If
            End If
            Return m_DefaultTransactionTimeout
        End Get

        Set(value As TimeSpan)
            m_DefaultTransactionTimeout = value
        End Set
    End Property

    Public ReadOnly Property AppPath As String
        Get
            Return AppPath(cMELRADEX)
        End Get
    End Property

    Public ReadOnly Property AppPath(ByVal clsMELRADEX As MELRADEXCommon) As String
        Get
            ' The cache is shared across all instances. Once it is non-empty, clsMELRADEX is
            ' ignored, and an empty result from MELRADEX_GetAppPath is retried on the next call.
            Static CachedAppPath As String

            If Len(CachedAppPath) = 0 Then
                CachedAppPath = clsMELRADEX.MELRADEX_GetAppPath(True)
                ' Debug mode replaces the installed path with a fixed path chosen by product id,
                ' or by the current directory for other ids.
                If clsMELRADEX.DebugMode Then
                    Select Case clsMELRADEX.MELRADEX_ProductId
                        Case MELRADEXCommon.ProductIds.SyncLockStatus6,
                             MELRADEXCommon.ProductIds.MELRADEXComService6
                            CachedAppPath = "c:\SourceSafe\SyncLockStatus\NextRelease\"

                        Case MELRADEXCommon.ProductIds.SureSync7,
                             MELRADEXCommon.ProductIds.SyncLockStatus7,
                             MELRADEXCommon.ProductIds.MELRADEXComService7,
                             MELRADEXCommon.ProductIds.MigratePro7,
                             MELRADEXCommon.ProductIds.SQLProtect7,
                             MELRADEXCommon.ProductIds.SyncEndpoint7
                            CachedAppPath = "c:\SourceSafe\SureSync 7\NextRelease\"

                        Case MELRADEXCommon.ProductIds.SureSync8,
                             MELRADEXCommon.ProductIds.SyncLockStatus8,
                             MELRADEXCommon.ProductIds.MELRADEXComService8,
                             MELRADEXCommon.ProductIds.MigratePro8,
                             MELRADEXCommon.ProductIds.SQLProtect8,
                             MELRADEXCommon.ProductIds.SyncEndpoint8
                            CachedAppPath = "c:\SourceSafe\SureSync 8\Release\"

                        Case MELRADEXCommon.ProductIds.SureSync9,
                             MELRADEXCommon.ProductIds.SyncLockStatus9,
                             MELRADEXCommon.ProductIds.MELRADEXComService9,
                             MELRADEXCommon.ProductIds.SQLProtect9,
                             MELRADEXCommon.ProductIds.SyncEndpoint9
                            CachedAppPath = "c:\SourceSafe\SureSync 9\Release\"

                        Case MELRADEXCommon.ProductIds.MFTServer,
                             MELRADEXCommon.ProductIds.MFTClient,
                             MELRADEXCommon.ProductIds.MFTHub,
                             MELRADEXCommon.ProductIds.MFTSyncLockStatus
                            CachedAppPath = "c:\SourceSafe\MFT\Release\"

                        Case MELRADEXCommon.ProductIds.MELRADEXSyncWeb
                            CachedAppPath = "c:\SourceSafe\Web\Release\"

                        Case Else
                            If System.IO.Directory.GetCurrentDirectory().Contains("SureSync 8") Then
                                CachedAppPath = "c:\SourceSafe\SureSync 8\Release\"
                            ElseIf System.IO.Directory.GetCurrentDirectory().Contains("SureSync 7") Then
                                CachedAppPath = "c:\SourceSafe\SureSync 7\NextRelease\"
                            End If
                    End Select
                End If
            End If

            Return CachedAppPath
        End Get
    End Property

#End Region

End Module


''' <summary>
''' Causes the calling thread to wait until the given mutex signaled, then releases the mutex. 
''' It is intended to execute a section of common code with mutually exclusive from other threads.
''' </summary>
Public Class MELRADEXMutexWait
    Implements IDisposable

    Private m_Mutex As System.Threading.Mutex
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Blocks until the mutex is owned by this thread. The object must be disposed on the same
    ''' thread, because a Mutex can only be released by its owner.
    ''' </summary>
    Public Sub New(ByVal Mutex As System.Threading.Mutex)
        m_Mutex = Mutex
        m_Mutex.WaitOne()
    End Sub

    ''' <summary>
    ''' Releases the mutex when disposing.
    ''' </summary>
    ''' <param name="disposing">If this value is true, release the mutex. Otherwise, skip that code.</param>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Release the mutex. The other waiting threads are now allowed to execute.
                If m_Mutex IsNot Nothing Then
                    m_Mutex.ReleaseMutex()
                    m_Mutex = Nothing
                End If
            End If
        End If
        ' Marked disposed even when disposing is False, so a later Dispose(True) will not release
        ' the mutex.
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Releases the mutex.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put the above cleanup code in Dispose(ByVal disposing As Boolean) above.
        Me.Dispose(True)
    End Sub

End Class
