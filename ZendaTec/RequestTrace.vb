' Describes a trace operation for a job as a data contract. It holds the job identifiers, a
' RequestType choosing among start, wrap, stop, split and dump variants, a log detail level, a
' target TraceFolder, and the requesting user and machine. All nine properties are plain get/set
' pairs serialized in their Order sequence. ToString formats them into three lines for display.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class RequestTrace

   ''' <summary>
   ''' Members after None take implicit values 1 to 6 in declaration order, so TraceStart is 1 and
   ''' TraceDumpWrapAndContinue is 6; a RequestType that was never set reads as None.
   ''' </summary>
   Public Enum RequestTypes
      None = 0
      TraceStart
      TraceStartWrap
      TraceStop
      TraceSplit
      TraceDumpWrap
      TraceDumpWrapAndContinue
   End Enum

   Private _JobId As Guid
   Private _JobKey As Guid
   Private _ComServiceId As Guid
   Private _JobDisplayId As String
   Private _RequestType As RequestTypes
   ''' <summary>
   ''' The level type comes from PelneVex.MELRADEXEnums, and ToString prints it by name.
   ''' </summary>
   Private _LogDetailLevel As PelneVex.MELRADEXEnums.LogDetailLevels
   Private _TraceFolder As String
   Private _RequestorUserId As String
   Private _RequestorMachine As String

   ''' <summary>
   ''' Order values 1 through 9 fix the member sequence in the serialized form; changing them alters
   ''' what every peer must expect.
   ''' </summary>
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
   Public Property JobKey() As Guid
      Get
         Return _JobKey
      End Get
      Set(ByVal value As Guid)
         _JobKey = value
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
   Public Property JobDisplayId() As String
      Get
         Return _JobDisplayId
      End Get
      Set(ByVal value As String)
         _JobDisplayId = value
      End Set
   End Property


   <DataMember(Order:=5)> _
   Public Property RequestType() As RequestTypes
      Get
         Return _RequestType
      End Get
      Set(ByVal value As RequestTypes)
         _RequestType = value
      End Set
   End Property

   <DataMember(Order:=6)> _
   Public Property LogDetailLevel() As PelneVex.MELRADEXEnums.LogDetailLevels
      Get
         Return _LogDetailLevel
      End Get
      Set(ByVal value As PelneVex.MELRADEXEnums.LogDetailLevels)
         _LogDetailLevel = value
      End Set
   End Property

   <DataMember(Order:=7)> _
   Public Property TraceFolder() As String
      Get
         Return _TraceFolder
      End Get
      Set(ByVal value As String)
         _TraceFolder = value
      End Set
   End Property

   <DataMember(Order:=8)> _
   Public Property RequestorUserId() As String
      Get
         Return _RequestorUserId
      End Get
      Set(ByVal value As String)
         _RequestorUserId = value
      End Set
   End Property

   <DataMember(Order:=9)> _
   Public Property RequestorMachine() As String
      Get
         Return _RequestorMachine
      End Get
      Set(ByVal value As String)
         _RequestorMachine = value
      End Set
   End Property


   ''' <summary>
   ''' Each of the three format strings fills one line: job and trace target, then requester and
   ''' service identity, then the detail level. The lines are joined with vbCrLf, and a Nothing
   ''' string such as an unset TraceFolder becomes empty text in String.Format.
   ''' </summary>
   Public Overrides Function ToString() As String
      Dim s As String
      Dim f1 As String = "RequestTrace JobId={0}, RequestType={1}, JobDisplayId={2}, TraceFolder={3}"
      Dim f2 As String = "RequestorUserId={0}, RequestorMachine={1}, ComServiceId={2}, JobKey={3}"
      Dim f3 As String = "LogDetailLevel={0}"

      s = String.Format(f1, _
                  JobId.ToString, _
                  RequestType.ToString, _
                  JobDisplayId, _
                  TraceFolder _
                 ) & vbCrLf & String.Format(f2, _
                                            RequestorUserId, _
                                            RequestorMachine, _
                                            ComServiceId.ToString, _
                                            JobKey.ToString _
                                           ) & vbCrLf & String.Format(f3, _
                                                                      LogDetailLevel.ToString _
                                                                     )
      Return s

   End Function

End Class
