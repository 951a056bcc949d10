' Holds one product's version status as a serializable data contract (product id, four-part
' version number, display string, update location, support end date, message and flag bits) and
' renders it as two lines of text.
Imports DorleTra.MELRADEXCommon

<System.Runtime.Serialization.DataContract()> _
Public Class ProductVersionInfo

	''' <summary>
	''' The Order values 1 to 10 fix the element sequence the data contract serializer writes and
	''' reads, so renumbering them changes the serialized form.
	''' </summary>
	<System.Runtime.Serialization.DataMember(Order:=1)> _
	Public Property ProductIntId() As ProductIds

	<System.Runtime.Serialization.DataMember(Order:=2)> _
	Public Property MajorVersion() As Short

	<System.Runtime.Serialization.DataMember(Order:=3)> _
	Public Property MinorVersion() As Short

	<System.Runtime.Serialization.DataMember(Order:=4)> _
	Public Property CurrentVersion() As Short
	<System.Runtime.Serialization.DataMember(Order:=5)> _
	Public Property CurrentRelease() As Short
	<System.Runtime.Serialization.DataMember(Order:=6)> _
	Public Property CurrentVersionString() As String
	<System.Runtime.Serialization.DataMember(Order:=7)> _
	Public Property UpdateURL() As String
	<System.Runtime.Serialization.DataMember(Order:=8)> _
	Public Property SupportEndDate() As Date
	<System.Runtime.Serialization.DataMember(Order:=9)> _
	Public Property Message() As String
	<System.Runtime.Serialization.DataMember(Order:=10)> _
	Public Property Flags() As ProductVersionInfo_Flags

	''' <summary>
	''' Bits combine, so 3 means NewerProductCodeAvailable plus InternalBuild, and ToString prints
	''' it as both names separated by a comma.
	''' </summary>
	<System.Flags()> _
	Public Enum ProductVersionInfo_Flags As Integer
		None = 0
		NewerProductCodeAvailable = 1
		InternalBuild = 2
	End Enum

	Public Overrides Function ToString() As String
		Dim sb As New System.Text.StringBuilder(2048)
		sb.AppendFormat("ProductVersionInfo ProductIntId={0}", ProductIntId)
		' For example, major 2, minor 1, version 0 and release 5 print as 2.1.0.5.
		sb.AppendFormat(", Maj.Min.Ver.Rel={0}.{1}.{2}.{3}", MajorVersion, MinorVersion, CurrentVersion, CurrentRelease)
		sb.AppendFormat(", CurrentVersionString={0}", CurrentVersionString)
		sb.AppendFormat(", Flags={0}", Flags)
		sb.Append(Environment.NewLine)
		' The d format gives only the date part, in the current culture's short date pattern.
		sb.AppendFormat("SupportEndDate={0:d}", SupportEndDate)
		sb.AppendFormat(", UpdateURL={0}", UpdateURL)
		sb.AppendFormat(", Message={0}", Message)
		Return sb.ToString()
	End Function
End Class
