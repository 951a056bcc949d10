' Holds one request: a command to run, the ids it targets (root path, rule set, volume, folder,
' file, instance, server), who made it, and optional date, paging and flag filters. The class is a
' data contract, so every DataMember property is serialized in the sequence set by its Order
' value. ToString renders the same fields as several CRLF-separated lines of readable text.
Imports System.Runtime.Serialization
Imports DorleTra.MELRADEXCommon
Imports PelneVex.MELRADEXEnums
Imports System.Text
Imports Microsoft.VisualBasic

<DataContract()> Public Class MFTFileStatusRequest

   ''' <summary>
   ''' Members take implicit values from 0 in declaration order, so a new instance has CommandType
   ''' QueryFileStates until it is set.
   ''' </summary>
   Public Enum CommandTypes
      QueryFileStates
      SatisfyAlerts
      RetryAlerts
      DisableRootPath
      EnableRootPath
      QueryCompleted
      QueryInstances
      QueryAlerts
      QueryVolumes
      QueryRootPaths
      QueryMachines
      QueryRuleSets
      Subscribe
      Unsubscribe
      QuerySubfolders
      EnableRuleSet
      DisableRuleSet
   End Enum

   ''' <summary>
   ''' Each member is a single bit, so members combine with Or; for example ReturnUnresolvedAlerts
   ''' Or ReturnResolvedAlerts is 3, and because of the Flags attribute ToString shows that value as
   ''' both names separated by a comma.
   ''' </summary>
   <Flags()> Public Enum MFTFileStatusRequest_Flags
      None = 0
      ReturnUnresolvedAlerts = 1 << 0
      ReturnResolvedAlerts = 1 << 1
      ExcludeAlertTypeList = 1 << 2
      CommandTextFilters = 1 << 3
      IncludeQueuedActions = 1 << 4
      ReturnFiles = 1 << 5
      IncludeDeleted = 1 << 6
      ContinueRequest = 1 << 7 'Increment rangeStart by rangeNumRecords and resend
      IncludeAdds = 1 << 8
      IncludeReplaced = 1 << 9
      IncludeDeletes = 1 << 10
      IncludeAlters = 1 << 11
   End Enum

	''' <summary>
	''' Order sets the sequence in which the data contract serializer writes members, so renumbering
	''' changes that sequence for every party exchanging this type.
	''' </summary>
	<DataMember(Order:=1)> Public Property RequestId As Guid
	<DataMember(Order:=2)> Public Property RootPathId As Guid
   <DataMember(Order:=3)> Public Property RuleSetId As Guid
   <DataMember(Order:=4)> Public Property VolumeId As Long
   <DataMember(Order:=5)> Public Property ParentFolderId As Long
   <DataMember(Order:=6)> Public Property InstanceId As Long
   <DataMember(Order:=7)> Public Property SubfolderPath As String 'Used in Query Subfolders to supply the base path used in reports (celldata)
   <DataMember(Order:=8)> Public Property Flags As MFTFileStatusRequest_Flags

   <DataMember(Order:=9)> Public Property RequestorProgramType As MELRADEXProgramIds
	<DataMember(Order:=10)> Public Property RequestorJobId As Guid
   <DataMember(Order:=11)> Public Property RequestorUserId As String 'Login Id
	<DataMember(Order:=12)> Public Property RequestorMachine As String
	<DataMember(Order:=13)> Public Property RequestorGroups As String
   <DataMember(Order:=14)> Public Property ComServiceId As Guid

   <DataMember(Order:=17)> Public Property CommandType As CommandTypes
   <DataMember(Order:=18)> Public Property CommandText As String 'Query as SubSets or where text.
   ''' <summary>
   ''' Both defaults are raw tick counts, LowDate's smaller than HighDate's, so an unset range still
   ''' forms a low-to-high window.
   ''' </summary>
   <DataMember(Order:=19)> Public Property LowDate As Date = New Date(599266080000000000L) 'Set to default min date when not used (Arbitrary)
   <DataMember(Order:=20)> Public Property HighDate As Date = New Date(655752672000000000L) 'Set to default max date when not used (Arbitrary)
   ''' <summary>
   ''' Under ContinueRequest, a caller paging with RangeStart 0 and RangeNumRecords 500 resends with
   ''' RangeStart 500, then 1000.
   ''' </summary>
   <DataMember(Order:=21)> Public Property RangeStart As Integer
   <DataMember(Order:=22)> Public Property RangeNumRecords As Integer

   <DataMember(Order:=23)> Public Property ServerId As Long
   <DataMember(Order:=24)> Public Property FileId As Long
   <DataMember(Order:=25)> Public Property EventSeverity As EventSeverity
   <DataMember(Order:=26)> Public Property AlteredBy As String

	Public Overrides Function ToString() As String
		' 2048 is only the starting capacity; the builder grows if the text is longer.
		Dim sb As New StringBuilder(2048)

		sb.Append("MFTFileStatusRequest ")
      sb.AppendFormat("CommandType={0}", CommandType)
      sb.AppendFormat(", RequestId={0}", RequestId)
      ' ServerId and VolumeId are formatted through DisplayKeyWithHubId, while the other Long ids
      ' use n0, so 1234567 shows as 1,234,567 under a culture with comma group separators.
      sb.AppendFormat(", ServerId={0}", DisplayKeyWithHubId(ServerId))
      sb.AppendFormat(", RootPathId={0}", RootPathId)
      sb.Append(ControlChars.CrLf)

      sb.AppendFormat("VolumeId={0}", DisplayKeyWithHubId(VolumeId))
      sb.AppendFormat(", ParentFolderId={0:n0}", ParentFolderId)
      sb.AppendFormat(", FileId={0:n0}", FileId)
      sb.AppendFormat(", InstanceId={0:n0}", InstanceId)
      sb.Append(ControlChars.CrLf)

      sb.AppendFormat("SubfolderPath={0}", SubfolderPath)
      sb.Append(ControlChars.CrLf)

      sb.AppendFormat("Flags={0}", Flags)
      sb.AppendFormat(", ProgramType={0}", RequestorProgramType)
      sb.AppendFormat(", ComServiceId={0}", ComServiceId)
      sb.AppendFormat(", RuleSetId={0}", RuleSetId)
      sb.Append(ControlChars.CrLf)

      sb.AppendFormat("RequestorUserId={0}", RequestorUserId)
      sb.AppendFormat(", RequestorMachine={0}", RequestorMachine)
      sb.AppendFormat(", RequestorJobId={0}", RequestorJobId)
      sb.AppendFormat(", LowDate={0}", LowDate)
      sb.AppendFormat(", HighDate={0}", HighDate)
      sb.Append(ControlChars.CrLf)

      sb.AppendFormat("RangeStart={0:n0}", RangeStart)
      sb.AppendFormat(", RangeNumRecords={0:n0}", RangeNumRecords)
      sb.AppendFormat(", EventSeverity={0}", EventSeverity)
      sb.AppendFormat(", AlteredBy={0}", AlteredBy)
      sb.Append(ControlChars.CrLf)

      sb.AppendFormat("RequestorGroups={0}", RequestorGroups)


      ' Len returns 0 for both Nothing and an empty string, so the CommandText line and its line
      ' break appear only when text is present; otherwise the output ends at RequestorGroups with
      ' no trailing CRLF.
      If Len(CommandText) > 0 Then
         sb.Append(ControlChars.CrLf)
         sb.AppendFormat("CommandText={0}", CommandText)
      End If
      Return sb.ToString

   End Function

End Class
