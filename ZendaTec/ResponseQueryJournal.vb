' Returns the outcome of a journal query for one root of a job as a data contract. It holds
' identifiers tying it to the request and relation, the journal's id, size limits and USN range,
' the age of its oldest entry, the volume, and an ExData object whose absence ToString reports as
' success. Sixteen properties are serialized in Order sequence. Clone makes a shallow copy, and
' ToString lays the values out on three lines followed by either the error data or a success
' marker.
Imports System.Runtime.Serialization
Imports DorleTra

<DataContract()> _
Public Class ResponseQueryJournal

   Private _RequestId As Guid
   Private _JobId As Guid
   Private _ComServiceId As Guid
   Private _RelationId As Integer
   Private _RootIndex As Integer
   ''' <summary>
   ''' ToString treats ExData being Nothing as a successful result; any other value is printed in
   ''' place of the success marker.
   ''' </summary>
   Private _ExData As MELRADEXExceptionData
   Private _JournalId As Long
   Private _USNCurrentEnd As Long
   Private _JournalSize As Long
   Private _MaximumSize As Long
   Private _AllocationDelta As Long
   Private _FirstUSN As Long
   Private _MinValidUSN As Long
   Private _MaxValidUSN As Long
   ''' <summary>
   ''' AgeOldest is a TimeSpan and prints in its default format, such as 01:02:03 for one hour, two
   ''' minutes and three seconds.
   ''' </summary>
   Private _AgeOldest As TimeSpan
   Private _VolumeId As Long

   ''' <summary>
   ''' Order values 1 through 16 fix the serialized member sequence, so renumbering them breaks
   ''' compatibility with peers that use the current layout.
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
   Public Property ComServiceId() As Guid
      Get
         Return _ComServiceId
      End Get
      Set(ByVal value As Guid)
         _ComServiceId = value
      End Set
   End Property

   <DataMember(Order:=4)> _
   Public Property RelationId() As Integer
      Get
         Return _RelationId
      End Get
      Set(ByVal value As Integer)
         _RelationId = value
      End Set
   End Property

   <DataMember(Order:=5)> _
   Public Property RootIndex() As Integer
      Get
         Return _RootIndex
      End Get
      Set(ByVal value As Integer)
         _RootIndex = value
      End Set
   End Property


   <DataMember(Order:=6)> _
   Public Property ExData() As MELRADEXExceptionData
      Get
         Return _ExData
      End Get
      Set(ByVal value As MELRADEXExceptionData)
         _ExData = value
      End Set
   End Property

   <DataMember(Order:=7)> _
   Public Property JournalId() As Long
      Get
         Return _JournalId
      End Get
      Set(ByVal value As Long)
         _JournalId = value
      End Set
   End Property

   <DataMember(Order:=8)> _
   Public Property USNCurrentEnd() As Long
      Get
         Return _USNCurrentEnd
      End Get
      Set(ByVal value As Long)
         _USNCurrentEnd = value
      End Set
   End Property

   <DataMember(Order:=9)> _
   Public Property JournalSize() As Long
      Get
         Return _JournalSize
      End Get
      Set(ByVal value As Long)
         _JournalSize = value
      End Set
   End Property


   <DataMember(Order:=10)> _
   Public Property MaximumSize() As Long
      Get
         Return _MaximumSize
      End Get
      Set(ByVal value As Long)
         _MaximumSize = value
      End Set
   End Property

   <DataMember(Order:=11)> _
   Public Property AllocationDelta() As Long
      Get
         Return _AllocationDelta
      End Get
      Set(ByVal value As Long)
         _AllocationDelta = value
      End Set
   End Property

   <DataMember(Order:=12)> _
   Public Property FirstUSN() As Long
      Get
         Return _FirstUSN
      End Get
      Set(ByVal value As Long)
         _FirstUSN = value
      End Set
   End Property

   <DataMember(Order:=13)> _
   Public Property MinValidUSN() As Long
      Get
         Return _MinValidUSN
      End Get
      Set(ByVal value As Long)
         _MinValidUSN = value
      End Set
   End Property


   <DataMember(Order:=14)> _
   Public Property MaxValidUSN() As Long
      Get
         Return _MaxValidUSN
      End Get
      Set(ByVal value As Long)
         _MaxValidUSN = value
      End Set
   End Property

   <DataMember(Order:=15)> _
   Public Property AgeOldest() As TimeSpan
      Get
         Return _AgeOldest
      End Get
      Set(ByVal value As TimeSpan)
         _AgeOldest = value
      End Set
   End Property

   <DataMember(Order:=16)> _
   Public Property VolumeId() As Long
      Get
         Return _VolumeId
      End Get
      Set(ByVal value As Long)
         _VolumeId = value
      End Set
   End Property


   ''' <summary>
   ''' MemberwiseClone copies every field, but ExData is a reference, so the clone and the original
   ''' share the same ExData object; value fields such as the USNs and AgeOldest are independent
   ''' copies.
   ''' </summary>
   Public Function Clone() As ResponseQueryJournal

      Dim Result As ResponseQueryJournal
      Result = DirectCast(Me.MemberwiseClone, ResponseQueryJournal)
      Return Result

   End Function


   ''' <summary>
   ''' Produces three lines: identity and JournalId, then the current end USN, sizes and age, then
   ''' the valid USN range and the remaining identifiers. USN and id values use lowercase hex, so a
   ''' FirstUSN of 255 prints as 0xff.
   ''' </summary>
   Public Overrides Function ToString() As String

      Dim Sb As New System.Text.StringBuilder(4096)

      Sb.Append(String.Format("ResponseQueryJournal JobId={0}, RelationId={1}, RootIndex={2}, JournalId=0x{3:x}", _
                              JobId, _
                              RelationId, _
                              RootIndex, _
                              JournalId))

      Sb.Append(vbCrLf)
      ' JournalSize, MaximumSize and AllocationDelta go through MELRADEXCommon.FormatByteCount
      ' with all three options False rather than being printed as raw numbers.
      Sb.Append(String.Format("USNCurrentEnd=0x{0:x}, JournalSize={1}, AgeOldest={2}, MaximumSize={3}, AllocationDelta={4}, FirstUSN=0x{5:x}", _
                              USNCurrentEnd, _
                              MELRADEXCommon.FormatByteCount(JournalSize, False, False, False), _
                              AgeOldest, _
                              MELRADEXCommon.FormatByteCount(MaximumSize, False, False, False), _
                              MELRADEXCommon.FormatByteCount(AllocationDelta, False, False, False), _
                              FirstUSN))
      Sb.Append(vbCrLf)
      ' VolumeId is shown through PelneVex.MELRADEXEnums.DisplayKeyWithHubId, as in
      ' RequestMonitor.ToString.
      Sb.Append(String.Format("MinValidUSN=0x{0:x}, MaxValidUSN=0x{1:x}, RequestId={2}, ComServiceId={3}, VolumeId={4}", _
                               MinValidUSN, _
                               MaxValidUSN, _
                               RequestId.ToString, _
                               ComServiceId.ToString, _
                               PelneVex.MELRADEXEnums.DisplayKeyWithHubId(VolumeId)))


      ' The success marker is appended to the end of the third line, while error data starts a new
      ' line of its own.
      If Not ExData Is Nothing Then
         Sb.Append(vbCrLf)
         Sb.Append(ExData.ToString)
      Else
         Sb.Append(", Result=Success")

      End If
      Return Sb.ToString


   End Function

End Class
