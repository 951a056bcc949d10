' Data-contract record for a path, error code, closed-file count, flags and version. ToString
' prints Flags in hexadecimal, so a value of 10 appears as 0xa.
Imports System.Runtime.Serialization
Imports PelneVex.MELRADEXEnums

<DataContract>
Public Class MELRADEXForceClose

  <DataMember(Order:=1)>
  Public Property ErrorCode As Integer

  <DataMember(Order:=2)>
  Public Property FilesClosed As Integer
    <DataMember( Order:=3)>
  Public Property Flags As Integer

  <DataMember(Order:=4)>
  Public Property Version As Short

  <DataMember(Order:=5)>
  Public Property FilePath As String

  Public Overrides Function ToString() As String
    Return String.Format("ErrorCode={0}, FilesClosed={1:n0}, Flags=0x{2:x}, Version={3}, File path={4}",
                         ErrorCode, FilesClosed, Flags, Version, FilePath)
  End Function
End Class
