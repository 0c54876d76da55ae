/*
 * Factory delegates that create inline or referenced categories document instances.
 */
namespace System.ServiceModel.Syndication
{
    internal delegate InlineCategoriesDocument CreateInlineCategoriesDelegate();
    internal delegate ReferencedCategoriesDocument CreateReferencedCategoriesDelegate();
}
