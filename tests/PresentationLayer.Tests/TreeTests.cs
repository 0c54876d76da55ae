using System.Drawing;
using System.Reflection;
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

namespace PresentationLayer.Tests;

/// <summary>032's window and rendering control for the tree: a 300x200 control that keeps the mouse handlers the tree
/// subscribes, so a test can press the mouse on it; other members answer defaults.</summary>
public class TreeHost : DispatchProxy
{
    public readonly Dictionary<string, Delegate> Events = new();
    public readonly Dictionary<string, object> Children = new();

    protected override object? Invoke(MethodInfo? targetMethod, object?[]? args)
    {
        var type = targetMethod!.ReturnType;
        if (targetMethod.Name.StartsWith("add_"))
        {
            this.Events[targetMethod.Name[4..]] = (Delegate)args![0]!;
            return null;
        }
        if (type == typeof(Rectangle) && targetMethod.Name == "get_Bounds")
            return new Rectangle(0, 0, 300, 200);
        if (type.IsInterface)
        {
            string key = targetMethod.Name + (args?.FirstOrDefault() as string);
            if (!this.Children.TryGetValue(key, out var child))
                this.Children[key] = child = typeof(DispatchProxy).GetMethod(nameof(DispatchProxy.Create), 2, Type.EmptyTypes)!
                    .MakeGenericMethod(type, typeof(TreeHost)).Invoke(null, null)!;
            return child;
        }
        return type.IsValueType && type != typeof(void) ? Activator.CreateInstance(type) : null;
    }
}

public class TreeTests
{
    [Fact]
    public void ClickingExpandsCollapsesAndSelectsNodes()
    {
        if (Resources.Fonts == null)
        {
            // Resources.Initialize needs the hidden font family name (a marker here): the fonts the tree draws with
            var fonts = (Fonts)RuntimeHelpers.GetUninitializedObject(typeof(Fonts));
            foreach (var field in new[] { "tableDefault", "iconsFont9", "iconsFont10", "iconsFont12" })
                typeof(Fonts).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(fonts, new Font(FontFamily.GenericSansSerif, 9f));
            typeof(Resources).GetProperty(nameof(Resources.Fonts))!.SetValue(null, fonts);
        }
        var window = DispatchProxy.Create<INativeWindow, TreeHost>();
        var tree = new Tree(window) { SelectionType = TreeSelectionMode.Single };
        tree.OnResize();
        var control = (TreeHost)((TreeHost)(object)window).Children.Values.Single();   // the control the tree made

        var fruits = new TreeNode("Fruits");
        var apple = new TreeNode("Apple");
        fruits.Nodes.Add(apple);
        fruits.Nodes.Add(new TreeNode("Pear"));
        var nuts = new TreeNode("Nuts");
        tree.SuspendDrawing = true;
        tree.Nodes.Add(fruits);
        tree.Nodes.Add(nuts);
        tree.SuspendDrawing = false;

        void Paint()
        {
            using var bitmap = new Bitmap(300, 200);
            using var graphics = Graphics.FromImage(bitmap);
            typeof(Tree).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(tree, [graphics]);
        }
        void Press(Rectangle at, int clicks = 1)
            => control.Events["MouseDownNative"].DynamicInvoke(new NativeMouseEventArgs(NativeMouseButtons.Left, clicks, at.X + at.Width / 2, at.Y + at.Height / 2, 0));

        Paint();
        Assert.Equal(fruits.NodeRectangle.Bottom, apple.NodeRectangle.Top);   // Fruits is expanded: Apple right under it
        Assert.Equal(2, fruits.InstrumentsCount);

        var collapsed = new List<TreeNode>();
        tree.NodeAfterCollapseChanged += (_, e) => collapsed.Add(e.Node);
        Press(fruits.CollapserRectangle);
        Paint();
        Assert.True(fruits.Collapsed);
        Assert.Equal([fruits], collapsed);
        Assert.True(apple.NodeRectangle.IsEmpty);                              // its children are no longer shown
        Assert.Equal(fruits.NodeRectangle.Bottom, nuts.NodeRectangle.Top);

        int selectionChanges = 0;
        tree.SelectionChanged += (_, _) => selectionChanges++;
        Press(nuts.TextRectangle);
        Assert.Same(nuts, tree.SelectedNode);
        Assert.True(nuts.Selected);
        Assert.Equal(1, selectionChanges);

        Press(fruits.TextRectangle, clicks: 2);                                // a double click on the text expands it again
        Paint();
        Assert.False(fruits.Collapsed);
        Assert.Same(fruits, tree.SelectedNode);
        Assert.False(nuts.Selected);
        Assert.Equal(fruits.NodeRectangle.Bottom, apple.NodeRectangle.Top);
    }
}
