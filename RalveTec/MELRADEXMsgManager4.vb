' Provides module-wide helpers: a lazily created MELRADEXCommon instance, lookup of localized text
' from embedded resources (with inserts substituted into numbered messages and the English text
' written to the log when the UI culture is not en-US), a public-key-token check plus a registry
' scan for strong-name skip-verification entries, version readers, error-attach helpers and cached
' defaults for the transaction timeout and application path. Most helpers reach the shared
' instance through cMELRADEX, which builds it on first read. The message and version functions
' read the m_cMELRADEX field directly instead, so they can run before that instance exists.
' Message lookup depends on TextResourceMgr, which keeps the result of its first search until a
' forced re-initialization.
Imports System.Collections.Concurrent
Imports DorleTra
Imports System.Drawing.Printing
Imports ZendaTec

Module MELRADEXMsgManager4

    ' Strong name private key for MELRADEXServiceBus assembly
    '   sn.exe -k MELRADEXServiceBusKey.snk
    '   sn -pc MELRADEXServiceBusKey.snk  MELRADEXServiceBusPKey.snk
    '   sn -t MELRADEXServiceBusPKey.snk

    Private m_cMELRADEX As DorleTra.MELRADEXCommon = Nothing
    ''' <summary>
    ''' Lazily created shared MELRADEXCommon: the first read builds an instance with ProductIds.None
    ''' and the module's version strings, and every later read returns that same instance.
    ''' </summary>
    Friend Property cMELRADEX() As MELRADEXCommon
        Get
            If m_cMELRADEX Is Nothing Then
                'Copy this line of code to all entry points of your module
                ' You can also provide a MELRADEXMsgManager4a.vb file and call this routine from a module Constructor.
                m_cMELRADEX = New MELRADEXCommon("MELRADEX",
                                       MELRADEXCommon.ProductIds.None,
                                       MELRADEX_ProductVersion,
                                       MELRADEX_AssemblyFileVersion,
                                       False)
            End If
            Return m_cMELRADEX
        End Get
        Set(value As MELRADEXCommon)
            ' Assigning Nothing always clears the instance, so the next read builds a fresh one. A
            ' non-Nothing value is stored only while no instance exists. Assigning the current
            ' instance again does nothing, and assigning a different one is logged with a stack
            ' trace and ignored.
            If value Is Nothing OrElse m_cMELRADEX Is Nothing Then
                m_cMELRADEX = value
            ElseIf value IsNot m_cMELRADEX Then
                m_cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Attempt to change instance of MELRADEXCommon " &
                                                       "from Instance" & "={0} to {1} ignored. ",
                                                       m_cMELRADEX.InstanceId.ToString, value.InstanceId.ToString) & Environment.NewLine &
                                    MELRADEXCommon.StackTrace(True, 1),
                                        True, True)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Lets callers test for the shared instance without the cMELRADEX getter's side effect of
    ''' creating it.
    ''' </summary>
    Friend ReadOnly Property IsMELRADEXCommonInitialized() As Boolean
        Get
            Return m_cMELRADEX IsNot Nothing
        End Get
    End Property

    'Resxtext manager code ---------------------------------
    Private m_TextResourceMgr As System.Resources.ResourceManager
    ''' <summary>
    ''' Lock object that serializes the resource-manager search and the reads of the Static Once
    ''' flag.
    ''' </summary>
    Private m_LockTextResourceMgr As Object = New Object
    ''' <summary>
    ''' The first call searches the manifest resources and caches the result, even when that result
    ''' is Nothing. Later calls return the cache without searching again. ForceInit clears the cache
    ''' and repeats the search, so a failed first attempt can be retried.
    ''' </summary>
    Friend ReadOnly Property TextResourceMgr(Optional ByVal ForceInit As Boolean = False) As System.Resources.ResourceManager
        Get
            SyncLock m_LockTextResourceMgr
                ' don't try every time if failed first attempt to get manager.
                Static Once As Boolean
                ' Once stays True for the rest of the process once set, so only ForceInit can
                ' start a new search.
                If Once Then
                    If ForceInit Then
                        m_TextResourceMgr = Nothing
                    Else
                        Return m_TextResourceMgr
                    End If
                End If
                Once = True
                If m_TextResourceMgr Is Nothing Then
                    ' the name of this file will be something like RalveTec.MELRADEXText.resources
                    For Each resLink As String In System.Reflection.Assembly.GetCallingAssembly().GetManifestResourceNames()
                        ' The match ignores case because the name is lowered first. The first name
                        ' ending in ".spitext.resources" is used and any others are ignored.
                        If resLink.ToLower.EndsWith(".spitext.resources") Then
                            ' Removing the last 10 characters drops the ".resources" suffix,
                            ' because ResourceManager expects the base name. For example,
                            ' "X.SpiText.resources" becomes "X.SpiText".
                            m_TextResourceMgr = New System.Resources.ResourceManager(resLink.Substring(0, resLink.Length - 10), System.Reflection.Assembly.GetCallingAssembly())
                            Exit For
                        End If
                    Next
                End If
            End SyncLock
            MELRADEX_Msg("xlxll")
            Return m_TextResourceMgr
        End Get
    End Property

    ''' <summary>
    ''' Starts True, but the getter below forces it to False whenever no resource manager can be
    ''' obtained.
    ''' </summary>
    Private m_MELRADEX_MsgEnabled As Boolean = True
    Friend Property MELRADEX_MsgEnabled() As Boolean
        Get
            ' A missing resource manager overrides any True set earlier, so a caller cannot
            ' re-enable messages without resources.
            If TextResourceMgr() Is Nothing Then m_MELRADEX_MsgEnabled = False
            Return m_MELRADEX_MsgEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_MELRADEX_MsgEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Culture used for two things: its name is compared with the display culture, and it supplies
    ''' the English text copied into the log.
    ''' </summary>
    Private m_EnglishCultureInfo As New System.Globalization.CultureInfo("en-US")

    ''' <summary>
    ''' Looks up Key in the current UI culture. A missing key yields "Undefined Msg: " plus the key
    ''' instead of Nothing, so callers always get a string.
    ''' </summary>
    Friend Function MELRADEX_Msg(ByVal Key As String) As String
        Try
            MELRADEX_Msg = TextResourceMgr().GetString(Key)
            ' Under a non-English UI culture with an active log, the English wording is logged
            ' beside the localized one so log readers see a common language.
            If MELRADEX_Msg Is Nothing Then
                Return "Undefined Msg: " & Key
            ElseIf System.Globalization.CultureInfo.CurrentUICulture.Name <> m_EnglishCultureInfo.Name AndAlso
                m_cMELRADEX IsNot Nothing AndAlso
                m_cMELRADEX.cMELRADEXLog.LogIsActive Then
                m_cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " & Key & "=" & TextResourceMgr().GetString(Key, m_EnglishCultureInfo),
                               True, True)
            End If
        Catch ex As System.Resources.MissingManifestResourceException
            ' cMELRADEX would create the common instance on first use; the guard keeps a failed
            ' lookup from triggering that construction.
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            ' A missing manifest resource also turns messages off for later callers through
            ' MELRADEX_MsgEnabled.
            MELRADEX_MsgEnabled = False
            Return "Undefined Msg: " & Key
        Catch ex As Exception
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            Return "Undefined Msg: " & Key
        End Try
    End Function

    ''' <summary>
    ''' Same as the Key overload, except the lookup and the English-logging test use the given
    ''' culture instead of CurrentUICulture.
    ''' </summary>
    Friend Function MELRADEX_Msg(ByVal Key As String, ByVal CultureInfo As System.Globalization.CultureInfo) As String
        Try
            MELRADEX_Msg = TextResourceMgr().GetString(Key, CultureInfo)
            If MELRADEX_Msg Is Nothing Then
                Return "Undefined Msg: " & Key
            ElseIf CultureInfo.Name <> m_EnglishCultureInfo.Name AndAlso
                m_cMELRADEX IsNot Nothing AndAlso
                m_cMELRADEX.cMELRADEXLog.LogIsActive Then
                m_cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " & Key & "=" & TextResourceMgr().GetString(Key, m_EnglishCultureInfo),
                               True, True)
            End If
        Catch ex As System.Resources.MissingManifestResourceException
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            MELRADEX_MsgEnabled = False
            Return "Undefined Msg: " & Key
        Catch ex As Exception
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            Return "Undefined Msg: " & Key
        End Try
    End Function

    ' MELRADEX_Msg( MsgNumber, insert1, insert2, ..., insertN)
    Friend Function MELRADEX_Msg(ByVal MsgNumber As Integer,
                            ByVal ParamArray Inserts() As String) As String
        ' Holds the English log line only under a non-English UI culture. The Finally block writes
        ' it out when it is non-empty.
        Dim MsgText As String = ""
        ' The FormatException branch falls through, so the function returns whatever MELRADEX_Msg
        ' holds at that point.
        MELRADEX_Msg = "" ' make compiler happy
        Try
            ' Numbered messages are stored under the decimal text of the number, so message 112 is
            ' read with key "112".
            MELRADEX_Msg = TextResourceMgr().GetString(MsgNumber.ToString)
            If MELRADEX_Msg Is Nothing Then
                MELRADEX_Msg = "Undefined Msg: " & MsgNumber.ToString
            ElseIf System.Globalization.CultureInfo.CurrentUICulture.Name <> m_EnglishCultureInfo.Name Then
                ' This line is built even when logging is off. Whether it is written is decided in
                ' Finally.
                MsgText = "MELRADEX_Msg " & MsgNumber.ToString & "=" & TextResourceMgr().GetString(MsgNumber.ToString, m_EnglishCultureInfo)
            End If
            If Inserts.Length > 0 Then
                ' Text containing "{" is treated as a format string. Otherwise the inserts are
                ' appended with spaces. For example, "Copied {0} files" with "5" gives "Copied 5
                ' files", while "Done" with "a","b" gives "Done a b". An undefined message has no
                ' brace, so its inserts are appended the same way.
                If MELRADEX_Msg.IndexOf("{"c) >= 0 Then
                    MELRADEX_Msg = String.Format(MELRADEX_Msg, Inserts)
                    If Len(MsgText) > 0 Then MsgText = String.Format(MsgText, Inserts)
                Else
                    MELRADEX_Msg &= " " & Join(Inserts, " ")
                    If Len(MsgText) > 0 Then MsgText &= " " & Join(Inserts, " ")
                End If
            End If
        Catch ex As FormatException
            ' Fallback for a format string that String.Format rejects. Each insert replaces its
            ' own {n} token literally, and an insert whose token is absent is appended at the end.
            ' For example, "{0} of {2}" with "x","y" gives "x of {2} y".
            Dim CurIndex As Integer = 0
            Dim TrailingInserts As String = ""
            Dim MsgTextTrailingInserts As String = ""
            Dim NewMsg As String
            For Each Insert As String In Inserts
                NewMsg = Replace(MELRADEX_Msg, "{" & CurIndex & "}", Insert)
                If NewMsg = MELRADEX_Msg Then
                    TrailingInserts &= " " & Insert
                Else
                    MELRADEX_Msg = NewMsg
                End If
                ' The English log text receives the same placeholder treatment so both versions
                ' stay aligned.
                If Len(MsgText) > 0 Then
                    NewMsg = Replace(MsgText, "{" & CurIndex & "}", Insert)
                    If NewMsg = MsgText Then
                        MsgTextTrailingInserts &= " " & Insert
                    Else
                        MsgText = NewMsg
                    End If
                End If
                CurIndex += 1
            Next
            MELRADEX_Msg &= TrailingInserts
            If Len(MsgText) > 0 Then MsgText &= MsgTextTrailingInserts
        Catch ex As System.Resources.MissingManifestResourceException
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            MELRADEX_MsgEnabled = False
            Return "Undefined Msg: " & MsgNumber.ToString
        Catch ex As Exception
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            Return "Undefined Msg: " & MsgNumber.ToString
        Finally
            ' Finally also runs on the early Returns in the catch blocks, but MsgText is only
            ' filled inside Try, so those paths log nothing extra.
            If Len(MsgText) > 0 AndAlso m_cMELRADEX IsNot Nothing AndAlso
                        m_cMELRADEX.cMELRADEXLog.LogIsActive Then
                m_cMELRADEX.cMELRADEXLog.InsertMsg(MsgText,
                               True, True)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Packs the executing assembly's eight-byte public key token into a Long, with the first byte
    ''' most significant, and compares it with Token. For example, bytes 01 02 03 04 05 06 07 08
    ''' give &amp;H0102030405060708.
    ''' </summary>
    Friend Function MELRADEX_MsgToken(ByVal Token As Long, Optional ByVal RaiseError As Boolean = True) As Boolean
        Dim PublicKeyToken As Byte() = System.Reflection.Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken()
        Dim PublicKeyTokenLong As Long
        For ByteIndex As Integer = 0 To 7
            ' A first byte of &H80 or more makes the Long negative, so Token must be given as the
            ' same signed value.
            PublicKeyTokenLong = (PublicKeyTokenLong << 8) Or PublicKeyToken(ByteIndex)
        Next
        If PublicKeyTokenLong <> Token Then
            ' With RaiseError False, a mismatch returns False and the registry scan below is not
            ' run.
            If RaiseError Then Throw New ApplicationException("Assembly has invalid signature. ") Else Return False
        End If
        ' Only a matching token reaches the skip-verification scan.
        TrapSkipVerifications()
        Return True
    End Function

    ''' <summary>
    ''' Reads the machine-wide strong-name verification-skip list and throws when any assembly
    ''' referenced by this one appears in it. Entries are compared by the part before the first
    ''' comma, because the subkey names may carry extra fields after the simple name.
    ''' </summary>
    Private Sub TrapSkipVerifications()
        ' The code below looks for any skip verification entries in registry.
        'would have used WildCardToRegEx, but this product does not load arbitrary assemblies. 
        'would have to look for dependent assembly names to be consistent (when deserializing melradex config,
        '  and maybe loading other types of events.
        Dim SkipVerificationKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\StrongName\Verification", False)
        If SkipVerificationKey IsNot Nothing AndAlso
            SkipVerificationKey.SubKeyCount > 0 Then
            Dim Names As New ArrayList
            For Each KeyName As String In SkipVerificationKey.GetSubKeyNames()
                Names.Add(KeyName.Split(","c)(0))
            Next
            ' The key is closed before the reference loop, so it is released even when the loop
            ' throws.
            SkipVerificationKey.Close()
            For Each AssemblyItem As System.Reflection.AssemblyName In System.Reflection.Assembly.GetExecutingAssembly().GetReferencedAssemblies()
                If Names.Contains(AssemblyItem.Name) Then
                    Throw New ApplicationException("Skip verification is not allowed on dependent assemblies. ")
                End If
            Next
        ElseIf SkipVerificationKey IsNot Nothing Then
            SkipVerificationKey.Close()
        End If

    End Sub

    ''' <summary>
    ''' Returns the version # of current module.
    ''' Only works in an executable assembly.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function MELRADEX_ProductVersion() As String
        ' Reads ProductVersion from the file of the assembly that called this function.
        Try
            Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetCallingAssembly.Location).ProductVersion
        Catch ex As Exception
            ' Uses the field, not cMELRADEX, because cMELRADEX's constructor calls this function;
            ' going through the property here could recurse.
            If m_cMELRADEX IsNot Nothing Then m_cMELRADEX.MELRADEX_ErrAttach(0, , True, , , , , , ex)
            ' On failure, returns the text of message 112 instead of a version number.
            Return MELRADEX_Msg(112)
        End Try
    End Function

    ''' <summary>
    ''' Returns the file version # of where this function resides
    ''' </summary>
    ''' <returns></returns>
    Friend Function MELRADEX_AssemblyFileVersion() As String
        Try
            ' Unlike MELRADEX_ProductVersion, this reads the file of the assembly that contains
            ' this module. It returns an empty string on failure.
            Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
        Catch ex As Exception
            If m_cMELRADEX IsNot Nothing Then m_cMELRADEX.MELRADEX_ErrAttach(0, , True, , , , , , ex)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Attaches the exception to the shared instance, which is created if needed because this goes
    ''' through cMELRADEX. The buffered log lines of all threads are flushed when the recorded
    ''' severity is 50 or more.
    ''' </summary>
    Friend Sub MELRADEX_AssertErrAttach(ByVal Exception As Exception,
                                   Optional ByVal Desc As String = "",
                                   Optional ByVal Suffix As String = "")
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, , , , , , Exception, Suffix)
        If cMELRADEX.MELRADEX_ThreadException.EventSeverity >= 50 Then
            'rare, but appears log hasn't been flushed yet.
            cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads()
        End If
    End Sub

    ''' <summary>
    ''' Records the exception like MELRADEX_AssertErrAttach, but flushes on any non-zero error
    ''' number rather than on severity. It then calls MELRADEX_DebugNotify with the chosen icon.
    ''' </summary>
    Friend Sub MELRADEX_AssertNotify(ByVal Exception As Exception,
                                   Optional ByVal Desc As String = "",
                                   Optional ByVal Suffix As String = "",
                                   Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, , , , , , Exception, Suffix)
        If cMELRADEX.MELRADEX_ThreadException.ErrNumber <> 0 Then
            'rare, but appears log hasn't been flushed yet.
            cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads()
        End If
        cMELRADEX.MELRADEX_DebugNotify(, OptIcon)
    End Sub


    ''' <summary>
    ''' A zero TimeSpan means the timeout is unset. The getter replaces it on first read.
    ''' </summary>
    Private m_DefaultTransactionTimeout As TimeSpan = New TimeSpan(0)
    Friend Property DefaultTransactionTimeout As TimeSpan
        Get
            ' An unset value becomes 120 seconds, or 30 minutes when the shared instance exists
            ' and is in debug mode. The choice is cached, so later DebugMode changes have no
            ' effect unless zero is assigned again.
            If m_DefaultTransactionTimeout.Ticks = 0 Then
                m_DefaultTransactionTimeout = New TimeSpan(0, 0, 120)
                If m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.DebugMode Then m_DefaultTransactionTimeout = New TimeSpan(0, 30, 0)
            End If
            Return m_DefaultTransactionTimeout
        End Get
        Set(value As TimeSpan)
            m_DefaultTransactionTimeout = value
        End Set
    End Property

    Public ReadOnly Property AppPath() As String
        Get
            ' Going through cMELRADEX creates the common instance if it does not exist yet.
            Return AppPath(cMELRADEX)
        End Get
    End Property

    ''' <summary>
    ''' Cache for AppPath. It is empty until the first successful computation.
    ''' </summary>
    Private m_AppPath As String
    Public ReadOnly Property AppPath(ByVal clsMELRADEX As MELRADEXCommon) As String
        Get
            ' Computed once; later calls return the cached path even when given a different
            ' MELRADEXCommon.
            If Len(m_AppPath) = 0 Then
                m_AppPath = clsMELRADEX.MELRADEX_GetAppPath()
                ' In debug mode, the installed path is replaced by a fixed development folder
                ' chosen from the product id.
                If clsMELRADEX.DebugMode Then
                    Select Case clsMELRADEX.MELRADEX_ProductId
                        Case MELRADEXCommon.ProductIds.SyncLockStatus6, MELRADEXCommon.ProductIds.MELRADEXComService6
                            m_AppPath = "c:\SourceSafe\SyncLockStatus\NextRelease\"
                        Case MELRADEXCommon.ProductIds.SureSync7, MELRADEXCommon.ProductIds.SyncLockStatus7, MELRADEXCommon.ProductIds.MELRADEXComService7, MELRADEXCommon.ProductIds.MigratePro7, MELRADEXCommon.ProductIds.SQLProtect7, MELRADEXCommon.ProductIds.SyncEndpoint7
                            m_AppPath = "c:\SourceSafe\SureSync 7\NextRelease\"
                        Case MELRADEXCommon.ProductIds.SureSync8, MELRADEXCommon.ProductIds.SyncLockStatus8, MELRADEXCommon.ProductIds.MELRADEXComService8, MELRADEXCommon.ProductIds.MigratePro8, MELRADEXCommon.ProductIds.SQLProtect8, MELRADEXCommon.ProductIds.SyncEndpoint8
                            m_AppPath = "c:\SourceSafe\SureSync 8\Release\"
                        Case MELRADEXCommon.ProductIds.SureSync9, MELRADEXCommon.ProductIds.SyncLockStatus9, MELRADEXCommon.ProductIds.MELRADEXComService9, MELRADEXCommon.ProductIds.SQLProtect9, MELRADEXCommon.ProductIds.SyncEndpoint9
                            m_AppPath = "c:\SourceSafe\SureSync 9\Release\"
                        Case MELRADEXCommon.ProductIds.MFTServer, MELRADEXCommon.ProductIds.MFTClient, MELRADEXCommon.ProductIds.MFTHub, MELRADEXCommon.ProductIds.MFTSyncLockStatus
                            m_AppPath = "c:\SourceSafe\MFT\Release\"
                        Case MELRADEXCommon.ProductIds.MELRADEXSyncWeb
                            m_AppPath = "c:\SourceSafe\Web\Release\"
                        ' Products not listed above fall back to matching the current directory.
                        ' When neither folder name matches, the path from MELRADEX_GetAppPath is
                        ' kept.
                        Case Else
                            If System.IO.Directory.GetCurrentDirectory.Contains("SureSync 8") Then
                                m_AppPath = "c:\SourceSafe\SureSync 8\Release\"
                            ElseIf System.IO.Directory.GetCurrentDirectory.Contains("SureSync 7") Then
                                m_AppPath = "c:\SourceSafe\SureSync 7\NextRelease\"
                            End If
                    End Select
                End If
            End If
            ' If MELRADEX_GetAppPath returned an empty string and no debug override applied, the
            ' next call computes the path again.
            Return m_AppPath
        End Get
    End Property

End Module
