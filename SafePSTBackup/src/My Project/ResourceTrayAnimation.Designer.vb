Option Strict On
Option Explicit On

Namespace My.ResourcesTray

    '<summary>
    '  A strongly-typed resource class, for looking up the program's images and icons.
    '</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module ResourceTrayAnimation

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SafePSTBackup.ResourceTrayAnimation", GetType(ResourceTrayAnimation).Assembly)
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

        Friend ReadOnly Property _1_rotate1() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("_1_rotate1", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property _1_rotate2() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("_1_rotate2", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property _1_rotate3() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("_1_rotate3", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
