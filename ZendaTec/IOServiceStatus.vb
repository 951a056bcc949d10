' Carries a service's status snapshot as a WCF data contract: version numbers, start and current
' times, a database base date, a time-zone offset, feature flags, the OS version, RDC version
' bounds and an optional message. Each value sits in a private field behind a DataMember property,
' and its Order fixes the value's position in the serialized form. The three date setters reset
' the DateTimeKind to Unspecified. The constructor sets its defaults through those setters, so
' every stored date has Unspecified kind. ToString formats all members into a multi-line
' diagnostic text.
Imports System
Imports System.ServiceModel
Imports PelneVex
Imports System.Runtime.Serialization
Imports DorleTra

<DataContract>
Public Class IOServiceStatus
   Private _ServiceVersionString As String
   <DataMember(Order:=1)>
   Public Property ServiceVersionString() As String
      Get
         Return _ServiceVersionString
      End Get
      Set(value As String)
         _ServiceVersionString = value
      End Set
   End Property

   Private _ServiceVersion As Int32
   <DataMember(Order:=2)>
   Public Property ServiceVersion() As Int32
      Get
         Return _ServiceVersion
      End Get
      Set(value As Int32)
         _ServiceVersion = value
      End Set
   End Property

   Private _ServiceRelease As Int32
   <DataMember(Order:=3)>
   Public Property ServiceRelease() As Int32
      Get
         Return _ServiceRelease
      End Get
      Set(value As Int32)
         _ServiceRelease = value
      End Set
   End Property

   Private _DBDateZero As Date
   <DataMember(Order:=4)>
   Public Property DBDateZero() As System.DateTime
      Get
         Return _DBDateZero
      End Get
      Set(ByVal value As System.DateTime)
         ' Setting Kind to Unspecified keeps the clock value but drops any Local or UTC tag, so
         ' the date is serialized without a zone marker; CurrentUTCTime and ServiceStartTime
         ' follow the same rule.
         _DBDateZero = System.DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
      End Set
   End Property

   Private _TimeZoneUtcOffset As Int32
   <DataMember(Order:=5)>
   Public Property TimeZoneUtcOffset() As Int32
      Get
         Return _TimeZoneUtcOffset
      End Get
      Set(value As Int32)
         _TimeZoneUtcOffset = value
      End Set
   End Property

   Private _CurrentUTCTime As Date
   <DataMember(Order:=6)>
   Public Property CurrentUTCTime() As System.DateTime
      Get
         Return _CurrentUTCTime
      End Get
      Set(ByVal value As System.DateTime)
         _CurrentUTCTime = System.DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
      End Set
   End Property

   Private _ServiceStartTime As Date
   <DataMember(Order:=7)>
   Public Property ServiceStartTime() As System.DateTime
      Get
         Return _ServiceStartTime
      End Get
      Set(ByVal value As System.DateTime)
         _ServiceStartTime = System.DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
      End Set
   End Property

   ''' <summary>
   ''' Flags lets members combine bitwise; a value of 3 means LockingInstalled and DelayFileCopies
   ''' together, and its ToString yields "LockingInstalled, DelayFileCopies".
   ''' </summary>
   <Flags>
   Public Enum SystemFeatures
      None = 0
      LockingInstalled = 1
      DelayFileCopies = 2
   End Enum
   Private _SystemFeatureFlags As SystemFeatures
   <DataMember(Order:=8)>
   Public Property SystemFeatureFlags() As SystemFeatures
      Get
         Return _SystemFeatureFlags
      End Get
      Set(value As SystemFeatures)
         _SystemFeatureFlags = value
      End Set
   End Property

   Private _OSVersionString As String
   <DataMember(Order:=9)>
   Public Property OSVersionString() As String
      Get
         Return _OSVersionString
      End Get
      Set(value As String)
         _OSVersionString = value
      End Set
   End Property

   Private _RDCVersion As Int32
   <DataMember(Order:=10)>
   Public Property RDCVersion() As Int32
      Get
         Return _RDCVersion
      End Get
      Set(value As Int32)
         _RDCVersion = value
      End Set
   End Property

   Private _MinimumRDCVersion As Int32
   <DataMember(Order:=11)>
   Public Property MinimumRDCVersion() As Int32
      Get
         Return _MinimumRDCVersion
      End Get
      Set(value As Int32)
         _MinimumRDCVersion = value
      End Set
   End Property

   Private _StatusMessage As String
   <DataMember(Order:=12)>
   Public Property StatusMessage() As String
      Get
         Return _StatusMessage
      End Get
      Set(value As String)
         _StatusMessage = value
      End Set
   End Property

   ''' <summary>
   ''' Builds two or three lines separated by CRLF, adding the StatusMessage line only when a
   ''' message is present.
   ''' </summary>
   Public Overrides Function ToString() As String
      Dim stbuf As New System.Text.StringBuilder(1024)
      ' ToLocalTime treats an Unspecified date as UTC, so ServiceStartTime and the second
      ' CurrentUTCTime value are shifted by the local machine's offset, while DBDateZero and the
      ' first CurrentUTCTime value print as stored.
      stbuf.Append(String.Format("IOServiceStatus ServiceVersionString={0}, ServiceVersion={1}, " & _
                                 "ServiceRelease={2}" & vbCrLf & _
                                 "ServiceStartTime.ToLocalTime={3}, SystemFeatureFlags={4}, " & _
                                 "OSVersionString={5}", _
                                 Me.ServiceVersionString, Me.ServiceVersion, Me.ServiceRelease, Me.ServiceStartTime.ToLocalTime, _
                                    Me.SystemFeatureFlags.ToString, Me.OSVersionString) & _
                   vbCrLf & _
                   String.Format("CurrentUTCTime={0}, .ToLocalTime={1}, " & _
                                 "DBDateZero={2}, TimeZoneUtcOffset={3}, RDCVersion={4}, " & _
                                 "MinimumRDCVersion={5}", Me.CurrentUTCTime, Me.CurrentUTCTime.ToLocalTime, _
                                 Me.DBDateZero, Me.TimeZoneUtcOffset, Me.RDCVersion, Me.MinimumRDCVersion))
      ' Len returns 0 for Nothing as well as for an empty string, so a null message is skipped
      ' without an exception.
      If (Len(Me.StatusMessage) > 0) Then
         stbuf.Append(vbCrLf)
         stbuf.Append("StatusMessage=")
         stbuf.Append(Me.StatusMessage)
      End If
      Return stbuf.ToString
   End Function

   ''' <summary>
   ''' Defaults go through the property setters rather than the fields, so the 1/1/1900 values also
   ''' get Unspecified kind.
   ''' </summary>
   Public Sub New()
      DBDateZero = #1/1/1900#
      CurrentUTCTime = #1/1/1900#
      ServiceStartTime = #1/1/1900#
   End Sub
End Class
