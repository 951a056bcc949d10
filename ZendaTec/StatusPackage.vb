Option Strict On

Imports System.Text
Imports DorleTra.MELRADEXCommon
Imports DorleTra.SPIDBIntf
Imports System.Runtime.Serialization
Imports System.ServiceModel

''' <summary>
''' This object describes the current status of a Publication Job. It is sent only periodically from
''' the Publisher to Subscriber(s). The Class is composed of several sub classes and enums which are
''' defined in other classes (not nestable). They are all collected in One List Named StatusPackage. These
''' classes generally contain arrays of each object with corresponding counters for populated entries.
''' </summary>
''' <remarks>
''' StatusPackage can be very large. If a Receiver cannot accept large messages the publisher
''' provides a method to break the package into smaller pieces. Because the message could break
''' in the middle of a composite object we needed a way to divide the message even further without
''' destroying the integrity of the messages producing accurate results.
''' </remarks>
<DataContract()>
Public Class StatusPackage

	''' <summary>
	''' The values are powers of two so they can be combined. None = 0 means no flag is set.
	''' </summary>
	<Flags()>
	Public Enum StatusPkg_Flags
		None = 0
		JobUsesLocking = 1
		LockingErrors = 2
		SyncEndpointClient = 4
		SQLProtectJob = 8
		MFTRuleSet = 16
	End Enum


	' Header info:
	<DataMember(order:=1)>
	Public Property PublisherType As MELRADEXProgramIds
	''' <summary>
	''' Orders 1 to 20 fix the member order on the wire, and protobuf-net uses them as field
	''' numbers. Changing one breaks exchange with peers built on the old numbering.
	''' </summary>
	<DataMember(order:=2)>
	Public Property PublisherMachine As String
	<DataMember(order:=3)>
	Public Property JobId As Guid
	<DataMember(order:=4)>
	Public Property DBGuid As Guid
	<DataMember(order:=5)>
	Public Property ScheduleId As Integer
	<DataMember(order:=6)>
	Public Property DBConnectInfo As DBConnectInfo
	<DataMember(order:=7)>
	Public Property JobStatus As JobStatus
	<DataMember(order:=8)>
	Public Property JobStatistics As JobStatistics
	<DataMember(order:=9)>
	Public Property RelationStatistics As JobStatistics
	<DataMember(order:=10)>
	Public Property FileActionStatuses As FileActionStatus()
	<DataMember(order:=11)>
	Public Property PendingActions As FileActionStatus()
	<DataMember(order:=12)>
	Public Property QueuedForRetry As String()
	<DataMember(order:=13)>
	Public Property LockStatuses As LockStatus()
	<DataMember(order:=14)>
	Public Property ScanSubFolder As String
	<DataMember(order:=15)>
	Public Property Messages As String

	' Composite Bitwise Flag Property
	' Indicates which Publisher status values are being updated
	' Set at the sender and receiver of the status object.
	' The receiver needs to compare this to the overall contained values to set defaults
	' All values in package as set to what was received.
	<DataMember(order:=16)>
	Public Property StatusChange As PublisherInfo.StatusChangeFlags

	' Multi valued
	' See StatusPkg_Flags definitions
	<DataMember(order:=17)>
	Public Property Flags As StatusPkg_Flags

	<DataMember(order:=18)>
	Public Property ClientMachines As List(Of String)
	<DataMember(order:=19)>
	Public Property RuleSetId As Guid

	''' <summary>
	''' A new data member needs the next unused order number. Reusing an existing number would
	''' clash with that field on the wire.
	''' </summary>
	<DataMember(order:=20)>
	Public Property JobStatisticsL As JobStatisticsL

	' **** The following fields are used for Proto-Buff Serialization (Internal Only)
	' _LockStatus reflects _LockStatusList in proto-buff messages because it is an ordered array not a generic Dictionary
	Public Property LockStatusList As Dictionary(Of Guid, LockStatus)

	' The following fields are used internally only and are not proto-buffed.

	' Used to signal between layer that there are changes in the package. Since we deal with a 
	' "best effort" to deliver as much as possible this value is used to flag that there are more
	' values to be delivered.
	Public Property ChangesPending As Boolean
	' Date of last job Change to be retrieved for this JobId (public property in db jobs table)
	Public Property LastChangeDate As Date = New Date(599266080000000000)
	' Not Sent, used locally to reduce size of status message
	Public Property PublisherDetailLevel As SubscribeRequest.StatusDetailFlags


	' Really only used for debug
	Public Overrides Function ToString() As String
		' 2048 is only the starting capacity; the builder grows as needed for long item lists.
		Dim sb As New StringBuilder(2048)
		With sb
			.Append("StatusPackage ")
			.AppendFormat("PublisherType={0}, JobId={1}, PublisherDetailLevel={2}", Me.PublisherType.ToString, Me.JobId.ToString, Me.PublisherDetailLevel.ToString)
			.Append(ControlChars.NewLine)
			.AppendFormat("RuleSetId={0}", Me.RuleSetId)
			.AppendFormat(", ChangesPending={0}", Me.ChangesPending)
			.AppendFormat(", ClassSize={0:n0}", Me.ClassSize)
			.Append(ControlChars.NewLine)
			.AppendFormat("DBGuid={0}, ScheduleId={1}, PublisherMachine={2}, LastChangeDate={3}, StatusChange={4}, Flags={5}", Me.DBGuid.ToString, Me.ScheduleId, Me.PublisherMachine, Me.LastChangeDate, Me.StatusChange.ToString, Me.Flags.ToString)

			If Me.ClientMachines IsNot Nothing Then
				.Append(ControlChars.NewLine)
				.Append("ClientMachines=")
				For Each machine As String In Me.ClientMachines
					.Append(machine)
					.Append(",")
				Next
				' This drops the comma left after the last machine name.
				.Remove(.Length - 1, 1)
			End If
			If Len(Me.ScanSubFolder) > 0 Then
				.Append(ControlChars.NewLine)
				.AppendFormat("ScanSubFolder={0}", Me.ScanSubFolder)
			End If
			If Len(Me.Messages) > 0 Then
				.Append(ControlChars.NewLine)
				.AppendFormat("Messages={0}", Me.Messages)
			End If
			If Me.DBConnectInfo IsNot Nothing Then
				.Append(ControlChars.NewLine)
				.Append(ControlChars.NewLine)
				.Append(Me.DBConnectInfo.ToString)
			End If
			If Me.JobStatus IsNot Nothing Then
				.Append(ControlChars.NewLine)
				.Append(ControlChars.NewLine)
				.Append(Me.JobStatus.ToString)
			End If
			If Me.JobStatistics IsNot Nothing Then
				.Append(ControlChars.NewLine)
				.Append(ControlChars.NewLine)
				.Append(Me.JobStatistics.ToString)
			End If
			If Me.JobStatisticsL IsNot Nothing Then
				.Append(ControlChars.NewLine)
				.Append(ControlChars.NewLine)
				.Append(Me.JobStatisticsL.ToString)
			End If
			If Me.RelationStatistics IsNot Nothing Then
				.Append(ControlChars.NewLine)
				.Append(ControlChars.NewLine)
				.Append("RelationStatistics ")
				.Append(Me.RelationStatistics.ToString)
			End If
			If Me.FileActionStatuses IsNot Nothing Then
				.Append(ControlChars.NewLine)
				.Append(ControlChars.NewLine)
				.AppendFormat("FileActionStatuses: ({0:n0} items)", Me.FileActionStatuses.Count)
				' delim puts a blank line between items but not before the first one. The same
				' pattern is repeated for PendingActions, LockStatuses and LockStatusList.
				Dim delim As Boolean = True
				For Each fileActionStatus As FileActionStatus In Me.FileActionStatuses
					If Not delim Then
						.Append(ControlChars.NewLine)
					Else
						delim = False
					End If
					.Append(ControlChars.NewLine)
					.Append(fileActionStatus.ToString)
				Next
			End If
			If Me.PendingActions IsNot Nothing Then
				.Append(ControlChars.NewLine)
				.Append(ControlChars.NewLine)
				.AppendFormat("PendingActions: ({0:n0} items)", Me.PendingActions.Count)
				Dim delim As Boolean = True
				For Each fileActionStatus As FileActionStatus In Me.PendingActions
					If Not delim Then
						.Append(ControlChars.NewLine)
					Else
						delim = False
					End If
					.Append(ControlChars.NewLine)
					.Append(fileActionStatus.ToString)
				Next
			End If
			If Me.QueuedForRetry IsNot Nothing Then
				.Append(ControlChars.NewLine)
				.Append(ControlChars.NewLine)
				.AppendFormat("QueuedForRetry: ({0:n0} items)", Me.QueuedForRetry.Count)
				For Each file As String In Me.QueuedForRetry
					.Append(ControlChars.NewLine)
					.Append(file)
				Next
			End If
			If Me.LockStatuses IsNot Nothing Then
				.Append(ControlChars.NewLine)
				.Append(ControlChars.NewLine)
				.AppendFormat("LockStatuses: ({0:n0} items)", Me.LockStatuses.Count)
				Dim delim As Boolean = True
				For Each lockStatus As LockStatus In Me.LockStatuses
					If Not delim Then
						.Append(ControlChars.NewLine)
					Else
						delim = False
					End If
					.Append(ControlChars.NewLine)
					.Append(lockStatus.ToString)
				Next
			End If
			If Me.LockStatusList IsNot Nothing Then
				.Append(ControlChars.NewLine)
				.Append(ControlChars.NewLine)
				.AppendFormat("LockStatusList: ({0:n0} items)", Me.LockStatusList.Count)
				Dim delim As Boolean = True
				' Only the dictionary values are listed; the Guid keys are not printed.
				For Each lockStatus As LockStatus In Me.LockStatusList.Values
					If Not delim Then
						.Append(ControlChars.NewLine)
					Else
						delim = False
					End If
					.Append(ControlChars.NewLine)
					.Append(lockStatus.ToString)
				Next
			End If
		End With
		Return sb.ToString
	End Function

	' *****************************************************************************************************************************
	' Implements the GetPkg section of the class
	' *****************************************************************************************************************************

	' This method removes and returns as much status as can fit in the requested buffer represented by BytesAvail.
	' The object itself is stripped of the packaged status upon return.

	Public Function MoveStatus(BytesAvail As Integer) As StatusPackage
		' We are only going to fill this structure with as much status as fits in BytesAvail

		Dim sp As StatusPackage = DirectCast(Me.MemberwiseClone, StatusPackage)
		' MemberwiseClone is shallow, so until a field is set to Nothing on one side, the
		' clone and the source refer to the same arrays and objects. LockStatusList is dropped
		' from the clone because it is not a data member and is not sent.
		With sp
			'Note: _ChangesPending must be set to False if the entire structure is moved.
			.ChangesPending = False
			' Note: to convert from Dictionary to Array we need to lock teh modify process so no new Locks can be added that we are copying
			' So the calling routine needs to manage its locks in a coordinated fashion.
			.LockStatusList = Nothing
		End With

		' The whole package fits, so the clone returned carries every item and the original
		' StatusChange flags. The source is emptied so a later call has nothing left to send.
		If Me.ClassSize <= BytesAvail Then
			' If we are returning everything, the return structure is the one that will define the flags
			' We will move all the status to returning package and clear local so our StatusChange flags
			' show what is missing. Subsequent passes can complete the statuses.
			Me.ChangesPending = False
			' The source is cleared of flags, so a later call finds nothing left to report as
			' changed.
			Me.StatusChange = PublisherInfo.StatusChangeFlags.None
			Me.DBConnectInfo = Nothing
			Me.FileActionStatuses = Nothing
			Me.JobStatistics = Nothing
			Me.JobStatisticsL = Nothing
			Me.JobStatus = Nothing
			Me.LockStatuses = Nothing
			Me.PendingActions = Nothing
			Me.QueuedForRetry = Nothing
			Me.RelationStatistics = Nothing
			Me.ClientMachines = Nothing
			Return sp
		End If

		' Must deal with a Partial Package

		' We are going to do a partial move, it is possible that ALL status will not fit in the buffer provided
		' Therefore, since we are sure of a partial copy (or none), need to set that indicator in the
		' Send Status Flags (the return package)

		Me.ChangesPending = True
		With sp
			' The statuschange flags in the returning structure indicates only these items being replaced.
			' Note: after the move the source (me) will not have the copied items to clear corresponding flags.
			.StatusChange = PublisherInfo.StatusChangeFlags.None

			' If bit 1 is set on the source that means everything is present, and we are going to receive
			' the complete structure if we take this shot. So set that flag in the returning structure here
			If (Me.StatusChange And PublisherInfo.StatusChangeFlags.Basic) <> 0 Then
				' Basic goes only into the first partial package taken from this source. It is
				' then cleared here so later parts do not repeat it.
				.StatusChange = PublisherInfo.StatusChangeFlags.Basic
				Me.StatusChange = CType(Me.StatusChange And Not PublisherInfo.StatusChangeFlags.Basic, PublisherInfo.StatusChangeFlags)
			End If

			' There is no valid partial here. Move everything, clear the source, if it will fit.
			' If not an entire data structure will be moved on the next pass.

			' Only one of these (or none) will fit (most will fit)
			.DBConnectInfo = Nothing
			' Every movable item is removed from the clone first. Each one is then added back
			' only if it fits, with its flag set in the clone and cleared in the source.
			.FileActionStatuses = Nothing
			.JobStatistics = Nothing
			.JobStatisticsL = Nothing
			.JobStatus = Nothing
			.LockStatuses = Nothing
			.PendingActions = Nothing
			.QueuedForRetry = Nothing
			.RelationStatistics = Nothing
			.ClientMachines = Nothing

			' Get any readily available constant sizes out, so remaining array elements can be used in their entirety.
			BytesAvail -= sp.ClassSize

			' *** Check for Client Machines here - Note: Underlying code sends only partial items so it needs to handle arrays ***
			If (Me.StatusChange And PublisherInfo.StatusChangeFlags.ClientMachines) <> 0 Then
				' The flag is set but there is no list, so an empty list is created. This lets
				' the change still be sent, with mBytes of 0.
				If Me.ClientMachines Is Nothing Then
					Me.ClientMachines = New List(Of String)
				End If
			End If
			If Me.ClientMachines IsNot Nothing Then
				Dim mBytes As Integer = 0
				' Determine if everything will fit
				For Each machine As String In Me.ClientMachines
					' The size is estimated as two bytes per character plus a terminator. For
					' example, "SRV01" counts (5 + 1) * 2 = 12 bytes.
					mBytes += (Len(machine) + 1) * 2
				Next
				' This test and the others below use a strict less-than, so an item exactly
				' the size of the remaining room is held back. The whole-package test uses
				' less-than-or-equal.
				If mBytes < BytesAvail Then
					.ClientMachines = Me.ClientMachines
					.StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.ClientMachines
					Me.ClientMachines = Nothing
					' If we move it, then we can reset the flag in the source.
					Me.StatusChange = CType(Me.StatusChange And Not PublisherInfo.StatusChangeFlags.ClientMachines, PublisherInfo.StatusChangeFlags)
					BytesAvail -= mBytes
				End If
			End If

			' *** Check for DBConnection Info ***
			If Me.DBConnectInfo IsNot Nothing Then
				Dim vSize As Integer = Me.DBConnectInfo.ClassSize
				If vSize < BytesAvail Then
					.DBConnectInfo = Me.DBConnectInfo
					.StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.DBConnectInfo
					Me.DBConnectInfo = Nothing
					' If we move it, then we can reset the flag in the source.
					Me.StatusChange = CType(Me.StatusChange And Not PublisherInfo.StatusChangeFlags.DBConnectInfo, PublisherInfo.StatusChangeFlags)
					BytesAvail -= vSize
				End If
			End If

			' *** Check for JobStatistics ***
			If Me.JobStatistics IsNot Nothing Then
				Dim vSize As Integer = Me.JobStatistics.ClassSize
				If vSize < BytesAvail Then
					.JobStatistics = Me.JobStatistics
					.StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatistics
					Me.JobStatistics = Nothing
					' If we move it, then we can reset the flag in the source.
					Me.StatusChange = CType(Me.StatusChange And Not PublisherInfo.StatusChangeFlags.JobStatistics, PublisherInfo.StatusChangeFlags)
					BytesAvail -= vSize
				End If
			End If

			' *** Check for JobStatisticsL ***
			If Me.JobStatisticsL IsNot Nothing Then
				Dim vSize As Integer = Me.JobStatisticsL.ClassSize
				If vSize < BytesAvail Then
					.JobStatisticsL = Me.JobStatisticsL
					.StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatisticsL
					Me.JobStatisticsL = Nothing
					' If we move it, then we can reset the flag in the source.
					Me.StatusChange = CType(Me.StatusChange And Not PublisherInfo.StatusChangeFlags.JobStatisticsL, PublisherInfo.StatusChangeFlags)
					BytesAvail -= vSize
				End If
			End If

			' *** Check for JobStatus ***
			If Me.JobStatus IsNot Nothing Then
				Dim vSize As Integer = Me.JobStatus.ClassSize
				If vSize < BytesAvail Then
					.JobStatus = Me.JobStatus
					.StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatus
					Me.JobStatus = Nothing
					' If we move it, then we can reset the flag in the source.
					Me.StatusChange = CType(Me.StatusChange And Not PublisherInfo.StatusChangeFlags.JobStatus, PublisherInfo.StatusChangeFlags)
					BytesAvail -= vSize
				End If
			End If

			' *** Check for Relationship statistics ***
			If Me.RelationStatistics IsNot Nothing Then
				Dim vSize As Integer = Me.RelationStatistics.ClassSize
				If vSize < BytesAvail Then
					.RelationStatistics = Me.RelationStatistics
					.StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
					Me.RelationStatistics = Nothing
					' If we move it, then we can reset the flag in the source.
					Me.StatusChange = CType(Me.StatusChange And Not PublisherInfo.StatusChangeFlags.RelationStatistics, PublisherInfo.StatusChangeFlags)
					BytesAvail -= vSize
				End If
			End If

			' *** Check LockStatuses ***
			' This test allows for an empty array to be treated as "not changed/updated" so that Nothing is otherwise meaningful
			If (Me.StatusChange And PublisherInfo.StatusChangeFlags.LockStatuses) <> 0 AndAlso Me.LockStatuses Is Nothing Then
				' A flagged but Nothing lock array becomes empty so the loop below sees
				' lockCount = 0.
				Me.LockStatuses = New LockStatus() {}
			End If
			If Me.LockStatuses IsNot Nothing Then
				Dim tSize As Integer = 0, tCount As Integer = 0
				Dim lockCount As Integer = Me.LockStatuses.Count
				' Determine max we can send
				For li As Integer = 0 To UBound(Me.LockStatuses)
					If tSize + Me.LockStatuses(li).ClassSize > BytesAvail Then
						Exit For
					End If
					tSize += Me.LockStatuses(li).ClassSize
					tCount += 1
				Next
				' When not even the first lock fits, nothing is moved and the source array and
				' flag are left as they were.
				If tCount > 0 Then
					.StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.LockStatuses
					BytesAvail -= tSize
					If tCount = lockCount Then
						.LockStatuses = Me.LockStatuses
					Else
						' Only LockStatuses is split element by element; the other arrays move
						' whole or stay. The first tCount entries go now and the rest stay in
						' the source for the next pass. For example, five 100-byte locks with
						' 350 bytes available move the first three and leave two.
						ReDim .LockStatuses(0 To tCount - 1)
						Array.Copy(Me.LockStatuses, .LockStatuses, tCount)
						' dest holds the locks that were not sent, in their original order.
						' Replacing the source array with it keeps the flag set, so the next
						' call resumes from the first unsent lock.
						Dim dest(0 To Me.LockStatuses.Count - tCount - 1) As LockStatus
						Array.Copy(Me.LockStatuses, tCount, dest, 0, Me.LockStatuses.Count - tCount)
						Me.LockStatuses = dest
					End If
				End If
				' The source given cleared only if all part were present
				If tCount = lockCount Then
					' The source is cleared only when every lock went out in this package.
					' Otherwise its flag stays set for the next pass.
					Me.LockStatuses = Nothing
					' If we move it, then we can reset the flag in the source.
					Me.StatusChange = CType(Me.StatusChange And Not PublisherInfo.StatusChangeFlags.LockStatuses, PublisherInfo.StatusChangeFlags)
				End If
			End If

			' *** Check FileActionStatuses ***
			' This test allows for an empty array to be treated as "not changed/updated" so that Nothing is otherwise meaningful
			If (Me.StatusChange And PublisherInfo.StatusChangeFlags.FileActionStatuses) <> 0 AndAlso Me.FileActionStatuses Is Nothing Then
				' A flagged but Nothing array becomes empty so that, when it is moved, the
				' receiver gets the flag with an empty array. The receiver can then tell an
				' emptied list apart from one that was not sent.
				Me.FileActionStatuses = New FileActionStatus() {}
			End If
			If Me.FileActionStatuses IsNot Nothing Then
				Dim tSize As Integer = 0
				' Determine max we can send
				For fi As Integer = 0 To UBound(Me.FileActionStatuses)
					tSize += Me.FileActionStatuses(fi).ClassSize
				Next
				' FileActionStatuses moves whole or not at all. If it does not fit, the source
				' keeps it and its flag for a later pass.
				If tSize < BytesAvail Then
					.FileActionStatuses = Me.FileActionStatuses
					.StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.FileActionStatuses

					Me.FileActionStatuses = Nothing
					' If we move it, then we can reset the flag in the source.
					Me.StatusChange = CType(Me.StatusChange And Not PublisherInfo.StatusChangeFlags.FileActionStatuses, PublisherInfo.StatusChangeFlags)
					BytesAvail -= tSize
				End If
			End If

			' *** Check PendingActions ***
			' This test allows for an empty array to be treated as "not changed/updated" so that Nothing is otherwise meaningful
			If (Me.StatusChange And PublisherInfo.StatusChangeFlags.PendingActions) <> 0 AndAlso Me.PendingActions Is Nothing Then
				Me.PendingActions = New FileActionStatus() {}
			End If
			If Me.PendingActions IsNot Nothing Then
				Dim tSize As Integer = 0
				' Determine max we can send
				For fi As Integer = 0 To UBound(Me.PendingActions)
					tSize += Me.PendingActions(fi).ClassSize
				Next
				' PendingActions follows the same whole-or-nothing rule as FileActionStatuses.
				If tSize < BytesAvail Then
					.PendingActions = Me.PendingActions
					.StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.PendingActions

					Me.PendingActions = Nothing
					' If we move it, then we can reset the flag in the source.
					Me.StatusChange = CType(Me.StatusChange And Not PublisherInfo.StatusChangeFlags.PendingActions, PublisherInfo.StatusChangeFlags)
					BytesAvail -= tSize
				End If
			End If

			' *** Check QueuedForRetry ***
			' This test allows for an empty array to be treated as "not changed/updated" so that Nothing is otherwise meaningful
			If (Me.StatusChange And PublisherInfo.StatusChangeFlags.QueuedForRetry) <> 0 AndAlso Me.QueuedForRetry Is Nothing Then
				Me.QueuedForRetry = New String() {}
			End If
			If Me.QueuedForRetry IsNot Nothing Then
				Dim tSize As Integer = 0
				' Determine max we can send
				For fi As Integer = 0 To UBound(Me.QueuedForRetry)
					' Only the characters are counted here, two bytes each plus a terminator.
					' ClassSize also adds 8 per entry for the same array.
					tSize += (Len(Me.QueuedForRetry(fi)) + 1) << 1
				Next
				If tSize < BytesAvail Then
					.QueuedForRetry = Me.QueuedForRetry
					.StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.QueuedForRetry

					Me.QueuedForRetry = Nothing
					' If we move it, then we can reset the flag in the source.
					Me.StatusChange = CType(Me.StatusChange And Not PublisherInfo.StatusChangeFlags.QueuedForRetry, PublisherInfo.StatusChangeFlags)
					BytesAvail -= tSize
				End If
			End If
		End With
		Return sp
	End Function

	' *****************************************************************************************************************************
	' Implements the ClassSize section of the class
	' *****************************************************************************************************************************
	Public ReadOnly Property ClassSize() As Integer
		Get
			' ClassSize is an estimate used only to split packages, not the serialized length.
			' The fixed terms add up to 12 + 4 + 96 + 8 + 48 = 168 bytes.
			Dim result As Integer = 12	' Note: structure alignment 8 bytes

			' Calculate the entirety of the data contained (not the partial remaining, pointers and counters all neglected)
			result += 4 ' Integer type
			result += 96 ' size of other structures

			' Size of Guids
			result += 8	'JobId
			result += 48

			' Calculate size of strings
			result += (Len(Me.PublisherMachine) + 1) << 1
			result += (Len(Me.ScanSubFolder) + 1) << 1
			result += (Len(Me.Messages) + 1) << 1
			If Me.DBConnectInfo IsNot Nothing Then
				result += Me.DBConnectInfo.ClassSize
			End If
			If Me.JobStatus IsNot Nothing Then
				result += Me.JobStatus.ClassSize
			End If
			If Me.JobStatistics IsNot Nothing Then
				result += Me.JobStatistics.ClassSize
			End If
			If Me.JobStatisticsL IsNot Nothing Then
				result += Me.JobStatisticsL.ClassSize
			End If
			If Me.RelationStatistics IsNot Nothing Then
				result += Me.RelationStatistics.ClassSize
			End If
			If Me.FileActionStatuses IsNot Nothing Then
				For Each fas As FileActionStatus In Me.FileActionStatuses
					result += fas.ClassSize
				Next
			End If
			If Me.PendingActions IsNot Nothing Then
				For Each fas As FileActionStatus In Me.PendingActions
					result += fas.ClassSize
				Next
			End If
			If Me.QueuedForRetry IsNot Nothing Then
				' Eight bytes are counted per entry of the array, on top of the characters of
				' each string.
				result += 8 * Me.QueuedForRetry.Length
				For file As Integer = 0 To UBound(Me.QueuedForRetry)
					result += (Len(Me.QueuedForRetry(file)) + 1) << 1
				Next
			End If
			If Me.LockStatuses IsNot Nothing Then
				For Each ls As LockStatus In Me.LockStatuses
					result += ls.ClassSize
				Next
			End If
			' LockStatusList is left out of the size, matching its absence from the data
			' members.
			If Me.ClientMachines IsNot Nothing Then
				For Each machine As String In Me.ClientMachines
					result += (Len(machine) + 1) << 1
				Next
			End If
			Return result
		End Get
	End Property

End Class
