' Stand-in for Prism 4's Microsoft.Practices.Prism.Commands.DelegateCommand(Of T): a command that
' hands Execute and CanExecute on to the delegates it was made with.
Imports System
Imports System.Windows.Input

Namespace Microsoft.Practices.Prism.Commands

    Public Class DelegateCommand(Of T)
        Implements ICommand

        Private ReadOnly m_ExecuteMethod As Action(Of T)
        Private ReadOnly m_CanExecuteMethod As Func(Of T, Boolean)

        Public Sub New(executeMethod As Action(Of T))
            Me.New(executeMethod, Function(p) True)
        End Sub

        ''' <summary>
        ''' Unlike Prism 4, whose constructor throws InvalidCastException when T is a value type
        ''' that is not Nullable, this stub accepts any T.
        ''' </summary>
        Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean))
            If executeMethod Is Nothing OrElse canExecuteMethod Is Nothing Then Throw New ArgumentNullException(NameOf(executeMethod))
            m_ExecuteMethod = executeMethod
            m_CanExecuteMethod = canExecuteMethod
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute(parameter As T)
            m_ExecuteMethod(parameter)
        End Sub

        Public Function CanExecute(parameter As T) As Boolean
            Return m_CanExecuteMethod(parameter)
        End Function

        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            Execute(CType(parameter, T))
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecute(CType(parameter, T))
        End Function

    End Class

End Namespace
