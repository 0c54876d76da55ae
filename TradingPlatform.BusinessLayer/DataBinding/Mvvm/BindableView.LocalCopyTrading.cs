using System.Windows.Input;

namespace TradingPlatform.BusinessLayer.DataBinding.Mvvm;

public abstract partial class BindableView
{
    /// <summary>Binds the target's property to a property of the given source (not the context), e.g. a row's cell to
    /// its item; dropped with the context's bindings.</summary>
    public Binding Bind(object target, string targetPropertyName, object source, string sourcePropertyName)
    {
        var binding = new Binding(source, target, targetPropertyName, sourcePropertyName);
        this.bindings.Add(binding);
        return binding;
    }

    /// <summary>Runs the command with the parameter where it can run.</summary>
    protected bool TryExecuteCommand(ICommand command, object parameter)
    {
        if (command == null || !command.CanExecute(parameter))
            return false;
        command.Execute(parameter);
        return true;
    }
}
