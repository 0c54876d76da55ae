using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers
{
    /// <summary>
    /// Базовый класс для шаблонных контроллеров настроек выражений.
    /// Обеспечивает рендеринг и обновление элементов настроек ICustomizable в шаблоне HTML.
    /// </summary>
    public partial class CustomExpressionItemTemplateViewController : TemplateViewController
    {
        protected readonly List<SettingItemViewController> ControllersCache;
        protected readonly ExpressionContainerViewControllerConfig Config;
        private bool _isFirst;
        private ICustomizable _customizable;

        public bool IsFirst
        {
            get => _isFirst;
            set
            {
                _isFirst = value;
                // The CSS class comes from the config, so each container decides how the first
                // expression is styled.
                BindedObject.UpdateHtml(ElementId, value ? HtmlAction.AddClass : HtmlAction.RemoveClass, Config.FirstExpressionClass);
            }
        }

        public ICustomizable Customizable
        {
            get => _customizable;
            set
            {
                _customizable = value;
                // Assigning a new object rebuilds all child setting controllers at once.
                Populate();
            }
        }

        public CustomExpressionItemTemplateViewController(IHtmlBindable bindedObject, string templateName, ExpressionContainerViewControllerConfig config, ICustomizable customizable = null,
            string parentId = null) :
            base(bindedObject, templateName, parentId)
        {
            Config = config;
            _customizable = customizable;
            ControllersCache = new();
        }

        /// <summary>
        /// Заполняет шаблон настройками переданного customizable объекта.
        /// Если Customizable == null, контейнер остаётся пустым.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Old controllers are disposed before new ones are built, even when the new
            // Customizable is null.
            _clear_child_elements();

            var settings = Customizable?.Settings;
            if (settings == null)
            {
                return;
            }

            PopulateSettings(settings);
        }

        /// <summary>
        /// Освобождает ресурсы и очищает контейнер.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();

            _clear_child_elements();

            BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement, string.Empty);
        }

        /// <summary>
        /// Переопределяемый метод для рендеринга настроек.
        /// Базовая реализация рендерит каждый видимый элемент, раскрывая группы.
        /// </summary>
        protected virtual void PopulateSettings(IList<SettingItem> settings)
        {
            // Each top-level item goes through the recursive handler, which flattens groups and
            // skips items that are not fully visible.
            foreach (var item in settings)
            {
                SettingValueChangedHandler(item, null);
            }
        }

        /// <summary>
        /// Обрабатывает изменения, зафиксированные в одном из созданных контроллеров настроек.
        /// Обновляет связанное значение ICustomizable и переобъявляет событие ValueChanged родителя.
        /// </summary>
        /// <param name="sender">Контроллер, отправивший сигнал об изменении.</param>
        private void _controller_ValueChanged(ViewController sender)
        {
            if (sender is not SettingItemViewController controller)
            {
                return;
            }

            // Only the changed item, or its enclosing group, is written back, never the full
            // settings list.
            var customizable = Customizable;

            // Items found inside a group carry that group in Tag, so the whole group is written
            // back to keep its nesting.
            if (controller.Tag is not SettingItemGroup group)
            {
                customizable.Settings = [controller.SettingItem];
            }
            else
            {
                customizable.Settings = [group];
            }

            OnValueChanged(sender);
        }

        /// <summary>
        /// Очищает HTML-контейнер и уничтожает кэшированные контроллеры настроек.
        /// </summary>
        private void _clear_child_elements()
        {
            BindedObject.UpdateHtml(_get_settings_parent_id(), HtmlAction.SetInnerHtml, string.Empty);

            if (ControllersCache == null)
            {
                return;
            }

            foreach (var controller in ControllersCache)
            {
                // Handlers are detached before disposal so disposed controllers cannot call back
                // into this container.
                controller.ValueChanged -= _controller_ValueChanged;
                controller.Dispose();
            }

            ControllersCache.Clear();
        }

        /// <summary>
        /// Создаёт и заполняет контроллер для одного конкретного свойства настройки.
        /// Подписывается на внутренние ValueChanged каждого созданного контроллера.
        /// </summary>
        private SettingItemViewController _createItemController(SettingItem item)
        {
            var itemController = SettingItemViewController.CreateController(BindedObject, item, _get_settings_parent_id());
            itemController.Populate();

            itemController.ValueChanged += _controller_ValueChanged;
            ControllersCache.Add(itemController);
            return itemController;
        }

        private string _get_settings_parent_id()
        {
            // Without a factory, settings render into the "{ElementId}.{ContentId}" element.
            return Config.SettingsParentIdFactory?.Invoke(ElementId) ?? $"{ElementId}.{ContentId}";
        }

        private void SettingValueChangedHandler(SettingItem settingItem, SettingItemGroup parentGroup = null)
        {
            // An item not shown (neither ALL nor Visible, the core's default for a shown setting) is skipped and, for a
            // group, all of its children.
            if (settingItem.VisibilityMode is not (VisibilityMode.ALL or VisibilityMode.Visible)) return;

            // Groups are flattened: only leaf items get controllers, each tagged with its nearest
            // enclosing group.
            if (settingItem is SettingItemGroup group && group.Value is IList<SettingItem> subSettings)
            {
                foreach (var subSetting in subSettings)
                {
                    SettingValueChangedHandler(subSetting, group);
                }
            }
            else
            {
                var subController = _createItemController(settingItem);
                if (parentGroup != null)
                {
                    subController.Tag = parentGroup;
                }
            }
        }
    }
}
