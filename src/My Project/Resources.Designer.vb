'------------------------------------------------------------------------------
' Strongly-typed access to My Project\Resources.resx (the images are blank placeholders).
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("CorporateV10.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property ExitForm_24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ExitForm_24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ExportDoc24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ExportDoc24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DatabaseRefresh_24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DatabaseRefresh_24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DeleteBank_24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DeleteBank_24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DeleteDocument_24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DeleteDocument_24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Replace_24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Replace_24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ForwardArrow_24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ForwardArrow_24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property GreenArrowUp() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("GreenArrowUp", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property GreenArrowDown() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("GreenArrowDown", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property TrashSteelFull() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("TrashSteelFull", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property GreenCheckmark() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("GreenCheckmark", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
