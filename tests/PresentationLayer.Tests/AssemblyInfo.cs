// The tests share one core and GDI+ (not safe for two drawings at once on Linux): run one at a time, as Panels.Tests does.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
