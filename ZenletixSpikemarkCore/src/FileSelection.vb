Imports System.IO

''' <summary>
''' A component that represents a file to be used by the system.  It can be used to be bound to a GUI element to represent the file, can be sourced from a profile, and will be a member of the show file
''' </summary>
''' <remarks></remarks>
Public Class FileSelection
	Inherits PersistableComponent

	''' <summary>
	''' Specifies a user-supplied delegate to do some sort of validation on the file name (besides the extension)
	''' </summary>
	''' <param name="fileName"></param>
	''' <returns></returns>
	Public Delegate Function ValidateFileNameDelegate(fileName As String) As Boolean
	''' <summary>
	''' When set, this replaces every default check, including the empty-name and file-existence
	''' rules.
	''' </summary>
	Private _validateFileName As ValidateFileNameDelegate

	Private _fileName As String
	Private _allowedExtensions As String()


	''' <summary>
	''' Gets/Sets the filename of the file
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property FileName() As String
		Get
			Return Me._fileName
		End Get
		Set(ByVal Value As String)
			' VB string inequality treats Nothing and "" as equal, so switching between them
			' neither dirties nor notifies.
			If _fileName <> Value Then
				Me._fileName = Value
				Me.IsDirty = True
				Me.NotifyPropertyChanged()
			End If
		End Set
	End Property

	''' <summary>
	''' Array of file extensions that can be used for the FileSelection
	''' </summary>
	Public ReadOnly Property AllowedExtensions() As String()
		Get
			Return Me._allowedExtensions
		End Get
	End Property

	''' <summary>
	''' Initializes the FileSelection with the specified file name
	''' </summary>
	''' <param name="fileName"></param>
	Public Sub New(ByVal fileName As String, allowedExtensions As String(), Optional validate As ValidateFileNameDelegate = Nothing)
		' Assigns the field directly, so the initial name does not mark the component dirty or
		' raise a notification.
		Me._fileName = fileName
		Me._allowedExtensions = allowedExtensions
		Me._validateFileName = validate
	End Sub

	Public Function ValidateFileName() As Boolean
		If Me._validateFileName IsNot Nothing Then
			Return _validateFileName(Me._fileName)
		Else

			' An empty or unset name counts as valid, meaning no file is chosen.
			If String.IsNullOrEmpty(Me._fileName) Then
				Return True
			End If

			' If not set, then default logic is necessary: 
			' File must exist
			If Not File.Exists(Me.FileName) Then
				Return False
			End If

			'' File must be of specified extension
			Dim ext As String = Path.GetExtension(Me._fileName)
			' GetExtension keeps the leading dot, so "show.xml" gives ".xml" and the allowed
			' entries must include the dot. Matching ignores case. AllowedExtensions must be
			' non-Nothing on this path.
			If String.IsNullOrEmpty(ext) Then
				Return False
			End If

			If Me._allowedExtensions.Any(Function(a) a.Equals(ext, StringComparison.OrdinalIgnoreCase)) Then
				Return True
			Else
				Return False
			End If
		End If
	End Function
End Class
