Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("eet.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property IssuerPlayground() As String
            Get
                Return ResourceManager.GetString("IssuerPlayground")
            End Get
        End Property

        Friend ReadOnly Property IssuerProdukce() As String
            Get
                Return ResourceManager.GetString("IssuerProdukce")
            End Get
        End Property

        Friend ReadOnly Property URIPlayground() As String
            Get
                Return ResourceManager.GetString("URIPlayground")
            End Get
        End Property

        Friend ReadOnly Property URIProdukce() As String
            Get
                Return ResourceManager.GetString("URIProdukce")
            End Get
        End Property
    End Module
End Namespace
