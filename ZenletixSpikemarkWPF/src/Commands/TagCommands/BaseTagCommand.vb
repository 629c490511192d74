' Abstract secured command that keeps the selected-tag provider for tag commands and is excluded
' from PostSharp logging.
Imports PostSharp.Patterns.Diagnostics

Namespace Commands.TagCommands
<Log(AttributeExclude:=True)>
Public MustInherit Class BaseTagCommand
	Inherits SecuredCommand

	Protected ReadOnly _tagProvider As ViewModels.ISelectedTagProvider

	Sub New(tagProvider As ViewModels.ISelectedTagProvider)
		_tagProvider = tagProvider
	End Sub
End Class
End Namespace
