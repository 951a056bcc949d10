Imports PelneVex.WinAPIs
Imports System.Security.AccessControl
Imports System.Text

''' <summary>
''' Holds a file's security descriptor and SecInfo, the set of parts (owner, DACL, SACL) still to be
''' applied. CompareSecurity clears the bit for each part that already matches.
''' </summary>
Public Class MELRADEXSecurityDescriptor

	Const ModuleName As String = "MELRADEXSecurityDescriptor"

	''' <summary>
	''' Values are distinct powers of two, so they can be combined with Or.
	''' </summary>
	<Flags()> _
	Public Enum MELRADEX_SecurityDescriptor_Flags As Integer
		None = 0
		MELRADEXSecurFlag_Compare = 1
		MELRADEXSecurFlag_SimStream = 2
		MELRADEXSecurFlag_Backup = 4
		MELRADEXSecurFlag_Netware = 8
		MELRADEXSecurFlag_MELRADEX_SIDNames = 16
		MELRADEXSecurFlag_MELRADEX_DestSD = 32
	End Enum

	Public Property ErrorCode As Integer
	Public Property Flags As MELRADEX_SecurityDescriptor_Flags
	Public Property SecInfo As PelneVex.WinAPIs.SECURITY_INFORMATION
	Public Property NetType As Integer
	Public Property FilePath As MELRADEXPathInfo
	Public Property SecurityDescriptor As CommonSecurityDescriptor

	Public Overrides Function ToString() As String
		' FilePath is formatted through its own ToString. A missing descriptor gives a fixed
		' message instead of a trace.
		Dim sbString As String = String.Format("Error code={0}, Flags={1}, SecInfo={2}, NetType={3}, FilePath={4}", _
																						ErrorCode, Flags, SecInfo, NetType, FilePath) + "Security Descriptor: "
		If SecurityDescriptor Is Nothing Then
			sbString += "No SecurityDescriptor present."
		Else
			sbString += TraceSecurityDescriptor(SecurityDescriptor)
		End If

		Return sbString
	End Function

	''' <summary>
	'''   <para>
	'''     Compare the security settings in SecurityDescriptor to pSDToCompare and simulate the attempt to update the security settings in
	'''        SecurityDescriptor with pSDToCompare
	''' </para>
	''' </summary>
	''' <paramref name="SDToCompare">Security descriptor containing properties to compare with those in PathInfo</paramref>
	''' <returns printtype="string">Boolean true if the security classes do not match, or false if they are the same.</returns>
	''' <remarks>
	'''   <para>
	'''     If SDToCompare does not contain an ACL or owner, those settings are assumed to match the destination settings
	''' </para>
	''' </remarks>
	Public Function CompareSecurity(ByVal SDToCompare As CommonSecurityDescriptor) As Boolean
		' Side effect: SecInfo is rewritten. It loses the bit for every requested part that
		' matches, so afterwards it names only the parts that differ. Anything that later uses
		' SecInfo to apply changes must run after this call.
		Try
			' thisSD and SDToCompare must both be set whenever an owner, DACL or SACL bit is
			' requested. Otherwise a NullReferenceException is rethrown.
			Dim thisSD As CommonSecurityDescriptor = SecurityDescriptor

			' *** Owner SID ***
			If SecInfo And SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Then
				' When both owners are present, they are compared by SID value.
				If thisSD.Owner IsNot Nothing AndAlso SDToCompare.Owner IsNot Nothing Then
					If thisSD.Owner.Equals(SDToCompare.Owner) Then
						SecInfo = SecInfo And Not SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
					End If
				ElseIf thisSD.Owner = SDToCompare.Owner Then
					SecInfo = SecInfo And Not SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
				End If
			End If

			' *** DACL ***
			If SecInfo And SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Then
				' CompareACL returns True when the ACLs are equal, so True here clears the bit.
				If CompareACL(thisSD.DiscretionaryAcl, SDToCompare.DiscretionaryAcl) Then
					SecInfo = SecInfo And Not SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
				End If
			End If

			' *** SACL ***
			If SecInfo And SECURITY_INFORMATION.SACL_SECURITY_INFORMATION Then
				If CompareACL(thisSD.SystemAcl, SDToCompare.SystemAcl) Then
					SecInfo = SecInfo And Not SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
				End If
			End If

		Catch ex As Exception
			Throw
		Finally
			' True when none of the owner, DACL or SACL bits are left, meaning every requested
			' part matched. It is also True when SecInfo requested none of them. On an exception
			' this value is set but the exception still propagates.
			CompareSecurity = (SecInfo And _
																					(SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or _
																					 SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or _
																					 SECURITY_INFORMATION.SACL_SECURITY_INFORMATION)) = 0
		End Try
	End Function

	''' <summary>
	'''     Compare the security settings in an ACL to another ACL
	''' </summary>
	''' <remarks>
	''' </remarks>
	Private Function CompareACL(ByVal pACL1 As CommonAcl, ByVal pACL2 As CommonAcl) As Boolean

		' ***********************************************************************************
		' *** NOTE: explicit and inherited ACE are evaluated to determine equality.
		' ***********************************************************************************

		Dim bExplicitACL1 As Boolean = False
		' These flags record whether each ACL holds at least one inherited ACE. Inherited ACEs are
		' never compared one by one.
		Dim bExplicitACL2 As Boolean = False

		Dim bReturn As Boolean = False

		Try
			' Two Nothing ACLs count as equal. If exactly one is Nothing, the empty branch leaves
			' bReturn False. Two empty ACLs are equal.
			If pACL1 Is Nothing AndAlso pACL2 Is Nothing Then
				bReturn = True
			ElseIf pACL1 Is Nothing OrElse pACL2 Is Nothing Then
			Else
				Dim thisACE1 As GenericAce
				Dim thisACE2 As GenericAce
				' Each explicit ACE of pACL1 must have an equal explicit ACE somewhere in pACL2,
				' and the second loop checks the reverse. Order is ignored and duplicates are not
				' counted, so [A, A] against [A] is equal. Each pass costs Count1 x Count2
				' comparisons.
				For A = 0 To pACL1.Count - 1
					' *** Get the ACE
					thisACE1 = pACL1(A)

					' *** Is this an inherited ACE? That is, was it inherited from a parent?
					If (thisACE1.AceFlags And AceFlags.Inherited) = 0 Then
						' *** If no, then this ACE has to be found in both ACLs

						' *** In other words, a determined ACE must be found if not inherited
						Dim bFound As Boolean = False

						' *** Cycle through the other ACL, looking for a match
						For B = 0 To pACL2.Count - 1
							thisACE2 = pACL2(B)

							' *** So we match if it matches an explicitly-defined ACE and those ACEs match
							If ((thisACE2.AceFlags And AceFlags.Inherited) = 0) AndAlso _
																	(thisACE1 = thisACE2) Then
								bFound = True
								Exit For	' ***  This ACE matched, we can continue
							End If
						Next

						' *** If not found, then they're not equal
						If Not bFound Then
							' The first ACE with no match ends the compare with bReturn still
							' False.
							GoTo Exit_Function
						Else
							Continue For	' ***  This ACE matched, we can continue
						End If

					Else
						' *** But even if an inherited explicit ACE exists in either/or ACL, it is assumed
						'     they match because they are inherited from a parent and consequently we don't reset them
						bExplicitACL1 = True
					End If
				Next

				' *** Loop through ACL to see if there are any Output ACEs not in Input, that are also not inherited
				For A = 0 To pACL2.Count - 1
					' *** Get the ACE
					thisACE2 = pACL2(A)

					' *** Is this an inherited ACE? That is, was it inherited from a parent?
					If (thisACE2.AceFlags And AceFlags.Inherited) = 0 Then
						' *** If no, then this ACE has to be found in both ACLs

						' *** In other words, a determined ACE must be found if not inherited
						Dim bFound As Boolean = False

						' *** Cycle through the other ACL, looking for a match
						For B = 0 To pACL1.Count - 1
							thisACE1 = pACL1(B)

							' *** So we match if it matches an explicitly-defined ACE and those ACEs match
							If ((thisACE1.AceFlags And AceFlags.Inherited) = 0) AndAlso _
																	(thisACE2 = thisACE1) Then
								bFound = True
								Exit For	' ***  This ACE matched, we can continue
							End If
						Next

						' *** If not found, then they're not equal
						If Not bFound Then
							GoTo Exit_Function
						Else
							Continue For	' ***  This ACE matched, we can continue
						End If

					Else
						' *** But even if an inherited explicit ACE exists in either/or ACL, it is assumed
						'     they match because they are inherited from a parent and consequently we don't reset them
						bExplicitACL2 = True
					End If
				Next

				' *** Both ACLs must agree on whether they hold inherited ACEs
				If bExplicitACL1 = bExplicitACL2 Then
					bReturn = True
				End If
			End If

		Catch ex As Exception
			Throw
		End Try

Exit_Function:
		Return bReturn

	End Function


	''' <summary>
	'''   <para>
	'''     Create a string containing the values of the input CommonSecurityDescriptor.
	''' </para>
	''' <para>
	'''     Convert the values to more user-friendly text values
	''' </para>
	''' </summary>
	''' <paramref name="SecurityDescriptor"></paramref>
	''' <returns printtype="String">
	'''    String containing all security values sent in.
	''' </returns>
	''' <remarks>
	'''   <para>
	'''     This is a utility procedure to create and return the SecurityDescripator's values
	''' </para>
	''' </remarks>
	Public Overloads Shared Function TraceSecurityDescriptor(ByVal SecurityDescriptor As CommonSecurityDescriptor) As String
		Return TraceSecurityDescriptor(SecurityDescriptor, 0)
	End Function

	''' <summary>
	''' Indent spaces follow every line break this method writes itself. ACE lines from TraceACL use
	''' plain vbNewLine and are not indented. A Nothing descriptor gives "No security descriptor
	''' set."
	''' </summary>
	Public Overloads Shared Function TraceSecurityDescriptor(ByVal SecurityDescriptor As CommonSecurityDescriptor, ByVal Indent As Integer) As String
		' 2048 is only the initial capacity; the builder grows as needed.
		Dim sb As New System.Text.StringBuilder(2048)
		Try
			Dim strNewLine As String = vbNewLine
			If Indent > 0 Then
				strNewLine += New String(" "c, Indent)
			End If
			With sb
				If (SecurityDescriptor Is Nothing) Then
					.Append("No security descriptor set.")
				Else
					.AppendFormat("MELRADEXSecurityDescriptor BinaryLength={0:n0}, ControlFlags={1}, IsContainer={2}, IsDS={3}", _
												SecurityDescriptor.BinaryLength, SecurityDescriptor.ControlFlags.ToString, _
												SecurityDescriptor.IsContainer, SecurityDescriptor.IsDS)

					' *** Create a string containing all the control flags
					Dim bFirstFlag As Boolean = True
					' The defaulted flags go on one line, comma-separated. That line is started
					' only when at least one of them is set.
					If SecurityDescriptor.ControlFlags And ControlFlags.OwnerDefaulted Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_OWNER_DEFAULTED")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.GroupDefaulted Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_GROUP_DEFAULTED")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclDefaulted Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_DACL_DEFAULTED")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.SystemAclDefaulted Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_SACL_DEFAULTED")
					End If
					' Reset so the remaining control flags start a fresh line, e.g.
					' "SE_DACL_PRESENT, SE_SELF_RELATIVE".
					bFirstFlag = True
					If SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclPresent Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_DACL_PRESENT")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.SystemAclPresent Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_SACL_PRESENT")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclAutoInheritRequired Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_DACL_AUTO_INHERIT_REQ")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.SystemAclAutoInheritRequired Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_SACL_AUTO_INHERIT_REQ")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclAutoInherited Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_DACL_AUTO_INHERITED")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.SystemAclAutoInherited Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_SACL_AUTO_INHERITED")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclProtected Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_DACL_PROTECTED")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.SystemAclProtected Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_SACL_PROTECTED")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.RMControlValid Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_RM_CONTROL_VALID")
					End If
					If SecurityDescriptor.ControlFlags And ControlFlags.SelfRelative Then
						If bFirstFlag Then
							.Append(strNewLine)
							bFirstFlag = False
						Else
							.Append(", ")
						End If
						.Append("SE_SELF_RELATIVE")
					End If

					.Append(strNewLine)

					If (SecurityDescriptor.Owner Is Nothing) Then
						.Append("No Owner information present.")
					Else
						' The defaulted note is written before the owner SID.
						If (SecurityDescriptor.ControlFlags And ControlFlags.OwnerDefaulted) Then
							.Append("Owner value obtained from default.")
						End If
						.AppendFormat("  Owner={0}", _
													SecurityDescriptor.Owner.Value)
					End If
					If (SecurityDescriptor.Group Is Nothing) Then
						.Append(", No Group information present.")
					Else
						If (SecurityDescriptor.ControlFlags And ControlFlags.GroupDefaulted) Then
							.Append(", Group value obtained from default.")
						End If
						.AppendFormat("  Group={0}", _
													SecurityDescriptor.Group.Value)
					End If
					.Append(strNewLine)
					If (Not SecurityDescriptor.DiscretionaryAcl Is Nothing) Then
						.Append(strNewLine)
						.Append("File Permissions:")
						' The ACE text follows the heading directly, and each ACE in TraceACL
						' starts with its own line break.
						.Append(TraceACL(SecurityDescriptor.DiscretionaryAcl, SecurityDescriptor))
					Else
						.Append("No file permissions present.")
					End If

					.Append(strNewLine)

					If SecurityDescriptor.SystemAcl Is Nothing Then
						.Append("No auditing values present.")
					Else
						If (SecurityDescriptor.ControlFlags And ControlFlags.SystemAclDefaulted) Then
							.Append("SACL values obtained from defaults. ")
						End If
						.Append(strNewLine)
						.Append("Auditing Values:")
						.Append(TraceACL(SecurityDescriptor.SystemAcl, SecurityDescriptor))
					End If

				End If
			End With
		Catch ex As Exception
			Throw
		Finally
			' Assigned in Finally, but an exception from the Try is rethrown, so callers never
			' receive partial text.
			TraceSecurityDescriptor = sb.ToString
		End Try
	End Function

	''' <summary>
	''' Pairs an access-mask value with the text printed for it.
	''' </summary>
	Private Structure permflags
		Dim flag As Integer
		Dim txt As String
		Public Sub New(ByVal flags As Integer, ByVal description As String)
			flag = flags
			txt = description
		End Sub
	End Structure

	''' <summary>
	'''   <para>
	'''     Convert common ACL entries into text values
	''' </para>
	''' <para>
	'''     Create a string containing the values of the input CommonAcl
	''' </para>
	''' </summary>
	''' <paramref name="Acl"></paramref>
	''' <paramref name="SecurityDescriptor"></paramref>
	''' <returns printtype="String">
	''' 
	''' </returns>
	''' <remarks>
	'''   <para>
	'''     This is a utility procedure to create and return text values from the SecurityDescripator security values assigned to a file.
	''' </para>
	''' </remarks>
	Private Shared Function TraceACL(ByVal Acl As CommonAcl, ByVal SecurityDescriptor As CommonSecurityDescriptor) As String
		Dim sb As New System.Text.StringBuilder(1024)

		' *** permissions defined in winnt.h
		' *** https://msdn.microsoft.com/en-us/library/windows/hardware/ff617102(v=vs.85).aspx
		Dim permissionflags() As permflags = New permflags() _
																					{ _
																						 New permflags(&H1, "file: FILE_READ_DATA, dir: FILE_LIST_DIRECTORY"), _
																						 New permflags(&H2, "file: FILE_WRITE_DATA, dir: FILE_ADD_FILE"), _
																						 New permflags(&H4, "file: FILE_APPEND_DATA, dir: FILE_ADD_SUBDIRECTORY"), _
																						 New permflags(&H8, "FILE_READ_EA"), _
																						 New permflags(&H10, "FILE_WRITE_EA"), _
																						 New permflags(&H20, "file: FILE_EXECUTE, dir: FILE_TRAVERSE"), _
																						 New permflags(&H40, "FILE_DELETE_CHILD"), _
																						 New permflags(&H80, "FILE_READ_ATTRIBUTES"), _
																						 New permflags(&H100, "FILE_WRITE_ATTRIBUTES"), _
																						 New permflags(&H200, "unknown 0200"), _
																						 New permflags(&H400, "unknown 0400"), _
																						 New permflags(&H800, "unknown 0800"), _
																						 New permflags(&H1000, "unknown 1000"), _
																						 New permflags(&H2000, "unknown 2000"), _
																						 New permflags(&H4000, "unknown 4000"), _
																						 New permflags(&H8000, "unknown 8000"), _
																						 New permflags(&H1F01FF, "FILE_ALL_ACCESS"), _
																						 New permflags(&H120089, "FILE_GENERIC_READ"), _
																						 New permflags(&H120116, "FILE_GENERIC_WRITE"), _
																						 New permflags(&H1200A0, "FILE_GENERIC_EXECUTE"), _
																						 New permflags(&H10000, "DELETE"), _
																						 New permflags(&H20000, "READ_CONTROL"), _
																						 New permflags(&H40000, "WRITE_DAC"), _
																						 New permflags(&H80000, "WRITE_OWNER"), _
																						 New permflags(&H100000, "SYNCHRONIZE"), _
																						 New permflags(&H200000, "unknown 00200000"), _
																						 New permflags(&H400000, "unknown 00400000"), _
																						 New permflags(&H800000, "unknown 00800000"), _
																						 New permflags(&H1000000, "ACCESS_SYSTEM_SECURITY"), _
																						 New permflags(&H2000000, "MAXIMUM_ALLOWED"), _
																						 New permflags(&H4000000, "unknown 04000000"), _
																						 New permflags(&H8000000, "unknown 08000000"), _
																						 New permflags(&H10000000, "GENERIC_ALL"), _
																						 New permflags(&H20000000, "GENERIC_EXECUTE"), _
																						 New permflags(&H40000000, "GENERIC_WRITE"), _
																						 New permflags(&H80000000, "GENERIC_READ"), _
																						 New permflags(&HFFFF, "SPECIFIC_RIGHTS_ALL"), _
																						 New permflags(&HF0000, "STANDARD_RIGHTS_REQUIRED"), _
																						 New permflags(&H1F0000, "STANDARD_RIGHTS_ALL")
																				 }

		With sb
			' *** Was the DACL defaulted? (The SACL's flag is reported by the caller.)
			If Acl Is SecurityDescriptor.DiscretionaryAcl AndAlso ((SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclDefaulted) <> 0) Then
				.Append("DACL values obtained from defaults. ")
			End If

			' *** Loop thru the ACL and write each ACE type to the log
			For ACEnum As Integer = 0 To Acl.Count - 1
				Dim ace As CommonAce = Acl.Item(ACEnum)
				Dim strAceType As String = String.Empty

				' *** Read common ACE values
				Dim strAccount As String = ace.SecurityIdentifier.Value

				' *** Name the ACE type
				Select Case ace.AceType
					Case AceType.AccessAllowed
						strAceType = "Access Allowed"
					Case AceType.AccessDenied
						strAceType = "Access Denied"
					Case AceType.SystemAudit
						strAceType = "Auditing"
					Case AceType.SystemAlarm
						strAceType = "SYSTEM_ALARM_ACE_TYPE"
					Case AceType.AccessAllowedCompound
						strAceType = "ACCESS_ALLOWED_COMPOUND_ACE_TYPE"
					Case AceType.AccessAllowedObject
						strAceType = "Object Access Allowed"
					Case AceType.AccessDeniedObject
						strAceType = "Object Access Denied"
					Case AceType.SystemAuditObject
						strAceType = "Object Auditing"
					Case AceType.SystemAlarmObject
						strAceType = "SYSTEM_ALARM_OBJECT_ACE_TYPE"
					Case Else
						strAceType = "Unrecognized ACE Type"
				End Select

				' *** Advise user of ACE type and name
				.Append(vbNewLine)
				.AppendFormat("{0}: {1}", strAccount, strAceType)
				.AppendFormat(", PropagationFlags={0}, AuditFlags={1}", ace.PropagationFlags.ToString, ace.AuditFlags.ToString)

				' *** Display the ACE flags
				.Append(vbNewLine)
				' Printed as lower-case hex with no padding, e.g. 0x120089.
				.AppendFormat("AccessMask=0x{0:x}", ace.AccessMask)
				.Append(vbNewLine)
				.Append("    ")

				' *** If there are permissions set, write out the text value for each in the mask
				If ace.AccessMask <> 0 Then
					' A zero mask leaves the indented line empty. Otherwise every printed name is
					' followed by ", ", including the last.
					For Ix = 0 To permissionflags.Count - 1
						' &H80000000 is a negative Integer in VB, and the And still tests only the
						' top bit.
						If permissionflags(Ix).flag = CType(permissionflags(Ix).flag And ace.AccessMask, Integer) Then
							.Append(permissionflags(Ix).txt)
							.Append(", ")
						End If
					Next
				End If
			Next

			TraceACL = .ToString
		End With

	End Function

End Class
