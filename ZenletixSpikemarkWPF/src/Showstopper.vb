Imports System.ComponentModel
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports System.Windows.Threading
Imports System.Windows.Threading.DispatcherTimer
Imports Zenletix.SpikemarkWPF.Commands
Imports System.Runtime.InteropServices

Public Class Showstopper
	Inherits BaseComponent

	<DllImport("PIEHid", EntryPoint:="EnumeratePIE")> _
	Public Shared Function EnumeratePIE(ByVal VID As Integer, ByRef Data As Integer, ByRef Count As Integer) As Integer
	End Function
	<DllImport("PIEHid", EntryPoint:="SetupInterface")> _
	Public Shared Function SetupInterface(ByVal hnd As Integer) As Integer
	End Function
	<DllImport("PIEHid", EntryPoint:="CloseInterface")> _
	Public Shared Sub CloseInterface(ByVal hnd As Integer)
	End Sub
	<DllImport("PIEHid", EntryPoint:="ReadData")> _
	Public Shared Function ReadData(ByVal hnd As Integer, ByRef Data As Byte) As Integer
	End Function
	<DllImport("PIEHid", EntryPoint:="WriteData")> _
	Public Shared Function WriteData(ByVal hnd As Integer, ByVal Data As Integer) As Integer
	End Function
	<DllImport("PIEHid", EntryPoint:="ReadLast")> _
	Public Shared Function ReadLast(ByVal hnd As Integer, ByRef Data As Byte) As Integer
	End Function

	<DllImport("PIEHid", EntryPoint:="ClearBuffer")> _
	Public Shared Function ClearBuffer(ByVal hnd As Integer) As Integer
	End Function

	<DllImport("PIEHid", EntryPoint:="CleanupInterface")> _
	Public Shared Sub CleanupInterface(ByVal hnd As Integer)
	End Sub

	<DllImport("PIEHid", EntryPoint:="GetReadLength")> _
	Public Shared Function GetReadLength(ByVal hnd As Integer) As Integer
	End Function


	Public Structure TJSData
		Dim reportID As Byte
		Dim buttons() As Byte
		Dim UnitID As Byte
		Dim flags As Byte
	End Structure

	Public Structure TJoutData
		Dim reportID As Byte
		Dim leds() As Byte
	End Structure
	Shared _instance As Showstopper
	Private _enumerateTimer As DispatcherTimer
	Private _readTimer As DispatcherTimer
	Private _buttons As Byte

	Private _buttonState As New StopperButtonState
	Private _deviceID As Integer
	Private _readLength As Integer

	Private _isConnected As Boolean
	Public Shared ReadOnly Property Instance As Showstopper
		Get
			If _instance Is Nothing Then
				_instance = New Showstopper
			End If
			Return _instance
		End Get
	End Property
	Public Sub New()
		_enumerateTimer = New DispatcherTimer
		' TimeSpan ticks are 100 ns. 250000 ticks gives 25 ms between enumeration attempts,
		' and 100000 ticks gives 10 ms between reads.
		_enumerateTimer.Interval = New TimeSpan(250000L)
		_enumerateTimer.IsEnabled = False
		_readTimer = New DispatcherTimer
		_readTimer.Interval = New TimeSpan(100000L)
		_readTimer.IsEnabled = False
		' DispatcherTimer ticks run on the dispatcher thread, so device reads and the button
		' commands execute there.
		AddHandler _enumerateTimer.Tick, AddressOf Enumerate
		AddHandler _readTimer.Tick, AddressOf ReadData
		AddHandler _buttonState.PropertyChanged, AddressOf ButtonsChanged
	End Sub
	Public Sub StartConnecting()
		_enumerateTimer.IsEnabled = True
	End Sub
	Public Sub StopConnecting()
		_enumerateTimer.IsEnabled = False
		_readTimer.IsEnabled = False
		If IsConnected Then
			CleanupInterface(_deviceID)
			IsConnected = False
		End If
	End Sub
	Private Sub Enumerate(sender As Object, e As EventArgs)
		' Loop thru list and assign device ID if both dev ID and VID match
		' VID is always first in the four-byte array
		' get VID


		Dim data(100) As Integer ' returned data
		Dim count As Integer ' # of addresses returned
		Dim err As Integer ' the error Return code.
		Dim VID As Integer ' VID of the current entry

		Try
			' The enumeration will not proceed unless the array is made large enough.
			err = EnumeratePIE(1523, data(0), count)
			If err = 0 Then ' if enumeration successful
				'Now loop through from the 0 element to the count number of elements-1 to see if there is a match.
				For i = 0 To count - 1 Step 1
					' Entries are four integers each. Elements 0 and 2 are matched against
					' fixed values, and element 3 is the handle. The 101 element buffer holds
					' 25 entries, and when several entries match the last one wins.
					VID = data(i * 4)

					If ((data((i * 4) + 2) = 12) And ((VID = 609) Or (VID = 618))) Then
						' If the product ID matches the product ID of the Spin and the VID
						' Matches the VID of the hardware then this is the device we want.
						_deviceID = data((i * 4) + 3)
					End If
				Next i
			Else
				' an error has occurred
				Exit Sub
			End If

			' Open the interface for the intended device.                
			CloseInterface(_deviceID)
			' If no entry matched, _deviceID still holds its previous value, 0 before any
			' connection, and setup is tried with it.
			err = SetupInterface(_deviceID) 'get the error return code from this call.  
			If err = 0 Then
				' _readLength sizes every later read buffer. It must be at least 2, because
				' ReadData takes the buttons from byte 1.
				_readLength = GetReadLength(_deviceID)
				' We connected without errors there was no error
				_enumerateTimer.IsEnabled = False
				IsConnected = True
				_readTimer.IsEnabled = True
			End If
		Catch ex As DllNotFoundException ' pie dll not found
			' Both timers are stopped before the message box is shown, so it is not raised
			' again on later ticks.
			Instance.StopConnecting()
			MessageBox.Show("DLL for v1.x Showstoppers was not found in the application directory.  Older Showstoppers (pre-2008) will not work without this file.  The file name is PIEHID.dll.", "Showstopper DLL", MessageBoxButton.OK, MessageBoxImage.Exclamation)
		Catch ex As Exception
			Instance.StopConnecting()
			MessageBox.Show("There was an error loading the DLL for v1.x Showstoppers.  Older Showstoppers (pre-2008) will not work without this file.  The file name is PIEHID.DLL.  Please report this error with a copy of the log to support@vendor.example.", "Showstopper DLL", MessageBoxButton.OK, MessageBoxImage.Error)
			ActivityLog.Instance.AddLogItem(New LogItem(Me, "Exception in Enumerate method: " & ex.ToString, TraceEventType.Error))
		End Try

	End Sub


	Private Sub ReadData(sender As Object, e As EventArgs)
		Dim data(_readLength - 1) As Byte
		Dim readError As Integer
		' The native call fills the buffer starting at data(0). Byte 1 carries the button
		' bits, and byte 0 is not read.
		readError = ReadLast(_deviceID, data(0))
		If readError = 0 Then
			_buttonState.ButtonValues = data(1)
		ElseIf readError = 307 Or readError = 507 Then ' We are no longer connected to the device
			_readTimer.IsEnabled = False
			CleanupInterface(_deviceID)
			IsConnected = False
			_enumerateTimer.IsEnabled = True
		End If
	End Sub
	Private Sub ButtonsChanged(sender As Object, e As PropertyChangedEventArgs)
		' A command fires only on a press, where the bit has changed and is now set. Releases
		' and held buttons do nothing, and CanExecute is checked first. Several presses seen
		' in one read all fire, in the order Go, Stop, Next, Prev, Load.
		If _buttonState.GoButtonChanged AndAlso _buttonState.GoButton AndAlso BrararenCommands.Instance.RunCueCmd.CanExecute(Nothing) Then
			BrararenCommands.Instance.RunCueCmd.Execute(Nothing)
		End If
		If _buttonState.StopButtonChanged AndAlso _buttonState.StopButton AndAlso BrararenCommands.Instance.SoftStopCmd.CanExecute(Nothing) Then
			BrararenCommands.Instance.SoftStopCmd.Execute(Nothing)
		End If
		If _buttonState.NextButtonChanged AndAlso _buttonState.NextButton AndAlso BrararenCommands.Instance.NextCueCmd.CanExecute(Nothing) Then
			BrararenCommands.Instance.NextCueCmd.Execute(Nothing)
		End If
		If _buttonState.PrevButtonChanged AndAlso _buttonState.PrevButton AndAlso BrararenCommands.Instance.PrevCueCmd.CanExecute(Nothing) Then
			BrararenCommands.Instance.PrevCueCmd.Execute(Nothing)
		End If
		If _buttonState.LoadCueChanged AndAlso _buttonState.LoadCue AndAlso BrararenCommands.Instance.JumpToCueCmd.CanExecute(Nothing) Then
			BrararenCommands.Instance.JumpToCueCmd.Execute(Nothing)
		End If
	End Sub
	Public Property IsConnected As Boolean
		Get
			Return _isConnected
		End Get
		Private Set(value As Boolean)
			If value <> _isConnected Then
				_isConnected = value
				NotifyPropertyChanged("IsConnected")
			End If
		End Set
	End Property
End Class
''' <summary>
''' Button bits are 1 Prev, 2 Go, 4 Stop, 8 Next and 16 Load. The Changed properties compare the
''' last two readings. Example: old 2 and new 6 means Go is still held and Stop was just
''' pressed, so only StopButtonChanged is true.
''' </summary>
Friend Class StopperButtonState
	Inherits BaseComponent

	Private _oldValue As Int32
	Private _value As Int32
	''' <summary>
	''' the value of the buttons 0-31 represents combination of buttons
	''' </summary>
	''' <remarks>This returns an integer representation of the states of all the buttons
	''' which can then be inspected using the individual and changed properties</remarks>
	Public Property ButtonValues() As Integer
		Set(value As Integer)
			' The old value is shifted on every set. Repeated identical readings therefore
			' leave Changed false and raise no notification.
			_oldValue = _value
			_value = value
			If Changed Then
				NotifyPropertyChanged("ButtonValues")
			End If
		End Set
		Get
			Return _value
		End Get
	End Property

	Public ReadOnly Property Changed() As Boolean
		Get
			Return Not (_oldValue = _value)
		End Get
	End Property
	''' <summary>
	''' Whether or not the Go Button is pressed.  This is a read only property and 
	''' determined in the getter
	''' </summary>
	Public ReadOnly Property GoButton() As Boolean
		Get
			Return (_value And 2) <> 0
		End Get
	End Property
	''' <summary>
	''' Read only property that reports true if the Go Button pressed state was 
	''' changed with the last reading
	''' </summary>
	Public ReadOnly Property GoButtonChanged() As Boolean
		Get
			Return Not ((_value And 2) = (_oldValue And 2))
		End Get
	End Property

	''' <summary>
	''' Whether or not the Stop Button is pressed.  This is a read only property and 
	''' determined in the getter
	''' </summary>
	Public ReadOnly Property StopButton() As Boolean
		Get
			Return (_value And 4) <> 0
		End Get
	End Property

	''' <summary>
	''' Read only property that reports true if the Stop Button pressed state was 
	''' changed with the last reading
	''' </summary>
	Public ReadOnly Property StopButtonChanged() As Boolean
		Get
			Return Not ((_value And 4) = (_oldValue And 4))
		End Get
	End Property

	''' <summary>
	''' Whether or not the Prev Button is pressed.  This is a read only property and 
	''' determined in the getter
	''' </summary>
	Public ReadOnly Property PrevButton() As Boolean
		Get
			Return (_value And 1) <> 0
		End Get
	End Property


	''' <summary>
	''' Read only property that reports true if the Prev Button pressed state was 
	''' changed with the last reading
	''' </summary>
	Public ReadOnly Property PrevButtonChanged() As Boolean
		Get
			Return Not ((_value And 1) = (_oldValue And 1))
		End Get
	End Property
	''' <summary>
	''' Whether or not the Next Button is pressed.  This is a read only property and 
	''' determined in the getter
	''' </summary>
	Public ReadOnly Property NextButton() As Boolean
		Get
			Return (_value And 8) <> 0
		End Get
	End Property

	''' <summary>
	''' Read only property that reports true if the Next Button pressed state was 
	''' changed with the last reading
	''' </summary>
	Public ReadOnly Property NextButtonChanged() As Boolean
		Get
			Return Not ((_value And 8) = (_oldValue And 8))
		End Get
	End Property
	''' <summary>
	''' Whether or not the Load Button is pressed.  This is a read only property and 
	''' determined in the getter
	''' </summary>
	Public ReadOnly Property LoadCue() As Boolean
		Get
			Return (_value And 16) <> 0
		End Get
	End Property

	''' <summary>
	''' Read only property that reports true if the Load Button pressed state was 
	''' changed with the last reading
	''' </summary>
	Public ReadOnly Property LoadCueChanged() As Boolean
		Get
			Return Not ((_value And 16) = (_oldValue And 16))
		End Get
	End Property
End Class
