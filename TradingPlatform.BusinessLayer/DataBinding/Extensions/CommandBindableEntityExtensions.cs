using System.Windows.Input;

namespace TradingPlatform.BusinessLayer.DataBinding.Extensions;

public static class CommandBindableEntityExtensions
{
    /// <summary>Runs the entity's bound command with the parameter (or the entity itself) where it can run.</summary>
    public static bool TryExecuteCommand(this ICommandBindableEntity entity, object parameter = null)
        => entity != null && TryExecuteCommand(entity, entity.Command, parameter ?? entity);

    /// <summary>Runs the command with the parameter where it can run.</summary>
    public static bool TryExecuteCommand(this ICommandBindableEntity entity, ICommand command, object parameter)
    {
        if (command == null || !command.CanExecute(parameter))
            return false;
        command.Execute(parameter);
        return true;
    }
}
