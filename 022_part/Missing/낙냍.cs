namespace 낙;

/// <summary>Callback of a history load (nothing in the built code invokes it).</summary>
internal delegate void 낙냍();
