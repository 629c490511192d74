Imports PostSharp.Serialization

Namespace Auth.Permissions
    ''' <summary>
    ''' Permission is what is used to actually control the permissions
    ''' of an object. There are two types of permissions: Universal Permission (UP)
    ''' and Object Permissions (OP). UP are added to the 'master list' so to
    ''' speak and can be used universally across any number of roles whereas
    ''' OP are strictly used to control access to certain objects within
    ''' Spikemark. Example of an UP is access to the program settings or the
    ''' licensing edit; each of those doesn't belong to anything specific
    ''' so they are simply called UP. An OP is something like editing a stage
    ''' object (top, bottom, right, left, forward, stage edit of a stage). The
    ''' Spikemark code will always link back to the object which it has to 
    ''' lookup in a separate dictionary; allowing for updates to occur whenever
    ''' there are new objects added to permissions where we won't have to
    ''' modify the role type that it hooks to.
    ''' </summary>
    <PSerializable()>
    Public Class Permission
        Implements IComparable(Of Permission)


        ''' <summary>
        ''' Name and Path have no setters and are assigned only in the constructors.
        ''' </summary>
        Private _Name As String
        Private _Path As String
        Private _Description As String

        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property Path() As String
            Get
                Return _Path
            End Get
        End Property

        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property

        ''' <summary>
        ''' Set by AddChildPermission. Setting it directly does not add the permission to, or remove
        ''' it from, any ChildPermissions list, so the two links can disagree.
        ''' </summary>
        Private _ParentPermission As Permission
        Public Property ParentPermission() As Permission
            Get
                Return _ParentPermission
            End Get
            Set(ByVal value As Permission)
                _ParentPermission = value
            End Set
        End Property

        Private _ChildPermissions As List(Of Permission)
        Public Property ChildPermissions() As List(Of Permission)
            Get
                Return _ChildPermissions
            End Get
            Set(ByVal value As List(Of Permission))
                _ChildPermissions = value
            End Set
        End Property

        ''' <summary>
        ''' Default Constructor. Takes a name, a path and a description
        ''' then initializes the ChildPermissions list and exits
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal path As String, Optional ByVal description As String = "")
            _Name = name
            _Path = path
            Me.Description = description
            Me.ChildPermissions = New List(Of Permission)
        End Sub

        ''' <summary>
        ''' Default Constructor. Takes a name and a description
        ''' then initializes the ChildPermissions list and exits
        ''' </summary>
        Public Sub New(ByVal name As String, Optional ByVal description As String = "")
            _Name = name
            ' With no parent the permission is a root, and its path is just its name.
            _Path = name
            Me.Description = description
            Me.ChildPermissions = New List(Of Permission)
        End Sub

        ''' <summary>
        ''' Default Constructor. Takes a name and a description. Also
        ''' adds the new permission into the child permission list of
        ''' the parent permission provided
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal parent As Permission, Optional ByVal description As String = "")
            _Name = name
            ' The path is fixed from the parent's path at this moment. For example, parent "Show"
            ' and name "Save" give "Show.Save". A Nothing parent throws here.
            _Path = $"{parent.Path}.{name}"
            Me.Description = description
            Me.ChildPermissions = New List(Of Permission)
            ' Registration comes last, so the parent only ever receives a child whose fields and
            ' child list are already set.
            parent.AddChildPermission(Me)
        End Sub

        ''' <summary>
        ''' Adds a child permission to the list and sets it's parent permission
        ''' </summary>
        Public Sub AddChildPermission(ByVal childPermission As Permission)
            ' There is no duplicate check, so adding the same child twice lists it twice. The
            ' child's Path is left as it was, so it follows the parent's path only when the child
            ' was built with the parent constructor.
            childPermission.ParentPermission = Me
            Me.ChildPermissions.Add(childPermission)
        End Sub

        Public Overrides Function ToString() As String
            ' This returns only the name, so permissions with the same name under different
            ' parents print alike.
            Return Me.Name
        End Function

        Public Function CompareTo(other As Permission) As Integer _
            Implements IComparable(Of Permission).CompareTo

            ' Orders by path using the current culture's string comparison. A parent sorts before
            ' its descendants because its path is their prefix, e.g. "Show" before "Show.Save". A
            ' Nothing other, or a Nothing path, throws.
            Return Path.CompareTo(other.Path)
        End Function

    End Class
End Namespace
