' Keeps a notification-icon view of the file locks that scheduler services report, and tracks
' which of those locks block the current user. Service-set events arrive on any thread. Discovery
' and connection events start background tasks that run ProcessServiceSet, which passes each
' scheduler found to ConnectToScheduler on the lock window's dispatcher, and that subscribes to
' lock status on another background task. Status packages are marshalled to the application
' dispatcher and merged into g_LockList and the m_IdxLockStatus index, with balloon tips when a
' lock starts or stops blocking the user. ConnectToScheduler and status processing serialise their
' changes to g_Servers and the lock collections on m_LockDBUpdates.
Imports System.IO
Imports System.Windows

Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Xml.Serialization
Imports System.Windows.Threading
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Reflection
Imports DorleTra.MELRADEXCommon
Imports System.Threading
Imports System.Runtime.InteropServices
Imports PelneVex


Module Globals

#Region "Variables "

    Private Const ModuleName As String = "Globals"
    ''' <summary>
    ''' Taken by LockDBUpdates in ConnectToScheduler and by ProcessServiceSet_StatusPackage, each
    ''' releasing it in its Finally. A Mutex belongs to the thread that acquired it, so the release must happen on that same
    ''' thread.
    ''' </summary>
    Private m_LockDBUpdates As New System.Threading.Mutex(False)

#Region "Global SPIEngine Variables"

    Public g_ClientConfig As SelriTo.MELRADEXClientConfig
    Public g_WPFThemes As DraviVex.WPFTheme
    Public g_LockStatusWindow As LockStatusWindow
    Public ReadOnly g_RemoteDBGuid As Guid = New Guid("F72463E3-E975-40E7-848D-0FA39CCC9960")

#End Region

    Public g_NetConfigPath As String = ""
    ''' <summary>
    ''' Comma-separated, upper-case DOMAIN\USER names that UpdateConnectionUsers builds. Every
    ''' subscribe request sends it as RequestorUserId.
    ''' </summary>
    Public g_ConnectionsUsers As String = ""
    ''' <summary>
    ''' Holds one entry per ComService, matched by reference on ComService. ConnectToScheduler
    ''' rebuilds it in sorted order, and lookups scan it linearly.
    ''' </summary>
    Public Property g_Servers As ObservableCollection(Of SelriTo.SchedulerServiceItem) = New ObservableCollection(Of SelriTo.SchedulerServiceItem)

    ''' <summary>
    ''' Index by LockId over the same LockStatusRec instances held in g_LockList.
    ''' ProcessServiceSet_StatusPackage adds and removes in both together, so a record is in both or
    ''' in neither.
    ''' </summary>
    Private m_IdxLockStatus As New Dictionary(Of Guid, LockStatusRec)

    ''' <summary>
    ''' Its events fire on arbitrary threads, so each handler below either starts a task or marshals
    ''' to a dispatcher before touching shared collections.
    ''' </summary>
    Public WithEvents ServiceSet As MELRADEXComServiceSetLib.ComServiceSet

    Private _LockList As ObservableCollection(Of LockStatusRec) = New ObservableCollection(Of LockStatusRec)
    ''' <summary>
    ''' Only the collection reference is read-only. Its contents change as status packages are
    ''' processed, and observers bound to it see those changes.
    ''' </summary>
    Public ReadOnly Property g_LockList As ObservableCollection(Of LockStatusRec)
        Get
            Return _LockList
        End Get
    End Property

    Public ReadOnly Property UserIdUppercase As String
        Get
            ' A Static local is evaluated once, on the first read, and cached for the process. For
            ' example, domain "corp" and user "user1" give "CORP\USER1".
            Static st_DomainAxUser As String = (Environment.UserDomainName & "\" & Environment.UserName).ToUpperInvariant
            Return st_DomainAxUser
        End Get
    End Property
#End Region

#Region "Service Set Functions Functions"

    ''' <summary>
    ''' This provides a single point from different threads
    ''' </summary>
    ''' <param name="ServiceItem"></param>
    ''' <remarks></remarks>
    Private Sub ServiceSet_AgentDiscovered(ServiceItem As MELRADEXComServiceSetLib.ComServiceItem) Handles ServiceSet.AgentDiscovered
        Dim F As Integer
        Try
            F = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Globals.ServiceSet_AgentDiscovered " & ServiceItem.DisplayName())
            ' Runs on a long-running task so the event thread is not held. OnlyIfNew is True, so a
            ' scheduler that is already running is not subscribed again.
            Task.Factory.StartNew(Sub()
                                      ProcessServiceSet(ServiceItem, True)
                                  End Sub, TaskCreationOptions.LongRunning)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(F)
        End Try
    End Sub

    ''' <summary>
    ''' This provides a single point from different threads
    ''' </summary>
    ''' <param name="ServiceItem"></param>
    ''' <remarks></remarks>
    Private Sub ServiceSet_ConnectionEstablished(ServiceItem As MELRADEXComServiceSetLib.ComServiceItem) Handles ServiceSet.ConnectionEstablished
        Dim F As Integer
        Try
            F = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Globals.ServiceSet_ConnectionEstablished " & ServiceItem.DisplayName())
            ' Unlike discovery, OnlyIfNew is False here, so ConnectToScheduler goes on to
            ' resubscribe even when the scheduler item reports it is running.
            Task.Factory.StartNew(Sub()
                                      ProcessServiceSet(ServiceItem, False)
                                  End Sub, TaskCreationOptions.LongRunning)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(F)
        End Try
    End Sub

    ''' <summary>
    ''' This provides a single point from different threads
    ''' </summary>
    ''' <param name="ServiceItem"></param>
    ''' <param name="exSPI"></param>
    ''' <param name="ServiceName"></param>
    ''' <remarks></remarks>
    Private Sub ServiceSet_ConnectionLost(ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, exSPI As DorleTra.MELRADEXException, ServiceName As String) Handles ServiceSet.ConnectionLost
        Dim F As Integer
        Try
            F = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Globals.ServiceSet_ConnectionLost")
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connection lost to {0}", ServiceItem.DisplayName()) & vbCrLf & DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(exSPI))
            End If

            ' ProcessServiceSet_ConnectionLost changes scheduler items that the window shows, so
            ' it must run on the lock window's dispatcher thread. It is called directly when
            ' already there, otherwise queued with BeginInvoke.
            If Thread.CurrentThread() Is g_LockStatusWindow.Dispatcher.Thread Then
                ProcessServiceSet_ConnectionLost(ServiceItem)
            Else
                g_LockStatusWindow.Dispatcher.BeginInvoke(Sub()
                                                              ProcessServiceSet_ConnectionLost(ServiceItem)
                                                          End Sub)
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(F)
        End Try
    End Sub

    Private Sub ProcessServiceSet_ConnectionLost(ServiceItem As MELRADEXComServiceSetLib.ComServiceItem)
        Dim F As Integer
        Try
            F = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Globals.ProcessServiceSet_ConnectionLost")
            ' Items are matched by reference to the ComService object that raised the event. Only
            ' the first match is updated.
            For Each info As SelriTo.SchedulerServiceItem In g_Servers
                If info.ComService Is ServiceItem Then
                    ' The tooltip text depends on whether the Scheduler bit is set in the
                    ' service's config flags.
                    If Not (info.ComService.ServiceConfigsFlags And PelneVex.MFTEnums.Server_ServiceConfigsFlags.Scheduler) = 0 Then
                        info.ToolTipMessage = MELRADEXMsgManager4.MELRADEX_Msg(6184)
                    Else
                        info.ToolTipMessage = MELRADEXMsgManager4.MELRADEX_Msg(6185)
                    End If

                    info.ConnectionStatusChanged()

                    ' ReportedAsConnected limits the connection-lost balloon to once per connected
                    ' period. ConnectToScheduler and ConnectToSchedulerWorker set the flag again
                    ' when a connection is reported.
                    If info.ReportedAsConnected Then
                        info.ReportedAsConnected = False
                        g_ClientConfig.DisplayBalloonTip(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5715), ServiceItem.DisplayName()), g_LockStatusWindow.PopUpDisplayTime, MELRADEXMsgManager4.MELRADEX_Msg(6186), Forms.ToolTipIcon.Error)
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(F)
        End Try
    End Sub
    ''' <summary>
    ''' This provides a single point from different threads
    ''' </summary>
    ''' <param name="ServiceItem"></param>
    ''' <param name="ServiceName"></param>
    ''' <remarks></remarks>
    Private Sub ServiceSet_ConnectionRecovered(ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, ServiceName As String) Handles ServiceSet.ConnectionRecovered
        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ServiceSet_ConnectionRecovered for {0}, ServiceName={1}", ServiceItem.DisplayName(), ServiceName))
        End If
    End Sub

    ''' <summary>
    ''' This provides a single point from different threads
    ''' </summary>
    ''' <param name="StatusPackages"></param>
    ''' <param name="ComServiceId"></param>
    ''' <remarks></remarks>
    Private Sub ServiceSet_StatusPackages(StatusPackages() As ZendaTec.StatusPackage, ComServiceId As Guid) Handles ServiceSet.StatusPackages
        ' Status processing must run on the application dispatcher thread. Packages from other
        ' threads are queued at Normal priority, so batches are processed in the order they were
        ' queued.
        If Thread.CurrentThread Is System.Windows.Application.Current.Dispatcher.Thread Then
            ProcessStatusPackages(StatusPackages, ComServiceId)
        Else
            System.Windows.Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub() ProcessStatusPackages(StatusPackages, ComServiceId))
        End If
    End Sub

    Private Sub ProcessStatusPackages(StatusPackages() As ZendaTec.StatusPackage, ComServiceId As Guid)
        ' Packages are applied in array order, and each takes and releases the mutex separately.
        For Each StatusPackage In StatusPackages
            ProcessServiceSet_StatusPackage(StatusPackage, ComServiceId)
        Next
    End Sub

    Private Sub ProcessServiceSet_StatusPackage(StatusPackage As ZendaTec.StatusPackage, ComServiceId As Guid)
        Dim F As Integer
        ' A Mutex can be entered again by the thread that already owns it. Each WaitOne must be
        ' matched by a ReleaseMutex on that thread, which the Finally below does.
        Dim LockDBMutex As System.Threading.Mutex = m_LockDBUpdates
        Try
            LockDBMutex.WaitOne()

            F = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Globals.ProcessServiceSet_StatusPackage")

            Dim OldLockStatus As Dictionary(Of Guid, LockStatusRec) = Nothing
            Dim StatusPkg As ZendaTec.StatusPackage = StatusPackage

            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(StatusPkg.ToString)
            End If

            ' Lock entries are applied only when the package carries a list and its StatusChange
            ' flags include LockStatuses. Otherwise only the messages and icon text below are
            ' processed.
            If Not StatusPkg.LockStatuses Is Nothing AndAlso Not (StatusPkg.StatusChange And ZendaTec.PublisherInfo.StatusChangeFlags.LockStatuses) = 0 Then
                For Each LockStatus In StatusPkg.LockStatuses
                    ' An entry with an empty LockId is a reset marker. Every lock this ComService
                    ' reported before is discarded, and the entries that follow it in the same
                    ' package rebuild the set.
                    If LockStatus.LockId = Guid.Empty Then
                        ' We need to track all locks that are blocked before we remove those for this ComService from the list
                        OldLockStatus = New Dictionary(Of Guid, LockStatusRec)
                        For Each LockRec In g_LockList
                            If Not OldLockStatus.ContainsKey(LockRec.LockId) Then
                                OldLockStatus.Add(LockRec.LockId, LockRec)
                            End If
                        Next
                        'This means everything from this comservice was removed so empty our list
                        For RecIdx As Integer = m_IdxLockStatus.Count - 1 To 0 Step -1
                            ' The loop walks the index positions from last to first and removes
                            ' every record whose ComServiceId matches, from both the list and the
                            ' index.
                            Dim LockStatusItem = m_IdxLockStatus.Values(RecIdx)
                            If LockStatusItem.ComServiceId = ComServiceId Then
                                'Since removing from the lock recs doesn't generate events, we need to remove them here
                                g_LockList.Remove(m_IdxLockStatus.Values(RecIdx))
                                m_IdxLockStatus.Remove(LockStatusItem.LockId)
                            End If
                            LockStatusItem = Nothing
                        Next
                    Else
                        Dim LockStatusRec As LockStatusRec = Nothing
                        ' TryGetValue leaves LockStatusRec as Nothing when the LockId is unknown,
                        ' which is what the branches below test.
                        m_IdxLockStatus.TryGetValue(LockStatus.LockId, LockStatusRec)

                        ' An entry with an empty FileName removes the lock. A record that was
                        ' blocking the user raises a "no longer locked" tip. An unknown LockId is
                        ' ignored.
                        If Len(LockStatus.FileName) = 0 Then
                            If Not LockStatusRec Is Nothing Then
                                g_LockList.Remove(LockStatusRec)
                                m_IdxLockStatus.Remove(LockStatus.LockId)
                                With LockStatusRec
                                    If .MyAccessBlocked Then
                                        g_ClientConfig.DisplayBalloonTip($"'{ .FileName}' on {.ServerName} is no longer locked. ", g_LockStatusWindow.PopUpDisplayTime, "File now available", Forms.ToolTipIcon.Info, SelriTo.BalloonTip.TipTypes.Action)
                                    End If
                                End With
                            End If
                        Else
                            ' WasAccessBlocked holds the blocked state from before this entry,
                            ' taken from the live record or else from the pre-reset snapshot.
                            ' Warnings therefore fire only on a change from not blocked to
                            ' blocked.
                            Dim WasAccessBlocked As Boolean = False
                            If Not LockStatusRec Is Nothing Then
                                WasAccessBlocked = LockStatusRec.MyAccessBlocked
                            Else
                                ' See if there was a blocked record before the comservice disconnect/connect event fired
                                If Not OldLockStatus Is Nothing Then
                                    Dim OldRec As LockStatusRec = Nothing
                                    If OldLockStatus.TryGetValue(LockStatus.LockId, OldRec) Then
                                        WasAccessBlocked = OldRec.MyAccessBlocked
                                    End If
                                End If
                                ' A new record is added to the index and the list together,
                                ' keeping the two collections in step.
                                LockStatusRec = New LockStatusRec(LockStatus.ComputerName, LockStatus.Folder, LockStatus.FileName, LockStatus.LockStartTime, ComServiceId, LockStatus.LockId)
                                m_IdxLockStatus.Add(LockStatusRec.LockId, LockStatusRec)
                                g_LockList.Add(LockStatusRec)
                            End If
                            ' Owner and BlockedUsers are assigned before MyAccessBlocked is read
                            ' below, so the test sees the values this entry carries.
                            LockStatusRec.Owner = LockStatus.LockOwner
                            LockStatusRec.BlockedUsers = LockStatus.BlockedUsers
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg($"LockId={LockStatusRec.LockId}, MyAccessBlock={LockStatusRec.MyAccessBlocked}, PriorAccessBlocked={WasAccessBlocked}")
                            ' Example: a lock known and blocked before a reset and re-sent after
                            ' it gets WasAccessBlocked = True from the snapshot, so no new warning
                            ' appears.
                            If LockStatusRec.MyAccessBlocked AndAlso Not WasAccessBlocked Then
                                With LockStatusRec
                                    g_ClientConfig.DisplayBalloonTip($"'{ .FileName }' is locked by { .Owner } on { .ServerName } and cannot be opened for write access. ", g_LockStatusWindow.PopUpDisplayTime, "Access Blocked", Forms.ToolTipIcon.Warning, SelriTo.BalloonTip.TipTypes.Warning)
                                End With
                            End If
                            LockStatus = Nothing
                        End If
                    End If
                Next
            End If


            ' Runs only after a reset entry. A snapshot record whose LockId was not re-added, and
            ' which was blocking the user, is reported as available. Example: A and B were blocked
            ' and the package sends the reset then A only, so only B raises "no longer locked".
            If Not OldLockStatus Is Nothing Then
                For Each RecPrior In OldLockStatus.Values
                    'If it was blocked before this status notice but isn't now, tell user it is now available
                    If Not m_IdxLockStatus.ContainsKey(RecPrior.LockId) Then
                        If RecPrior.MyAccessBlocked Then
                            g_ClientConfig.DisplayBalloonTip($"'{ RecPrior.FileName }' on { RecPrior.ServerName } is no longer locked. ", g_LockStatusWindow.PopUpDisplayTime, "File now available", Forms.ToolTipIcon.Info, SelriTo.BalloonTip.TipTypes.Action)
                        End If
                    End If
                    RecPrior = Nothing
                Next
            End If

            Dim SchedItem As SelriTo.SchedulerServiceItem = Nothing
            ' Looks up the ComService by id in the service set, then finds the scheduler item that
            ' wraps that same object so its tooltip can show the package messages.
            Dim ComServiceItem = ServiceSet(ComServiceId)

            For Each TmpSchedItem As SelriTo.SchedulerServiceItem In g_Servers
                If TmpSchedItem.ComService Is ComServiceItem Then
                    SchedItem = TmpSchedItem
                    Exit For
                End If
            Next

            ' Any non-empty Messages text replaces the scheduler's tooltip and is also shown as an
            ' error balloon, even when no matching scheduler item is found.
            If Len(StatusPkg.Messages) > 0 Then
                If Not SchedItem Is Nothing Then
                    SchedItem.ToolTipMessage = StatusPkg.Messages()
                End If
                g_ClientConfig.DisplayBalloonTip(StatusPkg.Messages, g_LockStatusWindow.PopUpDisplayTime, MELRADEXMsgManager4.MELRADEX_Msg(5359), Forms.ToolTipIcon.Error)
            End If

            StatusPkg = Nothing

            ' The icon text is recounted from the whole list after every package. Zero and one
            ' blocked lock each use a fixed message, and more use a formatted one, e.g. three
            ' blocked locks format message 5362 with 3.
            Dim IconCnt As Integer = (From Rec In g_LockList Where Rec.MyAccessBlocked).Count
            If IconCnt = 0 Then
                g_LockStatusWindow.NotifyIcon.Text = MELRADEXMsgManager4.MELRADEX_Msg(5360)
            Else
                If IconCnt = 1 Then
                    g_LockStatusWindow.NotifyIcon.Text = MELRADEXMsgManager4.MELRADEX_Msg(5361)
                Else
                    g_LockStatusWindow.NotifyIcon.Text = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5362), IconCnt)
                End If
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(F)
            LockDBMutex.ReleaseMutex()
        End Try
    End Sub

    Private Sub ProcessServiceSet(ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, OnlyIfNew As Boolean)
        ' A Static list shared by all calls and threads. It keeps one ComServiceItem from being
        ' processed by two tasks at once. A call for an item already in progress returns at once
        ' and is not queued.
        Static InProcess As New List(Of MELRADEXComServiceSetLib.ComServiceItem)
        SyncLock InProcess
            If InProcess.Contains(ServiceItem) Then
                Exit Sub
            Else
                InProcess.Add(ServiceItem)
            End If
        End SyncLock

        Dim F As Integer
        Try
            F = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Globals.ProcessServiceSet")

            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                With ServiceItem
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} AutoDiscovered={1}, ServiceConfigsFlags={2}", .DisplayName(), .AutoDiscovered, .ServiceConfigsFlags.ToString()))
                End With
            End If


            ' The scheduler list from LocateSchedulers is extended with the item itself when its
            ' Scheduler flag is set, but only if it is not already listed, so it is never
            ' connected twice in one pass.
            Dim SchedulersFound As List(Of MELRADEXComServiceSetLib.ComServiceItem) = ServiceSet.LocateSchedulers()

            'Frequently an agent is configured as a scheduler and will be the same server that the agent is running on. But in the case of small systems,
            'this may not show up since we will use the agent's database instead of trying to access a scheduler. Only add a scheduler as opposed to an 
            'Agent if the configuration table entry has the SchedulerAgent flag set
            If Not (ServiceItem.ServiceConfigsFlags And PelneVex.MFTEnums.Server_ServiceConfigsFlags.Scheduler) = 0 AndAlso Not SchedulersFound.Contains(ServiceItem) Then
                SchedulersFound.Add(ServiceItem)
            End If

            For Each SchedAgentItem In SchedulersFound
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive() Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} was recognized as a scheduler by LocateSchedulers", SchedAgentItem.DisplayName()))
                End If
                ' ConnectToScheduler changes g_Servers, which the window displays, so it runs on
                ' the lock window's dispatcher. From this background task it is queued with
                ' BeginInvoke and may run after this method returns.
                If Thread.CurrentThread Is g_LockStatusWindow.Dispatcher.Thread Then
                    ConnectToScheduler(SchedAgentItem, OnlyIfNew, True)
                Else
                    g_LockStatusWindow.Dispatcher.BeginInvoke(Sub() ConnectToScheduler(SchedAgentItem, OnlyIfNew, True))
                End If
            Next
        Catch Ex As Exception
            g_WPFThemes.DebugNotify(Ex)
        Finally
            ' Removed in Finally so that an exception cannot leave the item blocked from all later
            ' processing.
            SyncLock InProcess
                InProcess.Remove(ServiceItem)
            End SyncLock
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(F)
        End Try
    End Sub

    ''' <summary>
    ''' This will create a schedulerItem for the specified ComService if it does not exist 
    ''' Then it will invoke a call to connect to this server.
    ''' </summary>
    ''' <param name="ServiceItem"></param>
    ''' <param name="OnlyIfNew">if true, we will not subscribe if we are already subscribed to it</param>
    ''' <param name="MarkAsScheduler">If true, we will mark this config entry as a scheduler in case it is not</param>
    ''' <returns>SchedulerItem that is 'fed' from this service</returns>
    ''' <remarks></remarks>
    Private Function ConnectToScheduler(ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, OnlyIfNew As Boolean, MarkAsScheduler As Boolean) As SelriTo.SchedulerServiceItem
        Dim F As Integer
        Dim ExistingSchedItem As SelriTo.SchedulerServiceItem = Nothing
        Try
            F = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Globals.ConnectToScheduler")

            ' Waits without limit for m_LockDBUpdates. The Finally releases it on every path out,
            ' including Exit Try.
            LockDBUpdates()

            ' ServiceItems are compared by reference. With OnlyIfNew set and the scheduler already
            ' running, Exit Try skips all work but still runs Finally and returns the existing
            ' item.
            For Each SchedItem As SelriTo.SchedulerServiceItem In g_Servers
                If SchedItem.ComService Is ServiceItem Then
                    ExistingSchedItem = SchedItem
                    If OnlyIfNew AndAlso ExistingSchedItem.SchedulerRunning Then
                        Exit Try
                    Else
                        Exit For
                    End If
                End If
            Next

            ' FindOrCreateServiceConfig looks up the config by ComServerName or creates it. When
            ' MarkAsScheduler is set, the Scheduler bit is OR-ed into its Flags so any existing
            ' bits remain.
            If ExistingSchedItem Is Nothing Then
                'If not mark as scheduler, then we may need to find the config record for later marking
                Dim ServiceConfig As MELRADEXComConfigLib.ServiceConfig = ServiceSet.clsMELRADEXComConfig.FindOrCreateServiceConfig(ServiceItem.ComServerName)

                If MarkAsScheduler Then
                    ServiceConfig.Flags = ServiceConfig.Flags Or PelneVex.MFTEnums.Server_ServiceConfigsFlags.Scheduler
                End If
                ExistingSchedItem = New SelriTo.SchedulerServiceItem(ServiceConfig, ServiceItem)
                'We need to this to the replacements list so we can resort and rebuild the list
                Dim ReplaceServers As New List(Of SelriTo.SchedulerServiceItem)(g_Servers)
                ReplaceServers.Add(ExistingSchedItem)
                ReplaceServers.Sort() 'Make sure list is sorted first for insert
                g_Servers.Clear()
                For Each Item In ReplaceServers
                    g_Servers.Add(Item)
                Next

            End If

            ' A service whose own config flags include Scheduler is subscribed on a thread-pool
            ' task so the dispatcher thread is not held. The mutex is released in Finally without
            ' waiting for that task.
            If Not ((ServiceItem.ServiceConfigsFlags And PelneVex.MFTEnums.Server_ServiceConfigsFlags.Scheduler) = 0) Then
                'The UI thread is probably going to invoke this again, so invoke it as a thread. It is fine for this to run on a background thread instead of the scheduler thread
                Task.Factory.StartNew(Sub()
                                          ConnectToSchedulerWorker(ExistingSchedItem)
                                      End Sub)

            Else
                ExistingSchedItem.ToolTipMessage = MELRADEXMsgManager4.MELRADEX_Msg(6189)
                ' A service without the Scheduler flag is not subscribed. It only gets a fixed
                ' tooltip and a one-time balloon while its ComService is connected.
                If ExistingSchedItem.ComService.StatusConnected AndAlso Not ExistingSchedItem.ReportedAsConnected Then
                    ExistingSchedItem.ReportedAsConnected = True
                    g_ClientConfig.DisplayBalloonTip(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(6190), ServiceItem.DisplayName()), 0, MELRADEXMsgManager4.MELRADEX_Msg(5355), Forms.ToolTipIcon.Info)
                End If
                ExistingSchedItem.ConnectionStatusChanged()
            End If

        Catch Ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(Ex)
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(F)
            m_LockDBUpdates.ReleaseMutex()
        End Try

        ' Returns Nothing only when a failure happened before an item was found or created. On the
        ' early exit it returns the existing item.
        Return ExistingSchedItem
    End Function

    ''' <summary>
    ''' This runs on a background thread
    ''' </summary>
    ''' <param name="SchedItem"></param>
    ''' <remarks></remarks>
    Private Sub ConnectToSchedulerWorker(SchedItem As SelriTo.SchedulerServiceItem)
        Dim F As Integer
        Try
            F = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Globals.ConnectToSchedulerWorker")

            ' Empty DBGuid and JobId with LockStatusAll; the same request shape is sent from
            ' ReSubscribeToStatus.
            Dim SubReq As New ZendaTec.SubscribeRequest
            SubReq.DBGuid = Guid.Empty
            SubReq.DetailsNeeded = ZendaTec.SubscribeRequest.StatusDetailFlags.LockStatusAll
            SubReq.JobId = Guid.Empty
            SubReq.RequestorGroups = "" 'will be overridden by Scheduler
            ' The user list as it is at this moment. A later change reaches the scheduler only
            ' when ReSubscribeToStatus resends the request.
            SubReq.RequestorUserId = g_ConnectionsUsers
            SchedItem.ToolTipMessage = Nothing
            ' The tooltip is cleared first so that, if StatusSubscribe throws, only the error text
            ' set in the Catch blocks remains.
            SchedItem.ComService.StatusSubscribe(SubReq)

            SchedItem.Licensed = True
            SchedItem.ToolTipMessage = MELRADEXMsgManager4.MELRADEX_Msg(6187)
            ' RequestorGroups is read back after the call, and any non-empty value is appended to
            ' the connected tooltip on a new line.
            If Len(SubReq.RequestorGroups) > 0 Then
                SchedItem.ToolTipMessage &= vbCrLf & SubReq.RequestorGroups
            End If
            If Not SchedItem.ReportedAsConnected Then
                SchedItem.ReportedAsConnected = True
                g_ClientConfig.DisplayBalloonTip(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5358), SchedItem.ComService.DisplayName()), g_LockStatusWindow.PopUpDisplayTime, MELRADEXMsgManager4.MELRADEX_Msg(5355), Forms.ToolTipIcon.Info)
            End If

        Catch ExSPI As DorleTra.MELRADEXException
            ' Errors of this type are shown as a warning built from the exception message.
            ' ReportedAsConnected is cleared so the next successful subscribe shows a connected
            ' balloon again.
            Dim SPIEx = ExSPI
            SchedItem.ToolTipMessage = DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ExSPI)
            SchedItem.ReportedAsConnected = False
            g_ClientConfig.DisplayBalloonTip(DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(SPIEx), g_LockStatusWindow.PopUpDisplayTime, MELRADEXMsgManager4.MELRADEX_Msg(5714), Forms.ToolTipIcon.Warning)

        Catch Ex As Exception
            ' Any other exception is logged as a fatal crash event before it is shown in the
            ' tooltip and a warning balloon.
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, EventSeverity.Event_Fatal, EventCategory.Crash, Ex, "")
            SchedItem.ToolTipMessage = MELRADEXMsgManager4.MELRADEX_Msg(6188) & DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(Ex)
            SchedItem.ReportedAsConnected = False

            g_ClientConfig.DisplayBalloonTip(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5717), SchedItem.ComService.DisplayName()) & DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(Ex), g_LockStatusWindow.PopUpDisplayTime, MELRADEXMsgManager4.MELRADEX_Msg(5357), Forms.ToolTipIcon.Warning)
        Finally
            ' This runs on a pool thread, so the status refresh is queued to the lock window's
            ' dispatcher. It runs after success and after both failure paths.
            g_LockStatusWindow.Dispatcher.BeginInvoke(Sub() SchedItem.ConnectionStatusChanged())
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(F)
        End Try
    End Sub


    Friend Sub CreateClientsFromDB()
        Dim F As Integer

        Try
            F = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Globals.CreateClientsFromDB")

            ' For every stored config with HasScheduler set, a service item is found or created by
            ' computer name. Unlike most routines here, errors are attached and rethrown to the
            ' caller.
            Dim Configs As List(Of MELRADEXComConfigLib.ServiceConfig) = ServiceSet.clsMELRADEXComConfig.ServiceConfigList()

            For Each ServiceConfig In Configs
                If ServiceConfig.HasScheduler Then
                    ServiceSet.FindOrCreateServiceItem(ServiceConfig.ComputerName)
                End If
                ServiceConfig = Nothing
            Next

        Catch Ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(Ex)
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(F)
        End Try
    End Sub

    Private Sub LockDBUpdates()
        Do
            ' Waits in 500 ms slices and calls MELRADEX_Sleep(0) between them. The loop has no
            ' overall timeout and returns only once the mutex is held.
            If m_LockDBUpdates.WaitOne(500) Then
                Exit Do
            End If
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_Sleep(0)
        Loop
    End Sub

    Friend Function UpdateConnectionUsers() As Boolean
        Dim F As Integer
        Dim UpdateRequired As Boolean = False
        Dim hEnumerator As New IntPtr(0)
        Dim lpBuffer As IntPtr = IntPtr.Zero
        Dim addInfo As WinAPIs.NETRESOURCE = Nothing

        Try
            F = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Globals.UpdateConnectionUsers")

            'While we show current user initially in ConnectedUsers, other users can be added by connecting and disconnecting
            Dim NewConnectedUsers As New List(Of String)
            ' The current user is always first in the new list, whatever the network enumeration
            ' finds.
            NewConnectedUsers.Add(UserIdUppercase)

            ' Opens an enumeration handle for the network connections the API call selects. The
            ' handle is closed in Finally when it is non-zero.
            Dim rc As Integer = WinAPIs.WNetOpenEnum(1, 0, 19, addInfo, hEnumerator)

            ' On code 1208 the provider's extended error text is added to the message. Code 1222
            ' sets g_ConnectionsUsers to the current user only and returns False without
            ' comparing, and any other failure throws.
            If Not (rc = 0) Then
                Dim ErrMsg As String = "WNetOpenEnum failure, error=" & rc.ToString
                If rc = 1208 Then
                    Dim ErrorBufSize As Integer = 512
                    Dim ErrString As New System.Text.StringBuilder(ErrorBufSize)
                    Dim Provider As New System.Text.StringBuilder(ErrorBufSize)
                    Dim errcode As Integer = 0
                    ErrMsg &= " (ERROR_EXTENDED_ERROR)"
                    rc = WinAPIs.WNetGetLastError(errcode, ErrString, ErrorBufSize, Provider, ErrorBufSize)
                    If rc = 0 Then
                        ErrMsg &= ", Extended error code=" & errcode.ToString()
                        ErrMsg &= ", " & ErrString.ToString
                        ErrMsg &= ", Provider=" & Provider.ToString
                    End If
                End If

                If rc = 1222 Then
                    g_ConnectionsUsers = UserIdUppercase
                    GoTo Exit_Function
                Else
                    Throw New DorleTra.MELRADEXException(MELRADEXMsgManager4.cMELRADEX, ErrMsg)
                End If
            End If

            Dim MyConnections As New List(Of WinAPIs.NETRESOURCE)
            Dim cbBuffer As Integer = 16384
            ' A single 16384-byte buffer is reused for every batch and freed in Finally.
            lpBuffer = MELRADEXMsgManager4.cMELRADEX.MELRADEX_MemoryAllocate(cbBuffer)
            Do
                Dim cEntries As Integer = -1    'enumerate all possible resources
                ' A count of -1 asks for as many entries as fit in the buffer. On return the call
                ' sets cEntries to the number written, which bounds the read loop below.
                rc = WinAPIs.WNetEnumResource(hEnumerator, cEntries, lpBuffer, cbBuffer)
                ' Two return codes end the enumeration, any other non-zero code throws, and zero
                ' means a batch was written to the buffer.
                If rc = 234 Then
                    Exit Do
                ElseIf rc = 259 Then
                    Exit Do
                ElseIf Not rc = 0 Then
                    Throw New DorleTra.MELRADEXException(MELRADEXMsgManager4.cMELRADEX, String.Format("WNetEnumResource Error={0} 0x{0:x}", rc))
                Else
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("WNetEnumResource returned " & cEntries.ToString & " NETRESOURCE structures")
                    End If
                End If

                'cEntries should have the number of connections returned. Each connection is represented by a NETRESOURCE structure. 
                For Idx As Integer = 0 To cEntries - 1
                    Dim nr As New WinAPIs.NETRESOURCE
                    ' Entries lie back to back in the buffer, so entry Idx starts at lpBuffer plus
                    ' Idx times the structure size. They are marshalled into managed copies before
                    ' the next call reuses the buffer.
                    nr = CType(Marshal.PtrToStructure(New IntPtr(lpBuffer.ToInt64() + Marshal.SizeOf(nr) * Idx), GetType(WinAPIs.NETRESOURCE)), WinAPIs.NETRESOURCE)
                    If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(nr.ToString)
                    End If
                    MyConnections.Add(nr)
                Next
            Loop

            'Now get the user for each entry if any
            For Each ConnResource As WinAPIs.NETRESOURCE In MyConnections
                Dim sb As New System.Text.StringBuilder(256)
                Dim bufsize As Integer = 256
                ' Connections without a local device name are looked up by remote name. A
                ' connection whose user lookup fails is skipped.
                Dim LocalName As String = ConnResource.lpLocalName
                If String.IsNullOrEmpty(LocalName) Then
                    LocalName = ConnResource.lpRemoteName
                End If
                If Not WinAPIs.WNetGetUser(LocalName, sb, bufsize) = 0 Then Continue For
                'Turn the user name into upper case
                Dim UserName = sb.ToString().ToUpperInvariant()
                ' Only names with exactly one backslash are trimmed, to the text before the last
                ' dot of the domain part: "DOMAIN.LOCAL\USER1" becomes "DOMAIN\USER1". Names
                ' without a dot in the domain part are kept whole.
                Dim UserSplit() = UserName.Split("\"c)
                If UserSplit.Count = 2 Then
                    'Chop off the extension, if any
                    Dim DotPos = UserSplit(0).LastIndexOf("."c)
                    If Not DotPos = -1 Then
                        UserName = UserSplit(0).Substring(0, DotPos) + "\" + UserSplit(1)
                    End If
                End If

                ' Duplicates are dropped, so each user appears once, in the order first found.
                If Not NewConnectedUsers.Contains(UserName) Then
                    NewConnectedUsers.Add(UserName)
                End If
            Next

            'Now compare the users we just created with the current users
            Dim CurrentUsers = g_ConnectionsUsers.Split(","c).ToList()
            ' The list needs updating when the counts differ or a new user is missing from the
            ' current list. Example: current "D\A" and new D\A, D\B give counts 1 and 2, so the
            ' list becomes "D\A,D\B". An empty current string splits into one empty element.
            If Not CurrentUsers.Count = NewConnectedUsers.Count Then
                UpdateRequired = True
            Else
                'If there isnt a count difference, we will check each user to see if it has changes
                For Each NewUser In NewConnectedUsers
                    If Not CurrentUsers.Contains(NewUser) Then
                        UpdateRequired = True
                        Exit For
                    End If
                Next
            End If

            ' The return value tells the caller whether the user list changed.
            If UpdateRequired Then
                g_ConnectionsUsers = String.Join(",", NewConnectedUsers.ToArray())
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ConnectedUsers set to {0}", g_ConnectionsUsers))
                End If
            End If

        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex)
        Finally
            If Not lpBuffer = IntPtr.Zero Then
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_MemoryFree(lpBuffer)
            End If
            If Not hEnumerator = IntPtr.Zero Then
                WinAPIs.WNetCloseEnum(hEnumerator)
            End If
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(F)
        End Try
' Reached both after the Try block ends and from the early GoTo, so the function always returns
' UpdateRequired.
Exit_Function:
        Return UpdateRequired
    End Function

    Public Sub ReSubscribeToStatus()
        Dim F As Integer
        Try
            F = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Globals.ReSubscribeToStatus")

            For Each TmpSchedulerItem As SelriTo.SchedulerServiceItem In g_Servers
                ' Sends the current user list again to every scheduler whose ComService exists, is
                ' connected and reports its scheduler running. Others are skipped until
                ' ConnectToSchedulerWorker subscribes them.
                If Not TmpSchedulerItem.ComService Is Nothing AndAlso TmpSchedulerItem.ComService.StatusConnected AndAlso TmpSchedulerItem.SchedulerRunning Then
                    Dim SubReq As New ZendaTec.SubscribeRequest
                    SubReq.DBGuid = Guid.Empty
                    SubReq.DetailsNeeded = ZendaTec.SubscribeRequest.StatusDetailFlags.LockStatusAll
                    SubReq.JobId = Guid.Empty
                    SubReq.RequestorGroups = "" 'will be overridden by Scheduler
                    SubReq.RequestorUserId = g_ConnectionsUsers
                    TmpSchedulerItem.ToolTipMessage = Nothing
                    ' Runs on the caller's thread, and any failure stops the loop, so later
                    ' schedulers in g_Servers are not resubscribed.
                    TmpSchedulerItem.ComService.StatusSubscribe(SubReq)
                End If
            Next
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex)
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(F)
        End Try
    End Sub

#End Region

End Module
