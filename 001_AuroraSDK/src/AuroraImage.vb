' Wraps a Valvivio.ValvivioImage for WinForms binding and passes on its PropertyChanged events
' under the same names when this class has a matching public property. Delete, Edit and
' SetAsDefault each accept only images owned by a Valvivio.Person. When the thread's principal is
' an AuroraUser, they run their change between StartBaseClassOperation and EndBaseClassOperation
' and call the end step before rethrowing any caught exception. SaveCopyOfImage writes the image
' to a file named after its owner. Equality goes by image ID, against another wrapper, a raw image
' or a Guid, and Dispose detaches the handler and drops the wrapped image.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO

''' <summary>
''' Implements INotifyPropertyChanged, to allow for Winforms databinding. If PropertyChanged 
''' is triggered, that means that the aura Image database has been updated to the latest changes.
''' </summary>

Public Class AuroraImage
    Implements INotifyPropertyChanged, IEquatable(Of AuroraImage), IEquatable(Of Guid), IDisposable

#Region "Private variables"

    ''' <summary>
    ''' Wrapped image, set by the constructor and cleared by Dispose; once cleared, Image returns
    ''' Nothing and Extension returns an empty string.
    ''' </summary>
    Private _keyscanImage As Valvivio.ValvivioImage
    ''' <summary>
    ''' Set by Delete and Edit, and by SetAsDefault only on its Person path, before the wrapped
    ''' image is changed.
    ''' </summary>
    Private _wasModified As Boolean

#End Region

#Region "Public Properties"

    Public ReadOnly Property ID() As Guid
        Get
            Return _keyscanImage.ID
        End Get
    End Property

    Public ReadOnly Property Image() As Byte()
        Get
            AuroraUser.CheckThreadUser()
            If _keyscanImage Is Nothing Then
                Return Nothing
            Else
                Return _keyscanImage.Image
            End If
        End Get
    End Property

    Public ReadOnly Property Extension() As String
        Get
            If _keyscanImage Is Nothing Then
                Return String.Empty
            Else
                ' Enum member name of the stored extension, the same text SaveCopyOfImage puts
                ' after the dot.
                Return _keyscanImage.Extension.ToString
            End If
        End Get
    End Property

    ''' <summary>
    ''' Whether the image object itself was modified. Does not determine whether the image is the owner's default one.
    ''' </summary>
    Private ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property

#End Region

#Region "Public Methods"

    Protected Friend Sub New(ByVal keyscanImage As Valvivio.ValvivioImage)
        AuroraUser.CheckThreadUser()
        _keyscanImage = keyscanImage
        ' Subscribes so that changes on the wrapped image, including those made by Edit, reach
        ' bound controls until Dispose removes the handler.
        AddHandler _keyscanImage.PropertyChanged, AddressOf Me.KeyscanImagePropertyChanged
    End Sub

    Protected Friend Function GetValvivioImage() As Valvivio.ValvivioImage
        Return _keyscanImage
    End Function

    Public Sub Delete()
        AuroraUser.CheckThreadUser()
        ' Owner checks run first: an owner that is a Device subclass and any other non-Person
        ' owner are refused with different messages, so only Person images go on.
        If _keyscanImage.Parent.GetType.IsSubclassOf(GetType(Valvivio.Device)) Then
            Throw New InvalidOperationException("You cannot delete device photos.")
        ElseIf Not TypeOf _keyscanImage.Parent Is Valvivio.Person Then
            Throw New InvalidOperationException("You cannot delete photos for this type.")
        End If
        If _keyscanImage IsNot Nothing Then
            _wasModified = True
            ' The start and end calls apply only when the thread principal is an AuroraUser;
            ' otherwise the removal runs without them.
            Dim auser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If auser IsNot Nothing Then
                auser.StartBaseClassOperation()
            End If
            ' The exception is held rather than left to propagate, so EndBaseClassOperation in
            ' Finally runs before it is thrown again, keeping each start call paired with an end
            ' call.
            Dim caughtEx As Exception = Nothing
            Try
                If TypeOf _keyscanImage.Parent Is Valvivio.Person Then
                    ' Removing the image from the owner's Photos collection is the whole deletion;
                    ' the wrapper itself stays alive until it is disposed.
                    CType(_keyscanImage.Parent, Valvivio.Person).Photos.Remove(_keyscanImage)
                ElseIf _keyscanImage.Parent.GetType.IsSubclassOf(GetType(Valvivio.Device)) Then
                    Throw New InvalidOperationException("You cannot delete device photos.")
                Else
                    Throw New InvalidOperationException("You cannot delete photos for this type.")
                End If
            Catch ex As Exception
                caughtEx = ex
            Finally
                If auser IsNot Nothing Then
                    auser.EndBaseClassOperation()
                End If
                If caughtEx IsNot Nothing Then
                    Throw caughtEx
                End If
            End Try
        End If
    End Sub

    Public Sub Edit(ByVal newContent() As Byte, newExtension As Enums.ImageExtension)
        AuroraUser.CheckThreadUser()
        If _keyscanImage.Parent.GetType.IsSubclassOf(GetType(Valvivio.Device)) Then
            Throw New InvalidOperationException("You cannot edit device photos.")
        ElseIf Not TypeOf _keyscanImage.Parent Is Valvivio.Person Then
            Throw New InvalidOperationException("You cannot edit photos for this type.")
        End If
        ' Content is checked before any state changes, so invalid bytes leave the image and
        ' _wasModified untouched.
        If Not Valvivio.ValvivioImage.IsContentValid(newContent) Then
            Throw New ArgumentException("Please provide valid image data", "newContent")
        End If
        If _keyscanImage IsNot Nothing Then
            _wasModified = True
            ' The bytes are resized for the requested extension before they are stored.
            newContent = Valvivio.ValvivioImage.ResizeImage(newContent, newExtension)
            Dim previousExtension = _keyscanImage.Extension
            Dim auser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If auser IsNot Nothing Then
                auser.StartBaseClassOperation()
            End If
            Dim caughtEx As Exception = Nothing
            Try
                If TypeOf _keyscanImage.Parent Is Valvivio.Person Then
                    ' Extension is set before the bytes, and any event the wrapped image raises
                    ' for either is passed on by KeyscanImagePropertyChanged because both names
                    ' are public properties here.
                    _keyscanImage.Extension = newExtension
                    _keyscanImage.Image = newContent
                ElseIf _keyscanImage.Parent.GetType.IsSubclassOf(GetType(Valvivio.Device)) Then
                    Throw New InvalidOperationException("You cannot edit device photos.")
                Else
                    Throw New InvalidOperationException("You cannot edit photos for this type.")
                End If
            Catch ex As Exception
                caughtEx = ex
            Finally
                If auser IsNot Nothing Then
                    auser.EndBaseClassOperation()
                End If
                If caughtEx IsNot Nothing Then
                    Throw caughtEx
                End If
            End Try
        End If
    End Sub

    Public Sub SetAsDefault()
        AuroraUser.CheckThreadUser()
        If _keyscanImage.Parent.GetType.IsSubclassOf(GetType(Valvivio.Device)) Then
            Throw New InvalidOperationException("You cannot set the default photo for devices.")
        ElseIf Not TypeOf _keyscanImage.Parent Is Valvivio.Person Then
            Throw New InvalidOperationException("You cannot set the default photo for this type.")
        End If
        If _keyscanImage IsNot Nothing Then
            Dim auser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If auser IsNot Nothing Then
                auser.StartBaseClassOperation()
            End If
            Dim caughtEx As Exception = Nothing
            Try
                If TypeOf _keyscanImage.Parent Is Valvivio.Person Then
                    _wasModified = True
                    ' The flag is set only here, on the Person path, so a refused owner type
                    ' leaves it untouched; the owner's DefaultPhoto then points at the wrapped
                    ' image itself.
                    CType(_keyscanImage.Parent, Valvivio.Person).DefaultPhoto = _keyscanImage
                ElseIf _keyscanImage.Parent.GetType.IsSubclassOf(GetType(Valvivio.Device)) Then
                    Throw New InvalidOperationException("You cannot set the default photo for devices.")
                Else
                    Throw New InvalidOperationException("You cannot set the default photo for this type.")
                End If
            Catch ex As Exception
                caughtEx = ex
            Finally
                If auser IsNot Nothing Then
                    auser.EndBaseClassOperation()
                End If
                If caughtEx IsNot Nothing Then
                    Throw caughtEx
                End If
            End Try
        End If
    End Sub

    Public Sub SaveCopyOfImage(ByVal directory As String)
        ' Missing or empty content is refused before the owner and directory checks run.
        If _keyscanImage Is Nothing OrElse _keyscanImage.Image Is Nothing OrElse _keyscanImage.Image.Length = 0 Then
            Throw New InvalidOperationException("There is no image content to save")
        End If
        If Not TypeOf _keyscanImage.Parent Is Valvivio.Person Then
            Throw New InvalidOperationException("You can only save Person images")
        End If
        If String.IsNullOrEmpty(directory) OrElse Not IO.Directory.Exists(directory) Then
            Throw New ArgumentException("Please provide a valid directory", "directory")
        End If
        ' The file name is GivenName_Surname, or GivenName_MiddleName_Surname when a middle name
        ' is present.
        Dim imageName As String
        If TypeOf _keyscanImage.Parent Is Valvivio.Person Then
            If String.IsNullOrEmpty(CType(_keyscanImage.Parent, Valvivio.Person).MiddleName) Then
                imageName = String.Format("{0}_{1}", CType(_keyscanImage.Parent, Valvivio.Person).GivenName, _
                                          CType(_keyscanImage.Parent, Valvivio.Person).Surname)
            Else
                imageName = String.Format("{0}_{1}_{2}", CType(_keyscanImage.Parent, Valvivio.Person).GivenName, _
                                          CType(_keyscanImage.Parent, Valvivio.Person).MiddleName, _
                                          CType(_keyscanImage.Parent, Valvivio.Person).Surname)
            End If
        Else
            imageName = "AuroraImage"
        End If
        Dim filePath As String = String.Format("{0}/{1}.{2}", directory, imageName, _keyscanImage.Extension.ToString)
        ' Probes for a free name by appending a counter: if name.ext exists, name(1).ext is tried
        ' next, then name(2).ext, and so on until no file has that path.
        Dim i As Integer = 1
        While IO.File.Exists(filePath)
            filePath = String.Format("{0}/{1}({3}).{2}", directory, imageName, _keyscanImage.Extension.ToString, i)
            i += 1
        End While

        If _keyscanImage IsNot Nothing AndAlso _keyscanImage.Image IsNot Nothing AndAlso _keyscanImage.Image.Length > 0 Then
            ' The bytes are decoded into a Bitmap and written by Bitmap.Save, so the file comes
            ' from the decoded image rather than a byte-for-byte copy of the stored content.
            Using stream As New MemoryStream(_keyscanImage.Image)
                Dim bitmap As New Bitmap(stream)
                bitmap.Save(filePath)
            End Using
        End If
    End Sub

#End Region

#Region "Event Subscriber Methods"

    Private Sub KeyscanImagePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' TypeDescriptor lists public properties only, so names such as ID, Image and Extension
        ' are passed on, while WasModified and names with no property here are dropped.
        If TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub

#End Region

#Region "Implements INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Implements IEquatable(Of AuroraImage), IEquatable(Of Guid)"

    ''' <summary>
    ''' Equality is by ID only; the image bytes and extension are not compared.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As AuroraImage) As Boolean _
    Implements IEquatable(Of AuroraImage).Equals
        If other Is Nothing Then
            Return False
        Else
            Return ID.Equals(other.ID)
        End If
    End Function

    ''' <summary>
    ''' Lets a wrapper be matched directly against a bare image ID.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As Guid) As Boolean _
    Implements IEquatable(Of Guid).Equals
        Return ID.Equals(other)
    End Function

#End Region

#Region "Overrides Equals method from object"

    ''' <summary>
    ''' Null and unrelated types give False; another wrapper or a raw ValvivioImage is compared by
    ''' ID.
    ''' </summary>
    Public Overloads Overrides Function Equals(ByVal other As Object) As Boolean
        If other Is Nothing Then
            Return False
        ElseIf Not TypeOf other Is AuroraImage AndAlso _
        Not TypeOf other Is Valvivio.ValvivioImage Then
            Return False
        ElseIf TypeOf other Is AuroraImage Then
            Return ID.Equals(CType(other, AuroraImage).ID)
        Else
            ' A raw ValvivioImage with the same ID counts as equal to its wrapper.
            Return ID.Equals(CType(other, Valvivio.ValvivioImage).ID)
        End If
    End Function

#End Region

#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The detach runs only once; a second Dispose finds disposedValue set and does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If _keyscanImage IsNot Nothing Then
                    ' The handler is removed before the reference is dropped, so the wrapped image
                    ' stops calling into this wrapper.
                    RemoveHandler _keyscanImage.PropertyChanged, AddressOf Me.KeyscanImagePropertyChanged
                    _keyscanImage = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
