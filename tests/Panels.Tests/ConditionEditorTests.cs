using System.Reflection;
using NotificationCenterPlugin.Model;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Settings.Condition;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Condition;

namespace Panels.Tests;

/// <summary>007's condition editor: a notification category's filter (a SettingItemCondition) edited in the
/// settings screen's container, applied back to the category.</summary>
public class ConditionEditorTests
{
    private static T Field<T>(object owner, string name, Type type = null)
        => (T)(type ?? owner.GetType()).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public)!.GetValue(owner);

    /// <summary>Shows the category's settings as the settings screen does and clicks the filter's "Add condition".</summary>
    private static (SettingItemContainerViewController Settings, ConditionItemViewController Row) EditFilter(NotificationCustomCategory category)
    {
        Headless.InstallApplication();
        var browser = Headless.Create<IHtmlBindable>();
        var container = new SettingItemContainerViewController(browser, "settings");
        container.Initialize();
        container.Settings = category.Settings;

        var handlers = ((Headless)(object)browser).Handlers;
        handlers.Single(h => h.Key.Id.EndsWith("_AddButtontext") && h.Key.Event == "click").Value(null, null);

        var editor = Field<List<TemplateViewController>>(container, "Controllers", typeof(SettingItemContainerViewController)).OfType<SettingItemConditionViewController>().Single();
        var group = Assert.Single(Field<ConditionSetViewController>(editor, "_conditionView").groupControllers);
        return (container, Assert.Single(Field<List<ConditionItemViewController>>(group, "itemControllers")));
    }

    [Fact]
    public void A_title_typed_into_the_filters_new_row_picks_the_categorys_notices()
    {
        var category = new NotificationCustomCategory { Name = "Fills" };
        var (settings, row) = EditFilter(category);

        // the new row is on the first column (Title); the user types the value
        Field<TextBoxViewController>(row, "_valueTextField").Text = "Filled";
        settings.ApplyChangesForManualItems(false);
        category.Settings = settings.Settings;

        Assert.True(category.IsCategoryForNotification(new DealTicket { Header = "filled" }));
        Assert.False(category.IsCategoryForNotification(new DealTicket { Header = "Rejected" }));
    }

    [Fact]
    public void A_notification_type_picked_in_the_filter_is_compared_with_the_notices_type()
    {
        var category = new NotificationCustomCategory { Name = "Refusals" };
        var (settings, row) = EditFilter(category);

        // the selector column (its value type is Selector) is compared with one of its own values
        var column = Field<DropDownViewController>(row, "_column1Combobox");
        column.SelectedItem = column.Items.Single(i => i.Title == "Notification type");
        var value = Field<DropDownViewController>(row, "_valueCombobox");
        value.SelectedItem = value.Items.First(i => Equals(i.Value, (int)DealTicketType.Refuse));
        settings.ApplyChangesForManualItems(false);
        category.Settings = settings.Settings;

        Assert.True(category.IsCategoryForNotification(new DealTicket { Header = "No margin", Type = DealTicketType.Refuse }));
        Assert.False(category.IsCategoryForNotification(new DealTicket { Header = "Filled", Type = DealTicketType.Info }));
    }

    [Fact]
    public void The_filter_shown_again_keeps_one_editor_per_group_and_row()
    {
        var (settings, _) = EditFilter(new NotificationCustomCategory { Name = "Fills" });
        var editor = Field<List<TemplateViewController>>(settings, "Controllers", typeof(SettingItemContainerViewController)).OfType<SettingItemConditionViewController>().Single();

        editor.Populate();
        var group = Assert.Single(Field<ConditionSetViewController>(editor, "_conditionView").groupControllers);
        group.Populate();
        Assert.Single(Field<List<ConditionItemViewController>>(group, "itemControllers"));
    }
}
