''' <summary>
''' Goable that can have secondary executors alongside its Executor, with add, remove and membership
''' checks that each return a Boolean.
''' </summary>
Public Interface IMultiExecutorGoable
    Inherits IGoable
    Function AddSecondaryExecutor(executor As IGoable) As Boolean
    Function RemoveSecondaryExecutor(executor As IGoable) As Boolean
    Function IsSecondaryExecutor(executor As IGoable) As Boolean
End Interface
