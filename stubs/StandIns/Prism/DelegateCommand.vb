' Stand-in for Prism 4 (Microsoft.Practices.Prism.Commands.DelegateCommand(Of T)), which no registry
' serves here: an ICommand that calls the given execute and can-execute delegates.
Imports System.Windows.Input

Namespace Microsoft.Practices.Prism.Commands

    Public Class DelegateCommand(Of T)
        Implements ICommand

        Private ReadOnly m_Execute As Action(Of T)
        Private ReadOnly m_CanExecute As Func(Of T, Boolean)

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean))
            m_Execute = executeMethod
            m_CanExecute = canExecuteMethod
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return m_CanExecute Is Nothing OrElse m_CanExecute(CType(parameter, T))
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            m_Execute(CType(parameter, T))
        End Sub

        ''' <summary>Tells bound controls to ask CanExecute again.</summary>
        Public Sub RaiseCanExecuteChanged()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
