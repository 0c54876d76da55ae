// Chart centre: stand-in for the hidden string holder LoggingResourceService the side profile reads (its
// labels' font family; the text is absent): the member returns a marker made from its own name.
internal static class LoggingResourceService
{
    public const string Arial = "{LoggingResourceService.Arial}";
}
