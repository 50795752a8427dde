Imports ELBEFEN.Dravimex.Coms.Serialization

Namespace Install.FileSys
    ''' <summary>
    ''' A named folder holding child folders and files, each list kept sorted by name (ignoring
    ''' case). The root folder is the one without a parent; paths given to GetFolder and GetFile
    ''' are relative to the folder they are called on and may use "\" or "/".
    ''' </summary>
    Public Class Folder
        Implements IFileSysItem, ISerializableEx

        ' Passed as the state when a folder reads its children, so only the root of a read calls
        ' OnDeserialized, once the whole tree is back.
        Friend Shared ReadOnly ChildState As New Object

        Public Event Changed As EventHandler

        Protected SerializationVersion As Integer

        Private _name As String
        Private _parent As Folder
        Private _folders As FileSysItemCollection(Of Folder)
        Private _files As FileSysItemCollection(Of File)

        Public Sub New()
            Me.New(Nothing)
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

        ''' <summary>
        ''' The path from the root folder, without the root's own name; empty for the root.
        ''' </summary>
        <System.ComponentModel.Category("Item Info")> _
        Public ReadOnly Property FullName() As String
            Get
                If _parent Is Nothing Then Return String.Empty
                If _parent._parent Is Nothing Then Return _name
                Return _parent.FullName & "\" & _name
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property Folders() As FileSysItemCollection(Of Folder)
            Get
                If _folders Is Nothing Then _folders = New FileSysItemCollection(Of Folder)
                Return _folders
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property Files() As FileSysItemCollection(Of File)
            Get
                If _files Is Nothing Then _files = New FileSysItemCollection(Of File)
                Return _files
            End Get
        End Property

        ''' <summary>
        ''' Setting it moves the folder into the new parent's Folders; Nothing detaches it. A folder
        ''' cannot be moved below itself.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Property Parent() As Folder
            Get
                Return _parent
            End Get
            Set(ByVal value As Folder)
                If value Is _parent Then Return
                If value IsNot Nothing Then
                    If value.IsChildOf(Me) Then Throw New InvalidOperationException("A folder cannot be moved into itself.")
                    If value.Folders.Contains(_name) Then Throw New InvalidOperationException(String.Format("A folder named '{0}' already exists.", _name))
                End If
                Dim oldParent As Folder = _parent
                If oldParent IsNot Nothing Then
                    oldParent.Folders.InternalRemove(Me)
                End If
                _parent = value
                If value IsNot Nothing Then
                    value.Folders.InternalAdd(Me)
                End If
                OnParentChanged()
                If oldParent IsNot Nothing Then oldParent.OnChanged()
                OnChanged()
            End Set
        End Property

        Private ReadOnly Property IFileSysItem_Parent() As IFileSysItem Implements IFileSysItem.Parent
            Get
                Return _parent
            End Get
        End Property

        ''' <summary>
        ''' True when folder is this folder or one of its ancestors.
        ''' </summary>
        Public Function IsChildOf(ByVal folder As Folder) As Boolean
            Dim item As Folder = Me
            While item IsNot Nothing
                If item Is folder Then Return True
                item = item._parent
            End While
            Return False
        End Function

        Public Sub Rename(ByVal newName As String)
            If String.IsNullOrEmpty(newName) OrElse newName.IndexOfAny(New Char() {"\"c, "/"c}) >= 0 Then
                Throw New ArgumentException("The folder name is empty or contains slashes.")
            End If
            If String.Equals(newName, _name, StringComparison.Ordinal) Then Return
            If _parent IsNot Nothing Then
                Dim existing As Folder = _parent.Folders(newName)
                If existing IsNot Nothing AndAlso existing IsNot Me Then
                    Throw New InvalidOperationException(String.Format("A folder named '{0}' already exists.", newName))
                End If
                _parent.Folders.InternalRemove(Me)
                _name = newName
                _parent.Folders.InternalAdd(Me)
            Else
                _name = newName
            End If
            OnChanged()
        End Sub

        ''' <summary>
        ''' Returns the folder at the relative path, creating missing folders when create is set;
        ''' otherwise Nothing when one is missing.
        ''' </summary>
        Public Function GetFolder(ByVal path As String, ByVal create As Boolean) As Folder
            Dim folder As Folder = Me
            For Each part As String In SplitPath(path)
                Dim child As Folder = folder.Folders(part)
                If child Is Nothing Then
                    If Not create Then Return Nothing
                    child = folder.CreateFolder(part)
                    child.Parent = folder
                End If
                folder = child
            Next
            Return folder
        End Function

        ''' <summary>
        ''' Returns the file at the relative path, creating it and the folders to it when create is
        ''' set; otherwise Nothing when it is missing.
        ''' </summary>
        Public Function GetFile(ByVal path As String, ByVal create As Boolean) As File
            Dim parts As String() = SplitPath(path)
            If parts.Length = 0 Then Return Nothing
            Dim folder As Folder = GetFolder(String.Join("\", parts, 0, parts.Length - 1), create)
            If folder Is Nothing Then Return Nothing
            Dim name As String = parts(parts.Length - 1)
            Dim file As File = folder.Files(name)
            If file Is Nothing AndAlso create Then
                file = folder.CreateFile(name)
                file.Parent = folder
            End If
            Return file
        End Function

        Private Shared Function SplitPath(ByVal path As String) As String()
            If String.IsNullOrEmpty(path) Then Return New String() {}
            Return path.Split(New Char() {"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        ' Override these to enforce a custom type for the File and Folder children.
        Protected Overridable Function CreateFile(ByVal name As String) As File
            Return New File(name)
        End Function

        Protected Overridable Function CreateFolder(ByVal name As String) As Folder
            Return New Folder(name)
        End Function

        Protected Overridable Sub OnParentChanged()
        End Sub

        ''' <summary>
        ''' Raises Changed here and on every folder above, so a listener on the root hears of any
        ''' change in the tree.
        ''' </summary>
        Protected Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
            If _parent IsNot Nothing Then _parent.OnChanged()
        End Sub

        Friend Sub InternalOnChanged()
            OnChanged()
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
            If state IsNot ChildState Then OnDeserialized()
        End Sub

        ''' <summary>
        ''' Writes the name, then the child folders and files with their types, so derived
        ''' classes read back as themselves. OnDeserialize reads in the same order.
        ''' </summary>
        Protected Overridable Sub OnSerialize(ByVal writer As ISerializationWriter)
            writer.WritePositiveInteger(SerializationVersion)
            writer.WriteString(_name)
            writer.WritePositiveInteger(Folders.Count)
            For Each item As Folder In Folders
                writer.WriteSerializableAbstractObject(item)
            Next
            writer.WritePositiveInteger(Files.Count)
            For Each item As File In Files
                writer.WriteSerializableAbstractObject(item)
            Next
        End Sub

        Protected Overridable Sub OnDeserialize(ByVal reader As ISerializationReader)
            SerializationVersion = reader.ReadPositiveInteger()
            _name = reader.ReadString()
            Dim count As Integer = reader.ReadPositiveInteger()
            For i As Integer = 0 To count - 1
                Dim item As Folder = reader.ReadSerializableAbstractObject(Of Folder)(ChildState)
                item._parent = Me
                Folders.InternalAdd(item)
            Next
            count = reader.ReadPositiveInteger()
            For i As Integer = 0 To count - 1
                reader.ReadSerializableAbstractObject(Of File)(ChildState).AttachDeserialized(Me)
            Next
        End Sub

        ''' <summary>
        ''' Called on the root once the whole tree is read back; passes on to every child.
        ''' </summary>
        Protected Friend Overridable Sub OnDeserialized()
            For Each item As Folder In Folders
                item.OnDeserialized()
            Next
            For Each item As File In Files
                item.OnDeserialized()
            Next
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' The children of one kind of a Folder, sorted by name ignoring case. Looking up a missing
    ''' name gives Nothing.
    ''' </summary>
    Public Class FileSysItemCollection(Of T As {Class, IFileSysItem})
        Implements IEnumerable(Of T)

        Private ReadOnly _items As New List(Of T)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return _items(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As T
            Get
                Dim index As Integer = Find(name)
                If index < 0 Then Return Nothing
                Return _items(index)
            End Get
        End Property

        Public Function Contains(ByVal name As String) As Boolean
            Return Find(name) >= 0
        End Function

        Public Function IndexOf(ByVal item As T) As Integer
            Return _items.IndexOf(item)
        End Function

        Private Function Find(ByVal name As String) As Integer
            For i As Integer = 0 To _items.Count - 1
                If String.Equals(_items(i).Name, name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Friend Sub InternalAdd(ByVal item As T)
            Dim index As Integer = 0
            While index < _items.Count AndAlso String.Compare(_items(index).Name, item.Name, StringComparison.OrdinalIgnoreCase) <= 0
                index += 1
            End While
            _items.Insert(index, item)
        End Sub

        Friend Sub InternalRemove(ByVal item As T)
            _items.Remove(item)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            ' A copy, so callers may move items while looping.
            Return New List(Of T)(_items).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class
End Namespace
