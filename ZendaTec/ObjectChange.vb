Imports PelneVex.MELRADEXEnums
Imports PelneVex.WinAPIs
Imports System
Imports System.Runtime.Serialization
Imports DorleTra.MELRADEXCommon

#Region "Object Change notificiations"

''' <summary>
''' This message is sent from MELRADEXJobEngine to FileIO Client Hub to send any Job status changes and Job run schedule information to Backup Exe
''' </summary>
''' <remarks></remarks>

<DataContract()> Public Class ObjectChange

   ''' <summary>
   ''' Values are combined with Or. Each must be a distinct power of two, so a new member needs
   ''' the next unused bit, 131072.
   ''' </summary>
   <Flags()> Public Enum ObjChangeFlags
      None = 0
      Scheduled = 1  ' notification sent because a schedule was changed AND the change affected the "Settings" section
      Deleted = 2    ' a job/schedule/relation is being deleted
      NewObj = 4     ' a schedule/relation is being created
      Preview = 8
      ReSeq = 16
      Restore = 32      ' Database restore flag
      RefreshTree = 64  ' rebuild the job tree on all clients
      SignalFromExternal = 128
      HasArchivePaths = 256
      SecurityChange = 512
      PriorityChange = 1024
      FTPChange = 2048
      ArchiveChange = 4096
      AlertsChange = 8192
      ServersChange = 16384
      EndpointJob = 32768
      OnlyRunStatusChanged = 65536
   End Enum

   Private _NextExecution As Date

   Public Sub New()
      ' Assigned through the property so the default value also gets Unspecified kind.
      NextExecution = New Date(599266080000000000)  ' corresponds to BEG_OF_ERA_DATE in spidalindependent.vb
   End Sub

   <DataMember(Order:=1)> Public Property PropertyType As PropertyPageTypes
   <DataMember(Order:=2)> Public Property FolderId As Integer
   <DataMember(Order:=3)> Public Property ScheduleId As Integer
   <DataMember(Order:=4)> Public Property RelationId As Integer
   <DataMember(Order:=5)> Public Property RuleNumber As Integer
   <DataMember(Order:=6)> Public Property JobId As Guid
   <DataMember(Order:=7)> Public Property DBGuid As Guid
   <DataMember(Order:=8)> Public Property NewStatus As JobObjectStatus
   <DataMember(Order:=9)> Public Property Flags As ObjChangeFlags
   <DataMember(Order:=10)>
   Public Property NextExecution As Date
      Get
         Return _NextExecution
      End Get
      Set(value As Date)
         ' Unspecified kind means no local or UTC marker is attached to the value. Because the
         ' serializer sets members through this property, incoming values are normalised the
         ' same way.
         _NextExecution = Date.SpecifyKind(value, DateTimeKind.Unspecified)
      End Set
   End Property
   <DataMember(Order:=11)> Public Property JobName As String
   <DataMember(Order:=12)> Public Property JetToken As Integer
   <DataMember(Order:=13)> Public Property EndpointClients As List(Of String)
   <DataMember(Order:=14)> Public Property ServerId As Integer
   <DataMember(Order:=15)> Public Property PublisherType As MELRADEXProgramIds
   <DataMember(Order:=16)> Public Property RuleSetId As Guid

   Public Overrides Function ToString() As String

      With New Text.StringBuilder(2048)
         With .Append("ObjectChange ")
            .AppendFormat("PropertyType={0}, FolderId={1}, ScheduleId={2}, RelationId={3}, RuleNumber={4}", _
                          {PropertyType.ToString, FolderId, ScheduleId, RelationId, RuleNumber})
            .Append(vbCrLf)
            .AppendFormat("JobId={0}, DBGuid={1}, JetToken={2}, ServerId={3}", _
                 {JobId.ToString, DBGuid.ToString(), JetToken, ServerId})

            .Append(vbCrLf)
            .AppendFormat("RuleSetId={0}, JobName={1}, PublisherType={2}", RuleSetId, JobName, PublisherType)

            .Append(vbCrLf)
            .AppendFormat("NewStatus={0}, Flags={1}, NextExecution={2}", NewStatus.ToString, Flags.ToString, NextExecution)

            .AppendFormat(", ClassSize={0:n0}", ClassSize)

            If EndpointClients IsNot Nothing Then
               .Append(vbCrLf)
               .Append("EndpointClients=")
               .Append(String.Join(", ", EndpointClients.ToArray))
            End If
         End With
         Return .ToString
      End With
   End Function

   ''' <summary>
   ''' MemberwiseClone is shallow. The clone shares the same EndpointClients list, so changing
   ''' that list through one object changes it for both.
   ''' </summary>
   Public Function Clone() As ObjectChange
      Dim newObj As ObjectChange = Me.MemberwiseClone()

      Return newObj
   End Function

   ''' <summary>
   ''' This is a rough byte estimate, not a measured size. The fixed part is 36 + 16 + 8 + 48 =
   ''' 108. Each string adds 2 bytes per char plus 2, and each client adds 8 more for its
   ''' reference. For example, JobName "Backup" and two 4-char clients give 108 + 14 + 16 + 10 +
   ''' 10 = 158.
   ''' </summary>
   Public ReadOnly Property ClassSize As Integer
      Get
         ' 32 * 1.125 is a Double, narrowed to 36 on assignment.
         Dim totalSize As Integer = 32 * 1.125   ' handles the normal integers, longs, enums
         totalSize += 16 ' for the 2 guids
         totalSize += 8  ' for the datetime
         totalSize += 48  ' 24 bytes for strings;  use 2 bytes per char in string

         ' Len returns 0 for a null JobName, so a missing name still adds 2.
         totalSize += (Len(JobName) + 1) * 2

         If EndpointClients IsNot Nothing Then
            totalSize += 8 * EndpointClients.Count
            For Each clientName As String In EndpointClients
               totalSize += (Len(clientName) + 1) * 2
            Next
         End If

         Return totalSize
      End Get
   End Property

End Class


#End Region
