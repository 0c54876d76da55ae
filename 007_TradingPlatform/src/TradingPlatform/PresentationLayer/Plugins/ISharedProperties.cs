namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to shared properties.
    /// </summary>
    public interface ISharedProperties
    {
        /// <summary>
        /// This method is return value by name.
        /// </summary>
        /// <param name="propertyNameName">Name of property.</param>
        object GetSharedPropertyValue(string propertyNameName);

        /// <summary>
        /// This method is set up value by property name.
        /// </summary>
        /// <param name="propertyName">Property name.</param>
        /// <param name="value">Value for setting.</param>
        void SetSharedPropertyValue(string propertyName, object value);

        /// <summary>
        /// General method for calling standard methods with any arguments.
        /// </summary>
        /// <param name="methodName">Name of method.</param>
        /// <param name="args">Array of arguments value. Alway first argument says about direction of call.</param>
        object InvokeMethod(string methodName, params object[] args);
    }

}
