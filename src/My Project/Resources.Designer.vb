Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The project's images (My Project/Resources.resx). The art is missing: each is a blank
    ''' placeholder in Resources/.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("GaltaRel.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Key() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Key", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Folder() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Folder", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property File() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("File", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Network48() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Network48", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Computer() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Computer", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Libs() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Libs", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property HomeGroup() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("HomeGroup", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NetworkComputer() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("NetworkComputer", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Recycle() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Recycle", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
