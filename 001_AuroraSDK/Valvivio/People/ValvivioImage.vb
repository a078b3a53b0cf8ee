Imports System.IO

''' <summary>
''' A photo of a person (a row of person_photo). Content is checked and resized with
''' System.Drawing: an image larger than MaxSide pixels either way is scaled down to fit.
''' </summary>
Public Class ValvivioImage
    Inherits PersonChild

    ''' <summary>The largest width or height a stored photo keeps.</summary>
    Public Const MaxSide As Integer = 640

    ''' <summary>
    ''' The Person given to either constructor, exposed as Object through Parent.
    ''' </summary>
    Private ReadOnly _parent As Object

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "person_photo"
        End Get
    End Property

    ''' <summary>
    ''' Builds the row of a new photo from the given values; the bytes are stored as passed, so any
    ''' decoding check or resize must happen before this, as PersonPhotos.Create does when asked.
    ''' </summary>
    Friend Sub New(parent As Person, content As Byte(), imageType As Enums.ImageType, extension As Enums.ImageExtension)
        MyBase.New()
        _parent = parent
        Row("person_id") = parent.ID
        Row("image") = content
        ' Both enums are stored as integers and cast back in ImageType and Extension.
        Row("image_type") = CInt(imageType)
        Row("extension") = CInt(extension)
    End Sub

    ''' <summary>
    ''' Wraps a row already read from person_photo, as PersonPhotos loads them.
    ''' </summary>
    Friend Sub New(parent As Person, row As DataRow)
        MyBase.New(row)
        _parent = parent
    End Sub

    ''' <summary>The owner of the image.</summary>
    Public ReadOnly Property Parent As Object
        Get
            Return _parent
        End Get
    End Property

    Public Property Image As Byte()
        Get
            Return GetValue(Of Byte())("image")
        End Get
        Set(value As Byte())
            SetValue("image", value)
        End Set
    End Property

    Public Property Extension As Enums.ImageExtension
        Get
            Return CType(GetValue(Of Integer)("extension"), Enums.ImageExtension)
        End Get
        Set(value As Enums.ImageExtension)
            ' Changing the extension does not re-encode Image; the bytes keep whatever format they
            ' were written in.
            SetValue("extension", CInt(value), NameOf(Extension))
        End Set
    End Property

    Public ReadOnly Property ImageType As Enums.ImageType
        Get
            Return CType(GetValue(Of Integer)("image_type"), Enums.ImageType)
        End Get
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        ' Reuses IsContentValid, so null, empty or undecodable bytes become a validation error
        ' under Image rather than an exception.
        If Not IsContentValid(Image) Then errors.Add(New ValvivioValidationError(Me, "The photo is not a valid image.", NameOf(Image)))
    End Sub

    ''' <summary>True when the bytes decode as an image.</summary>
    Public Shared Function IsContentValid(content As Byte()) As Boolean
        ' Null and zero-length arrays are rejected before a stream is built over them.
        If content Is Nothing OrElse content.Length = 0 Then Return False
        Try
            ' The stream stays open for as long as the decoded image exists, because
            ' System.Drawing may read from it lazily; both are disposed on leaving.
            Using stream As New MemoryStream(content), img = Drawing.Image.FromStream(stream)
                Return img.Width > 0 AndAlso img.Height > 0
            End Using
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OutOfMemoryException OrElse TypeOf ex Is Runtime.InteropServices.ExternalException
            Return False
        End Try
    End Function

    ''' <summary>The image scaled down to MaxSide if larger, encoded for the extension (PNG where no encoder exists).</summary>
    Public Shared Function ResizeImage(content As Byte(), extension As Enums.ImageExtension) As Byte()
        ' Checking first turns undecodable input into an ArgumentException that names content,
        ' instead of a System.Drawing error.
        If Not IsContentValid(content) Then Throw New ArgumentException("Please provide valid image data", NameOf(content))
        Using stream As New MemoryStream(content), img = Drawing.Image.FromStream(stream)
            ' The longer side sets the factor: 1280x960 gives 640/1280 = 0.5 and 640x480. For
            ' 300x200, 640/300 is above 1, so Min keeps 1.0 and the size is unchanged, though the
            ' image is still redrawn and re-encoded.
            Dim scale = Math.Min(1.0, MaxSide / Math.Max(img.Width, img.Height))
            ' The floor of 1 keeps very thin images drawable: 3000x2 scales by about 0.213, so the
            ' height of about 0.43 rounds to 0 and is raised to 1.
            Dim width = Math.Max(1, CInt(img.Width * scale)), height = Math.Max(1, CInt(img.Height * scale))
            Using bmp As New Drawing.Bitmap(width, height), g = Drawing.Graphics.FromImage(bmp), result As New MemoryStream()
                g.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(img, 0, 0, width, height)
                ' The output format follows the extension, so the stored bytes match the extension
                ' saved beside them.
                bmp.Save(result, FormatOf(extension))
                Return result.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Several spellings share one encoder; png and every extension not listed fall through to PNG.
    ''' </summary>
    Private Shared Function FormatOf(extension As Enums.ImageExtension) As Drawing.Imaging.ImageFormat
        Select Case extension
            Case Enums.ImageExtension.jpg, Enums.ImageExtension.jpeg, Enums.ImageExtension.jpe
                Return Drawing.Imaging.ImageFormat.Jpeg
            Case Enums.ImageExtension.bmp
                Return Drawing.Imaging.ImageFormat.Bmp
            Case Enums.ImageExtension.gif
                Return Drawing.Imaging.ImageFormat.Gif
            Case Enums.ImageExtension.tif, Enums.ImageExtension.tiff
                Return Drawing.Imaging.ImageFormat.Tiff
            Case Else
                Return Drawing.Imaging.ImageFormat.Png
        End Select
    End Function

End Class

''' <summary>A person's photos.</summary>
Public Class PersonPhotos
    Inherits ChildList(Of ValvivioImage)

    Private ReadOnly _person As Person

    Friend Sub New(person As Person)
        ' The base list receives the query as a function; rows come oldest last_update first, and
        ' each photo is bound to this person.
        MyBase.New(Function() From r As DataRow In Db.Table("SELECT * FROM person_photo WHERE person_id = @p0 ORDER BY last_update", person.ID).Rows
                              Select New ValvivioImage(person, r))
        _person = person
    End Sub

    ''' <summary>Adds a photo; with checkContent the content must be an image and is resized first.</summary>
    Public Function Create(content As Byte(), imageType As Enums.ImageType, extension As Enums.ImageExtension, checkContent As Boolean) As ValvivioImage
        ' With checkContent False the bytes are kept unchanged, and only Validate will report them
        ' if they do not decode.
        If checkContent Then content = ValvivioImage.ResizeImage(content, extension)
        Dim photo As New ValvivioImage(_person, content, imageType, extension)
        ' The photo only joins the list here; nothing is written to the store.
        Add(photo)
        Return photo
    End Function

End Class
