// The expression container editor (ExpressionContainerViewController.Block.cs) names its builders ExpressionContainerBuilder and
// ExpressionListBuilder; the repository holds them as src/_'s ExpressionContainerController and ExpressionListController.
global using ExpressionContainerBuilder = 난.ExpressionContainerController;
global using ExpressionListBuilder = 난.ExpressionListController;
