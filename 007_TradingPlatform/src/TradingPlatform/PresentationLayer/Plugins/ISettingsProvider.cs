using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide to managing settings.
    /// </summary>
    public interface ISettingsProvider
    {
        /// <summary>
        /// Get setting value.
        /// </summary>
        /// <param name="settingKey">Setting key.</param>
        object GetSettingValue(string settingKey);

        /// <summary>
        /// Set setting value.
        /// </summary>
        /// <param name="settingKey">Setting key.</param>
        /// <param name="value">setting value.</param>
        void SetSettingValue(string settingKey, object value);

        /// <summary>
        /// Create and set template like default template for template type and template group.
        /// </summary>
        /// <param name="templateType">Template type for setting templates.</param>
        /// <param name="groupName">Template group for setting templates.</param>
        /// <param name="defaultSetting">Default settings use.</param>
        void SetSettingsAsDefault(TemplateType templateType, string groupName, IList<SettingItem> defaultSetting);

        /// <summary>
        /// Method return default settings. Can be null.
        /// </summary>
        /// <param name="templateType">Template type for setting templates.</param>
        /// <param name="groupName">Template group for setting templates.</param>
        IList<SettingItem> GetDefaultSettings(TemplateType templateType, string groupName);

        /// <summary>
        /// Method create template and save for template type, template group and setting item.
        /// </summary>
        /// <param name="templateType">Template type for setting templates.</param>
        /// <param name="groupName">Template group for setting templates.</param>
        /// <param name="fileName">Template file name.</param>
        /// <param name="settingItems">Setting items for specified template.</param>
        bool CreateTemplate(TemplateType templateType, string groupName, string fileName, IList<SettingItem> settingItems);

        /// <summary>
        /// Method remove template for specified parameters.
        /// </summary>
        /// <param name="templateType">Template type for removing templates.</param>
        /// <param name="groupName">Template group for removing templates.</param>
        /// <param name="fileName">File name for removing template.</param>
        bool RemoveTemplate(TemplateType templateType, string groupName, string fileName);

        /// <summary>
        /// Method return templates for template type and template group.
        /// </summary>
        IList<SettingItemGroup> GetTemplates(TemplateType templateType, string groupName);
    }
}
