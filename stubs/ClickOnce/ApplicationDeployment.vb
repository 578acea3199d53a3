' Stand-in for ClickOnce's System.Deployment.Application.ApplicationDeployment, compiled in only when
' not building on Windows: Mono's System.Deployment.dll is empty, so the real type cannot load there.
' A program started from its own folder is never network deployed.
Namespace Global.System.Deployment.Application

    Public NotInheritable Class ApplicationDeployment

        Public Shared ReadOnly Property IsNetworkDeployed As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Like the real one, this throws when the program is not network deployed.
        ''' </summary>
        Public Shared ReadOnly Property CurrentDeployment As ApplicationDeployment
            Get
                Throw New InvalidOperationException("Application is not network deployed.")
            End Get
        End Property

        Public ReadOnly Property CurrentVersion As Version
            Get
                Return New Version()
            End Get
        End Property
    End Class

End Namespace
