Imports System.Drawing

Namespace My.Resources

    ''' <summary>
    ''' The ribbon's images, embedded from Resources\*.png (blank placeholders).
    ''' </summary>
    <HideModuleName()>
    Friend Module Resources

        ''' <summary>
        ''' Each call opens the embedded resource "MarketValues.&lt;name&gt;.png" and decodes a new
        ''' Bitmap. A name with no such resource gives a Nothing stream, and the Bitmap constructor
        ''' then throws.
        ''' </summary>
        Private Function Image(name As String) As Bitmap
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("MarketValues." & name & ".png"))
        End Function

        ''' <summary>
        ''' Every Get builds a fresh Bitmap rather than caching one, so each read decodes the image
        ''' again and hands the caller its own object.
        ''' </summary>
        Friend ReadOnly Property Add As Bitmap
            Get
                Return Image("Add")
            End Get
        End Property

        Friend ReadOnly Property Info As Bitmap
            Get
                Return Image("Info")
            End Get
        End Property

        Friend ReadOnly Property Help As Bitmap
            Get
                Return Image("Help")
            End Get
        End Property

        ''' <summary>
        ''' Each property passes a fixed name that must match the embedded file's name exactly, case
        ''' included, since manifest resource lookup is case-sensitive.
        ''' </summary>
        Friend ReadOnly Property DownloadOne As Bitmap
            Get
                Return Image("DownloadOne")
            End Get
        End Property

        Friend ReadOnly Property DownloadAll As Bitmap
            Get
                Return Image("DownloadAll")
            End Get
        End Property

        Friend ReadOnly Property DownloadSelected As Bitmap
            Get
                Return Image("DownloadSelected")
            End Get
        End Property

        Friend ReadOnly Property DownloadProvider As Bitmap
            Get
                Return Image("DownloadProvider")
            End Get
        End Property

    End Module

End Namespace
