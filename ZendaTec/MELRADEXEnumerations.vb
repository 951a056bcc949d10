''' <summary>
''' Packs job permissions into bit flags, each Allow bit paired with a Deny bit; FullPermissions ORs
''' all seven Allow bits (&amp;H103F) and no Deny bit, so values combine with Or and are tested with
''' And.
''' </summary>
Public Class MELRADEXEnumerations
    <Flags()> Public Enum PermissionGrantedFlags As Integer 'flags enumeration of up to 32 bits
        None = 0
        AllowFullControl = &H1
        AllowModify = &H2
        AllowExecute = &H4
        AllowRead = &H8
        AllowViewStatus = &H10
        AllowStopJob = &H20
        DenyFullControl = &H40
        DenyModify = &H80
        DenyExecute = &H100
        DenyRead = &H200
        DenyViewStatus = &H400
        DenyStopJob = &H800

        'Alerts permissions
        AllowAlterAlerts = &H1000
        DenyAlterAlerts = &H2000

        FullPermissions = AllowFullControl Or AllowModify Or AllowExecute Or AllowRead Or AllowViewStatus Or AllowStopJob Or AllowAlterAlerts
    End Enum

End Class
