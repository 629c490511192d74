' Holds a named value whose number comes from a swappable value strategy. Value, Factor and Offset
' read and write through the current strategy. The spike forwards the strategy's change
' notifications under its own property names, so replacing the strategy also moves the handler.
' Setters mark the spike dirty and, for named spikes, write a trace log entry.
Imports System.ComponentModel
Imports ZENLETIX.Logging

Namespace Spikes
    Public Class Spike
        Inherits PersistableComponent

        Public Sub New(ByVal g As Guid)
            Me.New()
            _id = g
        End Sub

        Public Sub New()
            Me.New("", 0)
        End Sub

        Public Sub New(ByVal position As Double)
            Me.New("", position)
        End Sub

        ''' <summary>
        ''' All constructors end here; a plain SimpleValueStrategy holds the starting position and
        ''' is watched for changes.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal position As Double)
            Me._name = name
            _valueStrategy = New SimpleValueStrategy
            _valueStrategy.Value = position
            AddHandler _valueStrategy.PropertyChanged, New PropertyChangedEventHandler(AddressOf HandleStrategyPropertyChanged)

            _id = Guid.NewGuid
        End Sub

        Protected _name As String

        Private _valueStrategy As SpikeValueStrategy

        Public Overridable Property Value As Double
            Get
                Return ValueStrategy.Value
            End Get
            Set(value As Double)
                ' Only named spikes are traced. An empty or Nothing name counts as anonymous,
                ' since VB compares Nothing equal to an empty string.
                If _name <> "" Then
                    ActivityLog.LogTrace(String.Format("Spike {0}", Me.Name), String.Format("Change value from {0} to {1}", Me.ValueStrategy.Value, value))
                End If

                ' No notification is raised here. A Value notification arrives through
                ' HandleStrategyPropertyChanged if the strategy reports the change.
                Me.ValueStrategy.Value = value
                Me.IsDirty = True
            End Set
        End Property

        Public Property ValueStrategy As SpikeValueStrategy
            Get
                Return _valueStrategy
            End Get

            Set(value As SpikeValueStrategy)
                If value IsNot _valueStrategy Then
                    If _valueStrategy IsNot Nothing Then
                        ' The old strategy is detached before the new one is attached, so a
                        ' discarded strategy no longer forwards notifications to this spike.
                        RemoveHandler _valueStrategy.PropertyChanged, New PropertyChangedEventHandler(AddressOf HandleStrategyPropertyChanged)
                    End If

                    If _name <> "" Then
                        ActivityLog.LogTrace(String.Format("Spike {0}", Me.Name), String.Format("Change strategy from {0} to {1}", Me.ValueStrategy.StrategyName, value.StrategyName))
                    End If

                    _valueStrategy = value
                    AddHandler _valueStrategy.PropertyChanged, New PropertyChangedEventHandler(AddressOf HandleStrategyPropertyChanged)
                    ' Value is announced too, because a different strategy may give a different
                    ' value without raising its own change.
                    NotifyPropertyChanged("ValueStrategy")
                    NotifyPropertyChanged("Value")
                    Me.IsDirty = True
                End If
            End Set
        End Property

        Public Property Factor As Double
            Get
                Return ValueStrategy.Factor
            End Get

            Set(value As Double)
                If _name <> "" Then
                    ActivityLog.LogTrace(String.Format("Spike {0}", Me.Name), String.Format("Change factor from {0} to {1}", Me.ValueStrategy.Factor, value))
                End If

                Me.ValueStrategy.Factor = value
                Me.IsDirty = True
            End Set
        End Property

        Public Property Offset As Double
            Get
                Return ValueStrategy.Offset
            End Get

            Set(value As Double)
                If _name <> "" Then
                    ActivityLog.LogTrace(String.Format("Spike {0}", Me.Name), String.Format("Change offset from {0} to {1}", Me.ValueStrategy.Offset, value))
                End If

                Me.ValueStrategy.Offset = value
                Me.IsDirty = True
            End Set
        End Property

        ''' <summary>
        ''' True for both a Nothing name and an empty name, by VB string comparison.
        ''' </summary>
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return _name = ""
            End Get
        End Property

        Public Sub InvalidateValue()
            If Me.ValueStrategy IsNot Nothing Then
                Me.ValueStrategy.InvalidateValue()
            End If
        End Sub

        Private Sub HandleStrategyPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only these three names are forwarded; any other strategy property change is dropped.
            If e.PropertyName = "Value" Then
                NotifyPropertyChanged("Value")
            End If
            If e.PropertyName = "Factor" Then
                NotifyPropertyChanged("Factor")
            End If
            If e.PropertyName = "Offset" Then
                NotifyPropertyChanged("Offset")
            End If
        End Sub

        Public Property Name As String
            Get
                Return _name
            End Get

            Set(value As String)
                If value <> _name Then
                    ' The trace is written before the field changes, so its category still carries
                    ' the old name.
                    ActivityLog.LogTrace(String.Format("Spike {0}", Me.Name), String.Format("Change name from {0} to {1}", _name, value))
                    _name = value
                    NotifyPropertyChanged("Name")
                    Me.IsDirty = True
                End If
            End Set
        End Property

        Protected _id As Guid

        Public Property ID As Guid
            Get
                Return _id
            End Get

            Set(value As Guid)
                ' Unlike the other setters, this raises no notification and does not mark the
                ' spike dirty.
                _id = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' Reports Value and Factor as the current strategy gives them.
            Return String.Format("Spike Name: {0} Value: {1} Factor: {2} Type: {3}", Name, Value, Factor, ValueStrategy.StrategyName)
        End Function
    End Class
End Namespace
