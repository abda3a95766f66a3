Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = Value
            End Set
        End Property

        Friend ReadOnly Property brameVik_logo() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("brameVik_logo", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property exCannotCastXtoDate() As String
            Get
                Return ResourceManager.GetString("exCannotCastXtoDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property exMessageIsTooLongToSendAs3Messages() As String
            Get
                Return ResourceManager.GetString("exMessageIsTooLongToSendAs3Messages", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property loading() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("loading", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sError() As String
            Get
                Return ResourceManager.GetString("sError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sGrandTotal() As String
            Get
                Return ResourceManager.GetString("sGrandTotal", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sMoreInfo() As String
            Get
                Return ResourceManager.GetString("sMoreInfo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sSummaryForColumn() As String
            Get
                Return ResourceManager.GetString("sSummaryForColumn", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sTotal() As String
            Get
                Return ResourceManager.GetString("sTotal", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
