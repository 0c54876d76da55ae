namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder HtmlConstants (its texts are absent): each member is a marker made from its name.</summary>
    internal static class HtmlConstants
    {
        public const string AccordionExpandedClass = "{HtmlConstants.AccordionExpandedClass}";
        public const string HasChildrenClass = "{HtmlConstants.HasChildrenClass}";
        public const string HeaderIdSuffix = "{HtmlConstants.HeaderIdSuffix}";
        public const string InnerContainerIdSuffix = "{HtmlConstants.InnerContainerIdSuffix}";
        public const string LineIdSuffix = "{HtmlConstants.LineIdSuffix}";
        public const string SeparatorButtonIdSuffix = "{HtmlConstants.SeparatorButtonIdSuffix}";
        public const string SeparatorCheckBoxIdSuffix = "{HtmlConstants.SeparatorCheckBoxIdSuffix}";
        public const string SeparatorHint = "{HtmlConstants.SeparatorHint}";
        public const string SeparatorTemplateName = "{HtmlConstants.SeparatorTemplateName}";
        public const string AddActionsToEnableAlert = "{HtmlConstants.AddActionsToEnableAlert}";
        public const string AddActionsToEnableFilterAlert = "{HtmlConstants.AddActionsToEnableFilterAlert}";
        public const string AlertConditionHeader = "{HtmlConstants.AlertConditionHeader}";
        public const string AlertContainerId = "{HtmlConstants.AlertContainerId}";
        public const string ConditionSeparatorId = "{HtmlConstants.ConditionSeparatorId}";
        public const string ConditionSetContainerId = "{HtmlConstants.ConditionSetContainerId}";
        public const string ConditionSetListId = "{HtmlConstants.ConditionSetListId}";
        public const string ConfirmTradingOperation = "{HtmlConstants.ConfirmTradingOperation}";
        public const string DescriptionId = "{HtmlConstants.DescriptionId}";
        public const string DescriptionLabelText = "{HtmlConstants.DescriptionLabelText}";
        public const string EnableAlert = "{HtmlConstants.EnableAlert}";
        public const string EnableFilterAlert = "{HtmlConstants.EnableFilterAlert}";
        public const string EnabledCheckBoxId = "{HtmlConstants.EnabledCheckBoxId}";
        public const string ExpiryAlertParametersId = "{HtmlConstants.ExpiryAlertParametersId}";
        public const string ExpiryAlertParametersIdTemplate = "{HtmlConstants.ExpiryAlertParametersIdTemplate}";
        public const string FalseStringValue = "{HtmlConstants.FalseStringValue}";
        public const string FilterConditionHeader = "{HtmlConstants.FilterConditionHeader}";
        public const string HeaderId = "{HtmlConstants.HeaderId}";
        public const string LocalizationGroup = "{HtmlConstants.LocalizationGroup}";
        public const string NameTextBoxID = "{HtmlConstants.NameTextBoxID}";
        public const string NameTextBoxTemplate = "{HtmlConstants.NameTextBoxTemplate}";
        public const string NameTextBoxText = "{HtmlConstants.NameTextBoxText}";
        public const string NeedConcfirmCheckBoxId = "{HtmlConstants.NeedConcfirmCheckBoxId}";
        public const string NeedConcfirmCheckBoxTemplate = "{HtmlConstants.NeedConcfirmCheckBoxTemplate}";
        public const string RepeatActionsParameterssId = "{HtmlConstants.RepeatActionsParameterssId}";
        public const string RepeatActionsParameterssIdTemplate = "{HtmlConstants.RepeatActionsParameterssIdTemplate}";
        public const string TrueStringValue = "{HtmlConstants.TrueStringValue}";
    }
}
