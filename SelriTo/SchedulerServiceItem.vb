Imports System.ComponentModel
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib

''' <summary>
''' One server in a client's server list: its configuration, its status service and what the client last learnt of it.
''' Sorted by display name.
''' </summary>
Public Class SchedulerServiceItem
    Implements INotifyPropertyChanged, IComparable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property ServiceConfig As ServiceConfig
    Public ReadOnly Property ComService As ComServiceItem
    Public Property ToolTipMessage As String
    Public Property ReportedAsConnected As Boolean
    ''' <summary>Set once a status subscription was accepted.</summary>
    Public Property Licensed As Boolean

    Public Sub New(ByVal ServiceConfig As ServiceConfig, ByVal ComService As ComServiceItem)
        Me.ServiceConfig = ServiceConfig
        Me.ComService = ComService
    End Sub

    Public ReadOnly Property DisplayName As String
        Get
            Return ComService.DisplayName()
        End Get
    End Property

    ''' <summary>Subscribed, and the connection still stands.</summary>
    Public ReadOnly Property SchedulerRunning As Boolean
        Get
            Return Licensed AndAlso ComService.StatusConnected
        End Get
    End Property

    ''' <summary>Tells the views that show this server to read all of it again.</summary>
    Public Sub ConnectionStatusChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Return String.Compare(DisplayName, CType(obj, SchedulerServiceItem).DisplayName, StringComparison.InvariantCultureIgnoreCase)
    End Function

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class
