' Describes one monitoring rule as a serializable data contract: a rule number, a set of bit
' flags, file attributes to include and exclude, and optional arrays of file masks and subfolder
' masks, each marked include or exclude. The DataMember Order values fix the member order for
' serialization. The Boolean properties are read-only views over Flags and are not serialized.
' ToString writes a multi-line text dump, reusing one StringBuilder for both mask lists.
Imports System.Runtime.Serialization
Imports PelneVex.WinAPIs

<DataContract()> _
Public Class MonitorRule

   ''' <summary>
   ''' Each value is a separate bit so they can combine; for example Flags = 5 means
   ''' ProcessSubfolders plus ProcessOpenFiles.
   ''' </summary>
   <Flags()> Public Enum MonitorRule_Flags
      None = 0
      ProcessSubfolders = 1
      ReturnPermissionChanges = 2
      ProcessOpenFiles = 4
      Skip = 8
   End Enum
   
   <DataMember(Order:=1)> Public Property RuleNumber As Integer
   <DataMember(Order:=2)> Public Property Flags As MonitorRule_Flags
   Public ReadOnly Property ProcessSubfolders As Boolean
      Get
         ' Tests only its own bit, so Flags = 3 makes both this and ReturnPermissionChanges True.
         Return (Flags And MonitorRule_Flags.ProcessSubfolders) <> MonitorRule_Flags.None
      End Get
   End Property
   Public ReadOnly Property ReturnPermissionChanges As Boolean
      Get
         Return (Flags And MonitorRule_Flags.ReturnPermissionChanges) <> MonitorRule_Flags.None
      End Get
   End Property
   Public ReadOnly Property Skip As Boolean
      Get
         Return (Flags And MonitorRule_Flags.Skip) <> MonitorRule_Flags.None
      End Get
   End Property
   <DataMember(Order:=3)> Public Property IncludeAttr As FileAttributes
   <DataMember(Order:=4)> Public Property ExcludeAttr As FileAttributes

   <DataContract()> Public Class TFileMask
      <DataMember(Order:=1)> Public Property Mask As String
      <DataMember(Order:=2)> Public Property Exclude As Boolean
   End Class

   <DataContract()> Public Class TSubfolder
      <DataMember(Order:=1)> Public Property SubfolderMask As String
      <DataMember(Order:=2)> Public Property Exclude As Boolean
   End Class

   <DataMember(Order:=5)> Public Property FileMasks As TFileMask()
   <DataMember(Order:=6)> Public Property Subfolders As TSubfolder()    ' if NULL then ALL subfolders

   Public Overrides Function ToString() As String
      Dim temp As String = String.Format("MonitorRule RuleNumber={0}, Flags={1}", RuleNumber, Flags.ToString) + vbCrLf + _
                     String.Format("IncludeAttr={0}, ExcludeAttr={1}", IncludeAttr.ToString, ExcludeAttr.ToString)
      Dim sbTemp As New System.Text.StringBuilder(1024)
      Try
         With sbTemp
            If Subfolders IsNot Nothing Then
               For Each Subfolder As TSubfolder In Subfolders
                  ' The separator goes only between entries, giving text such as "a | -b", where
                  ' "-" marks an excluded mask.
                  If .Length > 0 Then
                     .Append(" | ")
                  End If
                  If Subfolder.Exclude Then
                     .Append("-")
                  End If
                  .Append(Subfolder.SubfolderMask)
               Next
            End If
            ' A null array and an empty array both give "Subfolders=" with nothing after it.
            temp += vbCrLf + "Subfolders=" + sbTemp.ToString
            ' Clearing here is needed because the Length check below would otherwise add the file
            ' masks after the subfolder text.
            sbTemp.Clear()
            If FileMasks IsNot Nothing Then
               For Each Mask As TFileMask In FileMasks
                  If .Length > 0 Then
                     .Append(" | ")
                  End If
                  If Mask.Exclude Then
                     .Append("-")
                  End If
                  .Append(Mask.Mask)
               Next
            End If
            temp += vbCrLf + "FileMasks=" + sbTemp.ToString
         End With
      Finally
         sbTemp = Nothing
      End Try
      Return temp
   End Function
End Class
