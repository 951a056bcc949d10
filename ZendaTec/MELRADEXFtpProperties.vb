' Holds the settings for one FTP or SFTP connection profile (host, login, passive mode, TLS
' options, proxy and behaviour flags) as a data contract so it can be serialized and restored.
' Each property reads or writes its private field directly, with no validation. Two read-only
' properties derive booleans from the stored connection type and flag bits. ToString renders a
' three-line summary that reports passwords only as present or absent, and uses ClassSize, a size
' estimate built from the string lengths. Clone gives a field-by-field copy.
Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' Only fields marked DataMember are serialized, in their Order; a member with IsRequired makes
''' deserialization fail when it is absent. DataContractSerializer does not run field initializers,
''' so a missing optional member keeps its type default (Nothing, 0 or False), not the value
''' assigned below.
''' </summary>
<DataContract()> _
Public Class MELRADEXFtpProperties
    Private Const ModuleName As String = "MELRADEXFtp"

#Region "Enums"
    ''' <summary>
    ''' The values 0, 1 and 2 are the integers kept in m_FtpType and compared by IsSftp.
    ''' </summary>
    Public Enum ConnectionType
        None = 0
        FTP
        SFTP
    End Enum

    ''' <summary>
    ''' Each flag is a distinct power of two, so several combine with Or into one m_Flags value; for
    ''' example 6 sets both IsFileCatalystServer (2) and ForceUDP (4).
    ''' </summary>
    <Flags()>
    Public Enum FtpProfileFlags As Integer
        None = 0
        IgnoreCertificateErrors = 1
        IsFileCatalystServer = 2
        ForceUDP = 4
        UseCongestionControl = 8
        PacketLoss = 16
    End Enum

#End Region

#Region "Members"
    ''' <summary>
    ''' Kept as Integer rather than ConnectionType, so any integer round-trips through
    ''' serialization; the default is FTP, which is 1.
    ''' </summary>
    <DataMember(Order:=1, IsRequired:=True)> Private m_FtpType As Integer = ConnectionType.FTP '1 = ftp, 2 = sftp
    <DataMember(Order:=2)> Private m_HostName As String = ""
    <DataMember(Order:=3, IsRequired:=True)> Private m_FtpPort As Integer = 21
    <DataMember(Order:=4)> Private m_UserName As String = ""
    <DataMember(Order:=5)> Private m_UserPassword As String = ""
    <DataMember(Order:=6, IsRequired:=True)> Private m_UsePassive As Boolean = True
    <DataMember(Order:=7, IsRequired:=True)> Private m_FTPSecurityType As Integer = 0
    <DataMember(Order:=8, IsRequired:=True)> Private m_UseClearChannelCmds As Boolean = False    'https://www.ietf.org/rfc/rfc4217.txt : CCC (Clear Command Channel) This command does not have an option. This command allows the command channel to remain unencrypted
    ''' <summary>
    ''' These masks are stored and handed out unchanged through AllowedTlsCipherSuites and
    ''' AllowedTlsProtocols; nothing in this class interprets their bits.
    ''' </summary>
    <DataMember(Order:=9, IsRequired:=True)> Private m_AllowedTlsSuites As Int64 = CLng(&H3FE0E640)
    <DataMember(Order:=10, IsRequired:=True)> Private m_AllowedTlsProtocols As Integer = CInt(&H3)
    <DataMember(Order:=11, IsRequired:=True)> Private m_ProxyType As Integer = 0 '0=None, 1=Socks5, 2=FTP Open Type proxy
    <DataMember(Order:=12)> Private m_ProxyHostName As String = ""
    <DataMember(Order:=13)> Private m_ProxyPort As Integer = 0
    <DataMember(Order:=14)> Private m_ProxyUserName As String = ""
    <DataMember(Order:=15)> Private m_ProxyPassword As String = ""
    <DataMember(Order:=16)> Private m_ProxyBypass As String = ""
    <DataMember(Order:=17, IsRequired:=True)> Private m_SupportsMFMT As Boolean = True
    <DataMember(Order:=18)> Private m_UseTempFolder As Boolean = False
    <DataMember(Order:=19)> Private m_IgnoreCertErrors As Boolean = False                            'Only has an effect for FTPS
    <DataMember(Order:=20)> Private m_FtpPathIsAbsolute As Boolean = False  'If true, disables use CWD when entering directories
                                                ' and sets cd_required property to /
    <DataMember(Order:=21)> Private m_Flags As Integer = 0
    ''' <summary>
    ''' Has no initializer, so a new instance starts at 0.
    ''' </summary>
    <DataMember(Order:=22)> Private m_TargetTransferRate As Integer
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns the raw stored integer, so a caller may see values outside ConnectionType.
    ''' </summary>
    Public Property FtpConnectionType() As Integer '0=None, 1=ftp, 2=sftp
        Get
            Return m_FtpType
        End Get
        Set(ByVal value As Integer)
            m_FtpType = value
        End Set
    End Property

    ''' <summary>
    ''' True only when the stored type is exactly 2; None, FTP and any unlisted integer all give
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsSftp() As Boolean
        Get
            Return (m_FtpType = ConnectionType.SFTP)
        End Get
    End Property
    Public Property HostName() As String
        Get
            Return m_HostName
        End Get
        Set(ByVal value As String)
            m_HostName = value
        End Set
    End Property

    Public Property PortNumber() As Integer
        Get
            Return m_FtpPort
        End Get
        Set(ByVal value As Integer)
            m_FtpPort = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal value As String)
            m_UserName = value
        End Set
    End Property

    Public Property UserPassword() As String
        Get
            Return m_UserPassword
        End Get
        Set(ByVal value As String)
            m_UserPassword = value
        End Set
    End Property

    Public Property UsePassive() As Boolean
        Get
            Return m_UsePassive
        End Get
        Set(ByVal value As Boolean)
            m_UsePassive = value
        End Set
    End Property

    Public Property FtpSecurityType() As Integer
        Get
            Return m_FTPSecurityType
        End Get
        Set(ByVal value As Integer)
            m_FTPSecurityType = value
        End Set
    End Property

    Public Property UseClearChannelCmds() As Boolean
        Get
            Return m_UseClearChannelCmds
        End Get
        Set(ByVal value As Boolean)
            m_UseClearChannelCmds = value
        End Set
    End Property

    Public Property AllowedTlsCipherSuites() As Int64
        Get
            Return m_AllowedTlsSuites
        End Get
        Set(ByVal value As Int64)
            m_AllowedTlsSuites = value
        End Set
    End Property

    Public Property AllowedTlsProtocols() As Integer
        Get
            Return m_AllowedTlsProtocols
        End Get
        Set(ByVal value As Integer)
            m_AllowedTlsProtocols = value
        End Set
    End Property

    Public Property ProxyType() As Integer
        Get
            Return m_ProxyType
        End Get
        Set(ByVal value As Integer)
            m_ProxyType = value
        End Set
    End Property

    Public Property ProxyHostName() As String
        Get
            Return m_ProxyHostName
        End Get
        Set(ByVal value As String)
            m_ProxyHostName = value
        End Set
    End Property

    Public Property ProxyPortNumber() As Integer
        Get
            Return m_ProxyPort
        End Get
        Set(ByVal value As Integer)
            m_ProxyPort = value
        End Set
    End Property

    Public Property ProxyUserName() As String
        Get
            Return m_ProxyUserName
        End Get
        Set(ByVal value As String)
            m_ProxyUserName = value
        End Set
    End Property

    Public Property ProxyPassword() As String
        Get
            Return m_ProxyPassword
        End Get
        Set(ByVal value As String)
            m_ProxyPassword = value
        End Set
    End Property

    Public Property ProxyBypass() As String
        Get
            Return m_ProxyBypass
        End Get
        Set(ByVal value As String)
            m_ProxyBypass = value
        End Set
    End Property

    ''' <summary>
    ''' The serialized name comes from the backing field m_SupportsMFMT, not from this property
    ''' name, so renaming that field changes the stored data.
    ''' </summary>
    Public Property CanSetModTime() As Boolean  'If a client application deliberately
                                            'sets this to false, we will be disabling the ability to  set the modified time on uploads
        Get
            Return m_SupportsMFMT
        End Get
        Set(ByVal value As Boolean)
            m_SupportsMFMT = value
        End Set
    End Property

    Public Property UseTempFolder() As Boolean
        Get
            Return m_UseTempFolder
        End Get
        Set(ByVal value As Boolean)
            m_UseTempFolder = value
        End Set
    End Property

    Public Property IgnoreCertificateErrors() As Boolean
        Get
            Return m_IgnoreCertErrors
        End Get
        Set(ByVal value As Boolean)
            m_IgnoreCertErrors = value
        End Set
    End Property
    Public Property FtpPathIsAbsolute() As Boolean
        Get
            Return m_FtpPathIsAbsolute
        End Get
        Set(ByVal value As Boolean)
            m_FtpPathIsAbsolute = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the FtpProfileFlags bits as a plain Integer; IsFileCatalystServer and ForceUDP read
    ''' it, and ToString prints it as a number.
    ''' </summary>
    Public Property Flags() As Integer
        Get
            Return m_Flags
        End Get
        Set(ByVal value As Integer)
            m_Flags = value
        End Set
    End Property

    ''' <summary>
    ''' The And leaves either 0 or 2, and VB's implicit conversion turns any nonzero result into
    ''' True; with Flags = 3 this gives True.
    ''' </summary>
    Public ReadOnly Property IsFileCatalystServer() As Boolean
        Get
            Return m_Flags And FtpProfileFlags.IsFileCatalystServer
        End Get
    End Property

    ''' <summary>
    ''' Same test on bit 4: Flags = 5 gives True, Flags = 3 gives False.
    ''' </summary>
    Public ReadOnly Property ForceUDP() As Boolean
        Get
            Return m_Flags And FtpProfileFlags.ForceUDP
        End Get
    End Property

    Public Property TargetTransferRate() As Integer
        Get
            Return m_TargetTransferRate
        End Get
        Set(ByVal targetTransferRateBitsPerSecond As Integer)
            ' The comparison only skips a redundant write, so the end state matches a plain
            ' assignment; the parameter name gives the unit as bits per second.
            If targetTransferRateBitsPerSecond <> m_TargetTransferRate Then
                m_TargetTransferRate = targetTransferRateBitsPerSecond
            End If
        End Set
    End Property


    ''' <summary>
    ''' Estimate: a fixed 516, plus two per character across the seven string fields plus one. Len
    ''' returns 0 for Nothing, so unset strings add nothing. A 10-character host, 5-character user
    ''' and 8-character password give (10+5+8+1)*2 = 48, total 564.
    ''' </summary>
    Public ReadOnly Property ClassSize() As Integer
        Get
            Dim l As Integer = 512
            l += 4 'supplement availability
            l += (Len(m_HostName) + Len(m_UserName) + Len(m_UserPassword) + _
                  Len(m_ProxyHostName) + Len(m_ProxyUserName) + Len(m_ProxyPassword) + _
                  Len(m_ProxyBypass) + 1) * 2
            Return l
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the indented overload with zero indent.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ToString(0)
    End Function

    Public Overloads Function ToString(ByVal Indent As Integer) As String
        Dim indentation As String = ""
        ' Zero or a negative Indent leaves the prefix empty rather than raising an error from New
        ' String.
        If Indent > 0 Then
            indentation = New String(" "c, Indent)
        End If

        Dim sb As New StringBuilder(1024)

        ' The first line carries the connection identity, the second the proxy settings, the third
        ' the TLS and behaviour settings; lines are joined with vbNewLine and the text does not
        ' end with one.
        sb.Append(indentation & "MELRADEXFtpProperties ")
        sb.Append("HostName=")
        sb.Append(HostName)
        sb.Append(", PortNumber=")
        sb.Append(PortNumber.ToString)
        sb.Append(", IsSftp=")
        sb.Append(IsSftp.ToString)
        sb.AppendFormat(", FtpPathIsAbsolute={0}", FtpPathIsAbsolute)
        sb.Append(", UseClearChannelCmds=")
        sb.Append(UseClearChannelCmds)
        sb.Append(", UsePassive=")
        sb.Append(UsePassive.ToString)
        sb.Append(", UserName=")
        sb.Append(UserName)
        ' The password itself is never written; only whether it is non-empty, so Nothing and ""
        ' both print False.
        sb.Append(", UserPassword present=")
        sb.Append((Not String.IsNullOrEmpty(UserPassword)).ToString)
        sb.AppendFormat(", Flags={0}", m_Flags)
        sb.Append(vbNewLine)

        ' Continuation lines get the indent plus seven spaces so they sit beneath the text that
        ' follows the class-name prefix.
        sb.Append(indentation & "       ")
        sb.Append("ProxyHostName=")
        sb.Append(ProxyHostName)
        sb.Append(", ProxyPortNumber=")
        sb.Append(ProxyPortNumber.ToString)
        sb.Append(", ProxyType=")
        sb.Append(ProxyType.ToString())
        sb.Append(", ProxyBypass=")
        sb.Append(ProxyBypass)
        sb.Append(", ProxyUserName=")
        sb.Append(ProxyUserName)
        sb.Append(", ProxyPassword present=")
        ' Same as the login password: only presence is reported.
        sb.Append((Not String.IsNullOrEmpty(ProxyPassword)).ToString)
        sb.Append(vbNewLine)

        sb.Append(indentation & "       ")
        sb.Append("AllowedTlsCipherSuites=")
        sb.Append(AllowedTlsCipherSuites.ToString)
        sb.Append(", AllowedTlsProtocols=")
        sb.Append(AllowedTlsProtocols.ToString)
        sb.Append(", FtpConnectionType=")
        sb.Append(FtpConnectionType.ToString)
        sb.Append(", FtpSecurityType=")
        sb.Append(FtpSecurityType.ToString)
        sb.Append(", CanSetModTime=")
        sb.Append(CanSetModTime.ToString)
        sb.Append(", UseTempFolder=")
        sb.Append(m_UseTempFolder.ToString)
        sb.AppendFormat(", IgnoreCertificateErrors={0}", IgnoreCertificateErrors)
        ' The n0 format adds thousands separators by the current culture, so 1234 may print as
        ' "1,234".
        sb.AppendFormat(", ClassSize={0:n0}", ClassSize)

        Return sb.ToString
    End Function

    Function Clone() As MELRADEXFtpProperties
        ' MemberwiseClone makes a shallow copy. Every field is a value type or an immutable
        ' string, so setting a property on the copy never changes the original.
        Dim A As MELRADEXFtpProperties = CType(MemberwiseClone(), MELRADEXFtpProperties)
        Return A
    End Function

#End Region 'properties

End Class
