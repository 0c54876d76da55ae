/*
 * Builds the settings panel for a two-sided comparison expression and applies edited settings back
 * to it. The getter lists a left-operand picker, its settings, and a remove action; a condition
 * selector and right-operand controls are added only when the left operand is not unary. The
 * setter reads the same keyed groups back into the operands and condition. Operand choice and
 * extra-settings editing go through ApplicationCommandOpenPlugin commands, whose callbacks feed
 * the chosen operand or changed settings back into this builder. Build starts by asking for a left
 * operand and runs its callback only after one is chosen.
 */
namespace 냣;

using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Builders;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Extensions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;


internal class BinaryExpressionBuilder(IExpression expression, ExpressionContainerViewControllerContext context) : ExpressionBuilder(expression, context)
{
	public override IList<SettingItem> Settings
	{
		get
		{
			List<SettingItem> items = new();
			items.Add(new SettingItemAction(g.qf.난넎(), this.OnLeftOperandClick, 0)
			{
				Text = Expression.LeftOperand.Title
			});

			// Main settings may be null or empty; in both cases no settings group is added for the
			// left operand.
			var leftControlSettings = Context.Factory.GetMainSettings(Expression.LeftOperand);
			if (leftControlSettings is { Count: > 0 })
				items.Add(new SettingItemGroup(g.qf.난냤(), this.BuildOperandSettings(Expression.LeftOperand.Title, leftControlSettings)));

			// The extra-settings button appears when the operand's full settings count differs
			// from its main settings count. For example, 3 settings against 2 main ones shows it.
			// When both are null the counts compare equal, so no button appears.
			if (Expression.LeftOperand.Settings?.Count != leftControlSettings?.Count)
				items.Add(new SettingItemIconedAction(g.qf.난냡(), this.OnLeftOperandSettingsClick, 0)
				{
					IconType = SettingItemIconedActionType.Settings
				});

			if (Expression.LeftOperand.OperandType != ExpressionOperandType.Unary)
			{
				// Conditions offered depend on the left operand's data type and are shown by
				// description text, which the setter parses back.
				var availableConditions = Context.Factory.GetAvailableConditions(Expression.LeftOperand.DataType).Select(condition => condition.GetDescription()).ToList();
				items.Add(new SettingItemSelector(g.qf.난낙(), Expression.Condition.GetDescription(), availableConditions));

				// Right-operand candidates must suit the left operand's data type. The picker
				// action is hidden unless more than one candidate exists, since a single candidate
				// leaves nothing to choose.
				var availableRightOperands = Context.AvailableOperands.Where(this.IsSuitableRightOperand);
				items.Add(new SettingItemAction(g.qf.난낗(), this.OnRightOperandClick, 0)
				{
					Text = Expression.RightOperand.Title,
					VisibilityMode = availableRightOperands.Count() > 1
						? VisibilityMode.Visible
						: VisibilityMode.Hidden				
				});

				var rightControlSettings = Context.Factory.GetMainSettings(Expression.RightOperand);
				if (rightControlSettings is { Count: > 0 })
					items.Add(new SettingItemGroup(g.qf.난냕(), this.BuildOperandSettings(Expression.RightOperand.Title, rightControlSettings)));

				if (Expression.RightOperand.Settings?.Count != rightControlSettings?.Count)
					items.Add(new SettingItemIconedAction(g.qf.난냀(), OnRightOperandSettingsClick, 0)
					{
						IconType = SettingItemIconedActionType.Settings
					});
			}

			// The remove action is added last in every case, whatever the operand type.
			items.Add(new SettingItemIconedAction(g.qf.난냞(), this.OnRemoveClick, 0)
			{
				IconType = SettingItemIconedActionType.Remove
			});

			return items;
		}
		set
		{
			// Lookups use the same keys the getter gave the left group, condition selector and
			// right group. Any key that is absent leaves that part of the expression unchanged.
			var data = new SettingsHolder(value);

			if (data.TryGetValue(g.qf.난냤(), out var leftOperandSettings) && leftOperandSettings is SettingItemGroup leftOperandSettingsGroup)
				Expression.LeftOperand.Settings = leftOperandSettingsGroup.Value as List<SettingItem>;

			ExpressionOperandCondition condition = default;
			// If the selected text does not parse as a condition description, the current
			// condition is kept.
			if (data.TryGetValue(g.qf.난낙(), out var conditionSetting) 
				&& conditionSetting.Value.ToString().TryParseDescription<ExpressionOperandCondition>(ref condition))
				Expression.Condition = condition;

			if (data.TryGetValue(g.qf.난냕(), out var rightOperandSettings) && rightOperandSettings is SettingItemGroup rightOperandSettingsGroup)
				Expression.RightOperand.Settings = rightOperandSettingsGroup.Value as List<SettingItem>;
		}
	}

    public override void Build(Action callback) => this.SelectLeftOperand(callback);
	
	private IList<SettingItem> BuildOperandSettings(string title, IList<SettingItem> settings)
	{
		List<SettingItem> result = new();

		foreach (SettingItem setting in settings)
		{
			// The case-insensitive compare means a setting whose text is "price" under an operand
			// titled "Price" gets no label. A setting with the text "Period" is preceded by a
			// label built from its name and text.
			if (string.Compare(title, setting.Text, true) != 0)
				result.Add(new SettingItemLabel(setting.Name + g.qf.난냼(), null, 0)
				{
					Text = setting.Text + g.qf.냬낶()
				});

			// Copies are added rather than the originals, so the group holds its own items.
			result.Add(setting.GetCopy());
		}

		return result;
	}

	private void SelectLeftOperand(Action callback = null)
	{
		IApplication application = Application.Instance;
		application.SendCommand(new ApplicationCommandOpenPlugin
		{
			Marker = $"{GetHashCode()}{g.qf.난넄()}",
			Name = g.qf.난냮(),
			Parameters = new PluginParameters()
				.Add(g.qf.낽(), Context.AvailableOperands.Where(op => op.OperandSide != ExpressionOperandSide.Right))
				.Add(g.qf.났(), NativeWindowDefaultPositionType.CenterScreenByCurrentMousePosition)
				.Add(g.qf.낒냑(), new Action<IExpressionOperand>(op =>
				{ 
					ChangeLeftOperand(op); 
					// The callback runs only after the chosen operand has been applied, so Build
					// completes only once a left operand exists.
					callback?.Invoke();
				}))
		});
	}

	private void SelectRightOperand()
	{
		IApplication application = Application.Instance;
		application.SendCommand(new ApplicationCommandOpenPlugin
		{
			Marker = $"{GetHashCode()}{g.qf.난냴()}",
			Name = g.qf.난냮(),
			Parameters = new PluginParameters()
				.Add(g.qf.낽(), Context.AvailableOperands.Where(this.CanBeRightOperand))
				.Add(g.qf.났(), NativeWindowDefaultPositionType.CenterScreenByCurrentMousePosition)
				.Add(g.qf.낒냑(), new Action<IExpressionOperand>(ChangeRightOperand))
		});
	}

	private object OnLeftOperandClick(object sender) 
	{ 
		this.SelectLeftOperand(); 
		return true; 
	}
	private object OnLeftOperandSettingsClick(object sender) 
	{ 
		var application = Application.Instance;

		application.SendCommand(new ApplicationCommandOpenPlugin
		{
			Marker = $"{GetHashCode()}{g.qf.난넄()}",
			Name = g.qf.낤넁(),
			Parameters = new PluginParameters().Add(g.qf.낤넏(),
				new ExpressionOperandSettingWrapper(Expression.LeftOperand, OperandSettingChangeHandler))
				.Add(g.qf.냵(), Expression.LeftOperand.Title)
		});

		return true;
	}
	private bool IsSuitableRightOperand(IExpressionOperand operand) => operand.IsSuitableForRightSide(Expression.LeftOperand.DataType);
	private object OnRightOperandClick(object sender) 
	{
		this.SelectRightOperand();
		return true;
	}
	private object OnRightOperandSettingsClick(object sender) 
	{ 
		var application = Application.Instance;

		application.SendCommand(new ApplicationCommandOpenPlugin
		{
			Marker = $"{GetHashCode()}{g.qf.난냴()}",
			Name = g.qf.낤넁(),
			Parameters = new PluginParameters().Add(g.qf.낤넏(),
				new ExpressionOperandSettingWrapper(Expression.RightOperand, OperandSettingChangeHandler))
				.Add(g.qf.냵(), Expression.RightOperand.Title)
		});

		return true;
	}
	private object OnRemoveClick(object sender) 
	{ 
		this.OnRemoved(); 
		return true; 
	}
	private bool CanBeRightOperand(IExpressionOperand operand) => operand.IsSuitableForRightSide(Expression.LeftOperand.DataType);
}
