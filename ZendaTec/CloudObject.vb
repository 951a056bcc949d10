' Represents one cloud storage item (bucket, container, folder, file or blob) for transfer and for
' display in a tree. Only the six DataMember properties are serialized; children, parent link and
' the selection, expansion and load-on-demand state stay local and are announced through
' PropertyChanged. Callers must set ParentObject for expansion to reach ancestor nodes.
Imports System.Runtime.Serialization
Imports System.Collections.ObjectModel
Imports System.Text

<DataContract([Namespace]:="http://vendor.example/FileIOService")> _
Public Class CloudObject
	Implements ComponentModel.INotifyPropertyChanged
	Public Enum ObjTypes
		Unspecified
		AmazonBucket
		AzureContainer
		GoogleBucket
		AmazonFolder
		AmazonFile
		AzureBlob
		GoogleFile
		AzureFolder
	End Enum

	<DataMember(Order:=1)> Public Property Name As String
	<DataMember(Order:=2)> Public Property CreateDate As DateTime
	<DataMember(Order:=3)> Public Property ModificationDate As DateTime
	''' <summary>
	''' Kept as Integer on the wire; ToString casts it to ObjTypes, so 3 prints as GoogleBucket and
	''' a value outside the enum prints as the bare number.
	''' </summary>
	<DataMember(Order:=4)> Public Property ObjType As Integer
	<DataMember(Order:=5)> Public Property FullPath As String
	<DataMember(Order:=6)> Public Property ObjLength As Long

	Private m_Children As ObservableCollection(Of CloudObject) = Nothing
	Public Property Children As ObservableCollection(Of CloudObject)
		Get
			Return m_Children
		End Get
		Set(ByVal Value As ObservableCollection(Of CloudObject))
			' Raises the event on every set, even when the same collection is assigned again.
			m_Children = Value
			OnPropertyChanged("Children")
		End Set
	End Property

	Private m_IsSelected As Boolean = False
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

	Private m_IsExpanded As Boolean = False
	Public Property IsExpanded As Boolean
		Get
			Return m_IsExpanded
		End Get
		Set(ByVal value As Boolean)
			' On each change the parent is set expanded, which recurses upward until a node has no
			' ParentObject or is already expanded, since an unchanged value does nothing.
			If value <> m_IsExpanded Then
				m_IsExpanded = value
				If Not ParentObject Is Nothing Then
					ParentObject.IsExpanded = True
				End If
				OnPropertyChanged("IsExpanded")
			End If

		End Set
	End Property

	''' <summary>
	''' Starts true, so a new node is treated as having children to load on demand.
	''' </summary>
	Private m_IsLoadOnDemandIsEnabled As Boolean = True
	Public Property IsLoadOnDemandEnabled As Boolean
		Get
			Return m_IsLoadOnDemandIsEnabled
		End Get
		Set(ByVal Value As Boolean)
			If Value <> m_IsLoadOnDemandIsEnabled Then
				m_IsLoadOnDemandIsEnabled = Value
				OnPropertyChanged("IsLoadOnDemandEnabled")
			End If
		End Set
	End Property

	Public Property ParentObject As CloudObject

	Public Overrides Function ToString() As String
		Const kMaxLength As Integer = 512
		Dim sb As New StringBuilder(kMaxLength)
		sb.AppendFormat("CloudObject: Type={0}", CType(ObjType, ObjTypes))
		sb.AppendFormat(", Name={0}", Name)
		sb.AppendFormat(", CreateDate={0}", CreateDate)
		sb.AppendFormat(", ModificationDate={0}", ModificationDate)

		sb.AppendFormat(", FullPath={0}", FullPath)
		sb.AppendFormat(", ObjLength={0}", ObjLength)

		Return sb.ToString
	End Function

#Region "Implement INotifyPropertyChanged"
	Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	Private Sub OnPropertyChanged(propname As String)
		' Exceptions thrown by subscribers are swallowed, so a failing handler never breaks a
		' property setter.
		Try
			If String.IsNullOrEmpty(propname) Then Exit Sub
			RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propname))
		Catch ex As Exception
			' nop
		End Try
	End Sub
#End Region


End Class
