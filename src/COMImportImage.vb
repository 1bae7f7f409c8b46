' Exposes the image importer to COM clients. The class re-declares the loader's results and the
' ImageType property, and each one forwards to the base. ImportImage is the entry point: a client
' calls it with a path first, then reads the width, height, pixel format and byte buffers that
' call filled.
Imports BrabeZa.ImportImage
<ComClass("0738424F-AA0B-4E98-892D-0E7581901538", "A8D33890-4FBC-4B20-AF7C-41C65D12E37F", "ABB525D9-5E64-41F5-8917-195B2E89BD4F")> _
Public Class ComImportImage
    Inherits ImportImage

    ''' <summary>
    ''' These constants repeat the class, interface and events GUIDs given to the ComClass attribute
    ''' above.
    ''' </summary>
    Public Const ClassId As String = "0738424F-AA0B-4E98-892D-0E7581901538"
    Public Const InterfaceId As String = "A8D33890-4FBC-4B20-AF7C-41C65D12E37F"
    Public Const EventsId As String = "ABB525D9-5E64-41F5-8917-195B2E89BD4F"

    ''' <summary>
    ''' COM creation needs a public constructor that takes no parameters.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property ImageWidth() As Integer
        Get
            Return MyBase.ImageWidth
        End Get
    End Property

    Public Overrides ReadOnly Property ImageHeight() As Integer
        Get
            Return MyBase.ImageHeight
        End Get
    End Property

    Public Overrides ReadOnly Property FillBytes() As Byte()
        Get
            Return MyBase.FillBytes
        End Get
    End Property

    Public Overrides ReadOnly Property KeyBytes() As Byte()
        Get
            Return MyBase.KeyBytes
        End Get
    End Property

    Public Overrides ReadOnly Property ImagePixelFormat() As eImagePixelFormat
        Get
            Return MyBase.ImagePixelFormat
        End Get
    End Property


    Public Overrides Property ImageType() As eImageType
        Get
            Return MyBase.ImageType
        End Get
        Set(ByVal Value As eImageType)
            MyBase.ImageType = Value
        End Set
    End Property

    ''' <summary>
    ''' Passes on the loader's status, 1 on success or 0 after any exception, boxed as Object for
    ''' COM callers.
    ''' </summary>
    Public Function ImportImage(ByVal Filename As String) As Object
        'Fill = 1, Key 2
        Return MyBase.GetImageByts(Filename)
    End Function


End Class
