Namespace My.Resources
    ' The pictures of Resources.resx (blank placeholders, done = the GCP mark) and the window icon.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("PhotoPPK.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Private Function Img(name As String) As Bitmap
            Return CType(ResourceManager.GetObject(name), Bitmap)
        End Function

        Friend ReadOnly Property prog As Bitmap
            Get
                Return Img("prog")
            End Get
        End Property
        Friend ReadOnly Property i As Bitmap
            Get
                Return Img("i")
            End Get
        End Property
        Friend ReadOnly Property r As Bitmap
            Get
                Return Img("r")
            End Get
        End Property
        Friend ReadOnly Property b As Bitmap
            Get
                Return Img("b")
            End Get
        End Property
        Friend ReadOnly Property btn As Bitmap
            Get
                Return Img("btn")
            End Get
        End Property
        Friend ReadOnly Property antenna_ht1 As Bitmap
            Get
                Return Img("antenna_ht1")
            End Get
        End Property
        Friend ReadOnly Property smartnet As Bitmap
            Get
                Return Img("smartnet")
            End Get
        End Property
        Friend ReadOnly Property update_available As Bitmap
            Get
                Return Img("update_available")
            End Get
        End Property
        Friend ReadOnly Property settings_white As Bitmap
            Get
                Return Img("settings_white")
            End Get
        End Property
        Friend ReadOnly Property _4dmapper As Bitmap
            Get
                Return Img("_4dmapper")
            End Get
        End Property
        Friend ReadOnly Property loading As Bitmap
            Get
                Return Img("loading")
            End Get
        End Property
        Friend ReadOnly Property done As Bitmap
            Get
                Return Img("done")
            End Get
        End Property
        Friend ReadOnly Property favicon_1 As Icon
            Get
                Return CType(ResourceManager.GetObject("favicon_1"), Icon)
            End Get
        End Property
    End Module
End Namespace
