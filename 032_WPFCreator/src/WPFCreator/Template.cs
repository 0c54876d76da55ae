/*
 * Holds a named template with a parent id and its parsed HtmlAgilityPack node.
 */
using HtmlAgilityPack;


namespace WPFCreator;
internal class Template
{
    public string Name;
    public string ParentId;
    public HtmlNode Xml;
}
