' Carries a batch of MonitorEvent objects back for a job as a data contract, together with read,
' returned and FRN search counts and a BlockNumber. ToString summarises the counters and can
' append one line per event. ClassSize adds fixed amounts to each event's own ClassSize to
' estimate the size of the batch.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class ResponseMonitorEvents

   Private _JobId As Guid
   Private _ComServiceId As Guid
   Private _NumRecsRead As Long
   Private _NumRecsReturned As Long
   Private _NumFRNSearchRecords As Long
   Private _Events() As MonitorEvent
   Private _BlockNumber As Long

   <DataMember(Order:=1)> _
   Public Property JobId() As Guid
      Get
         Return _JobId
      End Get
      Set(ByVal value As Guid)
         _JobId = value
      End Set
   End Property


   <DataMember(Order:=2)> _
   Public Property ComServiceId() As Guid
      Get
         Return _ComServiceId
      End Get
      Set(ByVal value As Guid)
         _ComServiceId = value
      End Set
   End Property

   <DataMember(Order:=3)> _
   Public Property NumRecsRead() As Long
      Get
         Return _NumRecsRead
      End Get
      Set(ByVal value As Long)
         _NumRecsRead = value
      End Set
   End Property

   <DataMember(Order:=4)> _
   Public Property NumRecsReturned() As Long
      Get
         Return _NumRecsReturned
      End Get
      Set(ByVal value As Long)
         _NumRecsReturned = value
      End Set
   End Property

   <DataMember(Order:=5)> _
   Public Property NumFRNSearchRecords() As Long
      Get
         Return _NumFRNSearchRecords
      End Get
      Set(ByVal value As Long)
         _NumFRNSearchRecords = value
      End Set
   End Property


   <DataMember(Order:=6)> _
   Public Property Events() As MonitorEvent()
      Get
         Return _Events
      End Get
      Set(ByVal value() As MonitorEvent)
         _Events = value
      End Set
   End Property

   <DataMember(Order:=7)> _
   Public Property BlockNumber() As Long
      Get
         Return _BlockNumber
      End Get
      Set(ByVal value As Long)
         _BlockNumber = value
      End Set
   End Property

   ''' <summary>
   ''' The parameterless form always includes the events, so a plain ToString on a large batch
   ''' yields one extra line per event.
   ''' </summary>
   Public Overrides Function ToString() As String
      Return ToString(True)
   End Function


   Public Overloads Function ToString(ByVal IncludeEvents As Boolean) As String
      Dim sb As New System.Text.StringBuilder(4096)
      ' cnt stays 0 when Events is Nothing, so the header shows Events.Count=0 instead of failing.
      Dim cnt As Integer

      If Not Events Is Nothing Then
         cnt = Events.Count
      End If
      sb.Append(String.Format("ResponseMonitorEvents JobId={0}, Events.Count={1:n0}, NumRecsRead={2:n0}, NumRecsReturned={3:n0}" & Environment.NewLine &
                              "NumFRNSearchRecords={4:n0}, ComServiceId={5}",
                              JobId.ToString,
                              cnt,
                              NumRecsRead,
                              NumRecsReturned,
                              NumFRNSearchRecords,
                              ComServiceId.ToString))


      sb.AppendFormat(", BlockNumber={0:n0}", BlockNumber)
      ' ClassSize walks every event, so that cost is paid here even when IncludeEvents is False.
      sb.AppendFormat(", ClassSize={0:n0}", ClassSize)
      If Not Events Is Nothing Then
         ' With IncludeEvents False only the header and counters are produced.
         If IncludeEvents Then
            For Each Evt As MonitorEvent In Events
               sb.Append(vbCrLf)
               sb.Append("--> " & Evt.ToString)
            Next
         End If
      End If
      Return sb.ToString
   End Function

   ''' <summary>
   ''' Starts from fixed amounts of 8, 3 times 8 and 4 times 8, totalling 64, then adds each event's
   ''' ClassSize. Two events of 100 each give 264, and a Nothing Events array leaves 64.
   ''' </summary>
   Public ReadOnly Property ClassSize() As Integer
      Get

         Dim SizeOF As Integer = 0

         SizeOF += 8 ' Enclosing class

         ' The properties in this class
         SizeOF += (3 * 8) ' Guid 
         SizeOF += (4 * 8) ' Long (8)

         If Not Events Is Nothing Then
            For Each Evt As MonitorEvent In Events
               SizeOF += Evt.ClassSize
            Next
         End If

         Return SizeOF

      End Get
   End Property


   Public Sub New()

   End Sub
End Class
