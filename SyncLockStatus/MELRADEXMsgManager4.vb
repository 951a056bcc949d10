' Shared plumbing for the application: one process-wide MELRADEXCommon instance for logging and
' error reporting, localized message lookup from an embedded resource, an assembly signature
' check, version strings, a default transaction timeout and the application path. Message lookups
' go through TextResourceMgr, which finds the resource once under a lock and caches it; lookup
' failures come back as "Undefined Msg: key" text rather than exceptions. Error paths test
' m_cMELRADEX or IsMELRADEXCommonInitialized instead of reading cMELRADEX, because reading that
' property builds a fallback instance whose construction calls the version and message functions
' here.
Option Strict On
Option Infer Off

Imports Microsoft.Win32
Imports DorleTra

Module MELRADEXMsgManager4

  Private m_cMELRADEX As MELRADEXCommon = Nothing
  Private m_LockTextResourceMgr As New Object 'used solely for locking
  Private m_TextResourceMgr As System.Resources.ResourceManager
  Private m_MELRADEX_MsgEnabled As Boolean = True
  Private m_EnglishCultureInfo As New System.Globalization.CultureInfo("en-US")
  ''' <summary>
  ''' Zero ticks means not yet chosen; DefaultTransactionTimeout fills it on first read.
  ''' </summary>
  Private m_DefaultTransactionTimeout As New TimeSpan(0)

  Friend Property cMELRADEX() As MELRADEXCommon
    Get
      ' The fallback instance is built on first read. Its constructor arguments call
      ' MELRADEX_ProductVersion and MELRADEX_AssemblyFileVersion, which is why those read
      ' m_cMELRADEX directly.
      If (m_cMELRADEX Is Nothing) Then
        'This should not happen in a client app. Only for backwards compatibility with applications that have not been converted to clsMELRADEX=cMELRADEX
        m_cMELRADEX = New MELRADEXCommon("MELRADEX", MELRADEXCommon.ProductIds.None, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion(), False, MELRADEXCommon.MELRADEXProgramIds.Unknown)
      End If
      Return m_cMELRADEX
    End Get
    Set(value As MELRADEXCommon)
      ' The first assigned instance wins. Nothing clears it so the next value is accepted, the
      ' same instance again does nothing, and a different instance is only logged with a stack
      ' trace.
      If value Is Nothing OrElse m_cMELRADEX Is Nothing Then
        m_cMELRADEX = value
      ElseIf value IsNot m_cMELRADEX Then
        m_cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Attempt to change instance of MELRADEXCommon from Instance={0} to {1} ignored. ", m_cMELRADEX.InstanceId.ToString, value.InstanceId.ToString) & Environment.NewLine &
                                 MELRADEXCommon.StackTrace(True, 1), True, True)
      End If
    End Set
  End Property

  Friend ReadOnly Property IsMELRADEXCommonInitialized() As Boolean
    Get
      ' Reads the field directly so that checking does not build the fallback instance in
      ' cMELRADEX.
      Return (m_cMELRADEX IsNot Nothing)
    End Get
  End Property

  Friend ReadOnly Property TextResourceMgr(Optional ForceInit As Boolean = False) As System.Resources.ResourceManager
    Get
      SyncLock (m_LockTextResourceMgr)
        ' WasInitialized is set before the lookup below, so the nested call through MELRADEX_Msg
        ' returns the cached manager instead of scanning again.
        Static WasInitialized As Boolean
        If WasInitialized Then
          ' ForceInit clears the cached manager and falls through to rescan the resources.
          If ForceInit Then
            m_TextResourceMgr = Nothing
          Else
            Return m_TextResourceMgr
          End If
        End If
        WasInitialized = True
        If m_TextResourceMgr Is Nothing Then
          ' Scans the resources of the assembly that called this getter. The suffix test ignores
          ' case, the first match wins, and with no match the manager stays Nothing.
          For Each Resource As String In System.Reflection.Assembly.GetCallingAssembly.GetManifestResourceNames
            If Resource.ToLower.EndsWith(".spitext.resources") Then
              ' Trims the 10 characters of ".resources" to get the base name, for example
              ' "App.MELRADEXText.resources" becomes "App.MELRADEXText".
              m_TextResourceMgr = New System.Resources.ResourceManager(Resource.Substring(0, Resource.Length - 10), System.Reflection.Assembly.GetCallingAssembly)
              Exit For
            End If
          Next
        End If
      End SyncLock
      ' Runs only on first or forced initialization, since cached reads return inside the lock. If
      ' the manager is Nothing, the nested GetString fails inside MELRADEX_Msg and comes back as
      ' Undefined Msg text instead of being thrown.
      MELRADEX_Msg("xlxll")
      Return m_TextResourceMgr
    End Get
  End Property

  Friend Property MELRADEX_MsgEnabled() As Boolean
    Get
      ' Reading this triggers resource discovery; if no resource is found, messages stay disabled
      ' until set back to True.
      If TextResourceMgr() Is Nothing Then
        m_MELRADEX_MsgEnabled = False
      End If
      Return m_MELRADEX_MsgEnabled
    End Get
    Set(value As Boolean)
      m_MELRADEX_MsgEnabled = value
    End Set
  End Property

  Friend Function MELRADEX_Msg(Key As String) As String
    Try
    MELRADEX_Msg = TextResourceMgr.GetString(Key)
    ' GetString returns Nothing for an absent key, so key "Foo" yields "Undefined Msg: Foo".
    If MELRADEX_Msg Is Nothing Then
      MELRADEX_Msg = "Undefined Msg: " & Key
    ElseIf Globalization.CultureInfo.CurrentUICulture.Name <> m_EnglishCultureInfo.Name AndAlso m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then
      m_cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " & Key & "=" & TextResourceMgr.GetString(Key, m_EnglishCultureInfo), True, True)
    End If
    Catch Except As System.Resources.MissingManifestResourceException
      If (IsMELRADEXCommonInitialized) Then MELRADEX_AssertErrAttach(Except)
      ' A missing resource file turns messages off through the setter, which leaves the cached
      ' manager untouched.
      MELRADEX_MsgEnabled = False
      MELRADEX_Msg = "Undefined Msg: " & Key
    Catch ex As Exception
      If (IsMELRADEXCommonInitialized) Then MELRADEX_AssertErrAttach(ex)
      MELRADEX_Msg = "Undefined Msg: " & Key
    End Try
  End Function

  Friend Function MELRADEX_Msg(Key As String, CultureInfo As System.Globalization.CultureInfo) As String
    Try
    ' Here the caller's culture, not the UI culture, decides both the text returned and whether
    ' the English text is logged.
    MELRADEX_Msg = TextResourceMgr.GetString(Key, CultureInfo)
    If MELRADEX_Msg Is Nothing Then
      MELRADEX_Msg = "Undefined Msg: " & Key
    ElseIf (CultureInfo.Name <> m_EnglishCultureInfo.Name AndAlso m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive) Then
      m_cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " & Key & "=" & TextResourceMgr.GetString(Key, m_EnglishCultureInfo), True, True)
    End If
    Catch Except As System.Resources.MissingManifestResourceException
      If (IsMELRADEXCommonInitialized) Then MELRADEX_AssertErrAttach(Except)
      MELRADEX_MsgEnabled = False
      MELRADEX_Msg = "Undefined Msg: " & Key
    Catch ex As Exception
      If (IsMELRADEXCommonInitialized) Then MELRADEX_AssertErrAttach(ex)
      MELRADEX_Msg = "Undefined Msg: " & Key
    End Try
  End Function

  Friend Function MELRADEX_Msg(MsgNumber As Integer, ParamArray Inserts() As String) As String
    Dim EnglishMsg As String = ""
    Dim Msg As String = ""
    Try
    ' The number's decimal text is the resource key, so 112 looks up "112".
    Msg = TextResourceMgr.GetString(MsgNumber.ToString)
    If Msg Is Nothing Then
      Msg = "Undefined Msg: " & MsgNumber.ToString
    ElseIf Globalization.CultureInfo.CurrentUICulture.Name <> m_EnglishCultureInfo.Name Then
      ' EnglishMsg already carries the log prefix, so the inserts below are formatted into the
      ' prefixed string.
      EnglishMsg = "MELRADEX_Msg " & MsgNumber.ToString & "=" & TextResourceMgr.GetString(MsgNumber.ToString, m_EnglishCultureInfo)
    End If

    If Inserts.Length > 0 Then
      ' Text containing a brace is formatted with the inserts, e.g. "Copied {0} of {1}" with
      ' "3","5" gives "Copied 3 of 5". Text without a brace gets the inserts appended with spaces,
      ' e.g. "Done" with "a","b" gives "Done a b".
      If Msg.IndexOf("{"c) >= 0 Then
        Msg = String.Format(Msg, Inserts)
        If Len(EnglishMsg) > 0 Then
          EnglishMsg = String.Format(EnglishMsg, Inserts)
        End If
      Else
        Msg &= " " & Join(Inserts, " ")
        If Len(EnglishMsg) > 0 Then
          EnglishMsg &= " " & Join(Inserts, " ")
        End If
      End If
    End If

    Catch FormatEx As FormatException
      Dim NumericInsert As Integer = 0
      Dim SuffixMsg As String = ""
      Dim EnglishSuffixMsg As String = ""
      Dim NewMsg As String
      ' Fallback when String.Format rejects the text: each insert replaces its own numbered
      ' placeholder, and an insert with no placeholder is appended at the end. For "Size {0} {x"
      ' with "7","9", the result is "Size 7 {x 9".
      For Each Insert As String In Inserts
        NewMsg = Replace(Msg, "{" & NumericInsert & "}", Insert)
        If NewMsg = Msg Then
          SuffixMsg &= " " & Insert
        Else
          Msg = NewMsg
        End If
        If Len(EnglishMsg) > 0 Then
          NewMsg = Replace(EnglishMsg, "{" & NumericInsert & "}", Insert)
          If NewMsg = EnglishMsg Then
            EnglishSuffixMsg &= " " & Insert
          Else
            EnglishMsg = NewMsg
          End If
        End If
        NumericInsert += 1
      Next
      Msg &= SuffixMsg
      If Len(EnglishMsg) > 0 Then
        EnglishMsg &= EnglishSuffixMsg
      End If
    Catch Except As System.Resources.MissingManifestResourceException
      If (IsMELRADEXCommonInitialized) Then MELRADEX_AssertErrAttach(Except)
      MELRADEX_MsgEnabled = False
      Return "Undefined Msg: " & MsgNumber.ToString
    Catch Ex As Exception
      If (IsMELRADEXCommonInitialized) Then MELRADEX_AssertErrAttach(Ex)
      Return "Undefined Msg: " & MsgNumber.ToString
    Finally
      ' Runs on every exit path, including the early returns in the Catch blocks above.
      If Len(EnglishMsg) > 0 AndAlso m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then
        m_cMELRADEX.cMELRADEXLog.InsertMsg(EnglishMsg, True, True)
      End If
    End Try
    MELRADEX_Msg = Msg
  End Function

  Friend Function MELRADEX_MsgToken(Token As Long, Optional RaiseError As Boolean = True) As Boolean
    Dim AssemblyToken As Long
    Dim VerifyToken() As Byte
    Dim VerifyNum As Integer

    ' Packs the eight bytes of this assembly's public key token into a Long, first byte highest:
    ' bytes 00 00 00 00 00 00 01 02 give 258. Token is compared in that same packed form.
    VerifyToken = Reflection.Assembly.GetExecutingAssembly.GetName.GetPublicKeyToken()
    AssemblyToken = 0
    For VerifyNum = 0 To 7
      AssemblyToken = AssemblyToken << 8 Or CLng(VerifyToken(VerifyNum))
    Next

    ' On a mismatch the function throws unless RaiseError is False, in which case it returns
    ' False. Only a match goes on to the skip-verification check, which can itself throw.
    If AssemblyToken <> Token Then
      If RaiseError Then
        Throw New ApplicationException("Assembly has invalid signature. ")
      Else
        MELRADEX_MsgToken = False
      End If
    Else
      TrapSkipVerifications()
      MELRADEX_MsgToken = True
    End If
  End Function

  Private Sub TrapSkipVerifications()
    Dim Assemblies As ArrayList
    Dim Assembly As String
    Dim AssemblyParts() As String
    Dim Assembly_Reference() As System.Reflection.AssemblyName

    ' Subkeys here list assemblies exempted from strong-name verification, each named as the
    ' assembly name, a comma and further parts; only the text before the first comma is kept.
    Dim VerificationsKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\StrongName\Verification", False)
    If VerificationsKey IsNot Nothing AndAlso VerificationsKey.SubKeyCount <> 0 Then
      Assemblies = New ArrayList
      For Each Assembly In VerificationsKey.GetSubKeyNames
        AssemblyParts = Assembly.Split(","c)
        Assemblies.Add(AssemblyParts(0))
      Next
      VerificationsKey.Close()

      Assembly_Reference = Reflection.Assembly.GetExecutingAssembly.GetReferencedAssemblies
      For Each Assembly_Ref As System.Reflection.AssemblyName In Assembly_Reference
        ' ArrayList.Contains uses case-sensitive string equality, so a referenced assembly matches
        ' only when its name equals an entry exactly.
        If Assemblies.Contains(Assembly_Ref.Name) Then
          Throw New ApplicationException("Skip verification is not allowed on dependent assemblies. ")
        End If
      Next
    ElseIf VerificationsKey IsNot Nothing Then
      VerificationsKey.Close()
    End If
  End Sub

  Friend Function MELRADEX_ProductVersion() As String
    Try
      ' Reads the file of the assembly that called this function; on failure, message 112 is
      ' returned instead.
      MELRADEX_ProductVersion = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetCallingAssembly().Location).ProductVersion
    Catch ex As Exception
      ' Reads m_cMELRADEX rather than cMELRADEX, because the cMELRADEX getter calls this while it
      ' builds the instance.
      If (Not m_cMELRADEX Is Nothing) Then m_cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, ex, "")
      MELRADEX_ProductVersion = MELRADEX_Msg(112)
    End Try
  End Function

  Friend Function MELRADEX_AssemblyFileVersion() As String
    Try
      ' Unlike MELRADEX_ProductVersion, this reads the file version of this module's own assembly,
      ' and returns an empty string on failure.
      MELRADEX_AssemblyFileVersion = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileVersion
    Catch ex As Exception
      If (Not m_cMELRADEX Is Nothing) Then m_cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, ex, "")
      MELRADEX_AssemblyFileVersion = ""
    End Try
  End Function

  Friend Sub MELRADEX_AssertErrAttach(Exception As Exception, Optional Desc As String = "", Optional Suffix As String = "")
    cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, False, -1, False, MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, Exception, Suffix)
    ' Buffered log lines on all threads are flushed only when the recorded exception reaches
    ' Event_Exception severity.
    If cMELRADEX.MELRADEX_ThreadException.EventSeverity >= MELRADEXCommon.EventSeverity.Event_Exception Then
      cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads()
    End If
  End Sub

  Friend Sub MELRADEX_AssertNotify(Exception As Exception, Optional Desc As String = "", Optional Suffix As String = "", Optional OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)
    cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, False, -1, False, MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory.None, Exception, Suffix)
    ' Flushes when the thread's recorded error number is nonzero, then shows the notification with
    ' the given icon.
    If cMELRADEX.MELRADEX_ThreadException.ErrNumber <> 0 Then
      cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads()
    End If
    cMELRADEX.MELRADEX_DebugNotify("", OptIcon, False)
  End Sub

  Friend Property DefaultTransactionTimeout() As Timespan
    Get
      ' Chosen on first read: 2 minutes, or 30 minutes when an initialized instance is in debug
      ' mode. Setting zero makes the next read choose again.
      If m_DefaultTransactionTimeout.ticks = 0 Then
        m_DefaultTransactionTimeout = New System.TimeSpan(0, 0, 120) '2 minutes

        If m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.DebugMode Then
          m_DefaultTransactionTimeout = New System.TimeSpan(0, 30, 0) '30 minutes
        End If
      End If
      Return m_DefaultTransactionTimeout
    End Get
    Set(value As System.TimeSpan)
      m_DefaultTransactionTimeout = value
    End Set
  End Property

  Public ReadOnly Property AppPath() As String
    Get
      Return AppPath(cMELRADEX)
    End Get
  End Property

  '  Get application path (default is what MELRADEXMsgManager is running in)
  Public ReadOnly Property AppPath(clsMELRADEX As MELRADEXCommon) As String
    Get
      ' This static cache is shared by every call, so the instance passed on the first call
      ' decides the path for all later calls. An empty result is retried on the next call.
      Static m_MELRADEX_AppPath As String
      If Len(m_MELRADEX_AppPath) = 0 Then

        m_MELRADEX_AppPath = clsMELRADEX.MELRADEX_GetAppPath(True)

        ' In debug mode the path is replaced by a fixed source-tree folder picked by product id.
        ' For other ids the current directory name is checked, and if it matches neither pattern
        ' the MELRADEX_GetAppPath result is kept.
        If clsMELRADEX.DebugMode Then
          Select Case clsMELRADEX.MELRADEX_productId
            Case MELRADEXCommon.ProductIds.SyncLockStatus6, MELRADEXCommon.ProductIds.MELRADEXComService6
              m_MELRADEX_AppPath = "c:\SourceSafe\SyncLockStatus\NextRelease\"
            Case MELRADEXCommon.ProductIds.SureSync7, MELRADEXCommon.ProductIds.SyncLockStatus7, MELRADEXCommon.ProductIds.MELRADEXComService7, MELRADEXCommon.ProductIds.MigratePro7, MELRADEXCommon.ProductIds.SQLProtect7, MELRADEXCommon.ProductIds.SyncEndpoint7
              m_MELRADEX_AppPath = "c:\SourceSafe\SureSync 7\NextRelease\"
            Case MELRADEXCommon.ProductIds.SureSync8, MELRADEXCommon.ProductIds.SyncLockStatus8, MELRADEXCommon.ProductIds.MELRADEXComService8, MELRADEXCommon.ProductIds.MigratePro8, MELRADEXCommon.ProductIds.SQLProtect8, MELRADEXCommon.ProductIds.SyncEndpoint8
              m_MELRADEX_AppPath = "c:\SourceSafe\SureSync 8\Release\"
            Case MELRADEXCommon.ProductIds.SureSync9, MELRADEXCommon.ProductIds.SyncLockStatus9, MELRADEXCommon.ProductIds.MELRADEXComService9, MELRADEXCommon.ProductIds.SQLProtect9, MELRADEXCommon.ProductIds.SyncEndpoint9
              m_MELRADEX_AppPath = "c:\SourceSafe\SureSync 9\Release\"
            Case MELRADEXCommon.ProductIds.MFTServer, MELRADEXCommon.ProductIds.MFTClient, MELRADEXCommon.ProductIds.MFTHub, MELRADEXCommon.ProductIds.MFTSyncLockStatus
              m_MELRADEX_AppPath = "c:\SourceSafe\MFT\Release\"
            Case MELRADEXCommon.ProductIds.MELRADEXSyncWeb
              m_MELRADEX_AppPath = "c:\SourceSafe\Web\Release\"
            Case Else
              If IO.Directory.GetCurrentDirectory().Contains("SureSync 8") Then
                m_MELRADEX_AppPath = "c:\SourceSafe\SureSync 8\Release\"
              ElseIf IO.Directory.GetCurrentDirectory().Contains("SureSync 7") Then
                m_MELRADEX_AppPath = "c:\SourceSafe\SureSync 7\NextRelease\"
              End If
          End Select
        End If

      End If
      Return m_MELRADEX_AppPath
    End Get
  End Property

End Module
