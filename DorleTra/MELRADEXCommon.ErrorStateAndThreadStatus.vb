' Provides product display names, accessors for the error state held by CurrentThreadStatus, an
' HTML-to-text helper, a file overwrite routine and an unmanaged memory allocator for the
' MELRADEXCommon class. Every MELRADEXErr_ property reads or writes the one MELRADEXException
' reached through CurrentThreadStatus.ThreadException, so setting MELRADEX_ThreadException swaps
' the object they all see. The memory routines share m_MemoryTrace and its lock. When DebugMode or
' cMELRADEXLog.MemoryStatsActive is set, each allocation is wrapped in prefix and suffix markers
' and recorded in that table. MELRADEX_MemoryVerify and MELRADEX_MemoryFree then check those
' markers, and MELRADEX_MemoryReport lists what is still recorded. Otherwise the routines fall
' through to plain AllocHGlobal and FreeHGlobal.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports System.ServiceModel

Partial Public Class MELRADEXCommon : Implements IDisposable


    ''' <summary>
    ''' Maps a product id to its display name without a version, and several versioned ids share one
    ''' name, so the result alone cannot tell them apart. An id not listed falls to Case Else and
    ''' yields "Unsupported Product Code=" followed by the enum's ToString, which for a value with
    ''' no named member is its number.
    ''' </summary>
    Public Function MELRADEX_ProductNameFromId(ByVal ProductId As MELRADEXCommon.ProductIds) As String
        Dim Answer As String

        Select Case ProductId
            Case MELRADEXCommon.ProductIds.SureSync
                Answer = "SureSync"

            Case MELRADEXCommon.ProductIds.SyncRT3
                Answer = "SureSync Real-Time Option"

            Case MELRADEXCommon.ProductIds.SureSync3
                Answer = "SureSync"

            Case MELRADEXCommon.ProductIds.SureSync4
                Answer = "SureSync"

            Case MELRADEXCommon.ProductIds.Archive
                Answer = "SureSync ArchiveSync Option"

            Case MELRADEXCommon.ProductIds.MELRADEXAgent4
                Answer = "MELRADEXAgent"

            Case MELRADEXCommon.ProductIds.SureSyncOnLine
                Answer = "SureSync Online Service"

            Case MELRADEXCommon.ProductIds.BootBack
                Answer = "BootBack"

            Case MELRADEXCommon.ProductIds.Archive4
                Answer = "ArchiveSync"

            Case MELRADEXCommon.ProductIds.AdvOpenFile
                Answer = "SureSync Advanced Open File Option"

            Case MELRADEXCommon.ProductIds.SureSync5, MELRADEXCommon.ProductIds.SureSync6 _
                , MELRADEXCommon.ProductIds.SureSync7, MELRADEXCommon.ProductIds.SureSync8 _
                , MELRADEXCommon.ProductIds.SureSync9
                Answer = "SureSync"

            Case MELRADEXCommon.ProductIds.MELRADEXAgent5, MELRADEXCommon.ProductIds.MELRADEXAgent6
                Answer = "MELRADEXAgent"

            Case MELRADEXCommon.ProductIds.BlockMirror
                Answer = "MELRADEXAgent Block Level Mirroring Option"

            Case MELRADEXCommon.ProductIds.ArchiveOnLine
                Answer = "ArchiveSync Online Service"

            Case MELRADEXCommon.ProductIds.Archive5, MELRADEXCommon.ProductIds.Archive6 _
                , MELRADEXCommon.ProductIds.Archive7, MELRADEXCommon.ProductIds.Archive8 _
                , MELRADEXCommon.ProductIds.Archive9
                Answer = "ArchiveSync"

            Case MELRADEXCommon.ProductIds.MigratePro, MELRADEXCommon.ProductIds.MigratePro2 _
                , MELRADEXCommon.ProductIds.MigratePro7, MELRADEXCommon.ProductIds.MigratePro8
                Answer = "MigratePro"

            Case MELRADEXCommon.ProductIds.SysWideLock, MELRADEXCommon.ProductIds.SysWideLock6 _
                , MELRADEXCommon.ProductIds.SysWideLock7, MELRADEXCommon.ProductIds.SysWideLock8 _
                , MELRADEXCommon.ProductIds.SysWideLock9
                Answer = "File Locking"

            Case MELRADEXCommon.ProductIds.ICM
                Answer = "Image Competition Manager"

            Case MELRADEXCommon.ProductIds.SyncLockStatus6, MELRADEXCommon.ProductIds.SyncLockStatus7 _
                , MELRADEXCommon.ProductIds.SyncLockStatus8, MELRADEXCommon.ProductIds.SyncLockStatus9
                Answer = "SyncLockStatus"

            Case MELRADEXCommon.ProductIds.MELRADEXComService6, MELRADEXCommon.ProductIds.MELRADEXComService7 _
                , MELRADEXCommon.ProductIds.MELRADEXComService8, MELRADEXCommon.ProductIds.MELRADEXComService9
                Answer = "Communications Agent"

            Case MELRADEXCommon.ProductIds.SQLProtect7, MELRADEXCommon.ProductIds.SQLProtect8 _
                , MELRADEXCommon.ProductIds.SQLProtect9
                Answer = "SQL Protection"

            Case MELRADEXCommon.ProductIds.SyncEndpoint7, MELRADEXCommon.ProductIds.SyncEndpoint8 _
                , MELRADEXCommon.ProductIds.SyncEndpoint9
                Answer = "SureSync Endpoint"

            Case MELRADEXCommon.ProductIds.MFTServer
                Answer = "MFT Server"

            Case MELRADEXCommon.ProductIds.MFTClient
                Answer = "MFT Endpoint"

            Case MELRADEXCommon.ProductIds.MFTHub
                Answer = "MFT Hub"

            Case MELRADEXCommon.ProductIds.MFTSyncLockStatus
                Answer = "MFT Lock Status"

            Case MELRADEXCommon.ProductIds.MELRADEXSyncWeb
                Answer = "SureSync Status Web"

            Case Else
                Answer = "Unsupported Product Code=" & ProductId.ToString

        End Select

        Return Answer
    End Function

    ''' <summary>
    ''' Starts from MELRADEX_ProductNameFromId and then, per id, either appends a version suffix or
    ''' replaces the whole name when the version sits inside it. For example, an id in the version-6
    ''' group returns its base name plus " v6". Ids matched by no case here keep the bare base name,
    ''' and unknown ids keep the "Unsupported Product Code=" text.
    ''' </summary>
    Public Overloads Function MELRADEX_ProductNameAndVersionFromId(ByVal ProductId As MELRADEXCommon.ProductIds) As String

        Dim Answer As String = MELRADEX_ProductNameFromId(ProductId)

        Select Case ProductId
            Case MELRADEXCommon.ProductIds.SureSync
                Answer &= " v2.1"

            Case MELRADEXCommon.ProductIds.SyncRT3
                ' This case and the two like it below assign rather than append, discarding the
                ' base name, because the version number goes in the middle of the text.
                Answer = "SureSync v3 Real-Time Option"

            Case MELRADEXCommon.ProductIds.SureSync3
                Answer &= " v3"

            Case MELRADEXCommon.ProductIds.SureSync4, MELRADEXCommon.ProductIds.MELRADEXAgent4, MELRADEXCommon.ProductIds.Archive4
                Answer &= " v4.1"

            Case MELRADEXCommon.ProductIds.Archive
                Answer = "SureSync v4.1 ArchiveSync Option"

            Case MELRADEXCommon.ProductIds.BlockMirror
                Answer = "MELRADEXAgent v6 Block Level Mirroring Option"

            Case MELRADEXCommon.ProductIds.ICM
                Answer &= " v2"

            Case MELRADEXCommon.ProductIds.MigratePro
                Answer &= " v1"
            ' This id maps to v6 although its member name ends in 2, so the suffix cannot be
            ' derived from the member name.
            Case MELRADEXCommon.ProductIds.MigratePro2
                Answer &= " v6"

            Case MELRADEXCommon.ProductIds.SureSync5, MELRADEXCommon.ProductIds.MELRADEXAgent5, MELRADEXCommon.ProductIds.SysWideLock, MELRADEXCommon.ProductIds.Archive5
                Answer &= " v5"

            Case MELRADEXCommon.ProductIds.SureSync6, MELRADEXCommon.ProductIds.MELRADEXAgent6 _
                , MELRADEXCommon.ProductIds.SysWideLock6, MELRADEXCommon.ProductIds.SyncLockStatus6 _
                , MELRADEXCommon.ProductIds.Archive6, MELRADEXCommon.ProductIds.MELRADEXComService6
                Answer &= " v6"

            Case MELRADEXCommon.ProductIds.SureSync7 _
                , MELRADEXCommon.ProductIds.SysWideLock7, MELRADEXCommon.ProductIds.SyncLockStatus7 _
                , MELRADEXCommon.ProductIds.Archive7, MELRADEXCommon.ProductIds.MELRADEXComService7 _
                , MELRADEXCommon.ProductIds.MigratePro7, MELRADEXCommon.ProductIds.SQLProtect7 _
                , MELRADEXCommon.ProductIds.SyncEndpoint7
                Answer &= " v7"

            Case MELRADEXCommon.ProductIds.SureSync8 _
                , MELRADEXCommon.ProductIds.Archive8 _
                , MELRADEXCommon.ProductIds.SysWideLock8, MELRADEXCommon.ProductIds.SyncLockStatus8 _
                , MELRADEXCommon.ProductIds.MELRADEXComService8 _
                , MELRADEXCommon.ProductIds.MigratePro8, MELRADEXCommon.ProductIds.SQLProtect8 _
                , MELRADEXCommon.ProductIds.SyncEndpoint8

                Answer &= " v8"

            Case MELRADEXCommon.ProductIds.SureSync9 _
                , MELRADEXCommon.ProductIds.Archive9 _
                , MELRADEXCommon.ProductIds.SysWideLock9, MELRADEXCommon.ProductIds.SyncLockStatus9 _
                , MELRADEXCommon.ProductIds.MELRADEXComService9 _
                , MELRADEXCommon.ProductIds.SQLProtect9 _
                , MELRADEXCommon.ProductIds.SyncEndpoint9

                Answer &= " v9"

            ' Answer is never Nothing here since MELRADEX_ProductNameFromId assigns a string in
            ' every branch, so these ids keep the unversioned name.
            Case MELRADEXCommon.ProductIds.MFTServer _
            , MELRADEXCommon.ProductIds.MFTClient _
            , MELRADEXCommon.ProductIds.MFTHub _
            , MELRADEXCommon.ProductIds.MFTSyncLockStatus, MELRADEXCommon.ProductIds.MELRADEXSyncWeb
                'no versioning
                Answer = If(Answer, "")

        End Select

        Return Answer
    End Function

    Public ReadOnly Property ProductVersion() As String
        Get
            Return m_ProductVersion
        End Get
    End Property

    Public ReadOnly Property AssemblyVersion() As String
        Get
            Return m_AssemblyVersion
        End Get
    End Property

    Public Property NoUserInterface() As Boolean
        Get
            Return m_NoUserInterface
        End Get
        Set(ByVal value As Boolean)
            m_NoUserInterface = value
        End Set
    End Property

    ''' <summary>
    ''' Severity and category go through the MELRADEX_ThreadException property while the other
    ''' MELRADEXErr_ properties reach CurrentThreadStatus.ThreadException directly; both routes end
    ''' at the same object.
    ''' </summary>
    Public Property MELRADEXErr_EventSeverity() As MELRADEXCommon.EventSeverity
        Get
            Return MELRADEX_ThreadException.EventSeverity
        End Get
        Set(ByVal value As MELRADEXCommon.EventSeverity)
            MELRADEX_ThreadException.EventSeverity = value
        End Set
    End Property

    Public Property MELRADEXErr_EventCategory() As MELRADEXCommon.EventCategory
        Get
            Return MELRADEX_ThreadException.EventCategory
        End Get
        Set(ByVal value As MELRADEXCommon.EventCategory)
            MELRADEX_ThreadException.EventCategory = value
        End Set
    End Property

    Public Property MELRADEXErr_Number() As Integer
        Get
            Return CurrentThreadStatus.ThreadException.ErrNumber
        End Get
        Set(ByVal value As Integer)
            CurrentThreadStatus.ThreadException.ErrNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Reading formats the text through MELRADEXException.MELRADEX_ExceptionMessage while writing
    ''' goes through SetMessage, so the getter does not simply return the assigned string field.
    ''' </summary>
    Public Property MELRADEXErr_Description() As String
        Get
            Return MELRADEXException.MELRADEX_ExceptionMessage(CurrentThreadStatus.ThreadException)
        End Get
        Set(ByVal value As String)
            CurrentThreadStatus.ThreadException.SetMessage(value)
        End Set
    End Property

    ''' <summary>
    ''' All the MELRADEXErr_ properties read and write through this object, so assigning a new one
    ''' replaces the number, message, severity and category together.
    ''' </summary>
    Public Property MELRADEX_ThreadException() As MELRADEXException
        Get
            Return CurrentThreadStatus.ThreadException
        End Get
        Set(ByVal value As MELRADEXException)
            CurrentThreadStatus.ThreadException = value
        End Set
    End Property

    ''' <summary>
    ''' Despite its name this returns the stack trace of the current exception object, not a source
    ''' name.
    ''' </summary>
    Public ReadOnly Property MELRADEXErr_Source() As String
        Get
            Return CurrentThreadStatus.ThreadException.StackTrace
        End Get
    End Property

    ''' <summary>
    ''' Returns the same object as the MELRADEX_ThreadException getter but offers no setter.
    ''' </summary>
    Public ReadOnly Property MELRADEXErr_LastException() As MELRADEXException
        Get
            Return CurrentThreadStatus.ThreadException
        End Get
    End Property

    ''' <summary>
    ''' Turns a fragment of HTML into plain text in a fixed order: paragraph and break tags become
    ''' line breaks, all other tags are removed, and then four entities are decoded. VB's Len treats
    ''' Nothing as zero, so a null input returns an empty string. For example,
    ''' "&lt;P&gt;a&amp;amp;b&lt;br/&gt;c" gives a line break followed by "a&amp;bc", because
    ''' "&lt;br/&gt;" without the space is caught only by the regex and gets no line break.
    ''' </summary>
    Public Shared Function HTMLStripOutTags(ByVal HTML As String) As String
        Dim Answer As String

        If Len(HTML) = 0 Then
            Answer = ""
        Else
            ' CompareMethod.Text makes these replacements case-insensitive, so "<P>" and "<BR>"
            ' match too. Start 1 with count -1 replaces every occurrence.
            HTML = Replace(HTML, "<p>", Environment.NewLine, 1, -1, CompareMethod.Text)
            HTML = Replace(HTML, "</p>", "", 1, -1, CompareMethod.Text)
            HTML = Replace(HTML, "<br>", Environment.NewLine, 1, -1, CompareMethod.Text)
            HTML = Replace(HTML, "<br />", Environment.NewLine, 1, -1, CompareMethod.Text)
            ' This runs after the <p> and <br> replacements, so those become line breaks before
            ' every remaining tag is dropped. It runs before entity decoding, so an encoded
            ' "&lt;b&gt;" survives as the text "<b>".
            HTML = Regex.Replace(HTML, "<[^>]*>", "")
            HTML = Replace(HTML, "&lt;", "<", 1, -1, CompareMethod.Text)
            HTML = Replace(HTML, "&gt;", ">", 1, -1, CompareMethod.Text)
            ' &amp; is decoded after &lt; and &gt;, so "&amp;lt;" becomes "&lt;" rather than "<".
            HTML = Replace(HTML, "&amp;", "&", 1, -1, CompareMethod.Text)
            HTML = Replace(HTML, "&nbsp;", " ", 1, -1, CompareMethod.Text)
            Answer = HTML
        End If

        Return Answer
    End Function

    ''' <summary>
    ''' Overwrites a file with the encoded text, creating it when missing. The work is bracketed by
    ''' MELRADEX_RoutinePush and MELRADEX_RoutinePop, with the pop in Finally so it runs on success
    ''' and on failure. Errors are attached through MELRADEX_AssertErrAttach and rethrown unchanged.
    ''' </summary>
    Public Sub ReplaceFileContents(ByVal Path As String, ByVal NewContent As String, Optional ByVal Encoding As System.Text.Encoding = Nothing)
        Dim StackFrameNumber As Integer
        Try
            StackFrameNumber = MELRADEX_RoutinePush("MELRADEXCommon.ReplaceFileContents", -2)

            Using Stream As New System.IO.FileStream(Path, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
                ' OpenOrCreate keeps existing bytes, so truncating to zero is what stops shorter
                ' new content from leaving the tail of the old file behind.
                Stream.SetLength(0)
                Stream.Seek(0, IO.SeekOrigin.Begin)

                If Encoding Is Nothing Then
                    ' The second argument makes unpaired surrogates in NewContent throw rather
                    ' than be replaced. GetBytes never emits the preamble, so no byte-order mark
                    ' is written whatever the first argument says.
                    Encoding = New System.Text.UTF8Encoding(True, True)
                End If
                Dim Buffer() As Byte = Encoding.GetBytes(NewContent)
                Stream.Write(Buffer, 0, CInt(Buffer.Length))
                Stream.Close()
            End Using

        Catch Ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        Finally
            MELRADEX_RoutinePop(StackFrameNumber)
        End Try
    End Sub

#Region "MELRADEX_Thread_Status"
    ''' <summary>
    ''' Returns the current deployment version when the application was network-deployed and an
    ''' empty string otherwise. Any exception from the deployment API is swallowed and also yields
    ''' an empty string.
    ''' </summary>
    Function MELRADEX_PublishedVersion() As String
        Dim ProductVersion As String = ""
        Try
            If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
                ProductVersion = System.Deployment.Application.ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString()
            End If
        Catch Ex As Exception

        End Try
        Return ProductVersion
    End Function

    ''' <summary>
    ''' Builds a number from the process id and managed thread id. Each is masked to its low 15 bits
    ''' (0 to 32767), the two are joined as decimal text with a "0" between them, and only the last
    ''' eight digits are kept so the value fits in an Integer. For example, process 4660 and thread
    ''' 12 give 4660012, while 32767 and 32767 give "32767032767", cut to 67032767.
    ''' </summary>
    Function ProcessAndThreadId() As Integer
        'return a an integer that is generated from a combination of the thread and process id.
        Dim ThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim ProcId As Integer = GetCurrentProcessId()
        ProcId = ProcId And 32767
        ThreadId = ThreadId And 32767

        Dim X As String = String.Format("{0}0{1}", ProcId, ThreadId)

        If Len(X) > 8 Then
            X = Right(X, 8)
        End If
        Return CInt(X)
    End Function

    ''' <summary>
    ''' The traced layout is one AllocHGlobal block of [marker][BytesNeeded user bytes][marker], and
    ''' the caller gets the address MarkerSize past its start. For example, with a 40-byte marker a
    ''' request for 100 allocates 180 and returns base+40. Free it with MELRADEX_MemoryFree under
    ''' the same mode, since only the traced path maps the user pointer back to the block start.
    ''' </summary>
    Function MELRADEX_MemoryAllocate(ByVal BytesNeeded As Integer) As IntPtr

        Dim UserMemory As IntPtr 'memory to be returned to the user

        ' The traced path is taken when DebugMode or cMELRADEXLog.MemoryStatsActive is set.
        ' Otherwise the caller gets a bare AllocHGlobal block, left uninitialised, with no markers
        ' and no trace entry.
        If DebugMode OrElse cMELRADEXLog.MemoryStatsActive Then
            'when in debug mode we offer more sophistaced memory tracing

            Dim Marker As MemoryMarker = Nothing
            ' The marker's marshalled size sets the prefix and suffix widths. MemoryVerify and
            ' MELRADEX_MemoryFree compute it the same way to step back from the user pointer to
            ' the prefix.
            Dim MarkerSize As Integer = Marshal.SizeOf(Marker)

            Marker.MemoryGUID = Guid.NewGuid 'marker is only a unique string. We want to make sure at low 
            Marker.ptrUserMemory = IntPtr.Zero 'this value is filled in later after we allocate the memory
            Marker.UserBuffSize = BytesNeeded
            ' The fixed integer and string let MemoryVerify recognise a marker; the GUID, pointer
            ' and size must also match between prefix and suffix.
            Marker.MarkerInt = &H12345678
            Marker.MarkerString = "MELRADEX_MemoryMarkr"

            Dim PrefixAndPostfixSize As Integer = BytesNeeded + MarkerSize + MarkerSize
            'allocate memory + pre and post markers
            Dim AllocatedBuffer As IntPtr = Marshal.AllocHGlobal(PrefixAndPostfixSize)
            UserMemory = New IntPtr(AllocatedBuffer.ToInt64 + MarkerSize) 'ptr to user region (skiping over marker)
            ' The pointer is set only now because the block address is unknown until AllocHGlobal
            ' returns; prefix and suffix carry the same value and MemoryVerify checks it.
            Marker.ptrUserMemory = UserMemory
            Marshal.StructureToPtr(Marker, AllocatedBuffer, False) 'Write prefix

            'make note of this memory allocation in our trace table
            Dim Entry As MemoryTraceEntry = Nothing
            ' Creator, time, thread and owning log are kept for MELRADEX_MemoryReport. ptrRelease
            ' keeps the block start so MELRADEX_MemoryFree can release the whole allocation
            ' starting from the user pointer.
            Entry.Creator = StackFrame(True, 2)
            Entry.ptrRelease = AllocatedBuffer
            Entry.ptrUserMemory = UserMemory
            Entry.ThreadId = Threading.Thread.CurrentThread.ManagedThreadId
            Entry.cMELRADEXLog = Me.cMELRADEXLog
            Entry.TimeAllocated = DateTime.UtcNow
            Entry.UserBuffSize = BytesNeeded
            SyncLock m_MemoryTraceLock
                ' The table is keyed by the user pointer as a 64-bit integer, the same key
                ' MemoryVerify and MELRADEX_MemoryFree look up.
                m_MemoryTrace.Add(UserMemory.ToInt64, Entry)
            End SyncLock

            ZeroMemory(UserMemory, BytesNeeded) 'ensure all bytes are clean to start with


            ' The suffix starts right after the last user byte, so any write past BytesNeeded
            ' lands in it and is caught by MemoryVerify.
            AllocatedBuffer = New IntPtr(UserMemory.ToInt64 + BytesNeeded) 'point to end of user mempry
            Marshal.StructureToPtr(Marker, AllocatedBuffer, False) 'write suffix

            cMELRADEXLog.InsertMsg(String.Format("MELRADEX_MemoryAllocate Allocated Bytes={0} 0x{1:x}", BytesNeeded, UserMemory.ToInt64), True, True)
        Else
            UserMemory = Marshal.AllocHGlobal(BytesNeeded)
        End If

        Return UserMemory
    End Function

    ''' <summary>
    ''' Copies a string into unmanaged memory as UTF-16. In traced mode the block gets the same
    ''' marker layout and trace entry as MELRADEX_MemoryAllocate, sized by Unicode.GetMaxByteCount
    ''' plus two bytes for a terminator.
    ''' </summary>
    Function MELRADEX_MemoryAllocateString(ByVal InputString As String) As IntPtr
        Dim BuffPtr As IntPtr

        If DebugMode OrElse cMELRADEXLog.MemoryStatsActive Then
            ' The push happens only on the traced path and is popped after the suffix is written.
            Dim StackFramePush As Integer = MELRADEX_RoutinePush("MELRADEXCommon.MELRADEX_MemoryAllocateString: " & InputString, -2)

            'when in debug mode we offer more sophistaced memory tracing
            Dim Marker As MemoryMarker = Nothing
            Dim MarkerSize As Integer = Marshal.SizeOf(Marker)
            Marker.MemoryGUID = Guid.NewGuid 'marker is only a unique string. We want to make sure at low 
            Marker.ptrUserMemory = IntPtr.Zero 'this value is filled in later after we allocate the memory
            Marker.UserBuffSize = System.Text.Encoding.Unicode.GetMaxByteCount(Len(InputString)) + 2
            Marker.MarkerInt = &H12345678
            Marker.MarkerString = "MELRADEX_MemoryMarkr"

            Dim PrefixAndPostfixSize As Integer = Marker.UserBuffSize + MarkerSize + MarkerSize
            'allocate memory + pre and post markers
            Dim AllocatedBuffer As IntPtr = Marshal.AllocHGlobal(PrefixAndPostfixSize)
            BuffPtr = New IntPtr(AllocatedBuffer.ToInt64 + MarkerSize) 'ptr to user region (skiping over marker)
            Marker.ptrUserMemory = BuffPtr
            Marshal.StructureToPtr(Marker, AllocatedBuffer, False) 'Write prefix

            'make note of this memory allocation in our trace table
            Dim Entry As MemoryTraceEntry = Nothing
            Entry.Creator = StackFrame(True, 2)
            Entry.ptrRelease = AllocatedBuffer
            Entry.ptrUserMemory = BuffPtr
            Entry.ThreadId = Threading.Thread.CurrentThread.ManagedThreadId
            Entry.cMELRADEXLog = Me.cMELRADEXLog
            Entry.TimeAllocated = DateTime.UtcNow
            Entry.UserBuffSize = Marker.UserBuffSize
            SyncLock m_MemoryTraceLock
                m_MemoryTrace.Add(BuffPtr.ToInt64, Entry)
            End SyncLock

            ' A Nothing string becomes an empty string here, so tracing returns a buffer, while
            ' StringToHGlobalUni below returns IntPtr.Zero for Nothing; callers must handle both
            ' results.
            CopyMemoryString(Marker.ptrUserMemory, If(InputString, ""), Marker.UserBuffSize)
            AllocatedBuffer = New IntPtr(BuffPtr.ToInt64 + Marker.UserBuffSize) 'point to end of user mempry
            Marshal.StructureToPtr(Marker, AllocatedBuffer, False) 'write suffix


            cMELRADEXLog.InsertMsg(String.Format("MELRADEX_MemoryAllocateString Allocated Bytes={0} 0x{1:x}", Marker.UserBuffSize, BuffPtr.ToInt64), True, True)

            MELRADEX_RoutinePop(StackFramePush)

        Else
            BuffPtr = System.Runtime.InteropServices.Marshal.StringToHGlobalUni(InputString)
        End If

        Return BuffPtr
    End Function

    ''' <summary>
    ''' Packs the strings into one unmanaged block as UTF-16, each followed by a two-byte null, with
    ''' one more two-byte null after the last, and reports the total through DataSize. Nothing or an
    ''' empty array returns IntPtr.Zero and leaves DataSize as the caller passed it.
    ''' </summary>
    Function MELRADEX_MemoryAllocateStringArray(ByVal InputStrings() As String, Optional ByRef DataSize As Integer = 0) As IntPtr
        Dim BuffPtr As IntPtr

        If InputStrings Is Nothing OrElse InputStrings.Length = 0 Then
            Return IntPtr.Zero
        End If

        ' Joining with a one-character separator counts two bytes per gap, which stands in for the
        ' terminators of all strings but the last; the added 4 covers the last terminator and the
        ' closing null. For {"ab", "c"}: "ab!c" is 8 bytes plus 4 gives 12, matching 4+2 and 2+2
        ' from the copy loop plus the final 2.
        DataSize = CInt(System.Text.Encoding.Unicode.GetByteCount(String.Join("!", InputStrings)) + 4)

        If DebugMode OrElse cMELRADEXLog.MemoryStatsActive Then
            Dim StackFramePush As Integer = MELRADEX_RoutinePush("MELRADEXCommon.MELRADEX_MemoryAllocateStringArray", -2)

            'when in debug mode we offer more sophistaced memory tracing
            Dim Marker As MemoryMarker = Nothing
            Dim MarkerSize As Integer = Marshal.SizeOf(Marker)
            Marker.MemoryGUID = Guid.NewGuid 'marker is only a unique string. We want to make sure at low 
            Marker.ptrUserMemory = IntPtr.Zero 'this value is filled in later after we allocate the memory
            Marker.UserBuffSize = DataSize
            Marker.MarkerInt = &H12345678
            Marker.MarkerString = "MELRADEX_MemoryMarkr"

            Dim PrefixAndPostfixSize As Integer = Marker.UserBuffSize + MarkerSize + MarkerSize
            'allocate memory + pre and post markers
            Dim AllocatedBuffer As IntPtr = Marshal.AllocHGlobal(PrefixAndPostfixSize)
            BuffPtr = New IntPtr(AllocatedBuffer.ToInt64 + MarkerSize) 'ptr to user region (skiping over marker)
            Marker.ptrUserMemory = BuffPtr
            Marshal.StructureToPtr(Marker, AllocatedBuffer, False) 'Write prefix

            'make note of this memory allocation in our trace table
            Dim Entry As MemoryTraceEntry = Nothing
            Entry.Creator = StackFrame(True, 2)
            Entry.ptrRelease = AllocatedBuffer
            Entry.ptrUserMemory = BuffPtr
            Entry.ThreadId = Threading.Thread.CurrentThread.ManagedThreadId
            Entry.cMELRADEXLog = Me.cMELRADEXLog
            Entry.TimeAllocated = DateTime.UtcNow
            Entry.UserBuffSize = Marker.UserBuffSize
            SyncLock m_MemoryTraceLock
                m_MemoryTrace.Add(BuffPtr.ToInt64, Entry)
            End SyncLock

            ' Each step advances by the string's byte count plus two, so after the loop CurrentPtr
            ' sits exactly two bytes before the end of the user region, where the closing null
            ' goes.
            Dim CurrentPtr As IntPtr = BuffPtr
            For Each Str As String In InputStrings
                Dim StringSize As Integer = CInt(System.Text.Encoding.Unicode.GetByteCount(Str) + 2)
                CopyMemoryString(CurrentPtr, Str, StringSize)
                CurrentPtr = New IntPtr(CurrentPtr.ToInt64 + StringSize)
            Next

            'write null termination into buffer
            Marshal.WriteInt16(CurrentPtr, 0S)

            AllocatedBuffer = New IntPtr(BuffPtr.ToInt64 + Marker.UserBuffSize) 'point to end of user mempry
            Marshal.StructureToPtr(Marker, AllocatedBuffer, False) 'write suffix

            cMELRADEXLog.InsertMsg(String.Format("MELRADEX_MemoryAllocateStringArray Allocated Bytes={0} 0x{1:x}", Marker.UserBuffSize, BuffPtr.ToInt64), True, True)

            MELRADEX_RoutinePop(StackFramePush)

        Else

            ' Uses the same packing as the traced path but with no markers and no trace entry;
            ' DataSize is the whole allocation size.
            BuffPtr = Marshal.AllocHGlobal(DataSize)
            Dim CurrentPtr As IntPtr = BuffPtr

            For Each Str As String In InputStrings
                Dim StringSize As Integer = CInt(System.Text.Encoding.Unicode.GetByteCount(Str) + 2)
                CopyMemoryString(CurrentPtr, Str, StringSize)
                CurrentPtr = New IntPtr(CurrentPtr.ToInt64 + StringSize)
            Next

            'write null termination into buffer
            Marshal.WriteInt16(CurrentPtr, 0S)
        End If


        Return BuffPtr
    End Function

    ''' <summary>
    ''' Checks the markers around a traced buffer and throws if they are damaged; outside traced
    ''' mode it does nothing. The release pointer found by MemoryVerify is discarded since nothing
    ''' is freed here.
    ''' </summary>
    Sub MELRADEX_MemoryVerify(ByVal ptrBuffer As IntPtr)
        Dim PopCode As Integer
        Dim Dummy As IntPtr
        If DebugMode OrElse cMELRADEXLog.MemoryStatsActive Then
            PopCode = MELRADEX_RoutinePush("MELRADEXCommon.MELRADEX_MemoryVerify", -2)
            Call MemoryVerify(ptrBuffer, Dummy)
            MELRADEX_RoutinePop(PopCode)
        End If
    End Sub

    ''' <summary>
    ''' Returns the user size recorded in the prefix and sets ptrRelease to the block start. It
    ''' returns -1 with ptrRelease zero when the pointer is null or has no trace entry. Corrupted
    ''' markers are logged with a memory dump and raise ApplicationException. MELRADEX_MemoryFree
    ''' relies on -1 to fall back to a plain FreeHGlobal.
    ''' </summary>
    Private Function MemoryVerify(ByVal ptrBuffer As IntPtr, ByRef ptrRelease As IntPtr) As Integer
        'will verify and return the size of allocated memory

        Dim Size As Integer = -1

        ptrRelease = IntPtr.Zero

        If ptrBuffer = IntPtr.Zero Then
            cMELRADEXLog.InsertMsg("MemoryVerify ignored due to null pointer.", True, True)
            Return Size
        End If

        Dim Entry As MemoryTraceEntry = Nothing
        SyncLock m_MemoryTraceLock
            ' When the lookup fails but the table is not empty, Entry keeps its default value,
            ' whose zero ptrRelease is caught by the next check.
            If m_MemoryTrace.TryGetValue(ptrBuffer.ToInt64, Entry) = False AndAlso m_MemoryTrace.Count = 0 Then
                'when the tracing list is empty we bypass the verify
                'this is important because the dynamic language runtime will allocate memory outside of our control upon the first GC
                Return Size
            End If
        End SyncLock

        If Entry.ptrRelease = IntPtr.Zero Then
            cMELRADEXLog.InsertMsg("MemoryVerify ignored because memory pointer is not found in our trace table. Perhaps the memory was allocated before tracing was started. " & String.Format("Pointer=0x{0:x}", ptrBuffer.ToInt64), True, True)
            Return Size
        End If

        ptrRelease = Entry.ptrRelease 'buffer to use for releasing the memory

        Dim Marker As MemoryMarker = Nothing
        Dim MarkerSize As Integer = Marshal.SizeOf(Marker)
        ptrBuffer = New IntPtr(ptrBuffer.ToInt64 - MarkerSize) 'back up over marker so that we point at pre-fixed marker
        Marker = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(ptrBuffer, GetType(MemoryMarker)), MemoryMarker)

        Dim ExpectedUserPtr As New IntPtr(ptrBuffer.ToInt64 + MarkerSize)
        ' The block was found by this user pointer, so a stored pointer that differs from the
        ' address just past the prefix means the prefix bytes were overwritten.
        If (Marker.MarkerString <> "MELRADEX_MemoryMarkr" _
            OrElse Marker.MarkerInt <> &H12345678 _
            OrElse Marker.ptrUserMemory <> ExpectedUserPtr) Then
            cMELRADEXLog.InsertMsg("Memory prefix is corrupted. " & Environment.NewLine & MELRADEX_DumpMemory(ptrBuffer, MarkerSize), True, True)
            Throw New ApplicationException(String.Format("Memory prefix is corrupted at 0x{0:x}", ExpectedUserPtr.ToInt64))
        End If

        Size = Marker.UserBuffSize

        'verify that our marker exists after the requested allocation
        Dim PostMarker As MemoryMarker = Nothing
        ' The suffix is located using the size read from the prefix, which is why the prefix is
        ' validated first.
        PostMarker = CType( _
            System.Runtime.InteropServices.Marshal.PtrToStructure( _
                New IntPtr(ptrBuffer.ToInt64 + MarkerSize + Marker.UserBuffSize), _
                GetType(MemoryMarker)), _
                MemoryMarker)
        ' Every field of the suffix must equal the prefix, including the per-allocation GUID, so a
        ' suffix copied from another block also fails.
        If PostMarker.MemoryGUID <> Marker.MemoryGUID _
            OrElse PostMarker.ptrUserMemory <> Marker.ptrUserMemory _
            OrElse PostMarker.MarkerString <> Marker.MarkerString _
            OrElse PostMarker.MarkerInt <> Marker.MarkerInt _
            OrElse PostMarker.UserBuffSize <> Marker.UserBuffSize Then
            cMELRADEXLog.InsertMsg("Memory suffix is corrupted. " & Environment.NewLine & MELRADEX_DumpMemory(ptrBuffer, MarkerSize + Marker.UserBuffSize + MarkerSize), True, True)
            Throw New ApplicationException(String.Format("Memory suffix is corrupted at 0x{0:x}", ExpectedUserPtr.ToInt64))
        End If

        Return Size
    End Function

    ''' <summary>
    ''' Frees a block from any of the allocators above and clears the caller's variable through
    ''' ByRef; IntPtr.Zero is ignored. If MemoryVerify throws on corrupted markers, nothing is freed
    ''' and the pointer is left unchanged.
    ''' </summary>
    Sub MELRADEX_MemoryFree(ByRef ptrBuffer As IntPtr)

        Dim Size As Integer
        Dim ptrRelease As IntPtr 'pointer to use for releasing the buffer

        If ptrBuffer <> IntPtr.Zero Then
            If DebugMode OrElse cMELRADEXLog.MemoryStatsActive Then
                Size = MemoryVerify(ptrBuffer, ptrRelease)
                ' Zero or more means a traced block. -1 means the pointer was untracked, for
                ' example allocated before tracing began, so it is freed as given.
                If Size >= 0 Then

                    Dim Marker As MemoryMarker = Nothing
                    Dim MarkerSize As Integer = Marshal.SizeOf(Marker)
                    Dim ptrCurrent As New IntPtr(ptrBuffer.ToInt64 - MarkerSize) 'Point to start of marker
                    Marker = CType(Marshal.PtrToStructure(ptrCurrent, GetType(MemoryMarker)), MemoryMarker)

                    ' The markers are wiped along with the data before release, so the freed bytes
                    ' no longer hold a valid marker or the old contents.
                    ZeroMemory(ptrCurrent, Marker.UserBuffSize + MarkerSize + MarkerSize) 'ensure all bytes are cleaned

                    SyncLock m_MemoryTraceLock
                        ' Freeing and removing under one lock keeps other threads from seeing a
                        ' table entry for a block that has already been released.
                        Marshal.FreeHGlobal(ptrRelease)
                        m_MemoryTrace.Remove(ptrBuffer.ToInt64)
                    End SyncLock

                    cMELRADEXLog.InsertMsg(String.Format("MELRADEX_MemoryFree Bytes={0} 0x{1:x}", Size, ptrBuffer.ToInt64), True, True)
                Else
                    Marshal.FreeHGlobal(ptrBuffer)
                End If
                ptrBuffer = IntPtr.Zero
            Else
                'we always set this value to zero so some simple coding errors are caught
                'release the memory which was allocated using their: AllocHGlobal
                Marshal.FreeHGlobal(ptrBuffer)
                ptrBuffer = IntPtr.Zero
                Exit Sub
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a text listing of the traced blocks still recorded whose owning log is this object's
    ''' cMELRADEXLog. Each block gets a line with its creator and local time in round-trip format,
    ''' then a line with the pointer in hex and decimal, the size and the thread. Allocations made
    ''' outside traced mode never appear.
    ''' </summary>
    Function MELRADEX_MemoryReport() As String
        Dim Answer As String
        Dim StackFrame As Integer
        Dim Report As New Text.StringBuilder(4096)


        Try


            StackFrame = MELRADEX_RoutinePush("MELRADEXCommon.MELRADEX_MemoryReport", -2)
            With Report
                .Append("Unmanaged memory allocations:")
                .Append(Environment.NewLine)


                SyncLock m_MemoryTraceLock
                    For Each Entry As MemoryTraceEntry In m_MemoryTrace.Values
                        ' Is compares references, so blocks recorded under a different log
                        ' instance are skipped.
                        If Entry.cMELRADEXLog Is cMELRADEXLog Then 'only report stats for the specific MELRADEXLog object were self
                            .Append("Active memory allocated by ")
                            .Append(Entry.Creator)
                            .Append(" at local time ")
                            .Append(Entry.TimeAllocated.ToLocalTime.ToString("O"))
                            .Append(Environment.NewLine)
                            .Append(String.Format("    ptr=x{0:x}({1}), Bytes={2}, ThreadId={3}", _
                            Entry.ptrUserMemory.ToInt64, Entry.ptrUserMemory.ToString, Entry.UserBuffSize, _
                            Entry.ThreadId))
                            .Append(Environment.NewLine)
                        End If
                    Next
                End SyncLock
            End With
        Catch Ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        Finally
            ' The report text is captured in Finally, but on an exception the Throw above leaves
            ' the function before it is returned.
            Answer = Report.ToString
            MELRADEX_RoutinePop(StackFrame)
        End Try

        Return Answer
    End Function

#End Region

End Class
