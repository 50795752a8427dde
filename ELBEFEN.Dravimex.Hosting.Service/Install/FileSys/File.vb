Imports ELBEFEN.Dravimex.Coms.Serialization

Namespace Install.FileSys
    ''' <summary>
    ''' A named file in a Folder tree. FullName is the path from the root folder, with "\" between
    ''' the names, and is the name an install package stores the file under.
    ''' </summary>
    Public Class File
        Implements IFileSysItem, ISerializableEx

        Protected SerializationVersion As Integer

        Private _name As String
        Private _parent As Folder
        Private _lastWriteTime As DateTime

        ' Deserialization constructor
        Protected Friend Sub New()
        End Sub

        Public Sub New(ByVal name As String)
            _name = name
            SerializationVersion = CurrentImplementationVersion
        End Sub

        Protected Overridable ReadOnly Property CurrentImplementationVersion() As Integer
            Get
                Return 1
            End Get
        End Property

        <System.ComponentModel.Category("Item Info")> _
        Public ReadOnly Property Name() As String Implements IFileSysItem.Name
            Get
                Return _name
            End Get
        End Property

        <System.ComponentModel.Category("Item Info")> _
        Public ReadOnly Property FullName() As String
            Get
                If _parent Is Nothing OrElse _parent.Parent Is Nothing Then Return _name
                Return _parent.FullName & "\" & _name
            End Get
        End Property

        <System.ComponentModel.Category("Item Info")> _
        Public Property LastWriteTime() As DateTime
            Get
                Return _lastWriteTime
            End Get
            Set(ByVal value As DateTime)
                _lastWriteTime = value
            End Set
        End Property

        ''' <summary>
        ''' Setting it moves the file into the new folder's Files; Nothing detaches it.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Property Parent() As Folder
            Get
                Return _parent
            End Get
            Set(ByVal value As Folder)
                If value Is _parent Then Return
                If value IsNot Nothing AndAlso value.Files.Contains(_name) Then
                    Throw New InvalidOperationException(String.Format("A file named '{0}' already exists.", _name))
                End If
                Dim oldParent As Folder = _parent
                If oldParent IsNot Nothing Then
                    oldParent.Files.InternalRemove(Me)
                End If
                _parent = value
                If value IsNot Nothing Then
                    value.Files.InternalAdd(Me)
                End If
                OnParentChanged()
                If oldParent IsNot Nothing Then oldParent.InternalOnChanged()
                OnChanged()
            End Set
        End Property

        Private ReadOnly Property IFileSysItem_Parent() As IFileSysItem Implements IFileSysItem.Parent
            Get
                Return _parent
            End Get
        End Property

        ' True when the file lies anywhere in folder's tree.
        Friend Function IsChildOfFolder(ByVal folder As Folder) As Boolean
            Return _parent IsNot Nothing AndAlso _parent.IsChildOf(folder)
        End Function

        ' Used while a folder reads its children back, so no change events are raised.
        Friend Sub AttachDeserialized(ByVal parent As Folder)
            _parent = parent
            parent.Files.InternalAdd(Me)
        End Sub

        Protected Overridable Sub OnParentChanged()
        End Sub

        Protected Sub OnChanged()
            If _parent IsNot Nothing Then _parent.InternalOnChanged()
        End Sub

        Public Overrides Function ToString() As String
            Return _name
        End Function

#Region " Serialization "

        Private Sub Serialize(ByVal writer As SerializationWriter, ByVal state As Object) Implements ISerializableEx.Serialize
            OnSerialize(writer)
        End Sub

        Private Sub Deserialize(ByVal reader As SerializationReader, ByVal state As Object) Implements ISerializableEx.Deserialize
            OnDeserialize(reader)
            If state IsNot Folder.ChildState Then OnDeserialized()
        End Sub

        ''' <summary>
        ''' The field order here must match OnDeserialize.
        ''' </summary>
        Protected Overridable Sub OnSerialize(ByVal writer As ISerializationWriter)
            writer.WritePositiveInteger(SerializationVersion)
            writer.WriteString(_name)
            writer.WriteDateTime(_lastWriteTime)
        End Sub

        Protected Overridable Sub OnDeserialize(ByVal reader As ISerializationReader)
            SerializationVersion = reader.ReadPositiveInteger()
            _name = reader.ReadString()
            _lastWriteTime = reader.ReadDateTime()
        End Sub

        ''' <summary>
        ''' Called once the whole tree is read back, so overrides can consult their parents.
        ''' </summary>
        Protected Friend Overridable Sub OnDeserialized()
        End Sub

#End Region

    End Class
End Namespace
