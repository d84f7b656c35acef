' Stand-in for Prism's commands (Prism.Commands.DelegateCommand and DelegateCommand(Of T)):
' an ICommand that runs a delegate, asks another whether it may run, and tells bound controls
' when to ask again.
Imports System.Windows.Input

Namespace Prism.Commands

    Public MustInherit Class DelegateCommandBase
        Implements ICommand

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Protected MustOverride Sub Run(parameter As Object)
        Protected MustOverride Function MayRun(parameter As Object) As Boolean

        ''' <summary>Raised on the thread that owns the bound controls when there is one.</summary>
        Public Sub RaiseCanExecuteChanged()
            ' Prism's own command posts instead to the SynchronizationContext captured when the
            ' command was created.
            Dim d = Application.Current?.Dispatcher
            If d Is Nothing OrElse d.CheckAccess() Then
                RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
            Else
                d.BeginInvoke(Sub() RaiseEvent CanExecuteChanged(Me, EventArgs.Empty))
            End If
        End Sub

        Private Function ICommand_CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return MayRun(parameter)
        End Function

        Private Sub ICommand_Execute(parameter As Object) Implements ICommand.Execute
            Run(parameter)
        End Sub
    End Class

    Public Class DelegateCommand
        Inherits DelegateCommandBase

        Private ReadOnly _Execute As Action
        Private ReadOnly _CanExecute As Func(Of Boolean)

        Public Sub New(executeMethod As Action, Optional canExecuteMethod As Func(Of Boolean) = Nothing)
            _Execute = executeMethod
            ' A null canExecuteMethod gives a command that may always run, while Prism throws
            ' ArgumentNullException for a null delegate.
            _CanExecute = If(canExecuteMethod, Function() True)
        End Sub

        Public Sub Execute()
            _Execute()
        End Sub

        Public Function CanExecute() As Boolean
            Return _CanExecute()
        End Function

        Protected Overrides Sub Run(parameter As Object)
            Execute()
        End Sub

        Protected Overrides Function MayRun(parameter As Object) As Boolean
            Return CanExecute()
        End Function
    End Class

    Public Class DelegateCommand(Of T)
        Inherits DelegateCommandBase

        Private ReadOnly _Execute As Action(Of T)
        Private ReadOnly _CanExecute As Func(Of T, Boolean)

        Public Sub New(executeMethod As Action(Of T), Optional canExecuteMethod As Func(Of T, Boolean) = Nothing)
            _Execute = executeMethod
            _CanExecute = If(canExecuteMethod, Function(p) True)
        End Sub

        Public Sub Execute(parameter As T)
            _Execute(parameter)
        End Sub

        Public Function CanExecute(parameter As T) As Boolean
            Return _CanExecute(parameter)
        End Function

        Protected Overrides Sub Run(parameter As Object)
            Execute(Convert(parameter))
        End Sub

        Protected Overrides Function MayRun(parameter As Object) As Boolean
            Return CanExecute(Convert(parameter))
        End Function

        ''' <summary>A parameter given in XAML as text (an enum name or a number) becomes a T.</summary>
        Private Shared Function Convert(parameter As Object) As T
            ' Prism casts the parameter straight to T, so text meant for an enum or a number
            ' throws there instead of being parsed.
            If parameter Is Nothing OrElse TypeOf parameter Is T Then Return CType(parameter, T)
            Dim target = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
            If target.IsEnum Then Return CType([Enum].Parse(target, parameter.ToString()), T)
            Return CType(System.Convert.ChangeType(parameter, target), T)
        End Function
    End Class

End Namespace
