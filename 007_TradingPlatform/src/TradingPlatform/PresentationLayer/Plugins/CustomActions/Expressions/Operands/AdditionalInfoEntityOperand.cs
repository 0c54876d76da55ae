using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands
{
	/// <summary>
	/// Provides a mechanism for representing operands tied to entities that may contain additional information.
	/// </summary>
	/// <typeparam name="TEntity">The type of the entity associated with the operand. Must implement <see cref="IAdditionalInfoEntity"/>.</typeparam>
	public abstract class AdditionalInfoEntityOperand<TEntity> : IExpressionOperand, IInitializable, IConnectionStateDependent, IDisposable where TEntity : IAdditionalInfoEntity
	{
		private string _field;
		private TEntity _entity;
		private readonly ConnectionStateObserver _connectionStateObserver;

		private readonly string _group;
		private readonly string _name;

		/// <summary>
		/// Gets the field used for calculations or data retrieval.
		/// </summary>
		public string Field 
		{
			get => _field;
			set => _field = value;
		}

		/// <summary>
		/// Gets the entity associated with the operand.
		/// </summary>
		public TEntity Entity 
		{
			get => _entity;
			protected set => _entity = value;
		}

		/// <summary>
		/// Gets a collection of fixed field names that are predefined and cannot be removed.
		/// </summary>
		protected abstract HashSet<string> FixedFields { get; }

		/// <summary>
		/// Initializes a new instance of the <see cref="AdditionalInfoEntityOperand{TEntity}"/> class with the specified name, entity, and field.
		/// </summary>
		/// <param name="name">The name of the operand.</param>
		/// <param name="entity">The entity associated with the operand. Can be null.</param>
		/// <param name="field">The field name to be used for the operand. If null or empty, the first fixed field is used as the default.</param>
		protected AdditionalInfoEntityOperand(string name, TEntity entity, string field)
		{
			_group = name;
			_name = name;
			Entity = entity;
			// When no field is given, the first fixed field becomes the default. FirstOrDefault on
			// a HashSet follows the set's enumeration order, so the default is whichever fixed
			// name the set yields first.
			Field = string.IsNullOrEmpty(field) ? FixedFields.FirstOrDefault() : field;
			// The observer is created before Initialize runs, so the operand is already registered
			// for connection changes when it first resolves its entity.
			_connectionStateObserver = new ConnectionStateObserver(this, ConnectionStateObserverPriority.Normal, ConnectionState.Connected);
			// This calls the abstract Initialize from the base constructor, so the subclass
			// override runs before the subclass constructor body. SymbolOperand relies only on
			// static fields and inherited state, which are ready by then.
			Initialize();
		}

		/// <inheritdoc />
		public void Dispose() => _connectionStateObserver?.Dispose();

		/// <summary>
		/// Gets a collection of fields that can be used for selection.
		/// </summary>
		/// <returns>A list of <see cref="SelectItem"/> objects representing the available fields for selection.</returns>
		protected virtual List<SelectItem> GetFields() => GetFields(Entity, FixedFields);

		/// <summary>
		/// Gets a collection of fields that can be used for selection.
		/// </summary>
		/// <returns>A list of <see cref="SelectItem"/> objects representing the available fields for selection.</returns>
		protected static List<SelectItem> GetFields(TEntity entity, HashSet<string> fixedFields)
		{
			// Fixed fields come first, keyed by their constant name. Additional info items follow,
			// keyed by their Id.
			var fields = fixedFields.Select(a => new SelectItem((loc._(a) ?? CA.branch.operand.select.fixedField), a)).ToList();
			var additionalInfoItems = GetFilteredAdditionalInfoItems(entity)?.Select(a => new SelectItem((loc._(a.NameKey) ?? CA.branch.operand.select.fixedField), a.Id)).ToList()
				?? [];
			// Union removes items that SelectItem's equality treats as duplicates and keeps the
			// first one, so a fixed field wins over an additional info item that equals it.
			return fields.Union(additionalInfoItems).ToList();
		}

		/// <summary>
		/// Gets a filtered collection of <see cref="AdditionalInfoItem"/> objects from the specified business object.
		/// </summary>
		/// <param name="entity">The business object containing additional information.</param>
		/// <returns>
		/// A list of <see cref="AdditionalInfoItem"/> objects that are visible, not hidden, 
		/// and do not conform to non-numeric or unnamed data types, ordered by their group information.
		/// </returns>
		protected static List<AdditionalInfoItem> GetFilteredAdditionalInfoItems(TEntity entity) => entity?.AdditionalInfo?
			.Where(a => a.Visible && !a.Hidden && a.DataType != ComparingType.String && a.DataType != ComparingType.Null && !string.IsNullOrEmpty(a.NameKey))
			.OrderBy(a => a.GroupInfo)
			.ToList();

		/// <summary>
		/// Finds and returns a collection of fixed field names defined in the specified type.
		/// </summary>
		/// <param name="type">The type to search for fixed fields.</param>
		/// <returns>A <see cref="HashSet{T}"/> containing the names of all fixed fields found in the specified type.</returns>
		protected static HashSet<string> FindFixedFields(Type type)
		{
			var fixedFields = new HashSet<string>();
			// Only const fields are taken, meaning literal and not init-only. FlattenHierarchy
			// adds public constants declared on base types.
			foreach (var name in type.GetFields(BindingFlags.Static | BindingFlags.Public | BindingFlags.FlattenHierarchy).Where(a => a.IsLiteral && !a.IsInitOnly).Select(a => a.GetRawConstantValue()?.ToString()))
				fixedFields.Add(name);
			return fixedFields;
		}

		/// <summary>
		/// Gets the display name of the specified field, using the business object's additional information if available.
		/// </summary>
		/// <param name="field">The field identifier whose display name is to be retrieved.</param>
		/// <returns>
		/// The display name of the field if found in the business object's additional information; otherwise, the original field identifier.
		/// </returns>
		protected string GetFieldName(string field) => Entity?.AdditionalInfo != null && Entity.AdditionalInfo.TryGetItem(field, out var info)
			? (loc._(info.NameKey) ?? CA.branch.operand.select.fixedField)
			: field;

		#region IExpressionOperand
		/// <inheritdoc />
		public string Group => _group;

		/// <inheritdoc />
		public string Name => _name;

		/// <inheritdoc />
		public string Title => Group + global::g.qf.낹() + Field;

		/// <inheritdoc />
		public string Description => Title;

		/// <inheritdoc />
		public ExpressionOperandType OperandType => ExpressionOperandType.Binary;

		/// <inheritdoc />
		public ExpressionOperandDataType DataType
		{
			get
			{
				// Fixed fields, an empty Field and an unknown additional info id all fall through
				// to Double. Only a known additional info item maps its own type.
				if (!string.IsNullOrEmpty(Field) && !IsFixedField(Field) && Entity?.AdditionalInfo != null && Entity.AdditionalInfo.TryGetItem(Field, out var info))
					return info.DataType switch
					{
						ComparingType.String => ExpressionOperandDataType.String,
						ComparingType.Integer => ExpressionOperandDataType.Integer,
						ComparingType.Double => ExpressionOperandDataType.Double,
						ComparingType.Long => ExpressionOperandDataType.Long,
						ComparingType.DateTime => ExpressionOperandDataType.DateTime,
						_ => ExpressionOperandDataType.String
					};
				// Fixed fields are treated as numeric values here.
				return ExpressionOperandDataType.Double;
			}
		}

		/// <inheritdoc />
		public ExpressionOperandSide OperandSide => ExpressionOperandSide.Both;

		/// <inheritdoc />
		public virtual IList<SettingItem> Settings
		{
			get =>
			[
				new SettingItemSelectorLocalized(CA.branch.operand.settings.field, Field, GetFields(), 50)
			];
			// If the incoming settings lack the field entry, the current Field is kept.
			set => Field = value.GetValueOrDefault(Field, CA.branch.operand.settings.field);
		}
		#endregion

		#region ICloneable
		/// <summary>
		/// Initializes a new instance of the <see cref="AdditionalInfoEntityOperand{TEntity}"/> class by copying the values from another instance.
		/// </summary>
		/// <param name="origin">The original instance to copy values from.</param>
		protected AdditionalInfoEntityOperand(AdditionalInfoEntityOperand<TEntity> origin)
		{
			// The clone does not create a ConnectionStateObserver, so a cloned operand does not
			// react to connection changes and its Dispose has nothing to release.
			_group = origin.Group;
			_name = origin.Name;
			// The entity reference is shared with the original rather than copied.
			Entity = origin.Entity;
			Field = origin.Field;
		}

		/// <inheritdoc />
		public abstract object Clone();
		#endregion

		#region IInitializable
		/// <inheritdoc />
		public abstract void Initialize(object args = null);
		#endregion

		#region IConnectionStateDependent
		/// <summary>
		/// Retrieves the current connection state dependency information for the business object.
		/// </summary>
		/// <returns>
		/// A <see cref="ConnectionDependency"/> object that specifies whether the dependency is non-null, optional,
		/// or independent of the connection state. Returns <see cref="ConnectionDependency.NoDependency"/> if no connection is specified.
		/// </returns>
		public ConnectionDependency GetConnectionStateDependency() => Entity is BusinessObject obj && obj.ConnectionId is string connectionId
			? new()
			{
				Behavior = ConnectionDependencyBehavior.NonNull,
				DependentConnectionsIds = new[] { connectionId }
			}
			: ConnectionDependency.NoDependency;

		/// <inheritdoc />
		public void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e) => Initialize();
		#endregion

		/// <inheritdoc />
		public abstract bool IsFixedField(string field);
	}
}
