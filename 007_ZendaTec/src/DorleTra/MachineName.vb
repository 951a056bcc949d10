Namespace DorleTra
''' <summary>
''' Protobuf field numbers 1–3 bind to these member names; renaming or renumbering breaks stored
''' data.
''' </summary>
<ProtoBuf.ProtoContract()> _
<ProtoBuf.ProtoPartialMember(1, "DomainName")> _
<ProtoBuf.ProtoPartialMember(2, "ComputerName")> _
<ProtoBuf.ProtoPartialMember(3, "IncludeDomainInDisplayName")> _
Public Class MachineName
End Class
End Namespace
