// The option analytics' desk, processor and position rows are internal (the main panel that drives them is not in the
// build yet): tests/Panels.Tests drives them as that panel does.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Panels.Tests")]
