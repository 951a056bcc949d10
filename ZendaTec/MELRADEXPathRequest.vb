Imports System.Runtime.Serialization


''' <summary>
''' No namespace is given, so the contract namespace is derived from the CLR namespace. Renaming
''' ZendaTec changes the wire contract.
''' </summary>
<DataContract()> _
Public Class MELRADEXPathRequest

  ''' <summary>
  ''' If something goes wrong on the Server that calls FileIOService.CheckPath
  ''' </summary>
  <DataMember(Order:=1)> _
  Public Property ErrorCode As Integer

  ''' <summary>
  ''' Server's NetServerEnum values
  ''' </summary>
  <DataMember(Order:=2)> _
  Public Property NetType As Integer

  ''' <summary>
  ''' Needed to check NetType
  ''' </summary>
  <DataMember(Order:=3)> _
  Public Property ServerName As String

  ''' <summary>
  ''' Flags determine how CheckPath returns data
  ''' </summary>
  <DataMember(Order:=4)> _
  Public Property Flags As MELRADEX_PathParts_Flags

  ''' <summary>
  ''' Amount of FilePath that is its root
  ''' </summary>
  <DataMember(Order:=5)> _
  Public Property RootPathLength As Integer

  ''' <summary>
  ''' C:\Inetpub\wwwroot\cart
  ''' </summary>
  <DataMember(Order:=6)> _
  Public Property FilePath As String

  ''' <summary>
  ''' For this round trip to the Server computer and CheckPath, these flags can be sent in
  ''' </summary>
  <Flags()> _
  Public Enum MELRADEX_PathParts_Flags As Integer
    ''' <summary>
    ''' Powers of two, so the values can be combined with Or.
    ''' </summary>
    None = 0
    MELRADEX_PathParts_Flag_SetServer = 1
    MELRADEX_PathParts_Flag_Expand = 2
    MELRADEX_PathParts_Flag_MakeUNC = 4
  End Enum

  ''' <summary>
  ''' Contains: Pathname, exists, isdircetory, RootPathToHere, PathToHere, root path, file path? equal lengths of strings
  ''' </summary>
  <DataMember(Order:=7)> _
  Public Property FilePathInfo As MELRADEXPathInfo

  Public Function Clone() As MELRADEXPathRequest
    ' MemberwiseClone copies fields shallowly. Strings are immutable, so only FilePathInfo is
    ' replaced with its own Clone. Any new reference-type member must be handled here too.
    Dim pClone As MELRADEXPathRequest = CType(Me.MemberwiseClone, MELRADEXPathRequest)

    With pClone
      ' A Nothing FilePathInfo stays Nothing in the copy.
      If (FilePathInfo IsNot Nothing) Then
        .FilePathInfo = FilePathInfo.Clone
      End If
    End With

    Return pClone
  End Function

  Public Overrides Function ToString() As String
    ' NetType and Flags print as their ToString values.
    Dim strValue As String = String.Format("MELRADEXPathRequest: ErrorCode={0}, NetType={1}, ServerName={2}, " & _
                                           "RootPathLength={3}, FilePath={4}" & vbNewLine & _
                                           "Flags={5}", ErrorCode, NetType.ToString, ServerName, RootPathLength, FilePath, Flags.ToString)
    ' FilePathInfo is added on its own line only when it is set.
    If (Not FilePathInfo Is Nothing) Then
      strValue += vbNewLine
      strValue += "FilePathInfo=" & FilePathInfo.ToString
    End If

    Return strValue
  End Function

End Class
