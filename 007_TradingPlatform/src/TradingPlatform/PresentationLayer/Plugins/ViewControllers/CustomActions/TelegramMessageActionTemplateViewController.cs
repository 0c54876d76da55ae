/*
 * Reuses the message row unchanged, with the same template and text setting, so a Telegram action
 * is edited exactly like a message.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions;

public class TelegramMessageActionTemplateViewController : MessageActionTemplateViewController
{
    public TelegramMessageActionTemplateViewController(IHtmlBindable bindedObject, CustomActionType actionType,
        ActionWrapper actionWrapper, string parentId = null)
        : base(bindedObject, actionType, actionWrapper, parentId)
    {

    }
}
