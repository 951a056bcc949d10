Imports System.ApplicationException
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports Microsoft.VisualBasic
Imports Microsoft.Win32


Module MELRADEXMsgManager4
    ''' <summary>
    ''' Creates the common instance with default arguments on first read.
    ''' </summary>
    Friend Property cMELRADEX() As DorleTra.MELRADEXCommon
        Get
            If m_cMELRADEX Is Nothing Then m_cMELRADEX = New DorleTra.MELRADEXCommon("MELRADEX", DorleTra.MELRADEXCommon.ProductIds.None, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion(), False, DorleTra.MELRADEXCommon.MELRADEXProgramIds.Unknown)
            Return m_cMELRADEX
        End Get
        Set(value As DorleTra.MELRADEXCommon)
            ' Only clearing the instance or setting the first one is accepted. Replacing a live
            ' instance with a different one is ignored and logged with a stack trace, and setting
            ' the same instance again does nothing.
            If value Is Nothing OrElse m_cMELRADEX Is Nothing Then
                m_cMELRADEX = value
            Else
                If value IsNot m_cMELRADEX Then m_cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Attempt to change instance of MELRADEXCommon from Instance={0} to {1} ignored. ", m_cMELRADEX.InstanceId.ToString(), value.InstanceId.ToString()) & Environment.NewLine & DorleTra.MELRADEXCommon.StackTrace(True, 1), True, True)
            End If
        End Set
    End Property
    Private m_cMELRADEX As DorleTra.MELRADEXCommon = Nothing

    ''' <summary>
    ''' Reads the field rather than cMELRADEX, so checking never creates the instance. The error
    ''' paths below depend on this.
    ''' </summary>
    Friend ReadOnly Property IsMELRADEXCommonInitialized As Boolean
        Get
            Return (m_cMELRADEX IsNot Nothing)
        End Get
    End Property

    Private m_TextResourceMgr As ResourceManager


    ' =============================================================================================================
    ' Procedure: TextResourceMgr
    ' Function:  Assign Text Resource Manager upon first reference
    '            This enables all text to be centralized and translated
    ' In:        ForceInit - true for reinitialize.   This is for the CultureInfo to take effect.
    ' =============================================================================================================
    Friend ReadOnly Property TextResourceMgr(Optional ByVal ForceInit As Boolean = False) As ResourceManager
        Get
            SyncLock m_LockTextResourceMgr
                ' After the first attempt the result is cached, even when it is Nothing. Without
                ' ForceInit, a missing resource is never searched for again.
                If m_InitializeTextResourceMgrDone Then
                    If ForceInit Then
                        m_TextResourceMgr = Nothing
                    Else
                        Return m_TextResourceMgr
                    End If
                End If
                m_InitializeTextResourceMgrDone = True

                If m_TextResourceMgr Is Nothing Then
                    ' Searches the assembly that called this getter and takes the first resource
                    ' whose name ends in ".spitext.resources", ignoring case.
                    For Each ManifestResourceName As String In Assembly.GetCallingAssembly.GetManifestResourceNames()
                        If ManifestResourceName.ToLower.EndsWith(".spitext.resources") Then
                            ' Drops the 10-character ".resources" suffix to get the base name. For
                            ' example, "A.B.MelradexText.resources" becomes "A.B.MelradexText".
                            m_TextResourceMgr = New ResourceManager(ManifestResourceName.Substring(0, ManifestResourceName.Length - 10), Assembly.GetCallingAssembly())
                            Exit For
                        End If
                    Next
                End If
            End SyncLock

            ' For  Reentrancy
            MELRADEX_Msg("xlxll")
            Return m_TextResourceMgr
        End Get
    End Property
    Private m_LockTextResourceMgr As New Object
    Private m_InitializeTextResourceMgrDone As Boolean

    ' =============================================================================================================
    ' Procedure:    MELRADEX_MsgEnabled
    ' Returns:      False if assembly is not able to get Msg from text resource.
    ' Description:  disables message system
    ' Modifications :  
    ' =============================================================================================================
    Friend Property MELRADEX_MsgEnabled() As Boolean
        Get
            ' Reading this also triggers the resource lookup. While no resource manager exists it
            ' reports False, even after being set True.
            If TextResourceMgr() Is Nothing Then m_MELRADEX_MsgEnabled = False
            Return m_MELRADEX_MsgEnabled
        End Get
        Set(value As Boolean)
            m_MELRADEX_MsgEnabled = value
        End Set
    End Property
    Private m_MELRADEX_MsgEnabled As Boolean = True

    ' =============================================================================================================
    ' Procedure:   MELRADEX_Msg
    ' Parameters:  ByVal Key  As String 
    ' Description: Retreive msg text by Key.  Key is used to allow centralization of text, and facile translation of it. 

    ' Modifications :  
    ' =============================================================================================================
    Friend Function MELRADEX_Msg(ByVal Key As String) As String
        Try

            ' The result is never Nothing. A missing key or a failed lookup returns "Undefined
            ' Msg: " followed by the key.
            MELRADEX_Msg = TextResourceMgr.GetString(Key)
            If MELRADEX_Msg Is Nothing Then
                MELRADEX_Msg = "Undefined Msg: " & Key
            Else
                ' Names are compared exactly, so any culture other than en-US, en-GB included,
                ' also logs the en-US text. This lets log readers see the English wording.
                If CultureInfo.CurrentUICulture.Name <> m_EnglishCultureInfo.Name AndAlso m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then
                    m_cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " & Key & "=" & TextResourceMgr.GetString(Key, m_EnglishCultureInfo), True, True)
                End If
            End If


        Catch ex As MissingManifestResourceException
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            ' A missing resource set turns the message system off for later checks of
            ' MELRADEX_MsgEnabled.
            MELRADEX_MsgEnabled = False
            MELRADEX_Msg = "Undefined Msg: " & Key

        Catch ex As Exception
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            MELRADEX_Msg = "Undefined Msg: " & Key

        End Try

    End Function
    Friend Function MELRADEX_Msg(ByVal Key As String, CultureInfo As CultureInfo) As String
        Try

            MELRADEX_Msg = TextResourceMgr.GetString(Key, CultureInfo)
            If MELRADEX_Msg Is Nothing Then
                MELRADEX_Msg = "Undefined Msg: " & Key
            Else
                ' The culture passed in decides whether the English counterpart is logged, not the
                ' thread's UI culture.
                If CultureInfo.Name <> m_EnglishCultureInfo.Name AndAlso m_cMELRADEX IsNot Nothing AndAlso m_cMELRADEX.cMELRADEXLog.LogIsActive Then
                    m_cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " & Key & "=" & TextResourceMgr.GetString(Key, m_EnglishCultureInfo), True, True)
                End If
            End If

        Catch ex As MissingManifestResourceException
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            MELRADEX_MsgEnabled = False
            MELRADEX_Msg = "Undefined Msg: " & Key

        Catch ex As Exception
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            MELRADEX_Msg = "Undefined Msg: " & Key

        End Try

    End Function

    ' =============================================================================================================
    ' Procedure:   MELRADEX_Msg
    ' Parameters:  ByVal Key  As String 
    ' Description: Retreive msg text by Key.  Key is used to allow centralization of text, and facile translation of it. 

    ' 
    ' Called By:   General
    '
    ' Modifications :  
    ' =============================================================================================================
    Friend Function MELRADEX_Msg(ByVal MsgNumber As Integer, ByVal ParamArray Inserts() As String) As String

        Dim Insert As String
        Dim TempMsg As String = ""
        Dim CurIndex As Integer
        Dim OrdinalArg As String
        Dim IntlMsg As String = ""

        ' Sets a defined return value in case the lookup throws before an assignment.
        MELRADEX_Msg = ""

        Try

            MELRADEX_Msg = TextResourceMgr.GetString(MsgNumber.ToString())
            If MELRADEX_Msg Is Nothing Then
                MELRADEX_Msg = "Undefined Msg: " & MsgNumber.ToString()
            Else
                ' The English counterpart is built whenever the UI culture is not en-US. It is
                ' written only in the Finally block, and only if logging is active.
                If CultureInfo.CurrentUICulture.Name <> m_EnglishCultureInfo.Name Then
                    IntlMsg = "MELRADEX_Msg " & MsgNumber.ToString() & "=" & TextResourceMgr.GetString(MsgNumber.ToString(), m_EnglishCultureInfo)
                End If
            End If


            If Inserts.Length > 0 Then

                ' Text containing "{" is treated as a format string. Otherwise the inserts are
                ' appended with spaces, so "Done" with inserts "a" and "b" becomes "Done a b".
                If MELRADEX_Msg.IndexOf("{"c) >= 0 Then   ' If formatted message
                    MELRADEX_Msg = String.Format(MELRADEX_Msg, Inserts)
                    If Len(IntlMsg) > 0 Then
                        IntlMsg = String.Format(IntlMsg, Inserts)
                    End If
                Else
                    MELRADEX_Msg &= " " & Join(Inserts, " ")
                    If Len(IntlMsg) > 0 Then IntlMsg &= " " & Join(Inserts, " ")
                End If

            End If

        Catch ex As System.FormatException        ' If improper Formatting Syntax - easiest way to get replacement by ordinal
            ' When String.Format rejects the text, each "{n}" is replaced literally by the n-th
            ' insert. Placeholders with a format part, such as "{0:d}", are left unchanged.
            CurIndex = 0
            Dim InsertString As String = ""
            Dim IntlInsertString As String = ""
            For Each Insert In Inserts
                OrdinalArg = "{" & CStr(CurIndex) & "}"
                TempMsg = Replace(MELRADEX_Msg, OrdinalArg, Insert) ' Recognize omitted replacement                         
                If TempMsg = MELRADEX_Msg Then
                    InsertString &= " " & Insert
                Else
                    MELRADEX_Msg = TempMsg
                End If

                If Len(IntlMsg) > 0 Then
                    TempMsg = Replace(IntlMsg, OrdinalArg, Insert) ' Recognize omitted replacement                         
                    If TempMsg = IntlMsg Then
                        IntlInsertString &= " " & Insert
                    Else
                        IntlMsg = TempMsg
                    End If
                End If

                CurIndex += 1    ' Point to next arg
            Next

            MELRADEX_Msg &= InsertString
            If Len(IntlMsg) > 0 Then IntlMsg &= IntlInsertString
        Catch ex As MissingManifestResourceException
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            MELRADEX_MsgEnabled = False
            MELRADEX_Msg = "Undefined Msg: " & MsgNumber.ToString()

        Catch ex As Exception
            If IsMELRADEXCommonInitialized Then MELRADEX_AssertErrAttach(ex)
            MELRADEX_Msg = "Undefined Msg: " & MsgNumber.ToString()

        Finally
            ' Runs on every path, so a partly substituted English text is still logged after a
            ' formatting failure.
            If Len(IntlMsg) > 0 Then
                If Not m_cMELRADEX Is Nothing Then
                    If m_cMELRADEX.cMELRADEXLog.LogIsActive Then m_cMELRADEX.cMELRADEXLog.InsertMsg(IntlMsg, True, True)
                End If
            End If
        End Try


    End Function

    ' =============================================================================================================
    ' Procedure:   MELRADEX_MsgToken
    ' Parameters:  Token - 64 bit value associated with key that signed the assembly.
    ' Description: While signing the assembly with another the implementor hopes to cause a crash.
    '              However this would could break their product versions in testing and prevent them from using the assembly in all future versions.  
    '              So the intentional crash occurs only when a specific unique value is passed to this MELRADEX_Msg routine.
    '
    ' Method: Signing users give their public key token to the vendor, who computes a unique Token for Assembly 
    ' Assembly is compiled with MELRADEX_MsgToken(Token ) .   The 64bit Token is obtained from the bytes of the 64 bit exposed public key, in the order in which they are combined here.
    ' When the assembly is successfully loaded with the correct key, verification passes and the whole trap is ignored with no loss of performance.
    ' Importantly, we, the assembly implementers, could not build the assembly without signing it ourselves, and had no knowledge
    ' of the Token until the user signed and gave the Token to the vendor and the vendor gave the Token to them, and the user compiled the Token into 
    ' the assembly's intermediate language.  
    ' This makes it harder for someone who models our scheme to hijack our methods - the same 64bit set MELRADEX_MsgToken(Token) calls in several different places throughout the assembly, but
    ' must be kept secret by the user because anybody who browses the intermediate code of the assembly may be privy to it.
    ' If a user suceeds in hijacking our methods, MELRADEX_MsgToken(Token) can be added to specific methods without effecting most implementations of the assembly. 

    ' Called By:   General
    '
    ' Modifications :  
    ' =============================================================================================================
    Friend Function MELRADEX_MsgToken(ByVal Token As Long, Optional ByVal RaiseError As Boolean = True) As Boolean
        Dim PublicKeyToken As Byte()
        Dim Index As Integer
        Dim PublicKeyTokenValue As Long


        ' Compute public key token value from the public key token bytes
        PublicKeyToken = Assembly.GetExecutingAssembly.GetName.GetPublicKeyToken()
        PublicKeyTokenValue = 0L
        ' Reads exactly eight token bytes, so the assembly must carry a public key token. The
        ' first byte ends up in the top bits. For example, bytes 01 02 03 04 05 06 07 08 give
        ' &H0102030405060708.
        For Index = 0 To 7
            PublicKeyTokenValue = (PublicKeyTokenValue << 8) Or PublicKeyToken(Index)
        Next

        ' With RaiseError False, a mismatch returns False instead of throwing. A match still runs
        ' the registry check, which can throw.
        If PublicKeyTokenValue <> Token Then
            If RaiseError Then Throw New System.ApplicationException("Assembly has invalid signature. ")
            Return False
        End If

        TrapSkipVerifications()

        Return True
    End Function

    ''' <summary>
    ''' Throws if any assembly referenced by this one appears under the StrongName verification
    ''' registry key. Nothing is checked when that key is absent or has no subkeys.
    ''' </summary>
    Private Sub TrapSkipVerifications()
        Dim regKeyVerification As RegistryKey
        Dim subKey As String
        Dim InvalidAssemblyNames As New ArrayList
        Dim referencedAssemblies() As AssemblyName
        Dim refAssembly As AssemblyName


        ' Retrieve Crumbs of key from .net Verifications.
        ' Open the Verification key in the HKEY_LOCAL_MACHINE 
        ' hive.
        regKeyVerification = Registry.LocalMachine.OpenSubKey( _
              "SOFTWARE\Microsoft\StrongName\Verification", _
              False)
        ' If there is no Verification key, there is no way to 
        ' allow skip verification.
        If regKeyVerification Is Nothing OrElse regKeyVerification.SubKeyCount = 0 Then
            If Not regKeyVerification Is Nothing Then regKeyVerification.Close()
            Exit Sub
        End If

        ' Build an ArrayList of Verification key crumbs that might 
        ' have skip verification for the calling assembly and for 
        ' referenced assemblies.
        For Each subKey In regKeyVerification.GetSubKeyNames
            ' Keeps only the part before the first comma. For example, "Foo,1234" is stored as
            ' "Foo".
            InvalidAssemblyNames.Add(subKey.Split(","c)(0))
        Next
        regKeyVerification.Close()

        ' Check the AssemblyRef table in the metadata of the 
        ' running assembly for invalid references.
        referencedAssemblies = Assembly.GetExecutingAssembly().GetReferencedAssemblies()
        For Each refAssembly In referencedAssemblies

            ' If any references are being run with verification turned 
            ' off, throw an exception. References without skip 
            ' verification won't appear on the list.
            If InvalidAssemblyNames.Contains(refAssembly.Name) Then
                Throw New System.ApplicationException( _
                    "Skip verification is not allowed on dependent assemblies. ")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reference culture for the English counterparts written to the log.
    ''' </summary>
    Private m_EnglishCultureInfo As New CultureInfo("en-US")

    ' =============================================================================================================
    ' Procedure:   MELRADEX_ProductVersion
    ' Description: Define ProductVersion property
    '              Several places have version of product.  The one that has the comments only in it is the best one.
    '
    ' Modifications :  
    ' =============================================================================================================
    Friend Function MELRADEX_ProductVersion() As String
        Try
            ' Reads the product version from the calling assembly's file, while
            ' MELRADEX_AssemblyFileVersion reads this library's own file.
            MELRADEX_ProductVersion = FileVersionInfo.GetVersionInfo(Assembly.GetCallingAssembly.Location).ProductVersion
        Catch ex As Exception            ' Probably a Filenot Found error caused by using the Version Control system to build.
            ' This runs while cMELRADEX is being constructed, so the field is still Nothing and
            ' the error is not logged then.
            If Not m_cMELRADEX Is Nothing Then m_cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, DorleTra.MELRADEXCommon.EventSeverity.Event_None, DorleTra.MELRADEXCommon.EventCategory.None, ex, "")
            MELRADEX_ProductVersion = MELRADEX_Msg(112)  ' Needs: %1 Version
        End Try

    End Function

    ' =============================================================================================================
    ' Description: Define ProductVersion property
    '              Several places have version of product.  The one that has the comments only in it is the best one.

    ' Modifications :  
    ' =============================================================================================================
    Friend Function MELRADEX_AssemblyFileVersion() As String
        Try
            MELRADEX_AssemblyFileVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileVersion
        Catch ex As Exception            ' Probably a Filenot Found error caused by using the Version Control system to build.
            If Not m_cMELRADEX Is Nothing Then m_cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, DorleTra.MELRADEXCommon.EventSeverity.Event_None, DorleTra.MELRADEXCommon.EventCategory.None, ex, "")
            ' Returns an empty string when the file version cannot be read.
            MELRADEX_AssemblyFileVersion = ""
        End Try

    End Function

    ' =============================================================================================================
    ' Procedure:   MELRADEX_AssertErrAttach
    ' Parameters:  Exception - msgs with information about the specific Exception.
    '              Description - should be unique to the method that's using it, and is used to describe the location in the code
    '                            of the Exception, and any key local dim variables pertinent to Exception.  Alternatively
    '                            a prefix to the standard Exception.Message and platform information listing all or most recent
    '                            LogMsgPrefix.Messages that have gone to the log.
    ' Description: This routine is used to log an Exception and the implementers notes about that particular Exception Context.

    ' Called By:   Application specific Framework
    '              Client specific Framework
    ' Modifications :  
    ' =============================================================================================================
    Friend Sub MELRADEX_AssertErrAttach(ByVal Exception As System.Exception, Optional ByVal Desc As String = "", Optional ByVal Suffix As String = "")

        ' Goes through cMELRADEX, so the common instance is created if it does not exist yet.
        ' Buffered log lines are flushed only at Warn severity or higher.
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, False, -1, False, DorleTra.MELRADEXCommon.EventSeverity.Event_None, DorleTra.MELRADEXCommon.EventCategory.None, Exception, Suffix)
        If cMELRADEX.MELRADEX_ThreadException.EventSeverity >= DorleTra.MELRADEXCommon.EventSeverity.Event_Warning Then cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads()
    End Sub

    ' =============================================================================================================
    ' Procedure:   MELRADEX_AssertNotify
    ' Parameters:  Exception - msgs with information about the specific Exception.
    '              Description - should be unique to the method that's using it, and is used to describe the location in the code
    '                            of the Exception, and any key local dim variables pertinent to Exception.  Alternatively
    '                            a prefix to the standard Exception.Message and platform information listing all or most recent
    '                            LogMsgPrefix.Messages that have gone to the log.
    ' Description: This routine is used to log an Exception Attach it the the method and object in which it is raised,
    '              record THe Description in the last place the Exception is caught, 
    '              and Notify the User with a useful message.

    ' Called By:   Application specific Framework
    '              Client specific Framework
    ' Modifications :  
    ' =============================================================================================================
    Friend Sub MELRADEX_AssertNotify(ByVal Exception As System.Exception, Optional ByVal Desc As String = "", Optional ByVal Suffix As String = "", Optional OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)

        cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, False, -1, False, DorleTra.MELRADEXCommon.EventSeverity.Event_None, DorleTra.MELRADEXCommon.EventCategory.None, Exception, Suffix)

        ' Flushes the buffers when the thread has a nonzero error number, before the user is
        ' notified.
        If cMELRADEX.MELRADEX_ThreadException.ErrNumber <> 0 Then cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads()

        cMELRADEX.MELRADEX_DebugNotify("", OptIcon, False)

    End Sub

    ' =============================================================================================================
    ' Procedure:   DefaultTransactionTimeout
    ' Parameters:  
    ' Description: Get or set the timeout limit for transactions, depending on DebugMode



    ' Modifications :  
    ' =============================================================================================================
    Friend Property DefaultTransactionTimeout() As TimeSpan
        Get
            ' Zero ticks means unset. The default is 120 seconds, or 30 minutes in debug mode, and
            ' assigning zero brings the default back on the next read.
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
    Private m_DefaultTransactionTimeout As New TimeSpan(0)

    ' =============================================================================================================
    ' Procedure:   AppPath
    ' Parameters:  None
    ' Description: Get the Global Application Path for the environment.  This routine is unusual in that
    '              it doesn't need to assign the default value upon first reference because it is initially assigned at first
    '              reference.


    ' Modifications :  
    ' =============================================================================================================
    Public ReadOnly Property AppPath() As String
        Get
            Return AppPath(cMELRADEX)

        End Get
    End Property
    Private m_AppPath As String

    Public ReadOnly Property AppPath(ByVal clsMELRADEX As DorleTra.MELRADEXCommon) As String
        Get
            ' Cached once it is non-empty, so the instance passed on the first call decides the
            ' path for all later calls.
            If Len(m_AppPath) = 0 Then
                m_AppPath = clsMELRADEX.MELRADEX_GetAppPath(True)
                ' In debug mode the path is replaced by a fixed folder chosen by product id.
                ' Otherwise the current directory name decides it.
                If clsMELRADEX.DebugMode Then
                    Select Case clsMELRADEX.MELRADEX_ProductId
                        Case DorleTra.MELRADEXCommon.ProductIds.SyncLockStatus6, DorleTra.MELRADEXCommon.ProductIds.MELRADEXComService6
                            m_AppPath = "c:\SourceSafe\SyncLockStatus\NextRelease\"
                        Case DorleTra.MELRADEXCommon.ProductIds.SureSync7, DorleTra.MELRADEXCommon.ProductIds.SyncLockStatus7, DorleTra.MELRADEXCommon.ProductIds.MELRADEXComService7, DorleTra.MELRADEXCommon.ProductIds.MigratePro7, DorleTra.MELRADEXCommon.ProductIds.SQLProtect7, DorleTra.MELRADEXCommon.ProductIds.SyncEndpoint7
                            m_AppPath = "c:\SourceSafe\SureSync 7\NextRelease\"
                        Case DorleTra.MELRADEXCommon.ProductIds.SureSync8, DorleTra.MELRADEXCommon.ProductIds.SyncLockStatus8, DorleTra.MELRADEXCommon.ProductIds.MELRADEXComService8, DorleTra.MELRADEXCommon.ProductIds.MigratePro8, DorleTra.MELRADEXCommon.ProductIds.SQLProtect8, DorleTra.MELRADEXCommon.ProductIds.SyncEndpoint8
                            m_AppPath = "c:\SourceSafe\SureSync 8\Release\"
                        Case DorleTra.MELRADEXCommon.ProductIds.SureSync9, DorleTra.MELRADEXCommon.ProductIds.SyncLockStatus9, DorleTra.MELRADEXCommon.ProductIds.MELRADEXComService9, DorleTra.MELRADEXCommon.ProductIds.SQLProtect9, DorleTra.MELRADEXCommon.ProductIds.SyncEndpoint9
                            m_AppPath = "c:\SourceSafe\SureSync 9\Release\"
                        Case DorleTra.MELRADEXCommon.ProductIds.MFTServer, DorleTra.MELRADEXCommon.ProductIds.MFTClient, DorleTra.MELRADEXCommon.ProductIds.MFTHub, DorleTra.MELRADEXCommon.ProductIds.MFTSyncLockStatus
                            m_AppPath = "c:\SourceSafe\MFT\Release\"
                        Case DorleTra.MELRADEXCommon.ProductIds.MELRADEXSyncWeb
                            m_AppPath = "c:\SourceSafe\Web\Release\"
                        Case Else
                            If IO.Directory.GetCurrentDirectory().Contains("SureSync 8") Then
                                m_AppPath = "c:\SourceSafe\SureSync 8\Release\"
                            ElseIf IO.Directory.GetCurrentDirectory().Contains("SureSync 7") Then
                                m_AppPath = "c:\SourceSafe\SureSync 7\NextRelease\"
                            End If
                    End Select
                End If
            End If
            Return m_AppPath
        End Get
    End Property

End Module
