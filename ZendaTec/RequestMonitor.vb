' Describes one monitoring request as a data contract: the job and root it targets, the operation
' chosen through RequestType, journal identifiers, USN bounds and size, option bits in Flags, who
' asked, and an optional array of MonitorRule objects. Twenty properties are serialized in their
' Order sequence. RootKey is computed from JobKey, RelationId and RootIndex and is not serialized.
' The constructor stamps a fresh RequestId, and ToString renders every field followed by each
' rule's own text.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class RequestMonitor

   ''' <summary>
   ''' Values after None are numbered implicitly from 1 (StartMonitor) to 8 (EndJob), so inserting a
   ''' member in the middle renumbers every later one; None is 0, which is what an unset RequestType
   ''' reads as.
   ''' </summary>
   Public Enum RequestTypes
      None = 0
      StartMonitor
      StopMonitor
      ReadJournal
      QueryJournal
      PauseJournal
      ResizeJournal
      EndRelation
      EndJob
   End Enum

   ''' <summary>
   ''' Each member is a distinct power of two so they can be combined with Or; for example
   ''' MonitorOpenFiles Or FileLocking is 20, which ToString shows as "MonitorOpenFiles,
   ''' FileLocking".
   ''' </summary>
   <Flags()> _
   Public Enum RequestFlags
      None = 0
      SetEndJournalUSN = 1
      ReturnAgeOldest = 2
      MonitorOpenFiles = 4
      MonitorSecurity = 8
      FileLocking = 16
      ClearAnyPriorJob = 32
      LongFRNScan = 64
      DoNotReturnLocks = 128
   End Enum

   Private _RequestId As Guid
   Private _JobId As Guid
   Private _JobKey As Guid
   Private _ComServiceId As Guid
   Private _JobDisplayId As String
   Private _RequestType As RequestTypes

   Private _RelationId As Integer
   Private _RootIndex As Integer
   Private _RootPath As String
   Private _StartJournalId As Long
   Private _StartUSN As Long
   Private _StopUSN As Long
   Private _MaxJournalSize As Long

   Private _Flags As RequestFlags

   Private _RequestorUserId As String
   Private _RequestorMachine As String

   Private _Rules() As MonitorRule

   Private _ViaServiceBus As Boolean

   Private _VolumeId As Long
   Private _ClientVersion As Integer

   ''' <summary>
   ''' Order numbers 1 through 20 set the serialized sequence of the properties below; properties
   ''' without DataMember, such as RootKey, are left out of the serialized form.
   ''' </summary>
   <DataMember(Order:=1)> _
   Public Property RequestId() As Guid
      Get
         Return _RequestId
      End Get
      Set(ByVal value As Guid)
         _RequestId = value
      End Set
   End Property

   <DataMember(Order:=2)> _
   Public Property JobId() As Guid
      Get
         Return _JobId
      End Get
      Set(ByVal value As Guid)
         _JobId = value
      End Set
   End Property

   <DataMember(Order:=3)> _
   Public Property JobKey() As Guid
      Get
         Return _JobKey
      End Get
      Set(ByVal value As Guid)
         _JobKey = value
      End Set
   End Property


   <DataMember(Order:=4)> _
     Public Property ComServiceId() As Guid
      Get
         Return _ComServiceId
      End Get
      Set(ByVal value As Guid)
         _ComServiceId = value
      End Set
   End Property

   <DataMember(Order:=5)> _
   Public Property JobDisplayId() As String
      Get
         Return _JobDisplayId
      End Get
      Set(ByVal value As String)
         _JobDisplayId = value
      End Set
   End Property

   <DataMember(Order:=6)> _
   Public Property RequestType() As RequestTypes
      Get
         Return _RequestType
      End Get
      Set(ByVal value As RequestTypes)
         _RequestType = value
      End Set
   End Property

   <DataMember(Order:=7)> _
   Public Property RelationId() As Integer
      Get
         Return _RelationId
      End Get
      Set(ByVal value As Integer)
         _RelationId = value
      End Set
   End Property

   <DataMember(Order:=8)> _
   Public Property RootIndex() As Integer
      Get
         Return _RootIndex
      End Get
      Set(ByVal value As Integer)
         _RootIndex = value
      End Set
   End Property

   <DataMember(Order:=9)> _
   Public Property RootPath() As String
      Get
         Return _RootPath
      End Get
      Set(ByVal value As String)
         _RootPath = value
      End Set
   End Property


   <DataMember(Order:=10)> _
   Public Property StartJournalId() As Long
      Get
         Return _StartJournalId
      End Get
      Set(ByVal value As Long)
         _StartJournalId = value
      End Set
   End Property

   <DataMember(Order:=11)> _
   Public Property StartUSN() As Long
      Get
         Return _StartUSN
      End Get
      Set(ByVal value As Long)
         _StartUSN = value
      End Set
   End Property


   <DataMember(Order:=12)> _
   Public Property StopUSN() As Long
      Get
         Return _StopUSN
      End Get
      Set(ByVal value As Long)
         _StopUSN = value
      End Set
   End Property

   <DataMember(Order:=13)> _
   Public Property MaxJournalSize() As Long
      Get
         Return _MaxJournalSize
      End Get
      Set(ByVal value As Long)
         _MaxJournalSize = value
      End Set
   End Property

   <DataMember(Order:=14)> _
   Public Property Flags() As RequestFlags
      Get
         Return _Flags
      End Get
      Set(ByVal value As RequestFlags)
         _Flags = value
      End Set
   End Property


   <DataMember(Order:=15)> _
   Public Property RequestorUserId() As String
      Get
         Return _RequestorUserId
      End Get
      Set(ByVal value As String)
         _RequestorUserId = value
      End Set
   End Property


   <DataMember(Order:=16)> _
   Public Property RequestorMachine() As String
      Get
         Return _RequestorMachine
      End Get
      Set(ByVal value As String)
         _RequestorMachine = value
      End Set
   End Property

   ''' <summary>
   ''' Rules may be Nothing; ToString checks for that before listing them.
   ''' </summary>
   <DataMember(Order:=17)> _
   Public Property Rules() As MonitorRule()
      Get
         Return _Rules
      End Get
      Set(ByVal value() As MonitorRule)
         _Rules = value
      End Set
   End Property

   <DataMember(Order:=18)> _
   Public Property ViaServiceBus() As Boolean
      Get
         Return _ViaServiceBus
      End Get
      Set(ByVal value As Boolean)
         _ViaServiceBus = value
      End Set
   End Property

   <DataMember(Order:=19)> _
   Public Property VolumeId() As Long
      Get
         Return _VolumeId
      End Get
      Set(ByVal value As Long)
         _VolumeId = value
      End Set
   End Property


   <DataMember(Order:=20)> _
   Public Property ClientVersion() As Integer
      Get
         Return _ClientVersion
      End Get
      Set(ByVal value As Integer)
         _ClientVersion = value
      End Set
   End Property


   ''' <summary>
   ''' Joins JobKey, RelationId and RootIndex with "|" separators, so a RelationId of 3 and a
   ''' RootIndex of 0 give the JobKey text followed by "|3|0". Neither a Guid's default text nor an
   ''' integer contains "|", so distinct triples always produce distinct keys.
   ''' </summary>
   Public ReadOnly Property RootKey() As String
      Get
         RootKey = JobKey.ToString & "|" & RelationId.ToString & "|" & RootIndex.ToString
      End Get
   End Property

   ''' <summary>
   ''' Builds a multi-line dump: identity and root fields first, then journal sizes and positions,
   ''' then requester details, then each rule separated by a blank line.
   ''' </summary>
   Public Overrides Function ToString() As String
      Dim s As String

      ' VolumeId is rendered through PelneVex.MELRADEXEnums.DisplayKeyWithHubId rather than as a
      ' raw number.
      s = String.Format("RequestMonitor JobId={0}, JobDisplayId={1}, RequestType={2}, JobKey={3}" & vbCrLf &
                        "RelationId={4}, RootIndex={5}, VolumeId={6}, RootPath={7}",
                        JobId.ToString,
                        JobDisplayId,
                        RequestType.ToString,
                        JobKey.ToString,
                        RelationId,
                        RootIndex,
                        PelneVex.MELRADEXEnums.DisplayKeyWithHubId(VolumeId),
                        RootPath
                        )
      ' The n0 specifier adds group separators and x prints lowercase hex, so a StartUSN of 4096
      ' appears as 0x1000 and a MaxJournalSize of 33554432 as 33,554,432 under a culture using
      ' commas.
      s &= vbCrLf & String.Format("MaxJournalSize={0:n0}, StartJournalId=0x{1:x}, StartUSN=0x{2:x}, StopUSN=0x{3:x}, Flags={4}" & vbCrLf &
                                  "RequestId={5}, RequestorUserId={6}, RequestorMachine={7}, ComServiceId={8}, ViaServiceBus={9}, ClientVersion=0x{10:x}",
                                  MaxJournalSize,
                                  StartJournalId,
                                  StartUSN,
                                  StopUSN,
                                  Flags.ToString,
                                  RequestId.ToString,
                                  RequestorUserId,
                                  RequestorMachine,
                                  ComServiceId.ToString,
                                  ViaServiceBus,
                                  ClientVersion
                                )

      ' A Nothing or empty Rules array adds nothing after the header lines.
      If Not Rules Is Nothing Then
         For Each Rule As MonitorRule In Rules
            s &= vbCrLf & vbCrLf & Rule.ToString
         Next
      End If

      Return s

   End Function


   ''' <summary>
   ''' Every instance created through this constructor gets a new RequestId; DataContractSerializer
   ''' does not run constructors when deserializing, so a received request keeps the RequestId it
   ''' was sent with.
   ''' </summary>
   Public Sub New()
      RequestId = Guid.NewGuid
   End Sub
End Class
