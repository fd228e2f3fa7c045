' Stand-in for Mono, compiled into the editor only for non-Windows builds: Mono's Visual Basic runtime
' has no My.Application.Deployment (ClickOnce), and About does not load without it. Mono's copy is
' never network deployed, so About shows the program's own version; this one gives the same.
Namespace My

    Partial Friend Class MyApplication

        Public Shadows ReadOnly Property Deployment As DeploymentStandIn
            Get
                Return New DeploymentStandIn()
            End Get
        End Property

    End Class

    Friend Class DeploymentStandIn

        Public ReadOnly Property CurrentVersion As Version
            Get
                Return My.Application.Info.Version
            End Get
        End Property

    End Class

End Namespace
