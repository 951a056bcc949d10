''' <summary>
''' Protobuf field numbers 1–3 bind to these member names; renaming or renumbering breaks stored
''' data.
''' </summary>
<ProtoBuf.ProtoContract()> _
<ProtoBuf.ProtoPartialMember(1, "DomainName")> _
<ProtoBuf.ProtoPartialMember(2, "ComputerName")> _
<ProtoBuf.ProtoPartialMember(3, "IncludeDomainInDisplayName")> _
Public Class MachineName
  Public Property DomainName As String = ""
  Public Property ComputerName As String = ""
  Public Property IncludeDomainInDisplayName As Boolean

  ''' <summary>The machine this program runs on.</summary>
  Public Shared ReadOnly Property LocalMachine As New MachineName With {.ComputerName = Environment.MachineName, .DomainName = Environment.UserDomainName}

  Public ReadOnly Property ComputerNameUpper As String
    Get
      Return ComputerName.ToUpperInvariant()
    End Get
  End Property

  ''' <summary>Name to display: the computer name, after its domain when IncludeDomainInDisplayName is set.</summary>
  Public Overrides Function ToString() As String
    If IncludeDomainInDisplayName AndAlso DomainName.Length > 0 Then Return DomainName & "\" & ComputerName
    Return ComputerName
  End Function

  Public Shared ReadOnly Property LocalMachineName As String
    Get
      Return LocalMachine.ToString()
    End Get
  End Property

  ''' <summary>Network name of the cluster this program runs in as a clustered resource; empty when it runs on its own.</summary>
  Public Shared ReadOnly Property LocalMachineClusterName As String
    Get
      Return If(Environment.GetEnvironmentVariable("_CLUSTER_NETWORK_NAME_"), "")
    End Get
  End Property
End Class
