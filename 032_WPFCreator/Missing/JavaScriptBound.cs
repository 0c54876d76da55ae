// Missing from the repository: the object NativeHTMLControl binds to page scripts as "bound", written from its
// callers. Page scripts call bound.onEvent(elementId, eventName, value), bound.mouseDownOnDraggableElement() and
// bound.mouseOnDoubleClick(); each is raised to the control.
namespace WPFChromiumCreator;

internal sealed class JavaScriptBound
{
    public event Action<string, string, object> JSEvent;
    public event Action OnMouseDownOnDraggableElement;
    public event Action OnMouseOnDoubleClick;

    public void OnEvent(string elementId, string eventName, object args = null) => JSEvent?.Invoke(elementId, eventName, args);

    public void MouseDownOnDraggableElement() => OnMouseDownOnDraggableElement?.Invoke();

    public void MouseOnDoubleClick() => OnMouseOnDoubleClick?.Invoke();
}
