Namespace My.Resources

    ''' <summary>
    ''' Typed access to the resources in Resources.resx (images and texts).
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("TORTERIO.BLL.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property add() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("add", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property AttachDocument() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("AttachDocument", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property i_del() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("i_del", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property i_edit() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("i_edit", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property icon_save() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("icon_save", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Icon_RKV_View_V_32x() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Icon_RKV_View_V_32x", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property User() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("User", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Zuweisen() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Zuweisen", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property strFilterBox() As String
            Get
                Return ResourceManager.GetString("strFilterBox", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CaptionNormal() As String
            Get
                Return ResourceManager.GetString("CaptionNormal", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CaptionInvalidated() As String
            Get
                Return ResourceManager.GetString("CaptionInvalidated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sqlFMParkList() As String
            Get
                Return ResourceManager.GetString("sqlFMParkList", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sqlLiegList_SS() As String
            Get
                Return ResourceManager.GetString("sqlLiegList_SS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sqlVersionRKVIDs() As String
            Get
                Return ResourceManager.GetString("sqlVersionRKVIDs", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
