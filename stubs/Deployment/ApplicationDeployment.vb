' Stands in for System.Deployment.Application.ApplicationDeployment (ClickOnce), which Mono's
' System.Deployment does not hold. A program started from the command line is not a ClickOnce
' network deployment, so IsNetworkDeployed is False and CurrentDeployment throws, as they do then.
Namespace System.Deployment.Application

    Public Class ApplicationDeployment

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property IsNetworkDeployed As Boolean
            Get
                Return False
            End Get
        End Property

        Public Shared ReadOnly Property CurrentDeployment As ApplicationDeployment
            Get
                Throw New InvalidOperationException("Application identity is not set.")
            End Get
        End Property

        Public ReadOnly Property IsFirstRun As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

End Namespace
