Imports Microsoft.Win32
Imports System.IO

Namespace Persistence
Public Class RegistryPersister
    Implements IRegistryPersister

    ''' <summary>
    ''' Initializes the base registry key.
    '''
    ''' </summary>
    ''' <param name="registryLocation">
    ''' This is only the location within the Spikemark subdirectory of
    ''' the software subtree.
    ''' </param>
    Public Sub New(registryLocation As String)

        ' For example, "Cues" gives Software\Spikemark\Cues under HKEY_CURRENT_USER. An empty
        ' location uses Software\Spikemark itself.
        Me.RegistryLocation = Path.Combine("Software", "Spikemark", registryLocation)
        ' CreateSubKey opens the key if it exists, or creates it. The key stays open for the life
        ' of this object.
        Me.RegistryKey = Registry.CurrentUser.CreateSubKey(Me.RegistryLocation)
        Me.EditingEnabled = True

    End Sub
    Public Sub New()

        Me.New("")

    End Sub

    ''' <summary>
    ''' The path inside of the Spikemark key in the Registry
    ''' </summary>
    Public Property RegistryLocation() As String Implements IRegistryPersister.RegistryLocation

    ''' <summary>
    ''' The Registry Key that will be used for reading and writing.
    ''' </summary>
    Public Property RegistryKey() As RegistryKey

    ''' <summary>
    ''' Indicates whether editing is enable or not.
    ''' </summary>
    Public Property EditingEnabled As Boolean Implements IRegistryPersister.EditingEnabled

    ''' <summary>
    ''' Saves a setting to the registry.
    ''' </summary>
    Public Sub SaveValue(key As String, value As String) Implements IRegistryPersister.SaveValue
        ' While editing is disabled, saves are ignored silently. Loads still work.
        If Me.EditingEnabled Then
            If value Is Nothing Then
                ' Passing Nothing removes the setting instead of storing an empty value.
                RegistryKey.DeleteValue(key, False)
            Else
                RegistryKey.SetValue(key, value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads and returns a setting from the registry.
    ''' </summary>
    Public Function LoadValue(key As String) As String Implements IRegistryPersister.LoadValue
        ' A missing value comes back as Nothing.
        Return CStr(RegistryKey.GetValue(key))
    End Function

End Class
End Namespace
