' Holds one reply package of file-monitoring status: rule sets, servers, volumes, root paths,
' files, subfolders, alerts, completed actions, system statistics and exception data, plus
' counters and licence fields, all serialized by the data contract. ToString renders the package
' as readable multi-line text. ClassSize estimates its byte size from fixed constants, string
' lengths and each child's own ClassSize. MoveStatus uses that estimate to split an oversized
' package into chunks. Each call moves a prefix of every list from this instance into a returned
' shallow clone. The caller keeps calling MoveStatus on the same instance until a returned chunk
' carries EndOfReply.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Text
Imports DorleTra

''' <summary>
''' File status update
''' </summary>
<DataContract()> _
Public Class MFTFileStatusPkg
#Region "MFTFileStatusPkg_Flags"
    ''' <summary>
    ''' Flags for the MFTFileStatusPkg
    ''' </summary>
    <Flags()>
    Public Enum MFTFileStatusPkg_Flags

        ''' <summary>
        ''' None
        ''' </summary>
        None = 0

        ''' <summary>
        ''' Start of reply
        ''' </summary>
        StartOfReply = 1

        ''' <summary>
        ''' End of reply
        ''' </summary>
        EndOfReply = 2

        ''' <summary>
        ''' Reply contains only a status update
        ''' </summary>
        SubscribedStatus = 4

        ''' <summary>
        ''' Reply was filtered by a rule set (not necessarily the requesting rule set)
        ''' </summary>
        FilteredByRuleSet = 8

        ''' <summary>
        ''' List was filtered by the requesting root path
        ''' </summary>
        FilteredByRootPath = 16

        ''' <summary>
        ''' List was filtered by a server
        ''' </summary>
        FilteredByServer = 32

    End Enum
#End Region


    ''' <summary>
    ''' The DataContractSerializer writes members in ascending Order, so changing an Order value
    ''' changes the wire layout that both ends must agree on.
    ''' </summary>
    <DataMember(Order:=1)> _
    Public Property RequestId As Guid

    ''' <summary>
    ''' A bit combination, not a single value. MoveStatus leaves StartOfReply only on the first
    ''' chunk it returns and adds EndOfReply only on the last.
    ''' </summary>
    <DataMember(Order:=2)> _
    Public Property Flags As MFTFileStatusPkg_Flags

    <DataMember(Order:=3)> _
    Public Property RuleSets As List(Of MFTRuleSetStatus)

    <DataMember(Order:=4)> _
    Public Property ServerItems As List(Of MFTServerStatus)

    <DataMember(Order:=5)> _
    Public Property VolumeItems As List(Of MFTVolStats)

    <DataMember(Order:=6)> _
    Public Property RootPathItems As List(Of MFTRootStats)

    <DataMember(Order:=7)> _
    Public Property FileItems As List(Of MFTFileStatus)

    <DataMember(Order:=8)> _
    Public Property Alerts As List(Of MFTAlert)

    <DataMember(Order:=9)> _
    Public Property CompletedActions As List(Of MFTCompletedAction)

    ''' <summary>
    ''' Its size is never taken from a ClassSize of its own. ClassSize and MoveStatus both estimate
    ''' it from the length of its ToString text.
    ''' </summary>
    <DataMember(Order:=10)> _
    Public Property MELRADEXExData As MELRADEXExceptionData

    <DataMember(Order:=11)> _
    Public Property SubfolderItems As List(Of MFTSubfolderStatus)

    ''' <summary>
    ''' Moved between chunks as one unit; MoveStatus never splits it.
    ''' </summary>
    <DataMember(Order:=12)> _
    Public Property SystemStatistics As MFTRootStats

    <DataMember(Order:=13)> _
    Public Property NumOfflineMachines As Integer

    <DataMember(Order:=14)> _
    Public Property FileStateRecordsAdded As Int64

    <DataMember(Order:=16)> _
    Public Property TotalResolvedAlerts As Integer

    <DataMember(Order:=17)> _
    Public Property NumOfflineVolumes As Integer

    <DataMember(Order:=18)> _
    Public Property SystemMessage As String

    <DataMember(Order:=19)> _
    Public Property LicensedOrgName As String

    <DataMember(Order:=20)> _
    Public Property LicensedOrgId As Integer

    ''' <summary>
    ''' Writes the header fields first, then each non-null collection in a fixed order, then system
    ''' statistics and exception data. Each child contributes its own ToString output.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder(2048)
        Dim rs As MFTRuleSetStatus
        Dim Server As MFTServerStatus
        Dim Vol As MFTVolStats
        Dim Root As MFTRootStats
        Dim Sub1 As MFTSubfolderStatus
        Dim File As MFTFileStatus

        sb.AppendFormat("MFTFileStatusPkg RequestId={0}", RequestId)
        ' Because the enum has the Flags attribute, a combined value prints as its member names
        ' joined by commas, for example "StartOfReply, EndOfReply".
        sb.AppendFormat(", Flags={0}", CType(Flags, MFTFileStatusPkg_Flags).ToString)
        sb.Append(vbCrLf)

        ' The n0 format adds culture-specific group separators and no decimals, so 12345 prints as
        ' "12,345" under an English culture.
        sb.AppendFormat("NumOfflineMachines={0:n0}", NumOfflineMachines)
        sb.AppendFormat(", NumOfflineVolumes={0:n0}", NumOfflineVolumes)
        sb.AppendFormat(", TotalResolvedAlerts={0:n0}", TotalResolvedAlerts)
        sb.Append(vbCrLf)

        sb.AppendFormat("FileStateRecordsAdded={0:n0}", FileStateRecordsAdded)
        sb.AppendFormat(", LicensedOrgId={0}", LicensedOrgId)
        sb.AppendFormat(", LicensedOrgName={0}", LicensedOrgName)

        ' Len returns 0 for Nothing, so a null message and an empty message are both skipped here.
        If 0 < Len(SystemMessage) Then
            sb.Append(vbCrLf)
            sb.AppendFormat("SystemMessage={0}", SystemMessage)
        End If

        ' Rule sets, servers, volumes, root paths, alerts and completed actions are each preceded
        ' by a blank line. Null lists are skipped silently.
        If RuleSets IsNot Nothing Then
            For Each rs In RuleSets
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append(rs.ToString)
            Next
        End If
        If ServerItems IsNot Nothing Then
            For Each Server In ServerItems
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append(Server.ToString)
            Next
        End If
        If VolumeItems IsNot Nothing Then
            For Each Vol In VolumeItems
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append(Vol.ToString)
            Next
        End If
        If RootPathItems IsNot Nothing Then
            For Each Root In RootPathItems
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append(Root.ToString)
            Next
        End If
        ' File and subfolder groups get one blank line before the group and a single line break
        ' between entries, so they print as compact lists.
        If FileItems IsNot Nothing Then
            sb.Append(vbCrLf)
            For Each File In FileItems
                sb.Append(vbCrLf)
                sb.Append(File.ToString)
            Next
        End If
        If SubfolderItems IsNot Nothing Then
            sb.Append(vbCrLf)
            For Each Sub1 In SubfolderItems
                sb.Append(vbCrLf)
                sb.Append(Sub1.ToString)
            Next
        End If
        If Alerts IsNot Nothing Then
            For Each alert In Alerts
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append(alert.ToString)
            Next
        End If
        If CompletedActions IsNot Nothing Then
            For Each alert In CompletedActions
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append(alert.ToString)
            Next
        End If
        ' The label distinguishes the package-wide totals from the per-root entries, which share
        ' the same type.
        If SystemStatistics IsNot Nothing Then
            sb.Append(vbCrLf)
            sb.Append(vbCrLf)
            sb.Append("SystemStatistics: ")
            sb.Append(SystemStatistics.ToString)
        End If


        If MELRADEXExData IsNot Nothing Then
            sb.Append(vbCrLf)
            sb.Append(vbCrLf)
            sb.Append(MELRADEXExData.ToString)
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Gives an estimate, not a measured serialized size. It adds fixed constants, two bytes per
    ''' character for each string, and the ClassSize of every child in every non-null list.
    ''' MoveStatus compares this figure against its byte budget.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            ' The fixed part adds up to 28 + 80 + 8 + 16 = 132 bytes before any strings or
            ' children are counted.
            Dim sz As Integer = 28

            sz += 10 * 8

            sz += 8

            ' The next two steps count each string at two bytes per character plus one extra
            ' character. Len of Nothing is 0, so a null string still adds 2, and a 4-character
            ' name adds 2 * (4 + 1) = 10.
            sz += 16

            'SystemMessage string
            sz += 2 * (Len(SystemMessage) + 1)

            'LicensedOrgName string
            sz += 2 * (Len(LicensedOrgName) + 1)

            ' Null lists add nothing. An empty list also adds nothing, because its loop body never
            ' runs.
            If RuleSets IsNot Nothing Then
                For Each RuleSet In RuleSets
                    sz += RuleSet.ClassSize
                Next
            End If
            If ServerItems IsNot Nothing Then
                For Each Server In ServerItems
                    sz += Server.ClassSize
                Next
            End If
            If VolumeItems IsNot Nothing Then
                For Each Vol In VolumeItems
                    sz += Vol.ClassSize
                Next
            End If
            If RootPathItems IsNot Nothing Then
                For Each Root In RootPathItems
                    sz += Root.ClassSize
                Next
            End If
            If FileItems IsNot Nothing Then
                For Each File In FileItems
                    sz += File.ClassSize
                Next
            End If

            If SubfolderItems IsNot Nothing Then
                For Each Sub1 In SubfolderItems
                    sz += Sub1.ClassSize
                Next

            End If

            If Alerts IsNot Nothing Then
                For Each alert In Alerts
                    sz += alert.ClassSize
                Next
            End If

            If CompletedActions IsNot Nothing Then
                For Each alert In CompletedActions
                    sz += alert.ClassSize
                Next
            End If

            If SystemStatistics IsNot Nothing Then
                sz += SystemStatistics.ClassSize
            End If

            ' The flat 256 plus two bytes per character of its text must stay identical to the
            ' formula in MoveStatus. Otherwise the whole-package fit test and the per-part test
            ' would disagree.
            If MELRADEXExData IsNot Nothing Then

                'milliseconds, ProviderName, SystemName, SourceName
                sz += 256

                sz += 2 * Len(MELRADEXExData.ToString)
            End If

            Return sz
        End Get
    End Property


    ''' <summary>
    ''' Returns a package whose estimated size fits BytesAvail and removes the returned items from
    ''' this instance. The clone is taken before StartOfReply is cleared on Me, so only the first
    ''' returned chunk keeps that bit. A caller loops on the same instance until a result has
    ''' EndOfReply.
    ''' </summary>
    Public Function MoveStatus(ByVal BytesAvail As Integer) As MFTFileStatusPkg
        '------------------------------------------------------------------------------
        'Purpose: Mover all the status up to argument BytesAvail (it has been reduced) 
        '         if fails to win, another call to MoveStatus should be made


        Dim ThisStatus As MFTFileStatusPkg = CType(Me.MemberwiseClone, MFTFileStatusPkg)

        'Turn off start of reply, turning to false
        Me.Flags = Me.Flags And Not MFTFileStatusPkg.MFTFileStatusPkg_Flags.StartOfReply


        ' MemberwiseClone is a shallow copy, so the clone starts out sharing every list object
        ' with Me. The branches below decide which side keeps each reference.
        With ThisStatus
            'Is everything going to fit? - then no need to call me again
            If Me.ClassSize <= BytesAvail Then
                'Yes!

                'Null out the original lists so the class can be re-used
                Me.RuleSets = Nothing
                ' The whole package fits. The clone keeps the original list objects, and Me drops
                ' its references so it is left holding nothing to send.
                Me.ServerItems = Nothing
                Me.VolumeItems = Nothing
                Me.RootPathItems = Nothing
                Me.FileItems = Nothing
                Me.SubfolderItems = Nothing
                Me.Alerts = Nothing
                Me.CompletedActions = Nothing
                Me.SystemStatistics = Nothing
                Me.MELRADEXExData = Nothing

                ' Clearing Me's flags lets the instance be reused for a new reply without stale
                ' bits.
                Me.Flags = MFTFileStatusPkg_Flags.None

                ' This ORs onto whatever the clone copied, so a single-chunk reply ends up with
                ' both StartOfReply and EndOfReply if the original had StartOfReply.
                .Flags = .Flags Or MFTFileStatusPkg_Flags.EndOfReply
            Else

                'Null out the new class
                .RuleSets = Nothing
                ' Setting the clone's properties to Nothing only drops the clone's shared
                ' references. Me's lists stay intact and are trimmed below as items move.
                .ServerItems = Nothing
                .VolumeItems = Nothing
                .RootPathItems = Nothing
                .FileItems = Nothing
                .SubfolderItems = Nothing
                .Alerts = Nothing
                .CompletedActions = Nothing
                .SystemStatistics = Nothing
                .MELRADEXExData = Nothing

                'Take some bytes off of the available bytes - just take a generous amount for
                '  miscellaneous stuff
                BytesAvail = BytesAvail - .ClassSize


                ' BytesAvail has already been reduced by the clone's base size, which is now only
                ' constants and strings. Each list then moves the longest prefix that fits. For
                ' example, with 1000 available and a 150 base, 850 remains. Items of 300, 300 and
                ' 300 leave 550, then 250, and the third stops the loop.
                If Me.RuleSets IsNot Nothing AndAlso Me.RuleSets.Count > 0 Then
                    ' A new list is created even when nothing ends up fitting, so the clone may
                    ' carry an empty list rather than Nothing.
                    .RuleSets = New List(Of MFTRuleSetStatus)
                    Dim LastIndex As Integer = -1
                    For i As Integer = 0 To Me.RuleSets.Count - 1
                        Dim rs As MFTRuleSetStatus = Me.RuleSets(i)
                        Dim RuleSetClassSize As Integer = rs.ClassSize

                        ' The comparison is strict, so an item exactly equal to the remaining
                        ' budget is not taken. The first item that does not fit ends the loop, and
                        ' smaller items behind it wait for the next call.
                        If RuleSetClassSize < BytesAvail Then
                            .RuleSets.Add(rs)
                            LastIndex = i
                            BytesAvail = BytesAvail - RuleSetClassSize
                        Else
                            Exit For
                        End If
                    Next
                    ' Removing the moved prefix keeps Me's list holding only unsent items in their
                    ' original order. LastIndex of -1 means nothing moved.
                    If 0 <= LastIndex Then Me.RuleSets.RemoveRange(0, LastIndex + 1)
                End If


                'Take from the servers
                If Me.ServerItems IsNot Nothing AndAlso Me.ServerItems.Count > 0 Then
                    ' The budget left over from rule sets carries into servers. Lists are
                    ' therefore filled in the order written here, and later lists get only what
                    ' earlier ones leave.
                    .ServerItems = New List(Of MFTServerStatus)
                    Dim LastIndex As Integer = -1
                    For i As Integer = 0 To Me.ServerItems.Count - 1
                        Dim si As MFTServerStatus = Me.ServerItems(i)
                        Dim ServerStatusClassSize As Integer = si.ClassSize

                        If ServerStatusClassSize < BytesAvail Then
                            .ServerItems.Add(si)
                            LastIndex = i
                            BytesAvail = BytesAvail - ServerStatusClassSize
                        Else
                            Exit For
                        End If
                    Next
                    If 0 <= LastIndex Then Me.ServerItems.RemoveRange(0, LastIndex + 1)
                End If

                'Take from the Volume List
                If Me.VolumeItems IsNot Nothing AndAlso Me.VolumeItems.Count > 0 Then
                    ' Volumes use the same prefix pattern. The variable named for server status
                    ' here actually holds a volume's size.
                    .VolumeItems = New List(Of MFTVolStats)
                    Dim LastIndex As Integer = -1
                    For i As Integer = 0 To Me.VolumeItems.Count - 1
                        Dim si As MFTVolStats = Me.VolumeItems(i)
                        Dim ServerStatusClassSize As Integer = si.ClassSize

                        If ServerStatusClassSize < BytesAvail Then
                            .VolumeItems.Add(si)
                            LastIndex = i
                            BytesAvail = BytesAvail - ServerStatusClassSize
                        Else
                            Exit For
                        End If
                    Next
                    If 0 <= LastIndex Then Me.VolumeItems.RemoveRange(0, LastIndex + 1)
                End If

                'Take from the Root Path List
                If Me.RootPathItems IsNot Nothing AndAlso Me.RootPathItems.Count > 0 Then
                    ' Root paths use the same prefix pattern. These are separate from
                    ' SystemStatistics even though both have the same type.
                    .RootPathItems = New List(Of MFTRootStats)
                    Dim LastIndex As Integer = -1
                    For i As Integer = 0 To Me.RootPathItems.Count - 1
                        Dim si As MFTRootStats = Me.RootPathItems(i)
                        Dim ServerStatusClassSize As Integer = si.ClassSize

                        If ServerStatusClassSize < BytesAvail Then
                            .RootPathItems.Add(si)
                            LastIndex = i
                            BytesAvail = BytesAvail - ServerStatusClassSize
                        Else
                            Exit For
                        End If
                    Next
                    If 0 <= LastIndex Then Me.RootPathItems.RemoveRange(0, LastIndex + 1)
                End If

                'Move some file items
                If Me.FileItems IsNot Nothing AndAlso Me.FileItems.Count > 0 Then

                    ' Each moved file's size is subtracted from the shared budget. For example,
                    ' with 400 left, files of 120 and 250 leave 280, then 30, and a third file of
                    ' 40 waits for the next call.
                    .FileItems = New List(Of MFTFileStatus)
                    Dim LastFileItem As Integer = -1
                    For i As Integer = 0 To Me.FileItems.Count - 1
                        Dim FileStatus As MFTFileStatus = Me.FileItems(i)
                        Dim FileStatusClassSize As Integer = FileStatus.ClassSize

                        If FileStatusClassSize < BytesAvail Then
                            'Add the file status
                            .FileItems.Add(FileStatus)

                            'Remember how many to remove from the current class
                            LastFileItem = i
                            BytesAvail = BytesAvail - FileStatusClassSize
                        Else
                            Exit For
                        End If
                    Next
                    ' RemoveRange(0, n) with n = LastFileItem + 1 drops exactly the files copied
                    ' into the clone.
                    If 0 <= LastFileItem Then
                        Me.FileItems.RemoveRange(0, LastFileItem + 1)
                    End If

                End If


                'Move some subfolder items
                If Me.SubfolderItems IsNot Nothing AndAlso Me.SubfolderItems.Count > 0 Then
                    ' MoveCount holds the last moved index, not a count, so the range removed
                    ' below is MoveCount + 1 items long.
                    .SubfolderItems = New List(Of MFTSubfolderStatus)
                    Dim MoveCount As Integer = -1
                    For i As Integer = 0 To Me.SubfolderItems.Count - 1
                        Dim subfolder As MFTSubfolderStatus = Me.SubfolderItems(i)
                        Dim subSz As Integer = subfolder.ClassSize

                        If subSz < BytesAvail Then
                            'Add the file status
                            .SubfolderItems.Add(subfolder)

                            'Remember how many to remove from the current class
                            MoveCount = i
                            BytesAvail = BytesAvail - subSz
                        Else
                            Exit For
                        End If
                    Next
                    If 0 <= MoveCount Then Me.SubfolderItems.RemoveRange(0, MoveCount + 1)
                End If


                'Take from the alerts
                If Me.Alerts IsNot Nothing AndAlso Me.Alerts.Count > 0 Then
                    ' Alerts follow subfolders and receive only the budget that remains after
                    ' every earlier list.
                    .Alerts = New List(Of MFTAlert)
                    Dim LastIndex As Integer = -1
                    For i As Integer = 0 To Me.Alerts.Count - 1
                        Dim si As MFTAlert = Me.Alerts(i)
                        Dim ServerStatusClassSize As Integer = si.ClassSize

                        If ServerStatusClassSize < BytesAvail Then
                            .Alerts.Add(si)
                            LastIndex = i
                            BytesAvail = BytesAvail - ServerStatusClassSize
                        Else
                            Exit For
                        End If
                    Next
                    If 0 <= LastIndex Then Me.Alerts.RemoveRange(0, LastIndex + 1)
                End If

                'Take from the completed actions
                If Me.CompletedActions IsNot Nothing AndAlso Me.CompletedActions.Count > 0 Then
                    ' Completed actions are the last lists filled, so under a tight budget they
                    ' are the most likely to wait for a later chunk.
                    .CompletedActions = New List(Of MFTCompletedAction)
                    Dim LastIndex As Integer = -1
                    For i As Integer = 0 To Me.CompletedActions.Count - 1
                        Dim si As MFTCompletedAction = Me.CompletedActions(i)
                        Dim ServerStatusClassSize As Integer = si.ClassSize

                        If ServerStatusClassSize < BytesAvail Then
                            .CompletedActions.Add(si)
                            LastIndex = i
                            BytesAvail = BytesAvail - ServerStatusClassSize
                        Else
                            Exit For
                        End If
                    Next
                    If 0 <= LastIndex Then Me.CompletedActions.RemoveRange(0, LastIndex + 1)
                End If

                'Take the system statistics if they fit
                If Me.SystemStatistics IsNot Nothing Then
                    ' System statistics are all or nothing. If the remaining budget is too small
                    ' they stay on Me and are retried next call.
                    Dim SystemStatisticsClassSize As Integer = Me.SystemStatistics.ClassSize

                    If SystemStatisticsClassSize < BytesAvail Then
                        .SystemStatistics = Me.SystemStatistics
                        Me.SystemStatistics = Nothing

                        BytesAvail = BytesAvail - SystemStatisticsClassSize
                    End If
                End If

                'Take the exception data next if it fits
                If Me.MELRADEXExData IsNot Nothing Then
                    ' Uses the same estimate as ClassSize for the exception data, computed from
                    ' its current text.
                    Dim MELRADEXExDataClassSize As Integer = 256 + (Len(Me.MELRADEXExData.ToString) * 2)

                    ' Like the other parts, the exception data is left on Me when it does not
                    ' strictly fit.
                    If MELRADEXExDataClassSize < BytesAvail Then
                        .MELRADEXExData = Me.MELRADEXExData
                        Me.MELRADEXExData = Nothing

                        BytesAvail = BytesAvail - MELRADEXExDataClassSize
                    End If
                End If

                'Is there any more to come?
                If (Me.RuleSets Is Nothing OrElse Me.RuleSets.Count = 0) AndAlso
                   (Me.ServerItems Is Nothing OrElse Me.ServerItems.Count = 0) AndAlso
                   (Me.VolumeItems Is Nothing OrElse Me.VolumeItems.Count = 0) AndAlso
                   (Me.RootPathItems Is Nothing OrElse Me.RootPathItems.Count = 0) AndAlso
                   (Me.FileItems Is Nothing OrElse Me.FileItems.Count = 0) AndAlso
                   (Me.SubfolderItems Is Nothing OrElse Me.SubfolderItems.Count = 0) AndAlso
                   (Me.Alerts Is Nothing OrElse Me.Alerts.Count = 0) AndAlso
                   (Me.CompletedActions Is Nothing OrElse Me.CompletedActions.Count = 0) AndAlso
                   (Me.SystemStatistics Is Nothing) AndAlso
                   (Me.MELRADEXExData Is Nothing) Then
                    'No more left

                    .Flags = .Flags Or MFTFileStatusPkg_Flags.EndOfReply

                    ' Reached only when no list still has items and both single parts have moved.
                    ' The clone was just marked EndOfReply and Me's flags are cleared, as in the
                    ' fit path. Otherwise the clone goes out without EndOfReply and Me still holds
                    ' the rest.
                    Me.Flags = MFTFileStatusPkg_Flags.None
                End If

            End If

        End With


        ' The returned package holds whatever moved on this call, while Me holds the remainder for
        ' the next call.
        Return ThisStatus
    End Function
End Class
