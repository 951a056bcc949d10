' Describes one version of a file as a DataContract with eight members in a fixed order. The
' constructor gives both dates a 1/1/1900 placeholder, so an unset date compares as old rather
' than as DateTime.MinValue. Every date assignment goes through a setter that clears the
' DateTimeKind. ToString builds a three-line text that includes ClassSize, an estimate of the
' object's memory footprint, which grows with the length of FileName.
Imports PelneVex 'WinAPIs,MELRADEXEnums
''' <summary>Holds information about a specific version of a File that was read from one of the Indexes/Lists supplied
''' to <see cref="MELRADEXEngineCommon.Compare_Index_Changes">MELRADEXEngineCommon.Compare_Index_Changes</see>.</summary>
<Runtime.Serialization.DataContractAttribute()> Public Class FileVersion
    ''' <summary>
    ''' The dates are set through the properties, not the fields, so the initial values also pass
    ''' through SpecifyKind.
    ''' </summary>
    Public Sub New()
        ModDate = #1/1/1900#
        CreateDate = #1/1/1900#
    End Sub

    '1 Int32 RootIdx
    Private _RootIdx As System.Int32
    <Runtime.Serialization.DataMember(Order:=1)> _
    Public Property RootIdx As System.Int32
        Get
            Return _RootIdx
        End Get
        Set(value As System.Int32)
            _RootIdx = value
        End Set
    End Property
    '2 String FileName
    Private _FileName As System.String
    <Runtime.Serialization.DataMember(Order:=2)> _
    Public Property FileName As System.String
        Get
            Return _FileName
        End Get
        Set(value As System.String)
            _FileName = value
        End Set
    End Property
    '3 Int32 VersionNumber
    Private _VersionNumber As System.Int32
    <Runtime.Serialization.DataMember(Order:=3)> _
    Public Property VersionNumber As System.Int32
        Get
            Return _VersionNumber
        End Get
        Set(value As System.Int32)
            _VersionNumber = value
        End Set
    End Property
    '4 DateTime ModDate
    Private _ModDate As System.DateTime
    <Runtime.Serialization.DataMember(Order:=4)> _
    Public Property ModDate As System.DateTime
        Get
            Return _ModDate
        End Get
        Set(value As System.DateTime)
            ' Setting the Kind to Unspecified makes the serializer write the date without a
            ' time-zone marker. The receiver then gets the same clock time, not one converted from
            ' UTC or from the sender's local zone.
            _ModDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    '5 DateTime CreateDate
    Private _CreateDate As System.DateTime
    <Runtime.Serialization.DataMember(Order:=5)> _
    Public Property CreateDate As System.DateTime
        Get
            Return _CreateDate
        End Get
        Set(value As System.DateTime)
            ' Same Kind handling as ModDate, for the same reason.
            _CreateDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    '6 Int64 FileSize
    Private _FileSize As System.Int64
    <Runtime.Serialization.DataMember(Order:=6)> _
    Public Property FileSize As System.Int64
        Get
            Return _FileSize
        End Get
        Set(value As System.Int64)
            _FileSize = value
        End Set
    End Property
    '7 ArchInternalTypes ArchiveType
    Private _ArchiveType As MELRADEXEnums.ArchInternalTypes
    <Runtime.Serialization.DataMember(Order:=7)> _
    Public Property ArchiveType As MELRADEXEnums.ArchInternalTypes
        Get
            Return _ArchiveType
        End Get
        Set(value As MELRADEXEnums.ArchInternalTypes)
            _ArchiveType = value
        End Set
    End Property
    '8 FileAttributes FileAttributes
    Private _FileAttributes As WinAPIs.FileAttributes
    <Runtime.Serialization.DataMember(Order:=8)> _
    Public Property FileAttributes As WinAPIs.FileAttributes
        Get
            Return _FileAttributes
        End Get
        Set(value As WinAPIs.FileAttributes)
            _FileAttributes = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Dim SB As New System.Text.StringBuilder(1024)
        With SB
            .Append("FileVersion ")
            .AppendFormat("RootIdx={0}, FileName={1}", Me.RootIdx, Me.FileName)
            .Append(vbCrLf)
            .AppendFormat("VersionNumber={0:n0}, ModDate={1}, CreateDate={2}, FileSize={3:n0}", Me.VersionNumber, Me.ModDate, Me.CreateDate, Me.FileSize)
            .AppendFormat(", ClassSize={0:n0}", Me.ClassSize)
            .Append(vbCrLf)
            .AppendFormat("ArchiveType={0}, FileAttributes={1}", Me.ArchiveType.ToString(), Me.FileAttributes.ToString())
        End With
        Return SB.ToString()
    End Function

    ''' <summary>
    ''' Fixed part: 20 + 8 + 16 = 44 bytes. The name adds two bytes per UTF-16 character plus one
    ''' extra character. For FileName "abc", (3+1)&lt;&lt;1 = 8, giving 52.
    ''' </summary>
    Public ReadOnly Property ClassSize() As Integer
        Get
            Dim Size As Integer = 20  '5 4-Byte fields = 4*5 = 20 bytes.
            Size += 8                 '2 4-Byte fields
            Size += 16                '2 8-Byte fields = 2 * 8 = 16
            ' Len returns 0 for a Nothing FileName, so a missing name still adds 2 bytes. The
            ' shift left by one doubles the count.
            Size += (Len(Me.FileName) + 1) << 1  'System.String is immutable & a reference object so it takes up space on the heap.
            Return Size
        End Get
    End Property

End Class 'FileVersion
