' Stand-in for System.Deployment.Application.ApplicationDeployment (ClickOnce), which Mono lacks.
' Nothing here is installed through ClickOnce, so the program is never network deployed.
Namespace System.Deployment.Application
  Public NotInheritable Class ApplicationDeployment
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property IsNetworkDeployed As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>As with ClickOnce, there is no current deployment for a program not network deployed.</summary>
    Public Shared ReadOnly Property CurrentDeployment As ApplicationDeployment
      Get
        Throw New InvalidOperationException("Application identity is not set.")
      End Get
    End Property

    Public ReadOnly Property CurrentVersion As Version
      Get
        Return Nothing
      End Get
    End Property
  End Class
End Namespace
