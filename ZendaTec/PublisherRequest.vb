' Holds a serializable request made of a ComServiceId, a SubscribeRequest.StatusDetailFlags value
' and a RuleSetId, with a ToString that renders all three on one line.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class PublisherRequest

   Private _ComServiceId As Guid
   Private _DetailsNeeded As SubscribeRequest.StatusDetailFlags
   Private _RuleSetId As Guid

   ''' <summary>
   ''' The Order values fix the sequence of members in the serialized form, so renumbering them
   ''' changes that layout for every party exchanging this contract.
   ''' </summary>
   <DataMember(Order:=1)> _
   Public Property ComServiceId() As Guid
      Get
         Return _ComServiceId
      End Get
      Set(ByVal value As Guid)
         _ComServiceId = value
      End Set
   End Property

   <DataMember(Order:=2)> _
   Public Property DetailsNeeded() As SubscribeRequest.StatusDetailFlags
      Get
         Return _DetailsNeeded
      End Get
      Set(ByVal value As SubscribeRequest.StatusDetailFlags)
         _DetailsNeeded = value
      End Set
   End Property


   <DataMember(Order:=3)> _
   Public Property RuleSetId() As Guid
      Get
         Return _RuleSetId
      End Get
      Set(ByVal value As Guid)
         _RuleSetId = value
      End Set
   End Property

   Public Overrides Function ToString() As String
      Dim Sb As New System.Text.StringBuilder(512)
      Dim f As String

      Sb.Append("PublisherRequest ")
      f = "DetailsNeeded={0}, ComServiceId={1}, RuleSetId={2}"
      ' RuleSetId is passed as a Guid and AppendFormat formats it itself, which gives the same
      ' text as calling ToString on it.
      Sb.AppendFormat(f, DetailsNeeded.ToString, ComServiceId.ToString, RuleSetId)
      Return Sb.ToString
   End Function


End Class
