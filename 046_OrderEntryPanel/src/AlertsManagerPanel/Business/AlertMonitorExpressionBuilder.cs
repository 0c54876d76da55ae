/*
 * builds the settings list an alert expression editor shows for one comparison (left operand,
 * condition, right operand) and writes the user's choices back into the expression. The getter
 * lists only the operand groups and conditions that fit the current left operand's data type. The
 * setter applies changes left to right, because the condition and right-operand choices depend on
 * the left operand's type. Build does no work of its own and only runs the callback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Builders;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Extensions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

namespace AlertsManagerPanel.Business
{
	public class AlertMonitorExpressionBuilder : ExpressionBuilder
	{
		public AlertMonitorExpressionBuilder(IExpression expression, ExpressionContainerViewControllerContext context) : base(expression, context)
		{
		}

		public override IList<SettingItem> Settings
		{
			get
			{
				var result = new List<SettingItem>();

				// each group appears once even when several left-side operands share it, so the
				// selector shows group names rather than individual operands.
				var leftOperandGroups = Context.AvailableOperands
					.Where(o => o.IsSuitableForLeftSide())
					.Select(o => o.Group)
					.Distinct()
					.ToList();

				result.Add(new SettingItemSelector("leftOperand", Expression.LeftOperand.Group, leftOperandGroups, 0));

				setSettings(Expression.LeftOperand, "left");

				// conditions are offered by description and filtered by the left operand's data
				// type, so changing the left operand can change this list.
				var conditions = Context.Factory
					.GetAvailableConditions(Expression.LeftOperand.DataType)
					.Select(c => c.GetDescription())
					.ToList();

				result.Add(new SettingItemSelector("condition", Expression.Condition.GetDescription(), conditions, 0));

				// right-side candidates must be compatible with the left operand's data type.
				var rightOperandGroups = Context.AvailableOperands
					.Where(o => o.IsSuitableForRightSide(Expression.LeftOperand.DataType))
					.Select(o => o.Group)
					.Distinct()
					.ToList();

				result.Add(new SettingItemSelector("rightOperand", Expression.RightOperand.Group, rightOperandGroups, 0));

				setSettings(Expression.RightOperand, "right");

				// the remove action reports the expression as removed and returns true.
				result.Add(new SettingItemIconedAction("removeAction", a => { OnRemoved(); return true; }, 0) { IconType = SettingItemIconedActionType.Remove });
				return result;

				// adds the operand's main settings as an inline group, but only if there are any.
				void setSettings(IExpressionOperand operand, string side)
				{
					var mainSettings = Context.Factory.GetMainSettings(operand);
					var allSettings = operand.Settings;

					if (mainSettings.Any())
					{
						result.Add(new SettingItemGroup($"{side}OperandMainSettings", mainSettings)
						{
						});
					}

					// an action that opens the full settings screen is added only when the operand
					// has settings beyond its main ones.
					if (allSettings.Count > mainSettings.Count)
						result.Add(new SettingItemIconedAction($"{side}OperandSettings", a =>
						{
							// the marker joins this builder's hash code with the side, so the left
							// and right operands get separate settings screens.
							Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
							{
								Marker = $"{GetHashCode()}_{side}",
								Name = "SettingsScreenPlugin",
								Parameters = new PluginParameters().Add("ICUSTOMIZABLE", new ExpressionOperandSettingWrapper(operand, OperandSettingChangeHandler)).Add("TITLE", operand.Title),
							});

							return true;
						}, 0) { IconType = SettingItemIconedActionType.Open });
				}
			}
			set
			{
				if (value.TryGetValue<string>("leftOperand", out var leftOperand))
					ChangeLeftOperand(leftOperand);

				// replaces the left operand's settings with the edited main settings, then passes
				// the same operand through ChangeLeftOperand again.
				if (value.TryGetValue<IList<SettingItem>>("leftOperandMainSettings", out var leftOperandMainSettings))
				{
					Expression.LeftOperand.Settings = leftOperandMainSettings;
					ChangeLeftOperand(Expression.LeftOperand);
				}

				ExpressionOperandCondition condition = default;
				// the condition arrives as its description text; if the text does not parse, the
				// current condition stays.
				if (value.TryGetValue<string>("condition", out var conditionId) && conditionId.TryParseDescription<ExpressionOperandCondition>(ref condition))
					Expression.Condition = condition;

				// this runs after the left-side changes, because ChangeRightOperand filters by the
				// left operand's data type.
				if (value.TryGetValue<string>("rightOperand", out var rightOperand))
					ChangeRightOperand(rightOperand);

				if (value.TryGetValue<IList<SettingItem>>("rightOperandMainSettings", out var rightOperandMainSettings))
					Expression.RightOperand.Settings = rightOperandMainSettings;
			}
		}
		public override void Build(Action callback)
		{
			callback?.Invoke();
		}
		private void ChangeLeftOperand(string group)
		{
			// takes the first available operand in the chosen group that fits the left side; an
			// unknown group leaves the expression unchanged.
			var operand = Context.AvailableOperands.FirstOrDefault(o => o.IsSuitableForLeftSide(group));

			if (operand == null)
				return;

			// an operand that needs the context is initialized before it is installed.
			if (operand is IInitializable initializable)
				initializable.Initialize(Context);

			ChangeLeftOperand(operand);
		}
		/// <summary>
		/// keeps the current right operand's group when the candidates contain it; otherwise,
		/// including when there is no right operand yet, the base selection decides.
		/// </summary>
		protected override IExpressionOperand SelectRightOperand(List<IExpressionOperand> operands)
		{
			IExpressionOperand selectedOperand = null;
			if (Expression.RightOperand != null)
			{
				selectedOperand = operands.FirstOrDefault(o => o.Group.Equals(Expression.RightOperand.Group));
			}

			return selectedOperand ?? base.SelectRightOperand(operands);
		}

		private void ChangeRightOperand(string group)
		{
			// the match needs both the group and compatibility with the current left operand's
			// data type.
			var operand = Context.AvailableOperands.FirstOrDefault(o => o.IsSuitableForRightSide(Expression.LeftOperand.DataType, group));

			if (operand == null)
				return;

			if (operand is IInitializable initializable)
				initializable.Initialize(Context);

			ChangeRightOperand(operand);
		}
	}
}
