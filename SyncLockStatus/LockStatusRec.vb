' Holds one file lock's details for display: where the locked file is, who owns it, when the lock
' began and which users are blocked from it. The constructor fixes the identity fields. Owner and
' BlockedUsers can change, and each change raises PropertyChanged for itself and for the read-only
' properties computed from it, so bound views also refresh IOwn, MyAccessBlocked and
' AccessBlockedVisibility. Both computed checks compare against the current Windows account,
' written as DOMAIN\USER in upper case.
Option Explicit On
Option Strict On
Option Infer Off

Imports DorleTra
Imports System.Windows
Imports System.ComponentModel


Public Class LockStatusRec
Implements INotifyPropertyChanged

  Private m_ServerName As String
  Private m_Folder As String
  Private m_FileName As String
  Private m_Owner As String
  Private m_LockStartTime As DateTime
  Private m_ComServiceId As Guid
  Private _LockId As Guid
  Private _BlockedUsers As String() = {}
  ''' <summary>
  ''' Upper-case copy of _BlockedUsers, kept index for index. Only the BlockedUsers setter rebuilds
  ''' it, which lets MyAccessBlocked match names without regard to case.
  ''' </summary>
  Private _BlockedUsersUppercase As String() = {}

  Public Sub New(ServerName As String, Folder As String, FileName As String, LockStartTime As DateTime, ComServiceId As Guid, LockId As Guid)
    m_ServerName = ServerName
    m_Folder = Folder
    m_FileName = FileName
    ' Stored in local time; ToLocalTime treats a value whose Kind is Unspecified as UTC.
    m_LockStartTime = LockStartTime.ToLocalTime()
    m_ComServiceId = ComServiceId
    _LockId = LockId
  End Sub

  Public ReadOnly Property LockId() As Guid
    Get
      Return _LockId
    End Get
  End Property

  Public ReadOnly Property ComServiceId() As Guid
    Get
      Return m_ComServiceId
    End Get
  End Property

  Public ReadOnly Property ServerName() As String
    Get
      Return m_ServerName
    End Get
  End Property

  Public ReadOnly Property Folder() As String
    Get
      Return m_Folder
    End Get
  End Property

  Public ReadOnly Property FileName() As String
    Get
      Return m_FileName
    End Get
  End Property

  Public ReadOnly Property LockStartTime() As DateTime
    Get
      Return m_LockStartTime
    End Get
  End Property

  Public Property Owner() As String
    Get
      Return m_Owner
    End Get
    Set (value As String)
      ' VB string comparison treats Nothing and an empty string as equal, so changing between them
      ' raises no events.
      If (value <> m_Owner) Then
        m_Owner = value
        OnPropertyChanged("Owner")
        OnPropertyChanged("IOwn")
      End If
    End Set
  End Property

  Public Property BlockedUsers() As String()
    Get
      Return _BlockedUsers
    End Get
    Set(value() As String)
      ' A Nothing array is stored as an empty one; UBound is then -1, so the ReDim below gives an
      ' empty copy and the loop does not run.
      If value Is Nothing Then value = {}
      If MELRADEXCommon.StringArraysMatch(value, _BlockedUsers, StringComparison.Ordinal) = False Then
        _BlockedUsers = value
        ReDim _BlockedUsersUppercase(UBound(_BlockedUsers))
        For ndx As Integer = 0 To UBound(_BlockedUsers)
          _BlockedUsersUppercase(ndx) = _BlockedUsers(ndx).ToUpperInvariant
        Next
        OnPropertyChanged("BlockedUsers")
        OnPropertyChanged("MyAccessBlocked")
        OnPropertyChanged("AccessBlockedVisibility")
      End If
    End Set
  End Property

  Public ReadOnly Property IOwn() As Boolean
    Get
      Return (Owner = (Environment.UserDomainName & "\" & Environment.UserName).ToUpperInvariant())
    End Get
  End Property

  Public ReadOnly Property MyAccessBlocked() As Boolean
    Get
      Return ((_BlockedUsersUppercase IsNot Nothing) AndAlso (Array.IndexOf(_BlockedUsersUppercase, (Environment.UserDomainName & "\" & Environment.UserName).ToUpperInvariant()) >= 0))
    End Get
  End Property

  Public ReadOnly Property AccessBlockedVisibility() As Visibility
    Get
      If (MyAccessBlocked) Then
        Return Visibility.Visible
      Else
        Return Visibility.Collapsed
      End If
    End Get
  End Property

  Private Sub OnPropertyChanged(propName As [String])
    ' We will raise event with propName which is a property of our viewmodel
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
