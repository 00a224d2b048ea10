Namespace My.Resources
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("CyviZo.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property ExpandMinus() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("ExpandMinus", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property ExpandMinusC() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("ExpandMinusC", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property ExpandPlus() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("ExpandPlus", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property ExpandPlusC() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("ExpandPlusC", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property folder() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("folder", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property MasterKey_IconL() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("MasterKey-IconL", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property MasterKey_IconS() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("MasterKey-IconS", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property masterkey3_logo45() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("masterkey3 logo45", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property MK3_SQUARE32() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("MK3_SQUARE32", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_element() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-element", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_element_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-element-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_excel() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-excel", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_excel_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-excel-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_keynote_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-keynote-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_link() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-link", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_link_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-link-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_linked_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-linked-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_material() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-material", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_refresh() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-refresh", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_refresh_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-refresh-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_reload() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-reload", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_reload_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-reload-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_snapshot() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-snapshot", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_snapshot_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-snapshot-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_text() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-text", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_text_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-text-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_tools() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-tools", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_tools_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-tools-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_tools_colour96() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-tools-colour96", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property mkicon_unlink() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-unlink", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_unlink_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-unlink-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_unlinked_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-unlinked-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_user() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-user", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property mkicon_user_colour() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("mkicon-user-colour", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property pdf() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("pdf", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property question() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("question", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SNAPSHOT_INSTANCE_CHOOSE() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("SNAPSHOT INSTANCE CHOOSE", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property SNAPSHOT_INSTANCE_EMAILS() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("SNAPSHOT INSTANCE EMAILS", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property SNAPSHOT_INSTANCE_ENTER_DETAILS() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("SNAPSHOT INSTANCE ENTER DETAILS", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property SNAPSHOT_INSTANCE_MAIN() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("SNAPSHOT INSTANCE MAIN", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property
    End Module
End Namespace
