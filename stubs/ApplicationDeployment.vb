' Stand-in for ClickOnce (System.Deployment), which Mono doesn't have. This program is never
' network deployed here, so frmMain shows the assembly's own version.
Namespace System.Deployment.Application

    Public Class ApplicationDeployment

        Public Shared ReadOnly Property IsNetworkDeployed As Boolean
            Get
                Return False
            End Get
        End Property

        Public Shared ReadOnly Property CurrentDeployment As ApplicationDeployment
            Get
                Throw New InvalidOperationException("Application is not network deployed.")
            End Get
        End Property

        Public ReadOnly Property CurrentVersion As Version
            Get
                Return Nothing
            End Get
        End Property

    End Class

End Namespace
