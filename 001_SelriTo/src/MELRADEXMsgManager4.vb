' SelriTo's copy of the message and error module each part carries (DraviVex's pattern).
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
        Dim Juncture As Integer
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
            Juncture = 0
            Dim InsertString As String = ""
            For Each Insert In Inserts
                OrdinalArg = "{" & CStr(Juncture) & "}"
                TempMsg = Replace(MELRADEX_Msg, OrdinalArg, Insert) ' Recognize omitted replacement                         
                If TempMsg = MELRADEX_Msg Then
                    InsertString &= " " & TempMsg
                Else
                    MELRADEX_Msg = TempMsg
                End If

                If Len(IntlMsg) > 0 Then
                    TempMsg = Replace(IntlMsg, OrdinalArg, Insert) ' Recognize omitted replacement                         
                    If TempMsg = IntlMsg Then
                        InsertString &= " " & TempMsg
                    Else
                        IntlMsg = TempMsg
                    End If
                End If

                Juncture += 1    ' Point to next arg
            Next

            MELRADEX_Msg &= InsertString
            If Len(IntlMsg) > 0 Then IntlMsg &= InsertString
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


End Module
