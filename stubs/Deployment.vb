' Stand-in for Mono, compiled into the editor only for non-Windows builds: Mono's Visual Basic runtime
' has no My.Application.Deployment (ClickOnce). This one gives CurrentVersion as the program's own
' version, as an installed copy reports its version.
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
