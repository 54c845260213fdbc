' Stand-in for the two framework types the launcher calls and Mono lacks: the location watcher of
' System.Device and ClickOnce's ApplicationDeployment of System.Deployment. This machine has no
' location device and the program is never network-deployed.

Namespace System.Device.Location
    Public Class GeoCoordinateWatcher
        ' No location device: the watcher never starts.
        Public Function TryStart(suppressPermissionPrompt As Boolean, timeout As TimeSpan) As Boolean
            Return False
        End Function
    End Class
End Namespace

Namespace System.Deployment.Application
    Public Class ApplicationDeployment
        Public Shared ReadOnly Property IsNetworkDeployed As Boolean
            Get
                Return False
            End Get
        End Property

        ' As in the framework, there is no deployment to describe when not network-deployed.
        Public Shared ReadOnly Property CurrentDeployment As ApplicationDeployment
            Get
                Throw New InvalidOperationException("Application is not network-deployed.")
            End Get
        End Property

        Public ReadOnly Property CurrentVersion As Version
        Public ReadOnly Property UpdatedVersion As Version
    End Class
End Namespace
