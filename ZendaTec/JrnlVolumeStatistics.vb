Imports System.Runtime.Serialization

''' <summary>
''' Serialized as a data contract; the Order values fix each member's position in serialized output,
''' so renumbering them changes that layout.
''' </summary>
<DataContract()> Public Class JrnlVolumeStatistics
    <DataMember(Order:=1)> Public Property FRNLookups As Long
    <DataMember(Order:=2)> Public Property FRNSearchRecords As Long
    <DataMember(Order:=3)> Public Property DriveLetter As String
    <DataMember(Order:=4)> Public Property UsingLocking As Boolean
    <DataMember(Order:=5)> Public Property NumCashedFRNs As Integer
    <DataMember(Order:=6)> Public Property FRNSearchFailures As Integer

    ''' <summary>
    ''' Two-line summary. Counters use the n0 format, so they print with the current culture's group
    ''' separators.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' The line break comes right after NumCashedFRNs. A null DriveLetter prints as nothing,
        ' and NumCashedFRNs=1234 under en-US prints "1,234".
        Return String.Format("JrnlVolumeStatistics DriveLetter={0}, UsingLocking={1}, NumCashedFRNs={2:n0}," & vbCrLf & "FRNLookups={3:n0}, FRNSearchRecords={4:n0}, FRNSearchFailures={5:n0}",
                             DriveLetter, UsingLocking, NumCashedFRNs, FRNLookups, FRNSearchRecords, FRNSearchFailures)
    End Function

End Class
