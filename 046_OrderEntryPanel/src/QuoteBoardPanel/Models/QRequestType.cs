/*
 * Kind of quote request: create or update. Create is the default value.
 */
namespace QuoteBoardPanel.Models;

internal enum QRequestType
{
    Create,
    Update
}
