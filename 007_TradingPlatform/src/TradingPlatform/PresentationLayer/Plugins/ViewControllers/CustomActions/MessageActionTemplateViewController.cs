/*
 * Shows one editable text for a message action. On populate, the text stored under
 * actionTextMessage is HTML-decoded into the text box, and each edit writes the box's text back to
 * the same setting and raises a value change.
 */
using System.Net;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions;

public class MessageActionTemplateViewController : CustomActionTemplateViewController
{
    #region Fields
    private const string CusomActionMessageId = "alert_message";
    private const string ActionTextId = "Text";
    private const string ActionTextMessageKey = "actionTextMessage";

    private TextBoxViewController _actionText;

    #endregion

    public MessageActionTemplateViewController(IHtmlBindable bindedObject, CustomActionType actionType,
        ActionWrapper actionWrapper, string parentId = null)
        : base(bindedObject, CusomActionMessageId, actionType, actionWrapper, parentId)
    {
        this._actionText = new TextBoxViewController(this.BindedObject, this.ElementId + ActionTextId, false);
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        _actionText.Initialize();

        _actionText.ValueChanged += OnActionTextChanged;
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        _actionText.Initialize();
        // Decoding means a stored "a &amp; b" is shown as "a & b"; the stored value must be
        // non-null because ToString is called on it.
        _actionText.Text = WebUtility.HtmlDecode(settingsHolder[ActionTextMessageKey].Value.ToString());
    }

    protected override void UpdateEnability()
    {
        _actionText.Enabled = Enabled;

        base.UpdateEnability();
    }

    private void OnActionTextChanged(ViewController viewController)
    {
        // The raw box text is stored without re-encoding.
        settingsHolder[ActionTextMessageKey].Value = _actionText.Text;

        OnValueChanged();
    }
}
