using System.Windows.Input;

namespace TradingPlatform.BusinessLayer.DataBinding.Commands;

/// <summary>A bound command: runs the action with the parameter where the predicate (if any) allows it.</summary>
public class BindingCommand : ICommand
{
    private readonly Action<object> execute;
    private readonly Predicate<object> canExecute;

    public event EventHandler CanExecuteChanged;

    public BindingCommand(Action<object> execute, Predicate<object> canExecute = null)
    {
        this.execute = execute;
        this.canExecute = canExecute;
    }

    public bool CanExecute(object parameter) => this.canExecute == null || this.canExecute(parameter);

    public void Execute(object parameter)
    {
        if (this.CanExecute(parameter))
            this.execute?.Invoke(parameter);
    }
}
