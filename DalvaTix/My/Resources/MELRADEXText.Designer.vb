Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module MELRADEXText

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DalvaTix.MELRADEXText", GetType(MELRADEXText).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property _112() As String
            Get
                Return ResourceManager.GetString("112", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _3629() As String
            Get
                Return ResourceManager.GetString("3629", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4109() As String
            Get
                Return ResourceManager.GetString("4109", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4110() As String
            Get
                Return ResourceManager.GetString("4110", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4111() As String
            Get
                Return ResourceManager.GetString("4111", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4112() As String
            Get
                Return ResourceManager.GetString("4112", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4113() As String
            Get
                Return ResourceManager.GetString("4113", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4114() As String
            Get
                Return ResourceManager.GetString("4114", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4115() As String
            Get
                Return ResourceManager.GetString("4115", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4116() As String
            Get
                Return ResourceManager.GetString("4116", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4117() As String
            Get
                Return ResourceManager.GetString("4117", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4118() As String
            Get
                Return ResourceManager.GetString("4118", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4119() As String
            Get
                Return ResourceManager.GetString("4119", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4120() As String
            Get
                Return ResourceManager.GetString("4120", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4121() As String
            Get
                Return ResourceManager.GetString("4121", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4122() As String
            Get
                Return ResourceManager.GetString("4122", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4123() As String
            Get
                Return ResourceManager.GetString("4123", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4124() As String
            Get
                Return ResourceManager.GetString("4124", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4125() As String
            Get
                Return ResourceManager.GetString("4125", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4126() As String
            Get
                Return ResourceManager.GetString("4126", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4127() As String
            Get
                Return ResourceManager.GetString("4127", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4179() As String
            Get
                Return ResourceManager.GetString("4179", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _4180() As String
            Get
                Return ResourceManager.GetString("4180", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
