// The request classes in namespace BarRequests use the part's Strings accessors, which stand in namespace Requests.
global using Strings = Requests.Strings;
