' Describes a SQL Server instance as a serializable object that reports its own changes. Each
' string setter trims its input and compares case-insensitively, storing and raising
' PropertyChanged only when the value really changes; Boolean setters do the same with plain
' equality. IsSelected and IsExpanded are local state outside the data contract, while DisplayName
' and ServerInstanceName are composed from Server, Instance and Version on each read.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Text
<DataContract([Namespace]:="http://BravaDor.com/FileIOService")>
Public Class SPISQLServer
    Implements INotifyPropertyChanged

#Region "Events"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Property Changed"
    ''' <summary>
    ''' Ignores empty names. Any exception from a handler is discarded so the setter still
    ''' completes, but handlers later in the invocation list are not reached.
    ''' </summary>
    Private Sub OnPropertyChanged(propname As String)
        Try
            If String.IsNullOrEmpty(propname) Then
                Return
            End If
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propname))
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Variables"
    ''' <summary>
    ''' Field initializers run only for instances made with New; the data contract serializer
    ''' creates instances without running them, so deserialized values arrive only through the
    ''' property setters.
    ''' </summary>
    Private m_Name As String = Nothing
    Private m_Server As String = Nothing
    Private m_Instance As String = Nothing
    Private m_IsClustered As Boolean = False
    Private m_Version As String = Nothing
    Private m_IsLocal As Boolean = True
    Private m_DefaultDataPath As String
    Private m_DefaultLogPath As String
    Private m_DataBases As System.Collections.ObjectModel.ObservableCollection(Of MELRADEXSqlDatabase)
    Private m_IsSelected As Boolean = False
    Private m_IsExpanded As Boolean = False
#End Region

#Region "Constructors"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Lists the stored fields only; selection state and DataBases are not included.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(512)
        sb.AppendFormat("SPISQLServer: Name={0}", m_Name)
        sb.AppendFormat(", Server={0}", m_Server)
        sb.AppendFormat(", Instance={0}", m_Instance)
        sb.AppendFormat(", Version={0}", m_Version)
        sb.AppendFormat(", IsClustered={0}", IsClustered)
        sb.AppendFormat(", IsLocal={0}", m_IsLocal)
        sb.AppendFormat(", DefaultDataPath={0}", m_DefaultDataPath)
        sb.AppendFormat(", DefaultLogPath={0}", m_DefaultLogPath)

        Return sb.ToString
    End Function
#End Region

#Region "Properties"
    <DataMember(Order:=1)> Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            ' Trim turns Nothing into an empty string, so assigning Nothing stores "". Because the
            ' comparison ignores case, changing "sql01" to "SQL01" is treated as no change and
            ' keeps the old casing, while " SQL01 " is stored as "SQL01".
            If String.Compare(m_Name, Trim(Value), True) <> 0 Then
                m_Name = Trim(Value)
                OnPropertyChanged("Name")
            End If
        End Set
    End Property
    <DataMember(Order:=2)> Public Property Server As String
        Get
            Return m_Server
        End Get
        Set(ByVal Value As String)
            If String.Compare(m_Server, Trim(Value), True) <> 0 Then
                m_Server = Trim(Value)
                OnPropertyChanged("Server")
            End If
        End Set
    End Property
    <DataMember(Order:=3)> Public Property Instance As String
        Get
            Return m_Instance
        End Get
        Set(ByVal Value As String)
            If String.Compare(m_Instance, Trim(Value), True) <> 0 Then
                m_Instance = Trim(Value)
                OnPropertyChanged("Instance")
            End If
        End Set
    End Property
    <DataMember(Order:=4)> Public Property IsClustered As Boolean
        Get
            Return m_IsClustered
        End Get
        Set(ByVal Value As Boolean)
            If m_IsClustered <> Value Then
                m_IsClustered = Value
                OnPropertyChanged("IsClustered")
            End If
        End Set
    End Property
    <DataMember(Order:=5)> Public Property Version As String
        Get
            Return m_Version
        End Get
        Set(ByVal Value As String)
            If String.Compare(m_Version, Trim(Value), True) <> 0 Then
                m_Version = Trim(Value)
                OnPropertyChanged("Version")
            End If
        End Set
    End Property
    ''' <summary>
    ''' IsRequired makes deserialization fail if the payload lacks this member, which matters
    ''' because the True initializer of m_IsLocal does not run for deserialized objects.
    ''' </summary>
    <DataMember(Order:=6, IsRequired:=True)> Public Property IsLocal As Boolean
        Get
            Return m_IsLocal
        End Get
        Set(ByVal Value As Boolean)
            If m_IsLocal <> Value Then
                m_IsLocal = Value
                OnPropertyChanged("IsLocal")
            End If
        End Set
    End Property
    <DataMember(Order:=7)> Public Property DefaultDataPath As String
        Get
            Return m_DefaultDataPath
        End Get
        Set(ByVal Value As String)
            If String.Compare(m_DefaultDataPath, Trim(Value), True) <> 0 Then
                m_DefaultDataPath = Trim(Value)
                OnPropertyChanged("DefaultDataPath")
            End If
        End Set
    End Property
    <DataMember(Order:=8)> Public Property DefaultLogPath As String
        Get
            Return m_DefaultLogPath
        End Get
        Set(ByVal Value As String)
            If String.Compare(m_DefaultLogPath, Trim(Value), True) <> 0 Then
                m_DefaultLogPath = Trim(Value)
                OnPropertyChanged("DefaultLogPath")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Not a data member, so its value stays within this process and is False on a deserialized
    ''' copy.
    ''' </summary>
    Public Property IsSelected As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_IsSelected Then
                m_IsSelected = Value
                OnPropertyChanged("IsSelected")
            End If
        End Set
    End Property
    Public Property IsExpanded As Boolean
        Get
            Return m_IsExpanded
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_IsExpanded Then
                m_IsExpanded = Value
                OnPropertyChanged("IsExpanded")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Example: Server SQL01, Instance PROD, Version 13.0 gives "SQL01\PROD (13.0)"; an empty
    ''' Instance gives "SQL01 (13.0)". No PropertyChanged is raised for this name when its parts
    ''' change, so a bound view is not told to refresh it.
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            Dim strName As String
            strName = Me.Server
            If Not String.IsNullOrEmpty(Me.Instance) Then
                strName &= "\" & Me.Instance
            End If
            strName &= " (" & Me.Version & ")"
            Return strName
        End Get
    End Property
    ''' <summary>
    ''' Same composition as DisplayName without the version suffix, e.g. SQL01\PROD, or just SQL01
    ''' when Instance is empty or Nothing.
    ''' </summary>
    Public ReadOnly Property ServerInstanceName As String
        Get
            Dim strName As String
            strName = Me.Server
            If Not String.IsNullOrEmpty(Me.Instance) Then
                strName &= "\" & Me.Instance
            End If
            Return strName
        End Get
    End Property
    ''' <summary>
    ''' Read-only and not a data member, so the collection reference is neither serialized nor
    ''' replaceable from outside this class.
    ''' </summary>
    Public ReadOnly Property DataBases As System.Collections.ObjectModel.ObservableCollection(Of MELRADEXSqlDatabase)
        Get
            Return m_DataBases
        End Get
    End Property
#End Region


End Class
