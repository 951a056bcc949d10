' Holds one file's attribute data as a WCF data contract: a version, an error code, Windows file
' attributes, option flags and the file's path info. The members are plain field-backed properties
' with no logic, and each DataMember Order sets its position in the serialized sequence.
Imports System
Imports PelneVex
Imports System.Runtime.Serialization

<DataContract>
Public Class MELRADEXAttributes
   Private _Version As Int16
   <DataMember(Order:=1)>
   Public Property Version() As Int16
      Get
         Return _Version
      End Get
      Set(value As Int16)
         _Version = value
      End Set
   End Property

   Private _ErrorCode As Int32
   <DataMember(Order:=2)>
   Public Property ErrorCode() As Int32
      Get
         Return _ErrorCode
      End Get
      Set(value As Int32)
         _ErrorCode = value
      End Set
   End Property

   Private _Attributes As WinAPIs.FileAttributes
   <DataMember(Order:=3)>
   Public Property Attributes() As WinAPIs.FileAttributes
      Get
         Return _Attributes
      End Get
      Set(value As WinAPIs.FileAttributes)
         _Attributes = value
      End Set
   End Property

   ''' <summary>
   ''' Flags values combine bitwise; 3 sets both AttrFlag_GetNetwareAttr and
   ''' AttrFlag_UseNTFSCmprSetting, and None means no option is set.
   ''' </summary>
   <Flags>
   Public Enum Attribute_Flags
      None = 0
      AttrFlag_GetNetwareAttr = &H1
      AttrFlag_UseNTFSCmprSetting = &H2
   End Enum
   Private _Flags As Attribute_Flags
   ''' <summary>
   ''' Order values only need to ascend, not to be consecutive, because the serializer writes
   ''' members in ascending Order.
   ''' </summary>
   <DataMember(Order:=5)>
   Public Property Flags() As Attribute_Flags
      Get
         Return _Flags
      End Get
      Set(value As Attribute_Flags)
         _Flags = value
      End Set
   End Property

   Private _FilePath As MELRADEXPathInfo
   <DataMember(Order:=6)>
   Public Property FilePath() As MELRADEXPathInfo
      Get
         Return _FilePath
      End Get
      Set(value As MELRADEXPathInfo)
         _FilePath = value
      End Set
   End Property
End Class
