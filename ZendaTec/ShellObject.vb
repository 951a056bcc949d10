Imports System
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text

''' <summary>
''' Only DataMember properties cross the wire, in Order sequence and under this namespace, so both
''' sides must use the same namespace, names and order. ParentObject, Children and the UI flags are
''' not sent, so a received object has no links until the receiver sets them.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://BravaDor.com/FileIOService")> _
Public Class ShellObject
   Implements INotifyPropertyChanged

   ''' <summary>
   ''' Serialized by member name, so renaming a member breaks the other side. None is the value of
   ''' an unset DescriptionId.
   ''' </summary>
   Public Enum SHDID
      None = 0
      SHDID_ROOT_REGITEM = 1
      SHDID_FS_FILE = 2
      SHDID_FS_DIRECTORY = 3
      SHDID_FS_OTHER = 4
      SHDID_COMPUTER_DRIVE35 = 5
      SHDID_COMPUTER_DRIVE525 = 6
      SHDID_COMPUTER_REMOVABLE = 7
      SHDID_COMPUTER_FIXED = 8
      SHDID_COMPUTER_NETDRIVE = 9
      SHDID_COMPUTER_CDROM = 10
      SHDID_COMPUTER_RAMDISK = 11
      SHDID_COMPUTER_OTHER = 12
      SHDID_NET_DOMAIN = 13
      SHDID_NET_SERVER = 14
      SHDID_NET_SHARE = 15
      SHDID_NET_RESTOFNET = 16
      SHDID_NET_OTHER = 17
      SHDID_COMPUTER_IMAGING = 18
      SHDID_COMPUTER_AUDIO = 19
      SHDID_COMPUTER_SHAREDDOCS = 20
      SHDID_MOBILE_DEVICE = 21
   End Enum

   Private _DescriptionId As SHDID

   <System.Runtime.Serialization.DataMember(Order:=1)> _
   Public Property DescriptionId() As SHDID
      Get
         Return _DescriptionId
      End Get
      Set(ByVal value As SHDID)
         _DescriptionId = value
      End Set
   End Property

   Private _Clsid As Guid
   <System.Runtime.Serialization.DataMember(Order:=2)> _
   Public Property Clsid() As Guid
      Get
         Return _Clsid
      End Get
      Set(ByVal value As Guid)
         _Clsid = value
      End Set
   End Property

   Public Delegate Sub EnumerateShellInBackgroundDelegate(ByVal ServerIdx As Integer, _
                                                      ByVal PathToEnumerate As String, _
                                                      ByVal ObjectCollection As ObservableCollection(Of ShellObject))
   ' Children of this shell object.
   Private m_Children As ObservableCollection(Of Object) = Nothing

   Private m_ObjectRuleState As System.Windows.Automation.ToggleState = System.Windows.Automation.ToggleState.Off


   Private _DisplayName As String
   <System.Runtime.Serialization.DataMember(Order:=3)> _
   Public Property DisplayName() As String
      Get
         Return _DisplayName
      End Get
      Set(ByVal value As String)
         _DisplayName = value
      End Set
   End Property

   Private _ParseName As String
   <System.Runtime.Serialization.DataMember(Order:=4)> _
   Public Property ParseName() As String
      Get
         Return _ParseName
      End Get
      Set(ByVal value As String)
         _ParseName = value
      End Set
   End Property

   Private _Attributes As Int32
   <System.Runtime.Serialization.DataMember(Order:=5)> _
   Public Property Attributes() As Int32
      Get
         Return _Attributes
      End Get
      Set(ByVal value As Int32)
         _Attributes = value
      End Set
   End Property

   Private _ItemImage As Byte()
   <System.Runtime.Serialization.DataMember(Order:=6)> _
   Public Property ItemImage() As Byte()
      Get
         Return _ItemImage
      End Get
      Set(ByVal value As Byte())
         _ItemImage = value
      End Set
   End Property

   Private m_PidlBytes As Byte()
   <System.Runtime.Serialization.DataMember(Order:=7)> _
   Public Property PidlBytes() As Byte()
      Get
         Return m_PidlBytes
      End Get
      Set(ByVal value As Byte())
         m_PidlBytes = value
      End Set
   End Property

   Private _ParentObject As ShellObject
   Public Property ParentObject() As ShellObject
      Get
         Return _ParentObject
      End Get
      Set(ByVal value As ShellObject)
         _ParentObject = value
      End Set
   End Property

   ' New Code to differentiate between Shell and MELRADEX Host objects
   Private _NotFromShell As Boolean
   Public Property NotFromShell() As Boolean
      Get
         Return _NotFromShell
      End Get
      Set(ByVal value As Boolean)
         _NotFromShell = value
      End Set
   End Property

   ' Server index added to this object.
   Private _ServerIdx As Int32
   Public Property ServerIdx() As Int32
      Get
         Return _ServerIdx
      End Get
      Set(ByVal value As Int32)
         _ServerIdx = value
      End Set
   End Property

   ' Flag to indicate whether ShlObj.ShlObject portion of this has been re-sorted
   Private _Sort As Boolean
   Public Property Sort() As Boolean
      Get
         Return _Sort
      End Get
      Set(ByVal value As Boolean)
         _Sort = value
      End Set
   End Property

   ' Is this object selected (UI)
   Private m_IsSelected As Boolean = False
   Public Property IsSelected() As Boolean
      Get
         Return m_IsSelected
      End Get
      Set(ByVal value As Boolean)
         If value <> m_IsSelected Then
            m_IsSelected = value
            OnPropertyChanged("IsSelected")
         End If
      End Set
   End Property

   ' Is this object expanded (UI)
   Private m_IsExpanded As Boolean = False
   Public Property IsExpanded() As Boolean
      Get
         Return m_IsExpanded
      End Get
      Set(ByVal value As Boolean)
         ' Any change, collapsing included, sets the parent to expanded. This climbs until an
         ' ancestor is already expanded, and the root's event is raised first and this object's
         ' last.
         If value <> m_IsExpanded Then
            m_IsExpanded = value

            ' if this folder is expanded, expand all the way to the root.
            If ParentObject IsNot Nothing Then
               ParentObject.IsExpanded = True
            End If

            OnPropertyChanged("IsExpanded")
         End If
      End Set
   End Property

   ' Is this object checked (UI)
   Private m_IsChecked As Boolean? = Nothing
   Public Property IsChecked() As Boolean?
      Get
         Return m_IsChecked
      End Get
      Set(ByVal value As Boolean?)
         ' set the value whenever it differs from the current one, including a change to or from Nothing
         If (Not value.HasValue AndAlso m_IsChecked.HasValue) OrElse _
            (value.HasValue AndAlso Not m_IsChecked.HasValue) OrElse _
            value <> m_IsChecked Then
            m_IsChecked = value
            OnPropertyChanged("IsChecked")
         End If
      End Set
   End Property

   Public Property ObjectRuleState() As System.Windows.Automation.ToggleState
      Get
         Return (m_ObjectRuleState)
      End Get
      Set(ByVal value As System.Windows.Automation.ToggleState)
         If (m_ObjectRuleState <> value) Then
            m_ObjectRuleState = value
            OnPropertyChanged("ObjectRuleState")
         End If
      End Set
   End Property

   ' ground zero for the property changed event
   Private Sub OnPropertyChanged(ByVal propname As String)
      ' An exception from a handler is caught so the setter still completes, but handlers later in
      ' the invocation list are then not called.
      Try
         If String.IsNullOrEmpty(propname) Then Return
         RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
      Catch ex As Exception
      End Try
   End Sub

   ' Children of this object
   Public Property Children() As ObservableCollection(Of Object)
      Get
         Return m_Children
      End Get
      Set(ByVal value As ObservableCollection(Of Object))
         ' Raised on every assignment, even of the same collection, so bound views re-read it.
         m_Children = value
         OnPropertyChanged("Children")
      End Set
   End Property

   Public ReadOnly Property FullPath() As String
      Get
         Dim FullPathLocal As String = ""

         ' If this is a UNC path we will construct the full path on the
         ' network different than if this a mapped network drive letter path
         If (ParseName.StartsWith("\\") OrElse _
                (Mid(ParseName, 2, 1) = ":" AndAlso Left(ParseName, 1) <> ":" AndAlso Mid(ParseName, 3, 1) <> ":")) Then
            FullPathLocal = ParseName
         ElseIf (ParentObject IsNot Nothing) Then
            FullPathLocal = ParentObject.FullPath & "\" & ParseName
         Else
            ' These are other objects such as triggering event that
            ' have no parent objects to link to.
            FullPathLocal = "\\"
         End If

         Return (FullPathLocal)
      End Get
   End Property

   Public ReadOnly Property ParsePathFromRoot() As String
      Get
         Dim pRoot = Me
         While (Not (pRoot.ParentObject Is Nothing))
            pRoot = pRoot.ParentObject
         End While
         ' Only the root name's length is removed and the prefix is not compared. Root "C:\" and
         ' item "C:\Temp\a.txt" give "Temp\a.txt". A name shorter than the root's throws
         ' ArgumentOutOfRangeException.
         Return (ParseName.Substring(pRoot.ParseName.Length))
      End Get
   End Property

   Public ReadOnly Property FullDisplayPath(Optional ByVal OmitRoot As Boolean = False) As String
      Get
         Dim FullPathLocal As String = ""

         If (ParentObject IsNot Nothing) Then
            ' With OmitRoot the root adds an empty string, so the result starts with "\", giving
            ' "\A\B" instead of "Root\A\B".
            FullPathLocal = ParentObject.FullDisplayPath(OmitRoot) & "\" & DisplayName
         Else
            If (Not OmitRoot) Then
               FullPathLocal = DisplayName
            End If
         End If

         Return (FullPathLocal)
      End Get
   End Property

   Public ReadOnly Property SearchPath(Optional ByVal OmitRoot As Boolean = False) As String
      Get
         Dim FullPathLocal As String = ""

         If (ParentObject IsNot Nothing) Then
            ' Same walk as FullDisplayPath but joined with "|", for example "Root|A|B".
            FullPathLocal = ParentObject.SearchPath(OmitRoot) & "|" & DisplayName
         Else
            If (Not OmitRoot) Then
               FullPathLocal = DisplayName
            End If
         End If

         Return (FullPathLocal)
      End Get
   End Property


   ''' <summary>
   ''' Unlike FullPath, an absolute ParseName is not used on its own; every ancestor's ParseName is
   ''' joined with "\".
   ''' </summary>
   Public ReadOnly Property FullParsingPath() As String
      Get
         Dim FullPathLocal As String = ""

         If (ParentObject IsNot Nothing) Then
            FullPathLocal = ParentObject.FullParsingPath & "\" & ParseName
         Else
            FullPathLocal = ParseName
         End If

         Return (FullPathLocal)
      End Get
   End Property

   ' PIDL of this object starting from the desktop.
   Private m_PidlPathFromDesktop As Byte()
   ''' <summary>
   ''' Built on first read and cached, so later changes to PidlBytes or ParentObject are not seen
   ''' unless Nothing is assigned here. Example: a 10-byte parent PIDL and 6 own bytes give 16
   ''' bytes, with the own bytes at offset 10. With a parent, PidlBytes must not be Nothing. With no
   ''' parent and no PidlBytes the result stays Nothing and is recomputed on each read.
   ''' </summary>
   Public Property PidlFromDesktop() As Byte()
      Get
         If (m_PidlPathFromDesktop Is Nothing) Then
            If (ParentObject IsNot Nothing) Then
               ' Here we take the PidlBytes of the parents 0 thru length - 1 (= length - 1) because
               ' the PidlBytes contains a null terminator.  By reducing the length by 1 the
               ' terminator will be overwritten by the proceeding PidlBytes. 
               ' Thus we want the first full set of PidlBytes to contain the TerminatorId = ushort of 0.

               ' Get the parents full PidlFromDesktop if it exists
               Dim PidlLength As Integer = 0
               ' A parent with no PIDL counts as length 0, which leaves this object's bytes at the
               ' start.
               If (ParentObject.PidlFromDesktop IsNot Nothing) Then
                  PidlLength = ParentObject.PidlFromDesktop.Length

               End If
               ReDim m_PidlPathFromDesktop((PidlLength + PidlBytes.Length) - 1)
               ' Copy the parents full PidlFromDesktop into this objects PidFromDesktop
               If (PidlLength <> 0) Then
                  ParentObject.PidlFromDesktop.CopyTo(m_PidlPathFromDesktop, 0)
               End If
               ' Add this objects PidlBytes to the end of the existing PidlFromDesktop
               PidlBytes.CopyTo(m_PidlPathFromDesktop, PidlLength)
            ElseIf (PidlBytes IsNot Nothing) Then
               ReDim m_PidlPathFromDesktop(PidlBytes.Length - 1)
               PidlBytes.CopyTo(m_PidlPathFromDesktop, 0)

            End If
         End If
         Return (m_PidlPathFromDesktop)
      End Get
      Set(ByVal value As Byte())
         m_PidlPathFromDesktop = value
      End Set
   End Property

   Public ReadOnly Property IsFile() As Boolean
      Get
         ' Only plain files give True; directories and drives give False.
         Return DescriptionId = SHDID.SHDID_FS_FILE
      End Get
   End Property

   Public Overrides Function ToString() As String
      Dim stbuf As New StringBuilder(512)

      With stbuf
         .AppendFormat("ShellObject: DescriptionId={0}", DescriptionId)
         .AppendFormat(", CLSID={0}", Clsid)
         .AppendFormat(", DisplayName={0}", DisplayName)
         .AppendFormat(", ParseName={0}", ParseName)
         ' Printed in hexadecimal, so 16 shows as 10.
         .AppendFormat(", Attributes={0:x}", Attributes)
         .AppendFormat(", NotFromShell={0}", NotFromShell)
         .AppendFormat(", ServerIdx={0}", ServerIdx)
         .AppendFormat(", Sort={0}", Sort)
      End With

      Return stbuf.ToString()
   End Function

   ' Property Changed Event required for UI to change based on changes here
   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
