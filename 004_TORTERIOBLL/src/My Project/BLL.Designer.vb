Namespace My.Resources

    ''' <summary>
    ''' Typed access to the SQL texts in BLL.resx.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module BLL

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("TORTERIO.BLL.BLL", GetType(BLL).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property sqlFMSInsert() As String
            Get
                Return ResourceManager.GetString("sqlFMSInsert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sqlFMSUpdate() As String
            Get
                Return ResourceManager.GetString("sqlFMSUpdate", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
