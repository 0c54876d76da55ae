using System.Xml.Linq;
using Localization;
using LocalFileProviderBranding;
using TradingPlatform.BusinessLayer;

namespace Branding.Tests;

// One class: the tests share the branding file in the output folder and run one after another.
public class BrandingTests : IDisposable
{
    private enum ItemKind { Indicators }

    private static string FilePath => Path.Combine(AppContext.BaseDirectory, StringTable.BrandingConfigFileName());
    private static string ResourcesFolder => Path.Combine(AppContext.BaseDirectory, "Resources");

    public void Dispose()
    {
        File.Delete(FilePath);
        if (Directory.Exists(ResourcesFolder))
            Directory.Delete(ResourcesFolder, true);
    }

    private static void WriteBranding(params object[] content) =>
        new XDocument(new XElement(StringTable.BrandingInformation(), content)).Save(FilePath);

    private static IBrandingInformation LoadThroughCore()
    {
        Core.Instance.InitializeBrandingInformation();
        return Core.Instance.BrandingInformation;
    }

    [Fact]
    public void Core_loads_the_branding_file_names_urls_and_help_links()
    {
        WriteBranding(
            new XElement(StringTable.ApplicationName(), "Test Terminal"),
            new XElement(StringTable.ApplicationID(), "test-terminal"),
            new XElement(StringTable.CopyrightDetails(), "(c) Test"),
            new XElement(StringTable.OfficialWebSite(), "http://127.0.0.1/site"),
            new XElement(StringTable.LiveChatUrl(), "http://127.0.0.1/chat?a=1&amp;b=2"),
            new XElement(StringTable.UpdateUrl(), "http://127.0.0.1/update"),
            new XElement(StringTable.ReleaseNotesUrl(), "http://127.0.0.1/notes"),
            new XElement(StringTable.GrayLabel(), "true"),
            new XElement(StringTable.HelpLinks(),
                new XElement("Link", new XAttribute(StringTable.Text(), "Docs"), new XAttribute(StringTable.URL(), "http://127.0.0.1/docs")),
                new XElement("Link", new XAttribute(StringTable.Text(), "Forum"), new XAttribute(StringTable.URL(), "http://127.0.0.1/forum"),
                    new XAttribute(StringTable.SeparatorBefore(), StringTable.True()))));

        var branding = LoadThroughCore();

        Assert.IsType<LocalFileBrandingInformation>(branding);
        Assert.Equal("Test Terminal", branding.ApplicationName);
        Assert.Equal("test-terminal", branding.ApplicationID);
        Assert.Equal("(c) Test", branding.CopyrightDetails);
        Assert.Equal("http://127.0.0.1/site", branding.OfficialWebSite);
        Assert.Equal("http://127.0.0.1/chat?a=1&b=2", branding.LiveChatUrl); // HTML-decoded
        Assert.Equal("http://127.0.0.1/update", branding.UpdateUrl);
        Assert.Equal("http://127.0.0.1/notes", branding.ReleaseNotesURL);
        Assert.True(branding.IsGrayLabel);
        Assert.Equal(new[] { "Docs", "Forum" }, branding.HelpLinks.Select(l => l.Text));
        Assert.Equal("http://127.0.0.1/forum", branding.HelpLinks[1].URL);
        Assert.Equal(new[] { false, true }, branding.HelpLinks.Select(l => l.Separator));
    }

    [Fact]
    public void Hidden_items_come_from_groups_marked_hidden_only()
    {
        WriteBranding(new XElement(StringTable.HideItems(),
            new XElement("Plugins", new XAttribute(StringTable.Hide(), StringTable.HiddenValue()), new XElement("Item", "Chat")),
            new XElement("Indicators", new XAttribute(StringTable.Hide(), StringTable.HiddenValue()), new XElement("Item", "MACD")),
            new XElement("Themes", new XAttribute(StringTable.Hide(), "{shown}"), new XElement("Item", "Dark"))));

        var branding = LoadThroughCore();

        Assert.True(branding.IsItemHidden("Plugins", "Chat"));
        Assert.True(branding.IsItemHidden(ItemKind.Indicators, "MACD")); // the host asks with an enum member too
        Assert.False(branding.IsItemHidden("Plugins", "Watchlist"));
        Assert.False(branding.IsItemHidden("Themes", "Dark"));
    }

    [Fact]
    public void Resource_files_under_plug_ins_are_listed_and_opened()
    {
        string folder = Path.Combine(ResourcesFolder, "plug-ins", "img");
        Directory.CreateDirectory(folder);
        File.WriteAllText(Path.Combine(folder, "logo.txt"), "logo");
        WriteBranding();

        var branding = LoadThroughCore();

        string name = Path.Combine("img", "logo.txt");
        Assert.Equal(new[] { name }, branding.GetResourceNames());
        using (var stream = branding.GetResource(name))
        using (var reader = new StreamReader(stream))
            Assert.Equal("logo", reader.ReadToEnd());
        Assert.Null(branding.GetResource("missing.txt"));
    }

    [Fact]
    public void Files_beside_plug_ins_are_not_listed()
    {
        Directory.CreateDirectory(Path.Combine(ResourcesFolder, "plug-ins"));
        File.WriteAllText(Path.Combine(ResourcesFolder, "a.txt"), "other");
        File.WriteAllText(Path.Combine(ResourcesFolder, "plug-ins", "logo.txt"), "logo");
        WriteBranding();

        Assert.Equal(new[] { "logo.txt" }, LoadThroughCore().GetResourceNames());
    }

    [Fact]
    public void Missing_elements_keep_defaults_and_a_missing_file_leaves_the_programs_own_names()
    {
        WriteBranding(new XElement(StringTable.ApplicationID(), "only-id"));
        var branding = LoadThroughCore();
        Assert.IsType<LocalFileBrandingInformation>(branding);
        Assert.Null(branding.ApplicationName);
        Assert.Null(branding.UpdateUrl);
        Assert.False(branding.IsGrayLabel);
        Assert.Empty(branding.HelpLinks);
        Assert.False(branding.IsItemHidden("Plugins", "Chat"));

        File.Delete(FilePath);
        Assert.Throws<FileNotFoundException>(() => new LocalFileBrandingInformation());
        Assert.IsType<ProgramBrandingInformation>(LoadThroughCore());
    }
}
