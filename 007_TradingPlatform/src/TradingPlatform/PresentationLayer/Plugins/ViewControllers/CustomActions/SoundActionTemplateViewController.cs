/*
 * Lets a sound action pick an audio file: both the select button and the path input open the
 * platform's file dialog, whose callback shows the chosen path as the input's title and stores it
 * under SoundPath. Populate shows the stored path, or the default title when it is empty, and each
 * selection raises a value change.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions;

public class SoundActionTemplateViewController : CustomActionTemplateViewController
{
    private const string CustomActionSoundId = "alert_sound";
    private const string SounSelectId = "soudSelector";
    private const string FileSelectButtonId = "selectfolder";
    private const string SoundFilePathId = "filepath";
    private const string SoundPathKey = "SoundPath";
    /// <summary>
    /// Shown whenever no path is stored or chosen, both on populate and after an empty dialog
    /// result.
    /// </summary>
    private const string DefaultFileTitle = "Path to file";

    private ButtonViewController selectSoudFileButton;
    private HotInputViewController filePath;

    public SoundActionTemplateViewController(IHtmlBindable bindedObject, CustomActionType actionType, ActionWrapper actionWrapper, string parentId = null)
        : base(bindedObject, CustomActionSoundId, actionType, actionWrapper, parentId)
    {
        selectSoudFileButton = new ButtonViewController(BindedObject, ElementId + FileSelectButtonId);
        filePath = new HotInputViewController(BindedObject, ElementId + SoundFilePathId);
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        selectSoudFileButton.Initialize();
        filePath.Initialize();
        filePath.DefaultTitle = DefaultFileTitle;
    }

    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();

        selectSoudFileButton.Click += OnSelectFileClicked;
        // Clicking the path input itself opens the same dialog as the button.
        filePath.Click += OnSelectFileClicked;
    }

    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();

        selectSoudFileButton.Click -= OnSelectFileClicked;
        filePath.Click -= OnSelectFileClicked;
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        selectSoudFileButton.Populate();
        filePath.Populate();
        string fileTitle = settingsHolder[SoundPathKey].Value.ToString();
        filePath.Title = (string.IsNullOrEmpty(fileTitle) ? DefaultFileTitle : fileTitle);
    }

    public override void Dispose()
    {
        selectSoudFileButton.Dispose();
        filePath.Dispose();
        base.Dispose();
    }

    private void OnSelectFileClicked(object sender, EventArgs e)
    {
        // The filter uses the label|patterns form, limiting choices to mp3, wav and flac, and the
        // same three appear in extensions.
        Application.Instance.SendCommand(new ApplicationCommandOpenFile
        {
            Filter = "Sound files|*.mp3; *.wav; *.flac",
            callBack = OnSelectSoundFileCommand,
            extensions = new List<string>() { "flac", "mp3", "wav" }
        });
    }

    private void OnSelectSoundFileCommand(string path)
    {
        if (string.IsNullOrEmpty(path))
        {
            filePath.Title = DefaultFileTitle;
        }
        else
        {
            filePath.Title = path;
        }

        // The path is stored as received, so an empty result clears the setting while the title
        // falls back to the default.
        settingsHolder[SoundPathKey].Value = path;
        OnValueChanged();
    }
}
