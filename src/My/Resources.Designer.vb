Namespace My.Resources

    ''' <summary>
    ''' The T-SQL batches of Resources.resx that Sensei.Install runs, in their numbered order.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("DRARITEC.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property _1_add_column() As String
            Get
                Return ResourceManager.GetString("_1_add_column")
            End Get
        End Property

        Friend ReadOnly Property _2_create_login() As String
            Get
                Return ResourceManager.GetString("_2_create_login")
            End Get
        End Property

        Friend ReadOnly Property _3_create_user() As String
            Get
                Return ResourceManager.GetString("_3_create_user")
            End Get
        End Property

        Friend ReadOnly Property _4_create_view() As String
            Get
                Return ResourceManager.GetString("_4_create_view")
            End Get
        End Property

        Friend ReadOnly Property _5_grant_perm() As String
            Get
                Return ResourceManager.GetString("_5_grant_perm")
            End Get
        End Property

    End Module
End Namespace
