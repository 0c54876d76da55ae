using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace 낙
{
    /// <summary>
    /// Data source for additional info values in supplied entity.
    /// </summary>
    /// <typeparam name="T">Type of entity that implements <see cref="IAdditionalInfoEntity"/>.</typeparam>
    /// <typeparam name="TValue">Type of info value to extract from additional values collection.</typeparam>
    internal class AdditionalInfoEntityDataSource<T, TValue> : ValueDataSource<TValue>
        where T : IAdditionalInfoEntity, IUpdatableNotifierEntity<T>
        where TValue : IComparable
    {
        private readonly T entity;
        private readonly string key;

        public AdditionalInfoEntityDataSource(T entity, string key)
            : base()
        {
            this.entity = entity;
            this.key = key;

        }

        public override void Initialize()
        {
            base.Initialize();

            if (entity != null)
                entity.Updated += OnEntityUpdated;
        }

        public override void Dispose()
        {
            base.Dispose();

            if (entity != null)
                entity.Updated -= OnEntityUpdated;
        }

        /// <summary>
        /// Occurs when value under data source is changed.
        /// </summary>
        /// <param name="entity">Entity.</param>
        private void OnEntityUpdated(T entity)
        {
            try
            {
                // The value is read from the stored entity, not from the argument passed to the
                // handler.
                if (this.entity?.AdditionalInfo is { } && this.entity.AdditionalInfo.TryGetItem(key, out AdditionalInfoItem info))
                {
                    // The cast throws if the item is not basic or its value is not TValue; the
                    // catch logs the error and the update is dropped.
                    var value = (TValue)((AdditionalInfoItemBasic)info).Value;

                    base.SetValue(value);
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed so that a bad value cannot break the
                // entity's other update handlers.
                Core.Instance.Loggers.Log(ex, GetType().Name);
            }
        }
    }
}
